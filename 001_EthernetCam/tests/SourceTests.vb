Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Xunit
Imports EthernetCam.VideoSource

''' <summary>
''' MJPEGSource on its own, as an IVideoSource, against the stand-in camera.
''' </summary>
Public Class SourceTests
    ''' <summary>
    ''' Subscribe before Connect, or frames raised in between are lost; the collection is unbounded,
    ''' so frames are never dropped while the test is not taking them.
    ''' </summary>
    Private Shared Function Collect(source As IVideoSource) As BlockingCollection(Of Byte())
        Dim frames As New BlockingCollection(Of Byte())
        AddHandler source.FrameReceived, Sub(sender, e) frames.Add(e.Picture)
        Return frames
    End Function

    Private Shared Function StartsWith(frame() As Byte, jpeg() As Byte) As Boolean
        ' Checks the length first so that Take never runs short, and allows trailing bytes; for
        ' example, a 1000-byte JPEG passes in a 1004-byte frame.
        Return frame.Length >= jpeg.Length AndAlso frame.Take(jpeg.Length).SequenceEqual(jpeg)
    End Function

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub EachPart_RaisesOneFrame_WithItsJpeg_OverCrLfOrBareLf(bareLf As Boolean)
        Dim file = Camera.Plain(Color.Red, 64, 48)
        Dim jpeg = IO.File.ReadAllBytes(file)
        ' The --lf option makes the camera separate its parts with bare line feeds, so each of the
        ' two runs of this theory covers one line-break style.
        Using cam As New Camera(If(bareLf, {"--lf", file}, {file}))
            Dim source As IVideoSource = New MJPEGSource With {.URI = cam.URI}
            Dim frames = Collect(source)
            ' Not running before Connect; it becomes True while streaming and False again after
            ' Disconnect.
            Assert.False(source.Running)
            source.Connect()
            Try
                For i = 1 To 3
                    Dim frame = Camera.NextFrame(frames)
                    Assert.True(StartsWith(frame, jpeg))
                    ' Only the line break (and the "--") before the next boundary follow the JPEG.
                    Assert.InRange(frame.Length - jpeg.Length, 0, 4)
                Next
                Assert.True(source.Running)
                ' The counter can move on while the test reads the third frame, so up to two more
                ' frames are allowed.
                Assert.InRange(source.FramesReceived, 3, 5)
                ' Only a lower bound is checked, since the byte count may also include headers and
                ' boundaries.
                Assert.True(source.BytesReceived >= 3 * jpeg.Length)
            Finally
                source.Disconnect()
            End Try
            Assert.False(source.Running)
        End Using
    End Sub

    <Fact>
    Public Sub SeveralPartsInOneRead_EachRaiseAFrame()
        Dim tcp As New TcpListener(IPAddress.Loopback, 0)
        tcp.Start()
        ' Keeps the server's connection open until the test ends, so the parts are not cut off by
        ' the connection closing.
        Dim done As New ManualResetEventSlim
        Dim server = Task.Run(Sub()
                                  Using client = tcp.AcceptTcpClient(), stream = client.GetStream()
                                      stream.Read(New Byte(4095) {}, 0, 4096)
                                      Dim parts = String.Concat({"one", "two", "three"}.Select(Function(p) "--frame" & vbCrLf & "Content-Type: image/jpeg" & vbCrLf & vbCrLf & p & vbCrLf))
                                      ' All three parts and a closing boundary go out in a single
                                      ' write, so the source must split several parts from one
                                      ' read; without the final --frame the third part would have
                                      ' no end.
                                      Dim reply = Encoding.ASCII.GetBytes("HTTP/1.0 200 OK" & vbCrLf & "Content-Type: multipart/x-mixed-replace;boundary=frame" & vbCrLf & vbCrLf & parts & "--frame" & vbCrLf)
                                      stream.Write(reply, 0, reply.Length)
                                      done.Wait(10000)
                                  End Using
                              End Sub)
        Dim source As New MJPEGSource With {.URI = "http://127.0.0.1:" & CType(tcp.LocalEndpoint, IPEndPoint).Port & "/"}
        Dim frames = Collect(source)
        source.Connect()
        Try
            ' Splitting at the carriage return drops the CRLF that follows each body, leaving
            ' "one", "two" and "three".
            Dim texts = Enumerable.Range(1, 3).Select(Function(i) Encoding.ASCII.GetString(Camera.NextFrame(frames)).Split(ChrW(13))(0)).ToArray()
            Assert.Equal({"one", "two", "three"}, texts)
        Finally
            source.Disconnect()
            ' The server is released only after Disconnect, then its task is awaited before the
            ' listener stops.
            done.Set()
            server.Wait()
            tcp.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub Credentials_StreamWhenRight_NeverWhenWrong()
        Using cam As New Camera("--user", "viewer", "--password", "let-me-in")
            Dim wrong As New MJPEGSource With {.URI = cam.URI, .UserName = "viewer", .Password = "guess"}
            Dim right As New MJPEGSource With {.URI = cam.URI, .UserName = "viewer", .Password = "let-me-in"}
            Dim wrongFrames = Collect(wrong)
            Dim rightFrames = Collect(right)
            wrong.Connect()
            right.Connect()
            Try
                ' A frame on the correct credentials proves the camera is streaming, and the extra
                ' second gives the wrong ones time to deliver, had the camera let them in.
                Camera.NextFrame(rightFrames)
                Thread.Sleep(1000)
                Assert.Equal(0, wrongFrames.Count)
                Assert.Equal(0L, wrong.FramesReceived)
            Finally
                wrong.Disconnect()
                right.Disconnect()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub NewUri_WhileConnected_DropsTheConnection_AndStreamsFromTheNewAddress()
        Dim red = Camera.Plain(Color.Red, 64, 48), blue = Camera.Plain(Color.Blue, 64, 48)
        Using first As New Camera(red), second As New Camera(blue)
            Dim source As New MJPEGSource With {.URI = first.URI}
            Dim frames = Collect(source)
            source.Connect()
            Try
                Assert.True(StartsWith(Camera.NextFrame(frames), File.ReadAllBytes(red)))
                source.URI = second.URI
                Dim blueJpeg = File.ReadAllBytes(blue)
                Dim deadline = DateTime.Now.AddSeconds(5)
                ' Red frames already on the way are skipped; each NextFrame fails after five
                ' seconds without a frame, and the deadline fails the loop if blue never arrives.
                While Not StartsWith(Camera.NextFrame(frames), blueJpeg)
                    Assert.True(DateTime.Now < deadline, "still streaming from the old address")
                End While
                ' A second blue frame in a row shows the old connection is not still feeding red
                ' frames in between.
                Assert.True(StartsWith(Camera.NextFrame(frames), blueJpeg))
            Finally
                source.Disconnect()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ConnectAfterDisconnect_StreamsAgain_CountingFromZero()
        Using cam As New Camera()
            Dim source As New MJPEGSource With {.URI = cam.URI}
            Dim counts As New BlockingCollection(Of Long)
            ' Records the counter at each event, so the values show where counting starts.
            AddHandler source.FrameReceived, Sub(sender, e) counts.Add(source.FramesReceived)
            Dim count As Long
            source.Connect()
            For i = 1 To 3
                Assert.True(counts.TryTake(count, 5000))
            Next
            ' The third count being 3 means the first frame counted as 1.
            Assert.Equal(3L, count)
            source.Disconnect()
            ' Drains counts from frames that arrived before Disconnect took effect, so the next
            ' one taken is from the new connection.
            While counts.TryTake(count)
            End While
            source.URI = cam.URI
            source.Connect()
            Try
                Assert.True(counts.TryTake(count, 5000), "no frame after connecting again")
                ' Back to 1 after reconnecting, so the counter does not carry over from the
                ' earlier session.
                Assert.Equal(1L, count)
            Finally
                source.Disconnect()
            End Try
        End Using
    End Sub
End Class
