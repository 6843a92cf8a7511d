Imports System.Collections.Concurrent
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading
Imports Xunit

''' <summary>
''' Starts the stand-in camera (stubs/MjpegCamera, built beside the tests) on a free port with the
''' given options and files, and stops it.
''' </summary>
Public Class Camera
    Implements IDisposable
    Public Shared ReadOnly FacePhoto As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "face.jpg")
    Public ReadOnly URI As String
    Private ReadOnly server As Process

    Public Sub New(ParamArray options() As String)
        Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MjpegCamera.exe")
        Dim words = options.Select(Function(o) """" & o & """")
        server = Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" 0 {1}", exe, String.Join(" ", words))) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        URI = server.StandardOutput.ReadLine().Replace("Streaming on ", "")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Kill()
    End Sub

    ''' <summary>
    ''' A JPEG file of one colour, so that frames can be told apart by their colour.
    ''' </summary>
    Public Shared Function Plain(colour As Color, width As Integer, height As Integer) As String
        Dim file = Path.Combine(Path.GetTempPath(), String.Format("plain-{0}-{1}x{2}.jpg", colour.Name, width, height))
        Using picture As New Bitmap(width, height)
            Using g = Graphics.FromImage(picture)
                g.Clear(colour)
            End Using
            picture.Save(file, ImageFormat.Jpeg)
        End Using
        Return file
    End Function

    ''' <summary>
    ''' Waits up to the given seconds for the condition, handling the UI thread's messages meanwhile.
    ''' </summary>
    Public Shared Function WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 10) As Boolean
        Dim deadline = DateTime.Now.AddSeconds(seconds)
        While Not condition() AndAlso DateTime.Now < deadline
            Application.DoEvents()
            Thread.Sleep(20)
        End While
        Return condition()
    End Function

    Public Shared Function NextFrame(frames As BlockingCollection(Of Byte()), Optional seconds As Integer = 5) As Byte()
        Dim frame() As Byte = Nothing
        Assert.True(frames.TryTake(frame, seconds * 1000), "no frame came")
        Return frame
    End Function
End Class

''' <summary>
''' A test of the face locator stand-in, whose OpenCV runtime is for linux-x64 only.
''' </summary>
Public Class FaceFactAttribute
    Inherits FactAttribute

    Public Sub New()
        If RuntimeInformation.ProcessArchitecture <> Architecture.X64 Then
            Skip = "The face locator stand-in runs on x64 only: its OpenCV runtime is linux-x64"
        End If
    End Sub
End Class
