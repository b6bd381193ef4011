' Wraps the Video for Windows capture window from avicap32.dll so a form can show a live camera
' preview, save snapshots and record video. The constructor only stores the parent handle and
' placement. Start creates the child capture window, connects a driver and turns preview on. The
' other methods then drive that window by sending it WM_CAP messages through SendMessage. The
' window handle and the started flag are the shared state, so Start must come before grabbing or
' recording, and Stop disconnects and destroys the window.
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Public Class Camera
#Region "变量声明"
    '库函数操作
    Private Declare Function capCreateCaptureWindowA Lib "avicap32.dll" _
        (ByVal lpszWindowName As Byte(), ByVal dwStyle As Integer, _
        ByVal x As Integer, ByVal y As Integer, ByVal nWidth As Integer, _
        ByVal nHeight As Integer, ByVal hWndParent As IntPtr, _
        ByVal nID As Integer) As IntPtr
    Private Declare Function capGetVideoFormat Lib "avicap32.dll" _
        (ByVal hWnd As IntPtr, ByVal psVideoFormat As IntPtr, _
        ByVal wSize As Integer) As Integer
    Private Declare Function SendMessage Lib "User32.dll" _
        Alias "SendMessageA" (ByVal hWnd As IntPtr, _
        ByVal wMsg As Integer, _
        ByVal wParam As Integer, _
        ByVal lParam As IntPtr) As Boolean
    Private Declare Function DestroyWindow Lib "User32.dll" (ByVal hWnd As IntPtr) As Boolean

    ''' <summary>
    ''' The capture messages count up from WM_USER, and some names share a number: STATUSA and
    ''' STATUS, SAVEDIB and FILE_SAVEDIB, and FILE_SET_CAPTURE_FILEA and FILE_SET_CAPTURE_FILE each
    ''' send the same message.
    ''' </summary>
    Private Const WM_USER = 1024

    Private Const WS_CHILD = &H40000000
    Private Const WS_VISIBLE = &H10000000
    Private Const WM_CAP_START = WM_USER
    Private Const WM_CAP_STOP = WM_CAP_START + 68
    Private Const WM_CAP_DRIVER_CONNECT = WM_CAP_START + 10
    Private Const WM_CAP_DRIVER_DISCONNECT = WM_CAP_START + 11
    Private Const WM_CAP_SAVEDIB = WM_CAP_START + 25
    Private Const WM_CAP_GRAB_FRAME = WM_CAP_START + 60
    Private Const WM_CAP_SEQUENCE = WM_CAP_START + 62
    Private Const WM_CAP_FILE_SET_CAPTURE_FILEA = WM_CAP_START + 20
    Private Const WM_CAP_SEQUENCE_NOFILE = WM_CAP_START + 63
    Private Const WM_CAP_SET_OVERLAY = WM_CAP_START + 51
    Private Const WM_CAP_SET_PREVIEW = WM_CAP_START + 50
    Private Const WM_CAP_SET_CALLBACK_VIDEOSTREAM = WM_CAP_START + 6
    Private Const WM_CAP_SET_CALLBACK_ERROR = WM_CAP_START + 2
    Private Const WM_CAP_SET_CALLBACK_STATUSA = WM_CAP_START + 3
    Private Const WM_CAP_SET_CALLBACK_FRAME = WM_CAP_START + 5
    Private Const WM_CAP_SET_SCALE = WM_CAP_START + 53
    Private Const WM_CAP_SET_PREVIEWRATE = WM_CAP_START + 52

    Private Const WM_CAP_GET_CAPSTREAMPTR = WM_CAP_START + 1
    Private Const WM_CAP_SET_CALLBACK_STATUS = WM_CAP_START + 3
    Private Const WM_CAP_SET_CALLBACK_YIELD = WM_CAP_START + 4

    Private Const WM_CAP_SET_CALLBACK_WAVESTREAM = WM_CAP_START + 7
    Private Const WM_CAP_GET_USER_DATA = WM_CAP_START + 8
    Private Const WM_CAP_SET_USER_DATA = WM_CAP_START + 9
    Private Const WM_CAP_DRIVER_GET_NAME = WM_CAP_START + 12
    Private Const WM_CAP_DRIVER_GET_VERSION = WM_CAP_START + 13
    Private Const WM_CAP_DRIVER_GET_CAPS = WM_CAP_START + 14

    Private Const WM_CAP_FILE_SET_CAPTURE_FILE = WM_CAP_START + 20
    Private Const WM_CAP_FILE_GET_CAPTURE_FILE = WM_CAP_START + 21
    Private Const WM_CAP_FILE_ALLOCATE = WM_CAP_START + 22
    Private Const WM_CAP_FILE_SAVEAS = WM_CAP_START + 23
    Private Const WM_CAP_FILE_SET_INFOCHUNK = WM_CAP_START + 24
    Private Const WM_CAP_FILE_SAVEDIB = WM_CAP_START + 25

    Private Const WM_CAP_EDIT_COPY = WM_CAP_START + 30

    Private Const WM_CAP_SET_AUDIOFORMAT = WM_CAP_START + 35
    Private Const WM_CAP_GET_AUDIOFORMAT = WM_CAP_START + 36

    Private Const WM_CAP_DLG_VIDEOFORMAT = WM_CAP_START + 41
    Private Const WM_CAP_DLG_VIDEOSOURCE = WM_CAP_START + 42
    Private Const WM_CAP_DLG_VIDEODISPLAY = WM_CAP_START + 43
    Private Const WM_CAP_GET_VIDEOFORMAT = WM_CAP_START + 44
    Private Const WM_CAP_SET_VIDEOFORMAT = WM_CAP_START + 45
    Private Const WM_CAP_DLG_VIDEOCOMPRESSION = WM_CAP_START + 46

    Private Const WM_CAP_GET_STATUS = WM_CAP_START + 54
    Private Const WM_CAP_SET_SCROLL = WM_CAP_START + 55

    Private Const WM_CAP_GRAB_FRAME_NOSTOP = WM_CAP_START + 61

    Private Const WM_CAP_SET_SEQUENCE_SETUP = WM_CAP_START + 64
    Private Const WM_CAP_GET_SEQUENCE_SETUP = WM_CAP_START + 65

    Private Const WM_CAP_SET_MCI_DEVICE = WM_CAP_START + 66
    Private Const WM_CAP_GET_MCI_DEVICE = WM_CAP_START + 67

    Private Const WM_CAP_ABORT = WM_CAP_START + 69

    Private Const WM_CAP_SINGLE_FRAME_OPEN = WM_CAP_START + 70
    Private Const WM_CAP_SINGLE_FRAME_CLOSE = WM_CAP_START + 71
    Private Const WM_CAP_SINGLE_FRAME = WM_CAP_START + 72

    Private Const WM_CAP_PAL_OPEN = WM_CAP_START + 80
    Private Const WM_CAP_PAL_SAVE = WM_CAP_START + 81
    Private Const WM_CAP_PAL_PASTE = WM_CAP_START + 82
    Private Const WM_CAP_PAL_AUTOCREATE = WM_CAP_START + 83
    Private Const WM_CAP_PAL_MANUALCREATE = WM_CAP_START + 84

    Private Const WM_CAP_SET_CALLBACK_CAPCONTROL = WM_CAP_START + 85

    Private Const WM_CAP_END = WM_CAP_SET_CALLBACK_CAPCONTROL

    ''' <summary>
    ''' Handle of the capture window, zero until Start creates it; Stop does not reset it, so a
    ''' later Start replaces it with a new window.
    ''' </summary>
    Private hWndC As IntPtr
    ''' <summary>
    ''' Set only when Start connects a driver, and cleared by Stop; Start returns early while it is
    ''' set, and CaptureImage checks it before restoring preview.
    ''' </summary>
    Private bStat As Boolean = False
    Private mControlPtr As IntPtr
    Private mWidth As Integer
    Private mHeight As Integer
    Private mLeft As Integer
    Private mTop As Integer

#Region "常量定义"
    Const GET_FRAME As Long = WM_CAP_GRAB_FRAME
    Const COPY As Long = WM_CAP_EDIT_COPY
#End Region

#Region " Video Capture Dialogs"

    ''' <summary>
    ''' Each dialog helper sends its message with zero wParam and lParam and returns SendMessage's
    ''' result; the dialogs come from the connected driver, so Start must have succeeded first.
    ''' </summary>
    Private Function capDlgVideoFormat() As Boolean    'Boolean
        '显示视频格式对话框.在这里可以设置图片大小或其他的捕获格式
        Dim iReturn As Boolean
        iReturn = SendMessage(hWndC, WM_CAP_DLG_VIDEOFORMAT, 0, 0)
        Return iReturn
    End Function

    Private Function capDlgVideoSource() As Boolean    'Boolean
        '显示视频捕获源选择对话框
        Dim iReturn As Boolean
        iReturn = SendMessage(hWndC, WM_CAP_DLG_VIDEOSOURCE, 0, 0)
        Return iReturn
    End Function

    Private Function capDlgVideoDisplay() As Boolean    'Boolean
        '显示视频显示器选择对话框
        Dim iReturn As Boolean
        iReturn = SendMessage(hWndC, WM_CAP_DLG_VIDEODISPLAY, 0, 0)
        Return iReturn
    End Function

    Private Function capDlgVideoCompression() As Boolean    'Boolean
        '显示视频压缩格式选择对话框,可选择压缩格式.
        Dim iReturn As Boolean
        iReturn = SendMessage(hWndC, WM_CAP_DLG_VIDEOCOMPRESSION, 0, 0)
        Return iReturn
    End Function

#End Region
#End Region

    ''' <summary>
    ''' 创建一个摄像头实例
    ''' </summary>
    ''' <param name="handle">父窗体handle</param>
    ''' <param name="left">摄像头显示起点x坐标</param>
    ''' <param name="top">摄像头显示起始点y坐标</param>
    ''' <param name="width">摄像头显示宽度</param>
    ''' <param name="height">摄像头显示高度</param>
    Public Sub New(ByVal handle As IntPtr, ByVal left As Integer, ByVal top As Integer, ByVal width As Integer, ByVal height As Integer)
        ' No window is made here; Start uses these values, and left and top are relative to the
        ' parent's client area because the capture window is a child.
        mControlPtr = handle
        mWidth = width
        mHeight = height
        mLeft = left
        mTop = top
    End Sub

    ''' <summary>
    ''' 开始摄像头
    ''' </summary>
    ''' <returns>成功标识</returns>
    Public Function Start() As Boolean
        Dim iReturn As Boolean = False
        If bStat = True Then
            Return True
        End If

        Dim lpszName As Byte() = New Byte(99) {}  '申请100个字节的空间作为接收数据的缓冲区

        ' WS_CHILD and WS_VISIBLE make the window draw inside the parent at the stored rectangle,
        ' with control id 0.
        hWndC = capCreateCaptureWindowA(lpszName, WS_CHILD Or WS_VISIBLE, _
                          mLeft, mTop, mWidth, mHeight, mControlPtr, 0)

        If hWndC.ToInt32 <> 0 Then  '窗口创建成功
            ' wParam 0 selects the first capture driver; if connecting fails, bStat stays False
            ' and the window created above is kept.
            If SendMessage(hWndC, WM_CAP_DRIVER_CONNECT, 0, 0) Then    '尝试连接视频捕获驱动程序
                ' A zero lParam clears the stream, error and status callbacks, so no managed
                ' delegate has to stay alive for the window.
                SendMessage(hWndC, WM_CAP_SET_CALLBACK_VIDEOSTREAM, 0, 0)
                SendMessage(hWndC, WM_CAP_SET_CALLBACK_ERROR, 0, 0)
                SendMessage(hWndC, WM_CAP_SET_CALLBACK_STATUS, 0, 0)
                SendMessage(hWndC, WM_CAP_DRIVER_CONNECT, 0, 0)
                ' Scaling stretches the preview to the window size, the preview rate is set, and
                ' then overlay and preview are switched on so that the window shows live video.
                SendMessage(hWndC, WM_CAP_SET_SCALE, 1, 0)
                SendMessage(hWndC, WM_CAP_SET_PREVIEWRATE, &H42, 0)
                SendMessage(hWndC, WM_CAP_SET_OVERLAY, 1, 0)
                SendMessage(hWndC, WM_CAP_SET_PREVIEW, 1, 0)
                '成功连接视频捕获驱动程序
                iReturn = True
            Else
                iReturn = False
            End If
        Else
            iReturn = False
        End If

        bStat = iReturn
        Return iReturn
    End Function

    ''' <summary>
    ''' 停止摄像头
    ''' </summary>
    Public Sub [Stop]()
        ' Exceptions are swallowed, so Stop can run even if Start never did; bStat is cleared only
        ' when both calls return without throwing.
        Try
            SendMessage(hWndC, WM_CAP_DRIVER_DISCONNECT, 0, 0)
            DestroyWindow(hWndC)
            bStat = False
        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' 抓取图像
    ''' </summary>
    ''' <param name="path">保存图片的路径</param>
    Public Sub GrabImage(ByVal path As String)
        ' The path is copied to unmanaged ANSI memory because the message takes a char pointer;
        ' SendMessage returns only after the window has handled it, so the buffer can be freed
        ' right away.
        Dim ip As IntPtr = Marshal.StringToHGlobalAnsi(path)
        SendMessage(hWndC, WM_CAP_SAVEDIB, 0, ip)
        Marshal.FreeHGlobal(ip)
    End Sub

    ''' <summary>
    ''' 开始录制视频
    ''' </summary>
    ''' <param name="path">保存视频的路径</param>
    Public Sub StartRecord(ByVal path As String)
        Dim ip As IntPtr = Marshal.StringToHGlobalAnsi(path)
        ' The capture file name is set, and its buffer freed, before WM_CAP_SEQUENCE starts
        ' recording into that file; recording continues until StopRecord sends WM_CAP_STOP.
        SendMessage(hWndC, WM_CAP_FILE_SET_CAPTURE_FILEA, 0, ip)
        Marshal.FreeHGlobal(ip)
        SendMessage(hWndC, WM_CAP_SEQUENCE, 0, 0)
    End Sub

    ''' <summary>
    ''' 停止录制视频
    ''' </summary>
    Public Sub StopRecord()
        SendMessage(hWndC, WM_CAP_STOP, 0, 0)
    End Sub

    '将采集到的图像赋给剪贴板
    Private Sub SetToClipboard()
        ' Grabbing a single frame ends overlay and preview, which is why CaptureImage turns them
        ' back on afterwards; the copy message then puts that frame on the clipboard.
        SendMessage(hWndC, WM_CAP_GRAB_FRAME, 0, 0) '获取一帧
        SendMessage(hWndC, WM_CAP_EDIT_COPY, 0, 0)  '将图象数据存到剪贴板中
    End Sub

    ''' <summary>
    ''' 捕获当前帧图片
    ''' </summary>
    ''' <returns>图片</returns>
    Public Function CaptureImage() As Image
        ' The system clipboard is the transfer path, so this needs an STA thread like any WinForms
        ' clipboard access, and it replaces whatever the clipboard held.
        Dim bmp As Image = Nothing
        SetToClipboard()    '将捕获到的图象拷贝到剪贴板

        ' If the copy gave no image, bmp stays Nothing and the caller receives Nothing.
        If Clipboard.ContainsImage() Then   '检查剪贴板上的数据是否为图片

            bmp = CType(Clipboard.GetData(DataFormats.Bitmap), Bitmap)

        End If

        ' The clipboard is cleared whether or not an image was found, so it ends empty after every
        ' call.
        Clipboard.Clear()   '清除剪贴板中的数据

        '重新设置视频捕获程序(不知道为什么,只好这样作)
        If bStat Then  '摄像头已开始
                SendMessage(hWndC, WM_CAP_SET_CALLBACK_VIDEOSTREAM, 0, 0)
                SendMessage(hWndC, WM_CAP_SET_CALLBACK_ERROR, 0, 0)
                SendMessage(hWndC, WM_CAP_SET_CALLBACK_STATUS, 0, 0)
                SendMessage(hWndC, WM_CAP_DRIVER_CONNECT, 0, 0)
                SendMessage(hWndC, WM_CAP_SET_SCALE, 1, 0)
                SendMessage(hWndC, WM_CAP_SET_PREVIEWRATE, &H42, 0)
                SendMessage(hWndC, WM_CAP_SET_OVERLAY, 1, 0)
                SendMessage(hWndC, WM_CAP_SET_PREVIEW, 1, 0)
        End If
        Return bmp
    End Function
End Class
