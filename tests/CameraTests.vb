Imports System.Windows.Forms
Imports Xunit

Public Class CameraTests
    Implements IDisposable

    Private ReadOnly host As New Form With {.Width = 400, .Height = 300}

    Public Sub New()
        host.Show()
        Application.DoEvents()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        host.Dispose()
    End Sub

    Private Function NewCamera() As Camera
        Return New Camera(host.Handle, 10, 10, 320, 240)
    End Function

    <Fact>
    Public Sub StartShowsPreviewAndRepeatStartIsTrue()
        Dim cam = NewCamera()
        Assert.True(cam.Start())
        Assert.True(cam.Start())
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
        Assert.True(cam.Start())
        cam.Stop()
    End Sub
End Class
