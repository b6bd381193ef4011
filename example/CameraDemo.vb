Imports System.Drawing
Imports System.Windows.Forms
Imports NetCamera

' One form that tries each call of Camera: the panel hosts the preview, the picture box shows
' what CaptureImage returns.
Public Class DemoForm
    Inherits Form

    ''' <summary>
    ''' The camera draws into this panel, so its 320 by 240 size is the frame size.
    ''' </summary>
    Private ReadOnly preview As New Panel With {.Bounds = New Rectangle(10, 10, 320, 240)}
    Private ReadOnly captured As New PictureBox With {.Bounds = New Rectangle(340, 10, 320, 240), .SizeMode = PictureBoxSizeMode.Zoom}
    ''' <summary>
    ''' The button lambdas read this field at click time, so they reach the Camera assigned at the
    ''' end of New.
    ''' </summary>
    Private cam As Camera

    Public Sub New()
        Text = "Camera demo"
        ClientSize = New Size(670, 300)
        Controls.Add(preview)
        Controls.Add(captured)
        AddButton("Start", Sub() cam.Start())
        AddButton("Stop", Sub() cam.Stop())
        AddButton("Grab image", Sub() cam.GrabImage("snapshot.bmp"))
        AddButton("Start record", Sub() cam.StartRecord("video.avi"))
        AddButton("Stop record", Sub() cam.StopRecord())
        AddButton("Capture image", Sub() captured.Image = cam.CaptureImage())
        ' Reading preview.Handle creates the panel's window if it does not exist yet; the camera
        ' covers the whole panel from its origin.
        cam = New Camera(preview.Handle, 0, 0, preview.Width, preview.Height)
    End Sub

    Private Sub AddButton(label As String, action As Action)
        ' Controls.Count is read before this button is added, and subtracting 2 skips the panel
        ' and picture box, so buttons land at x 10, 120, 230 and so on.
        Dim button As New Button With {.Text = label, .Bounds = New Rectangle(10 + 110 * (Controls.Count - 2), 260, 100, 30)}
        AddHandler button.Click, Sub() action()
        Controls.Add(button)
    End Sub

    Public Shared Sub Main()
        Application.Run(New DemoForm())
    End Sub
End Class
