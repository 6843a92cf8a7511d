' Stand-in for the face locator that EthernetCam's FaceDetect creates by its ProgId and calls late
' bound. It finds faces with OpenCV's frontal-face Haar cascade (Debian's opencv-data) through
' OpenCvSharp; its native library runs on linux-x64 only.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports OpenCvSharp

<ProgId("FaceLocator.FaceLocator")>
Public Class FaceLocator
    Private Const CascadeFile As String = "/usr/share/opencv4/haarcascades/haarcascade_frontalface_default.xml"
    Private cascade As CascadeClassifier
    Private faces() As Rect = {}

    ''' <summary>
    ''' Looks for faces in the picture and returns how many it found.
    ''' </summary>
    Public Function WrapDetectFaces(bmp As Bitmap) As Integer
        If cascade Is Nothing Then cascade = New CascadeClassifier(CascadeFile)
        Dim pixels = bmp.LockBits(New Rectangle(0, 0, bmp.Width, bmp.Height), ImageLockMode.ReadOnly, PixelFormat.Format24bppRgb)
        Try
            Using colour = Mat.FromPixelData(bmp.Height, bmp.Width, MatType.CV_8UC3, pixels.Scan0, pixels.Stride), gray As New Mat()
                Cv2.CvtColor(colour, gray, ColorConversionCodes.BGR2GRAY)
                faces = cascade.DetectMultiScale(gray, 1.1, 5, HaarDetectionTypes.ScaleImage, New OpenCvSharp.Size(30, 30))
            End Using
        Finally
            bmp.UnlockBits(pixels)
        End Try
        Return faces.Length
    End Function

    ''' <summary>
    ''' Face i of the last picture searched, in that picture's pixels.
    ''' </summary>
    Public Function WrapGetFaceCordinates(i As Integer, Rect As Rectangle) As Rectangle
        Return New Rectangle(faces(i).X, faces(i).Y, faces(i).Width, faces(i).Height)
    End Function
End Class
