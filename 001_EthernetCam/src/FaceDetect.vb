Imports System.Collections
Imports System.IO

Public Class FaceDetect
    Public Event ObjectDetected(ByVal Rect As System.Drawing.Rectangle)
    Private brunning As Boolean = False
    Private _frameQ As New System.Collections.Queue
    Private worker As Threading.Thread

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
    ''' thread, and an earlier worker ends once it is no longer the current one.
    ''' </summary>
    Public Sub StartDetection()
        Dim t As New Threading.Thread(AddressOf wrkDetectFace)
        t.Name = "FaceDetect"
        brunning = True
        worker = t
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
        If Not FaceLocator Is Nothing Then
            While brunning And worker Is Threading.Thread.CurrentThread
                Dim Count As Integer = Queue.Synchronized(_frameQ).Count
                If Count <> 0 Then
                    Dim bytes() As Byte = Queue.Synchronized(_frameQ).Dequeue()
                    ' Keeps detection close to live. With 8 frames waiting, one is processed and
                    ' the other 7 are dropped.
                    If Count > 5 Then Queue.Synchronized(_frameQ).Clear()
                    If Not bytes Is Nothing Then
                        Dim Faces As Integer = 0
                        Dim i As Integer = 0

                        ' A Bitmap built from a stream needs that stream open while it is used.
                        Dim m_memory As New MemoryStream(bytes)
                        Dim bmp As Bitmap = Nothing
                        Try
                            bmp = New Bitmap(m_memory)
                            Faces = FaceLocator.WrapDetectFaces(bmp)
                            If Faces <> 0 Then
                                ' Each face raises its own event. The control keeps only the last
                                ' rectangle.
                                For i = 0 To Faces - 1
                                    Rect = FaceLocator.WrapGetFaceCordinates(i, Rect)
                                    RaiseEvent ObjectDetected(Rect)
                                Next
                            Else
                                ' An empty rectangle tells the control to stop drawing an outline.
                                RaiseEvent ObjectDetected(New System.Drawing.Rectangle)
                            End If
                        Catch ex As Exception
                            ' A frame that does not decode, a failed detection or a handler that
                            ' throws (its control is gone) is logged, and the frame skipped.
                            Trace.WriteLine(ex.Message & " " & ex.StackTrace)
                        Finally
                            If Not bmp Is Nothing Then bmp.Dispose()
                            m_memory.Close()
                        End Try
                    End If
                End If
                If Not brunning Then Exit While
                ' Avoids spinning while the queue is empty.
                Threading.Thread.Sleep(5)
            End While
        End If

    End Sub
End Class
