' Event data that carries one frame's bytes; Picture returns the same array that was passed to the
' constructor.
Namespace VideoSource
Public Class ethCamEventArgs
    Inherits System.EventArgs

    Private _picture() As Byte

    Public Sub New(ByVal bytes() As Byte)
        MyBase.new()
        _picture = bytes
    End Sub

    Public ReadOnly Property Picture() As Byte()
        Get
            Return _picture
        End Get
    End Property

End Class
End Namespace
