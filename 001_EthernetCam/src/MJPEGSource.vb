' Reads a camera's HTTP multipart/x-mixed-replace stream on a background thread and raises
' FrameReceived with the bytes of each part. Connect starts the worker. The worker opens the
' request and takes the boundary from the Content-Type header. It then reads 1 KiB chunks into one
' reused buffer, using FindAry to find the first boundary, then each part's end of headers and the
' next boundary, which ends the frame. Setting URI while connected makes the worker drop the
' connection and reconnect to the new address. Disconnect aborts the thread and closes both
' events.
Imports System
Imports System.IO
Imports System.Net
Imports System.Threading
Imports System.Text
Imports EthernetCam.VideoSource

Public Class MJPEGSource
    Implements IVideoSource
    Private _uri As String = ""
    Private _username As String = ""
    Private _password As String = ""
    Private _frames As Long = 0
    Private _bytes As Long = 0
    ''' <summary>
    ''' A part larger than roughly buffSize - ReadSize bytes cannot fit, because the buffer is
    ''' emptied before the part is complete.
    ''' </summary>
    Private Const buffSize As Int32 = 1024 * 512
    Private Const ReadSize As Int32 = 1024

    ''' <summary>
    ''' The worker thread. It is Nothing while disconnected, and that is what lets Connect start a
    ''' new one.
    ''' </summary>
    Private th As Thread = Nothing
    ''' <summary>
    ''' The worker checks this between reads and after each connection ends; when it is set, the
    ''' worker exits instead of reconnecting.
    ''' </summary>
    Private stopEvent As ManualResetEvent = Nothing
    ''' <summary>
    ''' The URI setter sets this to make the worker close the current connection and open another;
    ''' the worker resets it at the start of each connection.
    ''' </summary>
    Private reloadEvent As ManualResetEvent = Nothing

    Public ReadOnly Property BytesReceived() As Long Implements IVideoSource.BytesReceived
        Get
            Return Me._bytes
        End Get
    End Property

    Public Sub Connect() Implements IVideoSource.Connect
        ' A second Connect while th exists, even if that thread has finished, does nothing until
        ' Disconnect clears th.
        If th Is Nothing Then
            Me._frames = 0
            Me._bytes = 0
            stopEvent = New ManualResetEvent(False)
            reloadEvent = New ManualResetEvent(False)
            th = New Thread(New ThreadStart(AddressOf wrk))
            th.Name = _uri
            th.Start()
        End If
    End Sub

    Public Sub Disconnect() Implements IVideoSource.Disconnect
        If Me.Running Then
            ' Abort raises ThreadAbortException in wrk, whose Finally block closes the request,
            ' stream and response before the thread ends.
            th.Abort()
            WaitforStop()
        End If
        th = Nothing
    End Sub

    Public Event FrameReceived As CameraEventHandler Implements IVideoSource.FrameReceived

    Public ReadOnly Property FramesReceived() As Long Implements IVideoSource.FramesReceived
        Get
            Return Me._frames
        End Get
    End Property

    Public Property Password() As String Implements IVideoSource.Password
        Get
            Return Me._password
        End Get
        Set(ByVal Value As String)
            Me._password = Value
        End Set
    End Property

    Public ReadOnly Property Running() As Boolean Implements IVideoSource.Running
        Get
            If th Is Nothing Then
                Return False
            Else
                ' Join(0) tests without waiting. Once the thread has ended, reading Running also
                ' closes the events.
                If th.Join(0) = False Then
                    Return True
                Else
                    FreeUpResources()
                    Return False
                End If
            End If
        End Get
    End Property

    Public Property URI() As String Implements IVideoSource.URI
        Get
            Return Me._uri
        End Get
        Set(ByVal Value As String)
            Me._uri = Value
            ' This only signals a live connection; before Connect, the new URI is simply used by
            ' the next start.
            If Not th Is Nothing Then
                reloadEvent.Set()
            End If
        End Set
    End Property

    Public Property UserName() As String Implements IVideoSource.UserName
        Get
            Return Me._username
        End Get
        Set(ByVal Value As String)
            Me._username = Value
        End Set
    End Property

    Private Sub FreeUpResources()
        If Not stopEvent Is Nothing Then
            stopEvent.Close()
        End If
        If Not reloadEvent Is Nothing Then
            reloadEvent.Close()
        End If
        Return
    End Sub

    Private Sub WaitforStop()
        If Not th Is Nothing Then
            th.Join()
            FreeUpResources()
        End If
    End Sub

    Private Sub wrk()
        ' buffSize is the upper bound, so the buffer holds buffSize + 1 bytes. The reset check
        ' below keeps reads from writing past index buffSize - 1.
        Dim buf(buffSize) As Byte
        Dim received As Int32
        Dim boundary() As Byte
        Dim boundaryLen As Int32
        Dim needMoreData As Boolean
        Dim EndOfHeaders As Byte()
        Dim EndOfLine As Byte()
        Dim l_ms As MemoryStream
        Dim NewLineLen As Int32
        Dim EndHeaderLen As Integer
        Dim cnt As Int32
        Dim Start As Integer
        Dim Read As Int32
        Dim lFramestart As Int32
        Dim lFrameEnd As Int32
        Dim contentType As String
        Dim enc As System.Text.ASCIIEncoding
        Dim searchpos As Integer
        Do
            ' Each pass of this Do loop is one connection, so all parse state is reset and the
            ' boundary and line ending are learned again from the new stream.
            reloadEvent.Reset()
            Dim hwr As HttpWebRequest = Nothing
            Dim wr As WebResponse = Nothing
            Dim stream As Stream = Nothing
            EndOfHeaders = Nothing
            EndOfLine = Nothing
            EndHeaderLen = 0
            received = 0
            boundaryLen = 0
            cnt = 0
            searchpos = 0
            NewLineLen = 0
            Start = 1
            Read = 0
            lFramestart = 0
            lFrameEnd = 0
            contentType = ""
            enc = New System.Text.ASCIIEncoding()
            needMoreData = False
            Try
                Try
                    hwr = DirectCast(HttpWebRequest.Create(Me._uri), HttpWebRequest)
                    If Me._username <> "" Or Me._password <> "" Then
                        hwr.Credentials = New NetworkCredential(Me._username, Me._password)
                    End If
                    wr = hwr.GetResponse()
                    contentType = wr.ContentType
                    ' Any other content type throws; the general handler logs it, and the Do loop
                    ' reconnects at once without the 250 ms pause.
                    If contentType.IndexOf("multipart/x-mixed-replace") = -1 Then
                        Throw New Exception("Invalid URI")
                    End If

                    ' Everything after the 9 characters of "boundary=" is used as given, as the
                    ' byte pattern between parts.
                    boundary = enc.GetBytes(contentType.Substring(contentType.IndexOf("boundary=", 0) + 9))
                    boundaryLen = boundary.Length
                    stream = wr.GetResponseStream()

                    While (stopEvent.WaitOne(0, True) = False) And (reloadEvent.WaitOne(0, True) = False)
                        ' This keeps room for a full ReadSize read: once cnt exceeds 524288 - 1024
                        ' = 523264, all buffered bytes are dropped and filling restarts at index
                        ' 0.
                        If cnt > buffSize - ReadSize Then
                            cnt = 0
                            searchpos = 0
                            received = 0
                        End If

                        Read = stream.Read(buf, cnt, ReadSize)

                        ' Zero bytes means the server closed the stream, so the
                        ' ApplicationException leads to a 250 ms pause and a reconnect.
                        If Read = 0 Then
                            Throw New ApplicationException
                        End If

                        cnt += Read
                        received += Read

                        ' Long addition is overflow-checked, so on overflow the counter restarts
                        ' from this read's size; the frame counter below does the same.
                        Try
                            Me._bytes += Read
                        Catch ex As Exception
                            Me._bytes = Read
                        End Try

                        needMoreData = False

                        ' This runs only until the first boundary on this connection is found, and
                        ' it decides between LF and CRLF line endings.
                        If EndOfHeaders Is Nothing Then
                            'Find Boundary
                            searchpos = FindAry(buf, boundary, searchpos, received)
                            ' With no boundary in the window, only its last boundaryLen - 1 bytes
                            ' stay as the next window, so a boundary split over two reads is still
                            ' found: boundaryLen 20 and cnt 1024 give searchpos 1005 and received
                            ' 19, and a next read of 1024 widens the window to 1043.
                            If searchpos = -1 Then
                                'Save last Boundary Length -1
                                received = boundaryLen - 1
                                'ReTarget to last found boundary Searchpos
                                searchpos = cnt - received
                                'Tells the loop to read more before searching again
                                needMoreData = True
                            End If

                            If needMoreData = False Then
                                ' if boundary found check for headers
                                received = cnt - searchpos
                                If received < 2 Then
                                    'If (cnt - searchpos) IsNot > 2 then 2 bytes are undefined.
                                    needMoreData = True
                                End If
                                If needMoreData = False Then
                                    ' The byte right after the boundary picks the line ending: a
                                    ' lone LF means LF-only headers, and anything else is treated
                                    ' as CRLF.
                                    If buf(searchpos + boundaryLen) = 10 Then
                                        EndHeaderLen = 2
                                        EndOfHeaders = New Byte(1) {10, 10}
                                        NewLineLen = 1
                                        EndOfLine = New Byte(0) {10}
                                    Else
                                        'Only 13 10 13 10 accepted as end of header for sync
                                        EndHeaderLen = 4
                                        EndOfHeaders = New Byte(3) {13, 10, 13, 10}
                                        NewLineLen = 2
                                        EndOfLine = New Byte(1) {13, 10}
                                    End If
                                    searchpos += boundaryLen + NewLineLen
                                    received = cnt - searchpos
                                End If
                            End If
                        End If
                        If needMoreData Then Continue While

