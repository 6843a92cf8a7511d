''' <summary>
''' The client's log. Both calls write through Trace, so a host's trace listeners receive the lines.
''' </summary>
Public Class Logger
    Public Shared Sub Log(Msg As String)
        Trace.WriteLine(Msg)
    End Sub

    Public Shared Sub LogEvent(Msg As String)
        Trace.WriteLine(Msg)
    End Sub
End Class
