' Stand-in for a network camera: serves a multipart/x-mixed-replace stream of JPEG frames on
' 127.0.0.1, about ten a second, from the JPEG files given (in turn) or, with none, from frames it
' draws itself with a frame counter. With --user and --password it answers 401 with a Basic
' challenge until a request carries them; --lf ends its lines with LF instead of CRLF.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading

Module Program
    Private ReadOnly files As New List(Of Byte())
    Private userName As String = Nothing
    Private password As String = ""
    Private lineEnd As String = vbCrLf

    Function Main(args() As String) As Integer
        If args.Length < 1 Then
            Console.Error.WriteLine("usage: MjpegCamera PORT [--user NAME --password PASSWORD] [--lf] [FILE.jpg ...]   (PORT 0: a free one)")
            Return 2
        End If
        Dim i = 1
        While i < args.Length
            Select Case args(i)
                Case "--user" : i += 1 : userName = args(i)
                Case "--password" : i += 1 : password = args(i)
                Case "--lf" : lineEnd = vbLf
                Case Else : files.Add(File.ReadAllBytes(args(i)))
            End Select
            i += 1
        End While
        Dim port As Integer = CInt(args(0))
        If port = 0 Then
            Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
            probe.Start()
            port = CType(probe.LocalEndpoint, IPEndPoint).Port
            probe.Stop()
        End If
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Console.WriteLine("Streaming on http://127.0.0.1:" & port & "/")
        Do
            Dim ctx = listener.GetContext()
            Dim viewer As New Thread(Sub() Stream(ctx))
            viewer.IsBackground = True
            viewer.Start()
        Loop
    End Function

    ''' <summary>
    ''' Streams to one viewer until it goes away.
    ''' </summary>
    Sub Stream(ctx As HttpListenerContext)
        If userName IsNot Nothing AndAlso ctx.Request.Headers("Authorization") <> "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(userName & ":" & password)) Then
            ctx.Response.StatusCode = 401
            ctx.Response.AddHeader("WWW-Authenticate", "Basic realm=""camera""")
            ctx.Response.Close()
            Return
        End If
        ctx.Response.ContentType = "multipart/x-mixed-replace;boundary=frame"
        Dim out = ctx.Response.OutputStream
        Try
            Dim n = 0
            Do
                n += 1
                Dim jpeg = If(files.Count > 0, files((n - 1) Mod files.Count), Drawn(n))
                Dim head = Encoding.ASCII.GetBytes("--frame" & lineEnd & "Content-Type: image/jpeg" & lineEnd & "Content-Length: " & jpeg.Length & lineEnd & lineEnd)
                Dim tail = Encoding.ASCII.GetBytes(lineEnd)
                out.Write(head, 0, head.Length)
                out.Write(jpeg, 0, jpeg.Length)
                out.Write(tail, 0, tail.Length)
                out.Flush()
                Thread.Sleep(100)
            Loop
        Catch ex As Exception
            ' The viewer closed the connection.
        End Try
    End Sub

    Function Drawn(n As Integer) As Byte()
        Using frame As New Bitmap(320, 240), g = Graphics.FromImage(frame), jpeg As New MemoryStream
            g.Clear(Color.DarkSlateGray)
            g.DrawString("Frame " & n, New Font(FontFamily.GenericSansSerif, 24), Brushes.White, 20, 100)
            frame.Save(jpeg, ImageFormat.Jpeg)
            Return jpeg.ToArray()
        End Using
    End Function
End Module
