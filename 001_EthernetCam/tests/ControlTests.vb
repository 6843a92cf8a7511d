Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Xunit

''' <summary>
''' ethCameraControl on a shown Form (under Xvfb), against the stand-in camera, and FaceDetect.
''' </summary>
Public Class ControlTests
    ' The face in data/face.jpg is about 60 pixels wide around this point.
    Private Shared ReadOnly FaceCentre As New Point(140, 70)

    ''' <summary>
    ''' Sizes the form's client area rather than the control, and Dock Fill makes the control take
    ''' all of it; the form is not disposed here, so each test closes it through FindForm().Close().
    ''' </summary>
    Private Shared Function Show(width As Integer, height As Integer) As ethCameraControl
        Dim form As New Form With {.ClientSize = New Size(width, height)}
        Dim view As New ethCameraControl With {.Dock = DockStyle.Fill}
        form.Controls.Add(view)
        form.Show()
        Return view
    End Function

    ''' <summary>
    ''' The colour of one pixel of the control as drawn, or Nothing before the first frame.
    ''' </summary>
    Private Shared Function PixelAt(view As ethCameraControl, x As Integer, y As Integer) As Color?
        ' Takes a fresh LastFrame on each call and disposes it at once; a Using on Nothing
        ' disposes nothing, so the Nothing check below can return without error.
        Using shot = view.LastFrame
            If shot Is Nothing Then Return Nothing
            Return shot.GetPixel(x, y)
        End Using
    End Function

    ''' <summary>
    ''' Widens each channel to Integer first so the difference may go negative instead of failing in
    ''' Byte arithmetic, and allows a summed gap under 60 for JPEG and scaling error; for example a
    ''' pixel of 250,10,10 against Red 255,0,0 gives 5+10+10 = 25, which counts as near.
    ''' </summary>
    Private Shared Function Near(pixel As Color?, colour As Color) As Boolean
        Return pixel.HasValue AndAlso Math.Abs(CInt(pixel.Value.R) - colour.R) + Math.Abs(CInt(pixel.Value.G) - colour.G) + Math.Abs(CInt(pixel.Value.B) - colour.B) < 60
    End Function

    ''' <summary>
    ''' Visits every pixel of one snapshot and compares ARGB values, because Color equality also
    ''' compares names and would not match a drawn pixel to the named Aqua; the match must be exact,
    ''' unlike Near.
    ''' </summary>
    Private Shared Function HasAqua(view As ethCameraControl) As Boolean
        Using shot = view.LastFrame
            If shot Is Nothing Then Return False
            For x = 0 To shot.Width - 1
                For y = 0 To shot.Height - 1
                    If shot.GetPixel(x, y).ToArgb() = Color.Aqua.ToArgb() Then Return True
                Next
            Next
        End Using
        Return False
    End Function

    <Fact>
    Public Sub LiveView_PaintsTheFramesStretchedToTheControl_UntilDisconnected()
        ' Between the red and the blue frame comes one that does not decode.
        Dim broken = Path.GetTempFileName()
        ' This text file becomes the middle frame, and the later wait for blue only succeeds if a
        ' frame that fails to decode is passed over without ending the stream.
        File.WriteAllText(broken, "not a picture")
        Using cam As New Camera(Camera.Plain(Color.Red, 32, 24), broken, Camera.Plain(Color.Blue, 32, 24))
            Dim view = Show(320, 240)
            Try
                view.URI = cam.URI
                ' WaitFor pumps the UI thread's messages, which the shown form needs in order to
                ' paint the frames that PixelAt then samples.
                view.Connect()
                ' The 32x24 frames cover the whole 320x240 control, corners included.
                Assert.True(Camera.WaitFor(Function() Near(PixelAt(view, 1, 1), Color.Red) AndAlso Near(PixelAt(view, 318, 238), Color.Red)))
                Assert.True(Camera.WaitFor(Function() Near(PixelAt(view, 1, 1), Color.Blue)))
                ' The centre pixel is sampled only after disconnecting, so any later change must
                ' come from a frame that arrived after disconnect.
                view.disconnect()
                Dim last = PixelAt(view, 160, 120)
                ' WaitFor returns the condition's last value, so False means the pixel stayed the
                ' same for the whole second; the lifted comparison gives Nothing, read as False,
                ' if either colour is Nothing.
                Assert.False(Camera.WaitFor(Function() PixelAt(view, 160, 120) <> last, 1), "frames still arrive after disconnect")
            Finally
                ' Runs even when an assertion throws; on the passing path it is a second
                ' disconnect on an already disconnected control.
                view.disconnect()
                view.FindForm().Close()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ClosingTheForm_EndsTheStream()
        ' Port 0 lets the system pick a free port, which is read back from LocalEndpoint when the
        ' URI is built.
        Dim tcp As New TcpListener(IPAddress.Loopback, 0)
        tcp.Start()
        ' Streams until a write fails because the viewer has gone.
        Dim viewerGone = Task.Run(Function()
                                      Using client = tcp.AcceptTcpClient(), stream = client.GetStream()
                                          ' The request is read once and ignored, since this
                                          ' server answers every request with the same stream.
                                          stream.Read(New Byte(4095) {}, 0, 4096)
                                          Dim head = Encoding.ASCII.GetBytes("HTTP/1.0 200 OK" & vbCrLf & "Content-Type: multipart/x-mixed-replace;boundary=frame" & vbCrLf & vbCrLf)
                                          stream.Write(head, 0, head.Length)
                                          Dim part = Encoding.ASCII.GetBytes("--frame" & vbCrLf & "Content-Type: image/jpeg" & vbCrLf & vbCrLf).Concat(File.ReadAllBytes(Camera.Plain(Color.Red, 32, 24))).ToArray()
                                          Try
                                              ' Up to 200 parts 50 ms apart keep the stream going
                                              ' for about ten seconds; an IOException from a write
                                              ' means the viewer has closed its end.
                                              For i = 1 To 200
                                                  stream.Write(part, 0, part.Length)
                                                  Thread.Sleep(50)
                                              Next
                                          Catch ex As IOException
                                              Return True
                                          End Try
                                          Return False
                                      End Using
                                  End Function)
        Dim view = Show(320, 240)
        view.URI = "http://127.0.0.1:" & CType(tcp.LocalEndpoint, IPEndPoint).Port & "/"
        view.Connect()
        Assert.True(Camera.WaitFor(Function() view.LastFrame IsNot Nothing))
        ' Only the form is closed and the control is not disconnected here, so the assertions
        ' below rely on closing alone to end the stream.
        view.FindForm().Close()
        ' Waits up to five seconds for a failed write, since writes buffered by TCP may still
        ' succeed just after the close.
        Assert.True(viewerGone.Wait(5000) AndAlso viewerGone.Result, "the stream goes on after the form has closed")
        Thread.Sleep(1000)
        ' After a further second the listener must hold no queued connection, which shows the
        ' control did not open a new one once its form was gone.
        Assert.False(tcp.Pending(), "the control connects again after the form has closed")
        tcp.Stop()
    End Sub

    <Fact>
    Public Sub LastFrame_IsNothingBeforeTheFirstFrame_ThenTheControlAsDrawn()
        Using cam As New Camera(Camera.Plain(Color.Red, 64, 48))
            Dim view = Show(200, 150)
            Try
                ' Checked before Connect, so there is no frame yet even though the form is shown.
                Assert.Null(view.LastFrame)
                view.URI = cam.URI
                view.Connect()
                Assert.True(Camera.WaitFor(Function() view.LastFrame IsNot Nothing))
                Using shot = view.LastFrame
                    ' The snapshot matches the 200x150 control, not the 64x48 frame, so LastFrame
                    ' is the control as drawn with the frame stretched over it.
                    Assert.Equal(view.Size, shot.Size)
                    Assert.True(Near(shot.GetPixel(100, 75), Color.Red))
                End Using
            Finally
                view.disconnect()
                view.FindForm().Close()
            End Try
        End Using
    End Sub

    <FaceFact>
    Public Sub FaceDetect_OutlinesAFaceInAqua_AndAFrameWithoutOneNot()
        Using faceCam As New Camera(Camera.FacePhoto), plainCam As New Camera(Camera.Plain(Color.Gray, 320, 240))
            Dim view = Show(320, 240)
            Try
                ' FaceDetect is set before Connect, so the first frames already go through
                ' detection.
                view.FaceDetect = True
                view.URI = faceCam.URI
                view.Connect()
                Assert.True(Camera.WaitFor(Function() HasAqua(view), 20), "no outline around the face")
                ' The URI changes while connected and no new Connect follows, so this relies on
                ' the control moving to the new address on its own.
                view.URI = plainCam.URI
                ' The grey centre proves frames from the new address are showing, and the outline
                ' must then be gone from the snapshot.
                Assert.True(Camera.WaitFor(Function() Near(PixelAt(view, 160, 120), Color.Gray) AndAlso Not HasAqua(view), 20), "an outline without a face")
            Finally
                view.disconnect()
                view.FindForm().Close()
            End Try
        End Using
    End Sub

    <FaceFact>
    Public Sub FaceDetect_OnItsOwn_GivesTheFacesRectangle_OrAnEmptyOne()
        Dim detector As New FaceDetect
        ' The event may be raised on another thread, so the rectangles pass to the test thread
        ' through a blocking collection.
        Dim found As New BlockingCollection(Of Rectangle)
        AddHandler detector.ObjectDetected, Sub(r) found.Add(r)
        detector.StartDetection()
        Try
            Dim rect As Rectangle
            ' A frame that does not decode is skipped.
            detector.AddFrame(New Byte() {1, 2, 3})
            detector.AddFrame(File.ReadAllBytes(Camera.FacePhoto))
            Assert.True(found.TryTake(rect, 20000))
            Assert.False(rect.IsEmpty)
            Assert.True(New Rectangle(0, 0, 320, 240).Contains(rect))
            Assert.True(rect.Contains(FaceCentre))
            ' A decodable frame without a face still raises ObjectDetected, with an empty
            ' rectangle rather than no event.
            detector.AddFrame(File.ReadAllBytes(Camera.Plain(Color.Gray, 320, 240)))
            Assert.True(found.TryTake(rect, 20000))
            Assert.True(rect.IsEmpty)
        Finally
            ' Stops detection even when an assertion throws.
            detector.StopDetection()
        End Try
    End Sub
End Class
