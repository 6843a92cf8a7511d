' Shows a network camera's stream in an ethCameraControl that fills a window: connected when the
' window is shown, disconnected when it is closed.
Imports EthernetCam

Module Program
    <STAThread>
    Function Main(args() As String) As Integer
        If args.Length < 1 Then
            Console.Error.WriteLine("usage: EthernetCamExample URI [--user NAME] [--password PASSWORD] [--faces]")
            Return 2
        End If
        Dim view As New ethCameraControl With {.Dock = DockStyle.Fill, .URI = args(0)}
        For i = 1 To args.Length - 1
            Select Case args(i)
                Case "--user" : view.UserName = args(i + 1)
                Case "--password" : view.Password = args(i + 1)
                Case "--faces" : view.FaceDetect = True
            End Select
        Next
        Dim window As New Form With {.Text = "Camera " & args(0), .ClientSize = New Size(320, 240)}
        window.Controls.Add(view)
        AddHandler window.Shown, Sub() view.Connect()
        AddHandler window.FormClosed, Sub() view.disconnect()
        Application.Run(window)
        Return 0
    End Function
End Module
