' Defines the camera source contract: set the address and credentials, then Connect and receive
' frames through FrameReceived, with counters and a Running check.
Namespace VideoSource
Public Delegate Sub CameraEventHandler(ByVal sender As Object, ByVal e As ethCamEventArgs)

Public Interface IVideoSource
    Event FrameReceived As CameraEventHandler

    Property URI() As String
    Property UserName() As String
    Property Password() As String

    ReadOnly Property FramesReceived() As Long
    ReadOnly Property BytesReceived() As Long
    ReadOnly Property Running() As Boolean

    Sub Connect()
    Sub Disconnect()
End Interface
End Namespace
