Imports Xunit
Imports Fidelity.SportsBookerIntegration

''' <summary>
''' Availability, basket, checkout, bookings and attendance for user 1. Each test books its own day
''' of January 2027 (the 4th is a Monday), so the places it counts are its own.
''' </summary>
<Collection("service")>
Public Class BookingTests
    ''' <summary>
    ''' One running service shared by every test in the "service" collection, so tests keep apart by
    ''' booking different days.
    ''' </summary>
    Private ReadOnly service As BookingService

    Public Sub New(service As BookingService)
        Me.service = service
    End Sub

    ''' <summary>
    ''' An orderId of 0 starts a new order, and an existing id adds to that order; with a productId,
    ''' the product is added as well in quantity 2.
    ''' </summary>
    Private Function AddItem(sba As sportBookerArgs, orderId As Integer, sessionId As String, Optional productId As String = Nothing) As Order
        Dim products = If(productId Is Nothing, New List(Of String), New List(Of String)({productId}))
        Dim quantities = If(productId Is Nothing, New List(Of String), New List(Of String)({"2"}))
        Return AddOrderItem(sba, 1, "", "", orderId, sessionId, 0, 1, New List(Of String), New List(Of Integer), 0, "", "", "", "", "",
                            products, quantities, 0, "", "", "")
    End Function

    Private Function Pay(sba As sportBookerArgs, order As Order, amount As String) As Order
        ' Pays the whole amount through payment method 1, with a reference built from the order id
        ' that later shows on the booking.
        Return GetCheckout(sba, 1, "", "", CInt(order.Id), "desk", New List(Of String)({"1"}), New List(Of String)({amount}), "REF" & order.Id, "test", "")
    End Function

    Private Function Book(sba As sportBookerArgs, sessionId As String, amount As String) As Booking
        ' Opens a new order with the session, pays it, and expects exactly one booking back.
        Return Pay(sba, AddItem(sba, 0, sessionId), amount).Bookings.Single()
    End Function

    <Fact>
    Public Sub GetAvailability_ExpandsTheTimetable_FilteredByActivity()
        Dim sba = service.Args()
        ' A two-day window with activity 0 lists every session; each id joins a timetable entry
        ' and the day, and entry 2 has no session on the second day.
        Assert.Equal({"1-20270104", "2-20270104", "3-20270104", "1-20270105", "3-20270105"},
                     GetAvailability(sba, 1, "", "", #1/4/2027#, 2, 0).Select(Function(s) s.Id))
        ' A last argument of 2 filters to that activity's single session.
        Dim yoga = GetAvailability(sba, 1, "", "", #1/4/2027#, 2, 2).Single()
        Assert.Equal("2-20270104", yoga.Id)
        Assert.Equal("09:30", yoga.StartTime)
        Assert.Equal(12, yoga.PrimaryAvailability)
        Assert.Equal(7.0, yoga.Cost)
        Assert.Equal("Carla", yoga.Instructor.InstructorName)
        Assert.Equal("Studio", yoga.Area.Name)
    End Sub

    <Fact>
    Public Sub Basket_AddsAndRemovesItems_AndGetOrderListsThem()
        Dim sba = service.Args()
        Dim order = AddItem(sba, 0, "1-20270105", "1")
        ' The session item comes first and the product item second, each with its own cost.
        Assert.Equal({8.5, 6.0}, order.OrderItems.Select(Function(i) i.Cost))
        Assert.Equal("Racket hire", order.OrderItems(1).Product.Name)
        Assert.Equal(3, AddItem(sba, CInt(order.Id), "1-20270106").OrderItems.Count)
        ' Removes the product item, leaving the two session items.
        Dim removed = DelOrderItem(sba, 1, "", "", CInt(order.Id), CInt(order.OrderItems(1).Id), "")
        Assert.DoesNotContain(removed.OrderItems, Function(i) i.Product IsNot Nothing)
        ' User id 0 with the email finds the same user's order.
        Assert.Equal(2, GetOrder(sba, 0, "alice@example.com", "", CInt(order.Id)).Single().OrderItems.Count)
        ' Order id 0 lists all of the user's orders.
        Assert.Contains(GetOrder(sba, 1, "", "", 0), Function(o) o.Id = order.Id)
        Assert.Null(DelOrderItem(sba, 1, "", "", CInt(order.Id), 9999, ""))
        ' Single works because Args() gave a new sba and this is the only error it has recorded.
        Assert.Equal("Order item 9999 not found", sba.anyErrors.Single().Description)
    End Sub

    <Fact>
    Public Sub Checkout_PaysTheOrder_BooksTheSession_AndThePlacesDrop()
        Dim sba = service.Args()
        Dim before = GetAvailability(sba, 1, "", "", #1/7/2027#, 1, 1).Single().PrimaryAvailability
        Dim order = AddItem(sba, 0, "1-20270107")
        ' Two methods paying 4 and 4.5 together cover the session's 8.5.
        Dim paid = GetCheckout(sba, 1, "", "", CInt(order.Id), "desk", New List(Of String)({"1", "2"}), New List(Of String)({"4", "4.5"}), "REF" & order.Id, "test", "")
        Assert.NotEqual(Nothing, paid.CheckoutDate)
        Dim booking = paid.Bookings.Single()
        Assert.Equal("REF" & order.Id, booking.Reference)
        Assert.Equal(#1/7/2027 6:00:00 PM#, booking.StartDateTime)
        ' One paid booking lowers the day's free places by exactly one.
        Assert.Equal(before - 1, GetAvailability(sba, 1, "", "", #1/7/2027#, 1, 1).Single().PrimaryAvailability)
    End Sub

    <Fact>
    Public Sub Checkout_RefusesPaymentsShortOfTheTotal()
        Dim sba = service.Args()
        ' 5 is less than the total of 8.5, so checkout gives Nothing and records the error.
        Assert.Null(Pay(sba, AddItem(sba, 0, "1-20270108"), "5"))
        Assert.Equal("Payments of 5 do not cover the order total of 8.5", sba.anyErrors.Single().Description)
    End Sub

    <Fact>
    Public Sub AddOrderItem_RefusesAFullSession()
        Dim sba = service.Args()
        ' A single paid booking leaves this session with no places, so the next add is refused.
        Book(sba, "3-20270109", "30")
        Assert.Null(AddItem(sba, 0, "3-20270109"))
        Assert.Equal("Session 3-20270109 is full", sba.anyErrors.Single().Description)
    End Sub

    <Fact>
    Public Sub GetBooking_ReturnsTheUsersBookingsInTheRange()
        Dim sba = service.Args()
        Dim booking = Book(sba, "1-20270111", "8.5")
        ' The range spans the whole day, and the check below shows a range on later days leaves
        ' the booking out.
        Dim user = GetBooking(sba, 1, "", "", #1/11/2027#, #1/11/2027 11:59:00 PM#)
        Assert.Equal("Alice", user.FirstName)
        Assert.Contains(user.Bookings, Function(b) b.Id = booking.Id AndAlso b.AreaActivity.Area.Name = "Court 1")
        Assert.DoesNotContain(GetBooking(sba, 1, "", "", #1/12/2027#, #1/13/2027#).Bookings, Function(b) b.Id = booking.Id)
    End Sub

    <Fact>
    Public Sub Attendance_ListsTheSessionsWithTheirBookings_AndRecordsAttendance()
        Dim sba = service.Args()
        Dim booking = Book(sba, "2-20270111", "7")
        ' The last argument filters by activity: with 2 the session is listed with its bookings,
        ' and with 1 it is not.
        Dim session = GetAttendance(sba, Nothing, 2).Single(Function(s) s.Id = "2-20270111")
        Assert.Contains(session.Bookings, Function(b) b.Id = booking.Id AndAlso b.User.FirstName = "Alice")
        Assert.DoesNotContain(GetAttendance(sba, Nothing, 1), Function(s) s.Id = "2-20270111")
        ' Marks the booking attended with a note and returns the updated booking.
        Dim marked = UpdateAttendance(sba, 1, "", "", booking.Id, 1, "on time", "")
        Assert.Equal(1, marked.Attendance)
        Assert.Equal("on time", marked.AttendanceNote)
    End Sub
End Class
