Imports System.Collections
Imports System.IO

Public Class FaceDetect
    Public Event ObjectDetected(ByVal Rect As System.Drawing.Rectangle)
    Private brunning As Boolean = False
    Private _frameQ As New System.Collections.Queue

    Private FaceLocator As Object = CreateObject("FaceLocator.FaceLocator")

    ''' <summary>
    ''' The timer enqueues on the UI thread while the worker dequeues, so every access goes through
    ''' a synchronized wrapper.
    ''' </summary>
    Public Sub AddFrame(ByVal PictureBytes() As Byte)
        If Not PictureBytes Is Nothing Then
            Queue.Synchronized(_frameQ).Enqueue(PictureBytes)
        End If
    End Sub

    ''' <summary>
    ''' brunning is set before Start so the loop does not exit at once. Each call starts another
    ''' thread.
    ''' </summary>
    Public Sub StartDetection()
        Dim t As New Threading.Thread(AddressOf wrkDetectFace)
        t.Name = "FaceDetect"
        brunning = True
        t.Start()
    End Sub

    ''' <summary>
    ''' Only clears the flag. The worker finishes its current frame and exits without being joined.
    ''' </summary>
    Public Sub StopDetection()
        brunning = False
    End Sub

    Private Sub wrkDetectFace()

        Dim Rect As New System.Drawing.Rectangle(0, 0, 0, 0)
        Dim PreviousRect As New System.Drawing.Rectangle(0, 0, 0, 0)
        Dim pr As New ArrayList
        If Not FaceLocator Is Nothing Then
            While brunning
                Dim Count As Integer = Queue.Synchronized(_frameQ).Count
                If Count <> 0 Then
                    Dim bytes() As Byte = Queue.Synchronized(_frameQ).Dequeue()
                    ' Keeps detection close to live. With 8 frames waiting, one is processed and
                    ' the other 7 are dropped.
                    If Count > 5 Then Queue.Synchronized(_frameQ).Clear()
                    If Not bytes Is Nothing Then
                        Dim Faces As Integer = 0
                        Dim i As Integer = 0
                        Dim ScanStart As Integer = 0
                        Dim ScanEnd As Integer = 0
                        Dim stp As Integer = 0

                        Dim m_memory As New MemoryStream(bytes)
                        Dim bmp As New Bitmap(m_memory)
                        m_memory.Close()

                        Faces = FaceLocator.WrapDetectFaces(bmp)
                        bmp.Dispose()
                        If Faces <> 0 Then
                            ' Each face raises its own event. The control keeps only the last
                            ' rectangle.
                            For i = 0 To Faces - 1
                                Rect = FaceLocator.WrapGetFaceCordinates(i, Rect)
                                RaiseEvent ObjectDetected(Rect)
                            Next
                        Else
                            pr.Clear()
                            ' An empty rectangle tells the control to stop drawing an outline.
                            RaiseEvent ObjectDetected(New System.Drawing.Rectangle)
                        End If
                    End If
                End If
                If Not brunning Then Exit While
                ' Avoids spinning while the queue is empty.
                Threading.Thread.Sleep(5)
            End While
        End If

    End Sub
End Class
