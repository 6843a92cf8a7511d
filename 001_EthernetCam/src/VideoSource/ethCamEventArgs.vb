Namespace VideoSource
Public Class ethCamEventArgs
    Inherits System.EventArgs

    Private _ms() As Byte

    Public Sub New(ByVal bytes() As Byte)
        MyBase.new()
        ' MJPEGSource passes a fresh array for each frame, so later reads never overwrite it.
        _ms = bytes
    End Sub

    Public ReadOnly Property Picture() As Byte()
        Get
            Return _ms
        End Get
    End Property

End Class
End Namespace
