Imports System.Drawing
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Xunit
Imports Fidelity.SportsBookerIntegration

''' <summary>
''' These tests call the SportsBookerIntegration functions against a running booking service that
''' the xUnit "service" collection fixture provides. Each test takes a fresh argument object from
''' service.Args(), passes it to the functions and checks either the typed results or the errors
''' gathered in its anyErrors list, where failures end up instead of being thrown. Because every
''' test in the collection shares the same service, users added here stay for later tests, so each
''' new user gets its own membership number. Two tests change process-wide state, the API version
''' globals and Trace.Listeners, and put it back in Finally blocks.
''' </summary>
<Collection("service")>
Public Class UserAndCatalogueTests
    Private ReadOnly service As BookingService

    ''' <summary>
    ''' xUnit passes in the collection fixture, so every test in the "service" collection talks to
    ''' one service instance and sees what earlier tests stored.
    ''' </summary>
    Public Sub New(service As BookingService)
        Me.service = service
    End Sub

    <Fact>
    Public Sub GetActivities_ListsAll_OrThoseChangedSince()
        Dim sba = service.Args()
        Dim all = GetActivities(sba, Nothing)
        Assert.Equal({"Badminton", "Yoga", "Personal training"}, all.Select(Function(a) a.Name))
        Assert.Equal("Racquet", all(0).ActivityType.Name)
        Assert.Equal(4, all(0).Participants)
        ' With a date, only activities changed on or after it come back, so Badminton is expected
        ' to drop out of the list.
        Assert.Equal({"Yoga", "Personal training"}, GetActivities(sba, #5/1/2026#).Select(Function(a) a.Name))
    End Sub

    <Fact>
    Public Sub GetActivityPriceBands_NestsActivityAndPriceBand()
        Dim bands = GetActivityPriceBands(service.Args(), Nothing)
        Assert.Equal(3, bands.Count)
        Assert.Equal("Badminton", bands(1).Activity.Name)
        Assert.Equal("Junior", bands(1).PriceBand.Name)
        ' Index 1 relies on the order the service returns the bands in, and a Junior band's
        ' StandardPrice is read from the same flattened object.
        Assert.Equal(5.0, bands(1).StandardPrice)
    End Sub

    <Fact>
    Public Sub GetProductPrices_HonoursTheDate()
        Dim prices = GetProductPrices(service.Args(), #6/1/2026#)
        Assert.Equal("Shuttlecocks", prices.Single().Product.Name)
        Assert.Equal(1.5, prices.Single().Amount)
    End Sub

    <Fact>
    Public Sub GetPayments_ListsTheMethods()
        Assert.Equal({"CASH", "CARD"}, GetPayments(service.Args()).Select(Function(p) p.Code))
    End Sub

    <Fact>
    Public Sub GetMemberships_ListsTheMemberships()
        Dim memberships = GetMemberships(service.Args())
        Assert.Equal({"Standard", "Gold"}, memberships.Select(Function(m) m.Name))
        Assert.Equal(120.0, memberships(0).AnnualFee)
    End Sub

    <Fact>
    Public Sub GetUser_FindsById_ByEmail_AndReportsAnUnknownUser()
        Dim sba = service.Args()
        Assert.Equal("Alice", GetUser(sba, 1, Nothing, Nothing).FirstName)
        ' An id of 0 makes the lookup fall through to the e-mail address.
        Assert.Equal(2, GetUser(sba, 0, "bob@example.com", "").Id)
        ' An unknown user gives Nothing instead of an exception. Single() also shows that the two
        ' successful calls on the same sba recorded no errors.
        Assert.Null(GetUser(sba, 999, "", ""))
        Assert.Equal("User not found", sba.anyErrors.Single().Description)
    End Sub

    <Fact>
    Public Sub GetUsers_HonoursDateAndMembershipNumber()
        Dim sba = service.Args()
        Dim changed = GetUsers(sba, #6/1/2026#, "")
        Assert.Contains(changed, Function(u) u.FirstName = "Bob" AndAlso u.Membership.Name = "Gold" AndAlso u.PriceBand.Name = "Junior" AndAlso u.UserLevel.Name = "Member")
        Assert.DoesNotContain(changed, Function(u) u.FirstName = "Alice")
        Assert.Equal("Alice", GetUsers(sba, Nothing, "M1001").Single().FirstName)
    End Sub

    Private Function NewUser(membershipNumber As String) As User
        Return New User With {.FirstName = "Cara", .LastName = "Cole", .Email = membershipNumber & "@example.com", .Password = "cara3",
                              .MembershipNumber = membershipNumber, .BirthDate = #4/12/1990#, .Membership = New Membership With {.Id = 2}}
    End Function

    <Fact>
    Public Sub AddUser_LeavesTheNewIdInTheCallersUser()
        Dim sba = service.Args()
        Dim user = NewUser("M2001")
        Assert.True(AddUser(sba, user))
        ' AddUser writes the id the service assigned back into the caller's object, and ids 1 and
        ' 2 are already taken by Alice and Bob.
        Assert.True(user.Id > 2)
        Dim stored = GetUsers(sba, Nothing, user.MembershipNumber).Single()
        Assert.Equal(user.Id, stored.Id)
        Assert.Equal(#4/12/1990#, stored.BirthDate)
        Assert.Equal("Gold", stored.Membership.Name)
    End Sub

    <Fact>
    Public Sub UpdateUser_ChangeComesBackFromGetUser()
        Dim sba = service.Args()
        Dim user = NewUser("M2002")
        AddUser(sba, user)
        user.LastName = "Carter"
        Assert.True(UpdateUser(sba, user))
        Assert.Equal("Carter", GetUser(sba, user.Id, "", "").LastName)
    End Sub

    <Fact>
    Public Sub UpdateUserImage_StoresThePictureSent()
        Dim sba = service.Args()
        Dim picture As Image = New Bitmap(40, 30)
        Dim stored As UserImage = Nothing
        Assert.True(UpdateUserImage(sba, 1, "", "", picture, stored))
        Assert.Equal(1, stored.UserId)
        ' Image.FromFile keeps the file locked until it is disposed, which is why the Using block
        ' is needed. Only the size of the blank bitmap is compared.
        Using saved = Image.FromFile(stored.Filename)
            Assert.Equal(New Size(40, 30), saved.Size)
        End Using
    End Sub

    <Fact>
    Public Sub WrongPassword_EndsInAnyErrors()
        Dim sba = service.Args("guess")
        Assert.Null(GetPayments(sba))
        Assert.Equal("Wrong operator name or password", sba.anyErrors.Single().Description)
    End Sub

    <Fact>
    Public Sub AReplyThatIsNotXml_EndsInAnyErrors()
        ' Port 0 lets the OS pick a free port. The task reads the request before it writes a bare
        ' HTTP 200 whose body is not XML, so the client fails while parsing, not while connecting.
        Dim tcp As New TcpListener(IPAddress.Loopback, 0)
        tcp.Start()
        Dim reply = Task.Run(Sub()
                                 Using client = tcp.AcceptTcpClient(), stream = client.GetStream()
                                     stream.Read(New Byte(4095) {}, 0, 4096)
                                     Dim bytes = Encoding.ASCII.GetBytes("HTTP/1.0 200 OK" & vbCrLf & vbCrLf & "not xml")
                                     stream.Write(bytes, 0, bytes.Length)
                                 End Using
                             End Sub)
        Dim sba = service.Args()
        sba.SportsBookerURI = "http://127.0.0.1:" & CType(tcp.LocalEndpoint, IPEndPoint).Port & "/"
        Assert.Null(GetPayments(sba))
        Assert.StartsWith("Exception:", sba.anyErrors.Single().Description)
        ' Wait rethrows any failure from the listener task, and the listener is stopped only after
        ' that single exchange has finished.
        reply.Wait()
        tcp.Stop()
    End Sub

    ''' <summary>
    ''' The stand-in reports version 1.1; each case moves the client's accepted versions around it.
    ''' </summary>
    <Theory>
    <InlineData("1.1", "1.1", "1.1", Nothing)>
    <InlineData("1.0", "1.2", "1.2", Nothing)>
    <InlineData("1.2", "1.2", "1.3", "API Version is not compatible - Too Old (1.1)")>
    <InlineData("1.0", "1.0", "1.0", "API Version is not compatible - Too New (1.1)")>
    <InlineData("2.0", "2.0", "2.0", "API Version Error (1.1)")>
    Public Sub ApiVersionRules(minimum As String, target As String, maximum As String, expected As String)
        ' The version bounds are shared globals, so Finally restores them even when an assertion
        ' fails; otherwise later tests would run against the changed bounds.
        Dim saved = {API_VERSION_MINIMUM, API_VERSION_TARGET, API_VERSION_MAXIMUM}
        Try
            API_VERSION_MINIMUM = New Version(minimum)
            API_VERSION_TARGET = New Version(target)
            API_VERSION_MAXIMUM = New Version(maximum)
            Dim sba = service.Args()
            Dim methods = GetPayments(sba)
            ' Each row is traced against the reported 1.1. Row 2 gives a range of 1.0 to 1.2, so
            ' 1.1 is accepted. Row 3 has a minimum of 1.2, so 1.1 is too old. Row 4 has a maximum
            ' of 1.0, so 1.1 is too new. In row 5, 1.1 is also below the minimum, but the test
            ' expects a separate message for a differing major version.
            If expected Is Nothing Then
                Assert.Empty(sba.anyErrors)
                Assert.Equal(2, methods.Count)
            Else
                Assert.Null(methods)
                Assert.Equal(expected, sba.anyErrors.Single().Description)
            End If
        Finally
            API_VERSION_MINIMUM = saved(0)
            API_VERSION_TARGET = saved(1)
            API_VERSION_MAXIMUM = saved(2)
        End Try
    End Sub

    <Fact>
    Public Sub LoggedRequests_HavePasswordsMasked()
        Dim log As New StringWriter
        Dim listener As New TextWriterTraceListener(log)
        ' Trace.Listeners is process-wide, so the listener is removed in Finally to stop it
        ' collecting output from other tests.
        Trace.Listeners.Add(listener)
        Try
            AddUser(service.Args(), NewUser("M2003"))
        Finally
            Trace.Listeners.Remove(listener)
        End Try
        Dim text = log.ToString()
        Assert.Contains("&password=****&", text)
        Assert.Contains("userPassword=****", text)
        ' These checks look for the raw secrets as well as the masks, so a second, unmasked copy
        ' anywhere in the log would also fail the test.
        Assert.DoesNotContain(BookingService.OperatorPassword, text)
        Assert.DoesNotContain("cara3", text)
    End Sub
End Class