FindHeaders:
                        ' Start 1 searches the part headers for their blank line; Start 2 searches
                        ' the frame body for its closing boundary.
                        If Start = 1 Then
                            'Find End of headers
                            lFramestart = FindAry(buf, EndOfHeaders, searchpos, received)
                            ' When the blank line is not found, received drops to EndHeaderLen -
                            ' 1, which also stops the GoTo below from looping until a new read
                            ' arrives.
                            If lFramestart <> -1 Then
                                lFramestart += EndHeaderLen
                                searchpos = lFramestart
                                received = cnt - searchpos
                                Start = 2
                            Else
                                'Save last EndOfHeaders Length -1
                                received = EndHeaderLen - 1
                                'ReTarget to last found End of Headers Searchpos
                                searchpos = cnt - received
                            End If
                        End If

                        ' A window shorter than boundaryLen cannot hold a boundary, so another
                        ' read follows.
                        While Start = 2 And received >= boundaryLen
                            'Find Boundary
                            lFrameEnd = FindAry(buf, boundary, searchpos, received)
                            If Not lFrameEnd = -1 Then
                                searchpos = lFrameEnd
                                received = cnt - searchpos
                                Try
                                    Me._frames += 1
                                Catch ex As Exception
                                    Me._frames = 1
                                End Try
                                ' The frame is every byte from the end of the headers up to the
                                ' next boundary, including any line break before it. ToArray
                                ' copies that slice, so buf can be reused while handlers keep the
                                ' bytes.
                                l_ms = New MemoryStream(buf, lFramestart, lFrameEnd - lFramestart)
                                ' Handlers run on this worker thread, and reading waits until they
                                ' return.
                                RaiseEvent FrameReceived(Me, New ethCamEventArgs(l_ms.ToArray))
                                l_ms.Close()
                                l_ms = Nothing
                                searchpos = lFrameEnd + boundaryLen
                                received = cnt - searchpos
                                ' The unparsed rest, which starts with the next part's line break
                                ' and headers, moves to the start of buf so the buffer does not
                                ' fill while frames arrive: cnt 3000 and a boundary ending at 2500
                                ' give 500 bytes copied to index 0, and cnt becomes 500.
                                Array.Copy(buf, searchpos, buf, 0, received)
                                cnt = received
                                searchpos = 0
                                Start = 1
                            Else
                                'Save last Boundary Length -1
                                received = boundaryLen - 1
                                'ReTarget to last found boundary Searchpos
                                searchpos = cnt - received
                            End If
                        End While
                        ' After a frame the rest of this read may hold the next part whole.
                        If Start = 1 And received >= EndHeaderLen Then GoTo FindHeaders
                    End While
                Catch ex As WebException
                    Trace.WriteLine(ex.Message & " " & ex.StackTrace)
                    Thread.Sleep(250) 'Host not available? than sleep for awhile 250ms
                Catch ex As ApplicationException
                    Trace.WriteLine(ex.Message & " " & ex.StackTrace)
                    Thread.Sleep(250) 'Host not available? than sleep for awhile 250ms
                Catch ex As Exception
                    ' Other errors are logged here, including the content-type check and the abort
                    ' from Disconnect. The abort is raised again after this handler, so the
                    ' Finally block still runs and the thread ends.
                    Trace.WriteLine(ex.Message & " " & ex.StackTrace)
                End Try
            Finally
                If Not hwr Is Nothing Then
                    hwr.Abort()
                    hwr = Nothing
                End If

                If Not stream Is Nothing Then
                    stream.Close()
                    stream = Nothing
                End If
                If Not wr Is Nothing Then
                    wr.Close()
                    wr = Nothing
                End If
            End Try
            ' Only a stop ends the thread; a reload or any error goes round the Do loop and
            ' connects again.
            If stopEvent.WaitOne(0, True) = True Then Exit Do
        Loop
    End Sub


    ''' <summary>
    ''' Returns the index of the first full match of needle that lies within Count bytes from
    ''' startindex, or -1 when there is none or Count is shorter than the needle.
    ''' </summary>
    Private Function FindAry(ByVal Array() As Byte, ByVal needle() As Byte, ByVal startindex As Integer, ByVal Count As Integer) As Integer
        Dim needlecount As Integer = needle.Length
        Dim Found As Integer = 0
        Dim i As Integer = 0
        Dim j As Integer = 0
        While Count >= needlecount
            ' Only the positions where the whole needle still fits inside the window are scanned
            ' for its first byte.
            Found = System.Array.IndexOf(Array, needle(0), startindex, Count - needlecount + 1)
            If Found = -1 Then
                Return -1
            End If
            j = 0
            i = Found
            While j < needlecount
                If Array(i) <> needle(j) Then Exit While
                j += 1
                i += 1
            End While
            If j = needlecount Then
                Return Found
            End If
            ' After a partial match, the window shrinks by the positions used up: startindex 100
            ' and Count 20 with a first-byte hit at 105 give Count 14 and startindex 106, still
            ' ending at index 119.
            Count -= Found - startindex + 1
            startindex = Found + 1
        End While
        Return -1
    End Function
End Class
