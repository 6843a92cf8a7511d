' A control that shows a camera stream. MJPEGSource raises frames on its worker thread, and the
' handler moves them to the UI thread, keeps the latest bytes and invalidates. OnPaint decodes
' that frame, stretches it over the control and draws the last face rectangle on it. When
' FaceDetect is on, Timer1 feeds the current frame to the detector, and detection results come
' back through Invoke into FaceRect.
Imports System.IO
Imports EthernetCam.VideoSource

Public Class ethCameraControl

    Private WithEvents mjpeg As MJPEGSource
    Private WithEvents det As New FaceDetect
    Private _faceDetect As Boolean = False
    ''' <summary>
    ''' This rectangle is in the decoded frame's pixel coordinates, because it is drawn before
    ''' scaling. The detector reports an empty rectangle when no face is found, and a zero size
    ''' hides the outline.
    ''' </summary>
    Private FaceRect As System.Drawing.Rectangle

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
        mjpeg = New MJPEGSource()
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or _
                    ControlStyles.UserPaint Or _
                    ControlStyles.DoubleBuffer, True)
    End Sub

    Public Property URI() As String
        Get
            Return mjpeg.URI
        End Get
        Set(ByVal Value As String)
            mjpeg.URI = Value
        End Set
    End Property

    Public Property UserName() As String
        Get
            Return mjpeg.UserName
        End Get
        Set(ByVal Value As String)
            mjpeg.UserName = Value
        End Set
    End Property

    Public Property Password() As String
        Get
            Return mjpeg.Password
        End Get
        Set(ByVal Value As String)
            mjpeg.Password = Value
        End Set
    End Property

    ''' <summary>
    ''' Only read by Connect and Timer1, so changing it while connected neither starts nor stops
    ''' detection; disconnect stops it either way.
    ''' </summary>
    Public Property FaceDetect() As Boolean
        Get
            Return _faceDetect
        End Get
        Set(ByVal Value As Boolean)
            _faceDetect = Value
        End Set
    End Property

    Public Sub Connect()
        If _faceDetect = True Then
            det.StartDetection()
        End If
        mjpeg.Connect()
    End Sub

    Public Sub disconnect()
        mjpeg.Disconnect()
        det.StopDetection()
    End Sub
    ''' <summary>
    ''' This is Nothing until the first frame; afterwards painting switches from the base control to
    ''' drawing the frame.
    ''' </summary>
    Dim _frame() As Byte

    ''' <summary>
    ''' Captures the control as drawn, so the image is scaled to the control and includes any face
    ''' outline, rather than decoding the raw bytes.
    ''' </summary>
    Public ReadOnly Property LastFrame() As Bitmap
        Get
            If Not _frame Is Nothing Then
                Dim Img As New Bitmap(Me.Width, Me.Height)
                Me.DrawToBitmap(Img, New Rectangle(0, 0, Me.Width, Me.Height))
                Return Img
            Else
                Return Nothing
            End If
        End Get
    End Property

    Private Delegate Sub delNewframe(ByVal sender As Object, ByVal e As ethCamEventArgs)
    ''' <summary>
    ''' Runs on the stream's worker thread. Invoke calls this method again on the UI thread and
    ''' blocks the worker until that call finishes, so reading waits while the UI is busy.
    ''' </summary>
    Private Sub mjpeg_FrameReceived(ByVal sender As Object, ByVal e As ethCamEventArgs) Handles mjpeg.FrameReceived
        If InvokeRequired = False Then
            _frame = e.Picture
            Me.Invalidate()
        Else
            Invoke(New delNewframe(AddressOf mjpeg_FrameReceived), New Object() {sender, e})
            Return
        End If
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        If Not _frame Is Nothing Then
            Dim grp As System.Drawing.Graphics = e.Graphics
            Dim m_memory As New MemoryStream(_frame)
            Dim rect As New Rectangle(0, 0, Me.Width, Me.Height)
            Dim TheBitMap As Bitmap = Nothing
            Try
                TheBitMap = New Bitmap(m_memory)
                If Not (FaceRect.Height = 0) And Not (FaceRect.Width = 0) Then
                    Dim g As Graphics = Graphics.FromImage(TheBitMap)
                    g.DrawRectangle(Pens.Aqua, FaceRect)
                    g.Dispose()
                End If
                grp.DrawImage(TheBitMap, rect)
            Catch ex As Exception
                ' A frame that does not decode is not drawn, and the next one still is.
                Trace.WriteLine(ex.Message & " " & ex.StackTrace)
            End Try
            m_memory.Close()
            If Not TheBitMap Is Nothing Then TheBitMap.Dispose()
        Else
            MyBase.OnPaint(e)
        End If
    End Sub

    ''' <summary>
    ''' Once a frame exists, the background is not erased, because the stretched image covers the
    ''' whole control.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal pevent As System.Windows.Forms.PaintEventArgs)
        If _frame Is Nothing Then
            MyBase.OnPaintBackground(pevent)
        End If
    End Sub


#Region "Face Detect"
    ''' <summary>
    ''' Only the frame current at each tick is queued, so detection sees a sample of the stream
    ''' rather than every frame.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        If _faceDetect = True Then
            If Not _frame Is Nothing Then
                det.AddFrame(_frame)
            End If
        End If
    End Sub

    Private Delegate Sub objdetect(ByVal rect As System.Drawing.Rectangle)
    ''' <summary>
    ''' The new rectangle is drawn at the next paint, which the next incoming frame triggers.
    ''' </summary>
    Private Sub det_ObjectDetected(ByVal Rect As System.Drawing.Rectangle) Handles det.ObjectDetected
        If InvokeRequired = False Then
            FaceRect = Rect
        Else
            Invoke(New objdetect(AddressOf det_ObjectDetected), New Object() {Rect})
        End If
    End Sub
#End Region
End Class
