Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports Xunit

Public Class CameraTests
    Implements IDisposable

    Private ReadOnly host As New Form With {.Width = 400, .Height = 300}

    Public Sub New()
        host.Show()
        ' Pumping messages once lets the form paint on screen before any test copies pixels from
        ' it.
        Application.DoEvents()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        host.Dispose()
    End Sub

    Private Function NewCamera() As Camera
        ' The offset (10, 10) must match the point PreviewMoves copies from.
        Return New Camera(host.Handle, 10, 10, 320, 240)
    End Function

    ' A path in the temp folder where no file is.
    Private Shared Function NewPath() As String
        Return IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString())
    End Function

    ' Whether the pixels on screen at the camera's rectangle inside the host change within 200 ms,
    ' looking at two opposite corners.
    Private Function PreviewMoves() As Boolean
        ' Each shot is taken after a 200 ms sleep, and both corners must differ; if only one
        ' corner changes, the result is False.
        Dim shots(1) As Bitmap
        For i = 0 To 1
            Threading.Thread.Sleep(200)
            shots(i) = New Bitmap(320, 240)
            Using g = Graphics.FromImage(shots(i))
                g.CopyFromScreen(host.PointToScreen(New Point(10, 10)), Point.Empty, shots(i).Size)
            End Using
        Next
        Return shots(0).GetPixel(0, 0) <> shots(1).GetPixel(0, 0) AndAlso
            shots(0).GetPixel(319, 239) <> shots(1).GetPixel(319, 239)
    End Function

    <Fact>
    Public Sub StartShowsMovingPreviewAndRepeatStartIsTrue()
        Dim cam = NewCamera()
        Assert.True(cam.Start())
        ' A second Start while the camera is already running still reports True.
        Assert.True(cam.Start())
        Assert.True(PreviewMoves())
        cam.Stop()
    End Sub

    <Fact>
    Public Sub StartOnZeroHandleIsFalse()
        Assert.False(New Camera(IntPtr.Zero, 0, 0, 320, 240).Start())
    End Sub

    <Fact>
    Public Sub StartAfterStopIsTrueAgain()
        Dim cam = NewCamera()
        Assert.True(cam.Start())
        cam.Stop()
        ' After Stop, the pixels stay the same, so the preview no longer moves.
        Assert.False(PreviewMoves())
        Assert.True(cam.Start())
        Assert.True(PreviewMoves())
        cam.Stop()
    End Sub

    <Fact>
    Public Sub GrabImageWritesFrameOnlyWhileStarted()
        Dim cam = NewCamera()
        Dim path = NewPath()
        cam.GrabImage(path)
        ' GrabImage before Start creates no file.
        Assert.False(File.Exists(path))
        Assert.True(cam.Start())
        cam.GrabImage(path)
        Using picture = Image.FromFile(path)
            ' The saved frame has the camera's 320 by 240 size.
            Assert.Equal(New Size(320, 240), picture.Size)
        End Using
        ' The file is deleted before Stop, so the later check sees only what a stopped camera
        ' writes.
        File.Delete(path)
        cam.Stop()
        cam.GrabImage(path)
        Assert.False(File.Exists(path))
    End Sub

    <Fact>
    Public Sub CaptureImageLeavesClipboardEmptyAndCameraRunning()
        Dim cam = NewCamera()
        Assert.True(cam.Start())
        ' Text is placed on the clipboard first, so the later checks show that CaptureImage leaves
        ' no text or image behind.
        Clipboard.SetText("before")
        Assert.True(Clipboard.ContainsText())
        Dim watch = Diagnostics.Stopwatch.StartNew()
        cam.CaptureImage()
        ' Mono asks the stand-in for each clipboard format and waits up to 4 s for each answer.
        Assert.InRange(watch.ElapsedMilliseconds, 0, 3000)
        Assert.False(Clipboard.ContainsText())
        Assert.False(Clipboard.ContainsImage())
        Dim path = NewPath()
        ' GrabImage still writes a file here, which shows the camera kept running after
        ' CaptureImage.
        cam.GrabImage(path)
        Assert.True(File.Exists(path))
        File.Delete(path)
        cam.Stop()
    End Sub

    <Fact>
    Public Sub RecordWritesAviOnlyWhileStarted()
        Dim cam = NewCamera()
        Dim path = NewPath()
        cam.StartRecord(path)
        Assert.False(File.Exists(path))
        Assert.True(cam.Start())
        cam.StartRecord(path)
        ' About one second of recording should give between 1 and 100 frames.
        Threading.Thread.Sleep(1000)
        cam.StopRecord()
        cam.Stop()
        ' This read throws if StopRecord left no file, which fails the test.
        Dim bytes = File.ReadAllBytes(path)
        File.Delete(path)
        Dim ascii = System.Text.Encoding.ASCII
        Assert.Equal("RIFF", ascii.GetString(bytes, 0, 4))
        Assert.Equal("AVI ", ascii.GetString(bytes, 8, 4))
        ' Offset 48 is RIFF header (12) + hdrl LIST header (12) + avih id and size (8) + four
        ' 4-byte avih fields before the total-frame count.
        Dim frames = BitConverter.ToInt32(bytes, 48) ' the avih frame count
        Assert.InRange(frames, 1, 100)
        Dim chunks = 0, at = 224 ' the movi list's first chunk
        While ascii.GetString(bytes, at, 4) = "00db"
            chunks += 1
            ' Each chunk is a 4-byte id, a 4-byte size, then data, so a chunk of size 100 moves at
            ' by 108; the loop stops at the first id that is not 00db.
            at += 8 + BitConverter.ToInt32(bytes, at + 4)
        End While
        ' Every frame counted in the header must have exactly one chunk in the movi list.
        Assert.Equal(frames, chunks)
    End Sub
End Class
