' Asks a booking service for its activities, payment methods, memberships, one user and the next
' day's sessions through SportsBookerIntegration, and prints what comes back and any errors.
Imports Fidelity.SportsBookerIntegration

Module Program
    Function Main(args() As String) As Integer
        If args.Length < 3 Then
            Console.Error.WriteLine("usage: FidelityExample ADDRESS OPERATOR PASSWORD [USERID]")
            Return 2
        End If
        ' The usage line lists the address first, but it is passed as the last argument; Quiet
        ' receives the messages sent to the callback and prints nothing.
        Dim sba As New sportBookerArgs(Nothing, args(1), args(2), AddressOf Quiet, args(0))
        Dim failed = False

        ' A call that fails gives Nothing, so an empty list stands in for it and the loop just
        ' prints nothing; the errors are read afterwards through Report.
        For Each a In If(GetActivities(sba, Nothing), New List(Of Activity))
            Console.WriteLine("Activity {0}: {1} ({2}), {3} places", a.Id, a.Name, a.ActivityType.Name, a.Participants)
        Next
        ' Or rather than OrElse, so Report runs and prints errors even after an earlier failure.
        failed = Report(sba) Or failed
        For Each p In If(GetPayments(sba), New List(Of PaymentMethod))
            Console.WriteLine("Payment method {0}: {1} ({2})", p.Id, p.Name, p.Code)
        Next
        failed = Report(sba) Or failed
        For Each m In If(GetMemberships(sba), New List(Of Membership))
            Console.WriteLine("Membership {0}: {1}, {2:0.00} a year", m.Id, m.Name, m.AnnualFee)
        Next
        failed = Report(sba) Or failed
        ' Uses user 1 unless a fourth argument gives another; CInt throws on a non-numeric one.
        Dim user = GetUser(sba, If(args.Length > 3, CInt(args(3)), 1), "", "")
        If user IsNot Nothing Then Console.WriteLine("User {0}: {1} {2} <{3}>", user.Id, user.FirstName, user.LastName, user.Email)
        failed = Report(sba) Or failed
        For Each s In If(GetAvailability(sba, 0, "", "", Today.AddDays(1), 1, 0), New List(Of AreaActivitySession))
            Console.WriteLine("Session {0}: {1} {2}-{3} in {4}, {5} places left, {6:0.00}", s.Id, s.Activity.Name, s.StartTime, s.EndTime, s.Area.Name, s.PrimaryAvailability, s.Cost)
        Next
        failed = Report(sba) Or failed
        Return If(failed, 1, 0)
    End Function

    ''' <summary>
    ''' Prints whatever sba.anyErrors holds after the latest call and tells whether it held
    ''' anything.
    ''' </summary>
    Private Function Report(sba As sportBookerArgs) As Boolean
        For Each e In sba.anyErrors
            Console.WriteLine("Error: " & e.Description)
        Next
        Return sba.anyErrors.Count > 0
    End Function

    Private Sub Quiet(Msg As String)
    End Sub
End Module
