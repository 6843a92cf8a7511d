' Stand-in for the booking web service that Fidelity's SportsBookerIntegration calls. It listens on
' 127.0.0.1, keeps its state in memory, seeded from seed.xml beside it, and answers each request
' from that state in the reply format the client reads (see shared/BOOKING_SERVICE.md).
Imports System.Collections.Specialized
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Web

Module Program
    Private Const ApiVersion As String = "1.1"
    Private db As XElement
    Private operatorName As String
    Private operatorPassword As String

    Function Main(args() As String) As Integer
        If args.Length < 3 Then
            Console.Error.WriteLine("usage: SportsBookerService PORT OPERATOR PASSWORD [SEEDFILE]   (PORT 0: a free one)")
            Return 2
        End If
        Dim port As Integer = CInt(args(0))
        If port = 0 Then
            Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
            probe.Start()
            port = CType(probe.LocalEndpoint, IPEndPoint).Port
            probe.Stop()
        End If
        operatorName = args(1)
        operatorPassword = args(2)
        db = XElement.Load(If(args.Length > 3, args(3), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "seed.xml")))
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Console.WriteLine("Listening on http://127.0.0.1:" & port & "/")
        Do
            Dim ctx As HttpListenerContext = listener.GetContext()
            Dim q As NameValueCollection = ctx.Request.QueryString
            If ctx.Request.HttpMethod = "POST" Then
                q = HttpUtility.ParseQueryString(New StreamReader(ctx.Request.InputStream).ReadToEnd())
            End If
            Dim bytes() As Byte = New UTF8Encoding(False).GetBytes(Answer(q))
            ctx.Response.ContentType = "text/xml; charset=utf-8"
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            ctx.Response.Close()
        Loop
    End Function

    ''' <summary>
    ''' The whole reply to one request: the XML declaration, then the response element with the
    ''' version, and either the service's payload or its errors.
    ''' </summary>
    Function Answer(q As NameValueCollection) As String
        Dim payload As Object = Nothing
        Dim problem As XElement = Nothing
        Try
            If q("username") <> operatorName OrElse q("password") <> operatorPassword Then
                Throw New ApplicationException("Wrong operator name or password")
            End If
            payload = Serve(q("webService"), q)
        Catch ex As Exception
            problem = <errors><error><Description><%= ex.Message %></Description></error></errors>
        End Try
        Dim reply = <response><webService><Version><%= ApiVersion %></Version></webService><%= problem %><%= payload %></response>
        Return "<?xml version=""1.0"" encoding=""utf-8""?>" & vbLf & reply.ToString()
    End Function

    Function Serve(service As String, q As NameValueCollection) As Object
        Select Case service
            Case "getActivity"
                Return <activities><%= Since(db.<activities>.<activity>, q) %></activities>
            Case "getActivityPriceBand"
                Return <activityPriceBands><%= Since(db.<activityPriceBands>.<activityPriceBand>, q) %></activityPriceBands>
            Case "getProductPrice"
                Return <productPrices><%= Since(db.<productPrices>.<productPrice>, q) %></productPrices>
            Case "getPaymentMethod"
                Return <paymentMethods><%= db.<paymentMethods>.<paymentMethod> %></paymentMethods>
            Case "getMembership"
                Return <memberships><%= db.<memberships>.<membership> %></memberships>
            Case "getUser"
                If q("dateTime") Is Nothing Then Return Shown(FindUser(q))
                Return <users><%= From u In Since(db.<users>.<user>, q)
                                  Where q("userMembershipNumber") = "" OrElse u.<MembershipNumber>.Value = q("userMembershipNumber")
                                  Select Shown(u) %></users>
            Case "addUser", "updUser"
                Dim u As XElement
                If service = "addUser" Then
                    u = <user><Id><%= NextId(db.<users>.<user>) %></Id><CreatedDate><%= Stamp(Now) %></CreatedDate></user>
                    db.<users>(0).Add(u)
                Else
                    u = FindUser(q)
                End If
                SetUserFields(u, q)
                Return Shown(u)
            Case "updUserImage"
                Dim u = FindUser(q)
                If String.IsNullOrEmpty(q("imageData")) Then Throw New ApplicationException("No image data")
                Dim folder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "images")
                Dim file = Path.Combine(folder, "user" & u.<Id>.Value & ".jpg")
                Directory.CreateDirectory(folder)
                IO.File.WriteAllBytes(file, Convert.FromBase64String(q("imageData")))
                Return <userImage><UserId><%= u.<Id>.Value %></UserId><Filename><%= file %></Filename></userImage>
            Case "getAvailability"
                Dim first = ParseDate(q("dateTime")).Date
                Return <areaActivitySessions><%= From d In Enumerable.Range(0, Math.Max(1, CInt(Val(q("days")))))
                                                 From slot In db.<timetable>.<slot>
                                                 Let day = first.AddDays(d)
                                                 Where (Val(q("activityId")) <= 0 OrElse slot.<ActivityId>.Value = q("activityId")) AndAlso RunsOn(slot, day)
                                                 Select Session(slot, day) %></areaActivitySessions>
            Case "getAttendance"
                Dim changed = From b In Since(db.<bookings>.<booking>, q)
                              Where Val(q("activityId")) <= 0 OrElse b.<AreaActivity>.<Activity>.<Id>.Value = q("activityId")
                              Select SessionIdOf(b)
                Return <areaActivitySessions><%= From id In changed.Distinct() Let s = FindSession(id)
                                                 Select <areaActivitySession><%= s.Elements() %><Bookings><%= BookingsOf(id) %></Bookings></areaActivitySession> %></areaActivitySessions>
            Case "updAttendance"
                Dim b = db.<bookings>.<booking>.FirstOrDefault(Function(e) e.<Id>.Value = q("bookingId"))
                If b Is Nothing Then Throw New ApplicationException("Booking " & q("bookingId") & " not found")
                b.SetElementValue("Attendance", q("attendance"))
                b.SetElementValue("AttendanceNote", q("attendanceNote"))
                b.SetElementValue("ModifiedDate", Stamp(Now))
                Return b
            Case "getOrder"
                Dim u = FindUser(q)
                If Val(q("orderId")) > 0 Then Return FindOrder(u, q("orderId"))
                Return db.<orders>.<order>.Where(Function(o) o.<User>.<Id>.Value = u.<Id>.Value)
            Case "addOrderItem"
                Return AddOrderItem(q)
            Case "delOrderItem"
                Dim order = OpenOrder(FindUser(q), q("orderId"))
                Dim item = order.<OrderItems>.<orderItem>.FirstOrDefault(Function(i) i.<Id>.Value = q("orderItemId"))
                If item Is Nothing Then Throw New ApplicationException("Order item " & q("orderItemId") & " not found")
                item.Remove()
                order.SetElementValue("ModifiedDate", Stamp(Now))
                Return order
            Case "getCheckout"
                Return Checkout(q)
            Case "getBooking"
                Dim u = Shown(FindUser(q))
                Dim first = ParseDate(q("startDateTime")), last = ParseDate(q("endDateTime"))
                u.Add(<Bookings><%= From b In db.<bookings>.<booking>
                                    Where b.<User>.<Id>.Value = u.<Id>.Value AndAlso ParseDate(b.<StartDateTime>.Value) >= first AndAlso ParseDate(b.<StartDateTime>.Value) <= last
                                    Select b %></Bookings>)
                Return u
        End Select
        Throw New ApplicationException("Unknown web service " & service)
    End Function

    ''' <summary>
    ''' Puts a session, and any products with their quantities, into the user's order; orderId 0
    ''' starts a new order.
    ''' </summary>
    Function AddOrderItem(q As NameValueCollection) As XElement
        Dim u = FindUser(q)
        Dim s = FindSession(q("areaActivitySessionId"))
        Dim quantity = Math.Max(1, CInt(Val(q("quantity"))))
        If CInt(s.<PrimaryAvailability>.Value) < quantity Then Throw New ApplicationException("Session " & s.<Id>.Value & " is full")
        Dim order As XElement
        If Val(q("orderId")) > 0 Then
            order = OpenOrder(u, q("orderId"))
        Else
            order = <order><Id><%= NextId(db.<orders>.<order>) %></Id><CreatedDate><%= Stamp(Now) %></CreatedDate>
                        <User><%= Shown(u).Elements() %></User><OrderItems/></order>
            db.<orders>(0).Add(order)
        End If
        Dim day = ParseDate(s.<Date>.Value)
        Dim items = order.<OrderItems>(0)
        items.Add(<orderItem><Id><%= NextId(db...<orderItem>) %></Id><%= s.<AreaActivity> %>
                      <StartDateTime><%= Stamp(day.Add(TimeSpan.Parse(s.<StartTime>.Value))) %></StartDateTime>
                      <EndDateTime><%= Stamp(day.Add(TimeSpan.Parse(s.<EndTime>.Value))) %></EndDateTime>
                      <Quantity><%= quantity %></Quantity>
                      <Cost><%= Number(If(Val(q("costOverride")) > 0, Val(q("costOverride")), Val(s.<Cost>.Value) * quantity)) %></Cost>
                      <Note><%= q("bookingNote") %></Note><OtherName><%= q("guestName") %></OtherName><OtherEmail><%= q("guestEmail") %></OtherEmail>
                      <GroupMemberNames><%= q("groupMemberNames") %></GroupMemberNames>
                      <CreatedDate><%= Stamp(Now) %></CreatedDate></orderItem>)
        Dim productQuantities = (q("productQuantity") & "").Split("|"c)
        For Each p In (q("productId") & "").Split("|"c).Select(Function(id, i) New With {id, .count = CInt(Val(If(i < productQuantities.Length, productQuantities(i), "1")))})
            If p.id = "" Then Continue For
            Dim price = db.<productPrices>.<productPrice>.FirstOrDefault(Function(e) e.<Product>.<Id>.Value = p.id)
            If price Is Nothing Then Throw New ApplicationException("Product " & p.id & " not found")
            items.Add(<orderItem><Id><%= NextId(db...<orderItem>) %></Id><%= price.<Product> %><Quantity><%= p.count %></Quantity>
                          <Cost><%= Number(Val(price.<Amount>.Value) * p.count) %></Cost><CreatedDate><%= Stamp(Now) %></CreatedDate></orderItem>)
        Next
        order.SetElementValue("ModifiedDate", Stamp(Now))
        Return order
    End Function

    ''' <summary>
    ''' Pays an order when the payments cover its total, and turns each session item into a booking
    ''' that then counts against the session's places. Returns the order and the new bookings.
    ''' </summary>
    Function Checkout(q As NameValueCollection) As Object
        Dim u = FindUser(q)
        Dim order = OpenOrder(u, q("orderId"))
        For Each method In (q("paymentMethodId") & "").Split("|"c)
            If Not db.<paymentMethods>.<paymentMethod>.Any(Function(m) m.<Id>.Value = method) Then Throw New ApplicationException("Unknown payment method " & method)
        Next
        Dim paid = Math.Round((q("paymentValue") & "").Split("|"c).Sum(Function(v) Val(v)), 2)
        Dim total = Math.Round(order.<OrderItems>.<orderItem>.Sum(Function(i) Val(i.<Cost>.Value)), 2)
        If paid < total Then Throw New ApplicationException("Payments of " & Number(paid) & " do not cover the order total of " & Number(total))
        order.SetElementValue("CheckoutDate", Stamp(Now))
        Dim booked As New List(Of XElement)
        For Each item In order.<OrderItems>.<orderItem>.Where(Function(i) i.<AreaActivity>.Any())
            Dim b = <booking><Id><%= NextId(db.<bookings>.<booking>) %></Id><Reference><%= q("bookingReference") %></Reference>
                        <User><%= Shown(u).Elements() %></User><%= item.<StartDateTime> %><%= item.<EndDateTime> %>
                        <Number><%= item.<Quantity>.Value %></Number><Note><%= item.<Note>.Value %></Note>
                        <OtherName><%= item.<OtherName>.Value %></OtherName><OtherEmail><%= item.<OtherEmail>.Value %></OtherEmail>
                        <Attendance>0</Attendance><OrderItemId><%= item.<Id>.Value %></OrderItemId>
                        <CreatedDate><%= Stamp(Now) %></CreatedDate><ModifiedDate><%= Stamp(Now) %></ModifiedDate><%= item.<AreaActivity> %></booking>
            db.<bookings>(0).Add(b)
            booked.Add(b)
        Next
        Return New Object() {order, booked}
    End Function

    ''' <summary>
    ''' Copies the fields of an addUser or updUser request (userFirstName, userBirthDate, ...) onto
    ''' the stored user; userMembershipId picks the membership. Dates come as MM/dd/yyyy HH:mm:ss.
    ''' </summary>
    Sub SetUserFields(u As XElement, q As NameValueCollection)
        For Each key In q.AllKeys
            If key Is Nothing OrElse Not key.StartsWith("user") Then Continue For
            Dim field = key.Substring(4), value = q(key), d As DateTime
            Select Case field
                Case "name", "Id", "Bookings", "PaymentStatus", "ModifiedDate", "CreatedDate"
                Case "MembershipId"
                    Dim m = db.<memberships>.<membership>.FirstOrDefault(Function(e) e.<Id>.Value = value)
                    u.<Membership>.Remove()
                    If m IsNot Nothing Then u.Add(<Membership><%= m.<Id> %><%= m.<Name> %></Membership>)
                Case Else
                    If DateTime.TryParseExact(value, "MM/dd/yyyy HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then value = Stamp(d)
                    u.SetElementValue(field, value)
            End Select
        Next
        u.SetElementValue("ModifiedDate", Stamp(Now))
    End Sub

    ''' <summary>
    ''' Finds the user a request names: by userId first, else by e-mail, else by membership number.
    ''' </summary>
    Function FindUser(q As NameValueCollection) As XElement
        Dim users = db.<users>.<user>
        Dim u As XElement
        If Val(q("userId")) > 0 Then
            u = users.FirstOrDefault(Function(e) e.<Id>.Value = q("userId"))
        ElseIf q("userEmail") <> "" Then
            u = users.FirstOrDefault(Function(e) e.<Email>.Value = q("userEmail"))
        Else
            u = users.FirstOrDefault(Function(e) q("userMembershipNumber") <> "" AndAlso e.<MembershipNumber>.Value = q("userMembershipNumber"))
        End If
        If u Is Nothing Then Throw New ApplicationException("User not found")
        Return u
    End Function

    ''' <summary>
    ''' A copy of a stored user as replies show it, without the password.
    ''' </summary>
    Function Shown(u As XElement) As XElement
        Dim copy As New XElement(u)
        copy.<Password>.Remove()
        Return copy
    End Function

    Function FindOrder(u As XElement, orderId As String) As XElement
        Dim order = db.<orders>.<order>.FirstOrDefault(Function(o) o.<Id>.Value = orderId AndAlso o.<User>.<Id>.Value = u.<Id>.Value)
        If order Is Nothing Then Throw New ApplicationException("Order " & orderId & " not found")
        Return order
    End Function

    Function OpenOrder(u As XElement, orderId As String) As XElement
        Dim order = FindOrder(u, orderId)
        If order.<CheckoutDate>.Any() Then Throw New ApplicationException("Order " & orderId & " is already checked out")
        Return order
    End Function

    Function RunsOn(slot As XElement, day As Date) As Boolean
        Return slot.<Weekdays>.Value.Split(" "c).Contains(CInt(day.DayOfWeek).ToString())
    End Function

    ''' <summary>
    ''' A session is one run of a timetable slot on one date, and its Id names both: "slot-yyyyMMdd".
    ''' </summary>
    Function FindSession(id As String) As XElement
        Dim parts = (id & "").Split("-"c)
        Dim day As DateTime
        Dim slot = db.<timetable>.<slot>.FirstOrDefault(Function(s) s.<Id>.Value = parts(0))
        If slot Is Nothing OrElse parts.Length <> 2 OrElse Not DateTime.TryParseExact(parts(1), "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, day) OrElse Not RunsOn(slot, day) Then
            Throw New ApplicationException("Session " & id & " not found")
        End If
        Return Session(slot, day)
    End Function

    Function Session(slot As XElement, day As Date) As XElement
        Dim id = slot.<Id>.Value & "-" & day.ToString("yyyyMMdd")
        Dim activity = db.<activities>.<activity>.First(Function(a) a.<Id>.Value = slot.<ActivityId>.Value)
        Dim start = day.Add(TimeSpan.Parse(slot.<StartTime>.Value))
        Dim booked = BookingsOf(id).Sum(Function(b) CInt(b.<Number>.Value))
        Return <areaActivitySession><Id><%= id %></Id><Date><%= Stamp(day) %></Date>
                   <StartTime><%= start.ToString("HH:mm") %></StartTime><EndTime><%= start.AddMinutes(CInt(activity.<Duration>.Value)).ToString("HH:mm") %></EndTime>
                   <PrimaryAvailability><%= CInt(activity.<Participants>.Value) - booked %></PrimaryAvailability><StandbyAvailability>0</StandbyAvailability>
                   <Cost><%= slot.<Cost>.Value %></Cost><Activity><%= activity.Elements() %></Activity><%= slot.<Area> %><%= slot.<Instructor> %>
                   <AreaActivity><Id><%= slot.<Id>.Value %></Id><StartTime><%= slot.<StartTime>.Value %></StartTime>
                       <Activity><%= activity.<Id> %><%= activity.<Name> %></Activity><%= slot.<Area> %></AreaActivity>
               </areaActivitySession>
    End Function

    Function SessionIdOf(booking As XElement) As String
        Return booking.<AreaActivity>.<Id>.Value & "-" & ParseDate(booking.<StartDateTime>.Value).ToString("yyyyMMdd")
    End Function

    Function BookingsOf(sessionId As String) As IEnumerable(Of XElement)
        Return db.<bookings>.<booking>.Where(Function(b) SessionIdOf(b) = sessionId)
    End Function

    ''' <summary>
    ''' The items changed since the request's dateTime, or all of them when it sends none.
    ''' </summary>
    Function Since(items As IEnumerable(Of XElement), q As NameValueCollection) As IEnumerable(Of XElement)
        If String.IsNullOrEmpty(q("dateTime")) Then Return items
        Dim d = ParseDate(q("dateTime"))
        Return items.Where(Function(e) ParseDate(e.<ModifiedDate>.Value) >= d)
    End Function

    Function NextId(items As IEnumerable(Of XElement)) As Integer
        Return items.Select(Function(e) CInt(e.<Id>.Value)).DefaultIfEmpty(0).Max() + 1
    End Function

    Function ParseDate(s As String) As DateTime
        Return DateTime.ParseExact(s, "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
    End Function

    Function Stamp(d As DateTime) As String
        Return d.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
    End Function

    Function Number(n As Double) As String
        Return n.ToString(CultureInfo.InvariantCulture)
    End Function
End Module
