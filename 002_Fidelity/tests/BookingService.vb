Imports System.IO
Imports Xunit
Imports Fidelity.SportsBookerIntegration

''' <summary>
''' Starts the booking service stand-in (stubs/SportsBookerService, built beside the tests) on a free
''' port for the tests of one collection, and stops it after them.
''' </summary>
Public Class BookingService
    Implements IDisposable
    Public Const OperatorName As String = "desk"
    ' The '@' must reach the service escaped once.
    Public Const OperatorPassword As String = "s3cret@1"
    Public ReadOnly Address As String
    Private ReadOnly server As Process

    Public Sub New()
        Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SportsBookerService.exe")
        server = Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" 0 {1} {2}", exe, OperatorName, OperatorPassword)) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Address = server.StandardOutput.ReadLine().Replace("Listening on ", "")
    End Sub

    Public Function Args(Optional password As String = OperatorPassword) As sportBookerArgs
        Return New sportBookerArgs(Nothing, OperatorName, password, AddressOf Quiet, Address)
    End Function

    Private Shared Sub Quiet(Msg As String)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Kill()
    End Sub
End Class

<CollectionDefinition("service")>
Public Class ServiceCollection
    Implements ICollectionFixture(Of BookingService)
End Class
