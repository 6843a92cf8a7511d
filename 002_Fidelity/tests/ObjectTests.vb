Imports System.Drawing
Imports Xunit
Imports Fidelity.SportsBookerIntegration

''' <summary>
''' Replies read into objects, objects turned into post data, and pictures scaled: no server needed.
''' </summary>
Public Class ObjectTests
    ''' <summary>
    ''' Prepended to each reply, since the constructors read a whole XML document.
    ''' </summary>
    Private Const Head As String = "<?xml version=""1.0"" encoding=""utf-8""?>"

    <Fact>
    Public Sub User_FromASingleUserElement_MapsNameToDisplayName_AndSkipsNestedObjects()
        ' The nested Membership element has only an Id, and the constructor leaves Membership as
        ' Nothing instead of building it.
        Dim u As New User(Head & "<response><user><Id>7</Id><Name>Ann A</Name><BirthDate>1990-04-12 00:00:00</BirthDate>" &
                          "<Membership><Id>2</Id></Membership></user></response>")
        Assert.Equal(7, u.Id)
        Assert.Equal("Ann A", u.DisplayName)
        Assert.Equal(#4/12/1990#, u.BirthDate)
        Assert.Null(u.Membership)
    End Sub

    <Fact>
    Public Sub Order_FromXml_FillsItsUserAndItems()
        Dim o As New Order(Head & "<response><order><Id>5</Id><User><Id>1</Id><FirstName>Alice</FirstName></User><OrderItems>" &
                           "<orderItem><Id>9</Id><Cost>8.5</Cost><AreaActivity><Id>1</Id><Area><Id>3</Id></Area></AreaActivity></orderItem>" &
                           "<orderItem><Id>10</Id><Product><Id>2</Id><Name>Shuttlecocks</Name></Product></orderItem></OrderItems></order></response>")
        ' Order Id is read as a string while Booking Id is read as an integer, so each comparison
        ' uses the matching type.
        Assert.Equal("5", o.Id)
        Assert.Equal("Alice", o.User.FirstName)
        Assert.Equal(8.5, o.OrderItems(0).Cost)
        ' Nested elements fill objects two levels deep: order item, then area activity, then area.
        Assert.Equal(3, o.OrderItems(0).AreaActivity.Area.Id)
        Assert.Equal("Shuttlecocks", o.OrderItems(1).Product.Name)
    End Sub

    <Fact>
    Public Sub Booking_FromXml_TellsUserFromOpponent()
        Dim b As New Booking(Head & "<response><booking><Id>4</Id><User><FirstName>Alice</FirstName></User>" &
                             "<Opponent><FirstName>Bob</FirstName></Opponent><Products><product><Id>1</Id></product></Products></booking></response>")
        Assert.Equal(4, b.Id)
        Assert.Equal("Alice", b.User.FirstName)
        Assert.Equal("Bob", b.Opponent.FirstName)
        Assert.Equal(1, b.Products.Single().Id)
    End Sub

    <Fact>
    Public Sub Session_FromXml_FindsPropertiesWithOrWithoutTheTypeName()
        ' Instructor's Id and Name land on InstructorId and InstructorName, while Activity's
        ' ActivityName lands on Name.
        Dim s As New AreaActivitySession(Head & "<response><areaActivitySession><Id>2-20270104</Id><StartTime>09:30</StartTime>" &
                                         "<Instructor><Id>1</Id><Name>Carla</Name></Instructor><Activity><ActivityName>Yoga</ActivityName></Activity>" &
                                         "</areaActivitySession></response>")
        Assert.Equal("2-20270104", s.Id)
        Assert.Equal("09:30", s.StartTime)
        Assert.Equal(1, s.Instructor.InstructorId)
        Assert.Equal("Carla", s.Instructor.InstructorName)
        Assert.Equal("Yoga", s.Activity.Name)
    End Sub

    <Fact>
    Public Sub User_PostData_PrefixesAndEscapesEachField_WithoutId()
        Dim u As New User With {.Id = 3, .FirstName = "a b", .BirthDate = #4/12/1990#, .Membership = New Membership With {.Id = 2}}
        Dim data = u.PostData
        ' Each field name gets a "user" prefix, the value is URL-escaped (the space as %20), and
        ' an & follows.
        Assert.Contains("userFirstName=a%20b&", data)
        Assert.Contains("userMembershipId=2&", data)
        ' The birth date goes out with its slashes, space and colons percent-escaped.
        Assert.Contains("userBirthDate=04%2F12%2F1990%2000%3A00%3A00", data)
        Assert.DoesNotContain("userId=", data)
        ' Without a Membership the user's fields still go out, with MembershipId 0.
        Assert.Contains("userMembershipId=0", New User With {.FirstName = "Ann"}.PostData)
    End Sub

    <Fact>
    Public Sub ResizeImage_ScalesIntoTheBox_KeepingTheAspect_Centred()
        ' One tall and one wide picture, so both kinds of margin are checked.
        For Each size In {New Size(200, 400), New Size(400, 200)}
            Using source As New Bitmap(size.Width, size.Height)
                Using g = Graphics.FromImage(source)
                    g.Clear(Color.Red)
                End Using
                ' For 200x400 the scale is 100/400 = 0.25, giving 50x100 centred at x 25 to 75;
                ' for 400x200 it gives 100x50 at y 25 to 75.
                Using resized = ResizeImage(CType(source, Image), 100, 100)
                    Assert.Equal(New Size(100, 100), resized.Size)
                    Assert.Equal(Color.Red.ToArgb(), resized.GetPixel(50, 50).ToArgb())
                    ' A tall picture leaves strips left and right, a wide one above and below.
                    Dim strip = If(size.Height > size.Width, New Point(10, 50), New Point(50, 10))
                    ' x or y of 10 and 89 fall outside that span, so those pixels are left fully
                    ' transparent.
                    Assert.Equal(0, resized.GetPixel(strip.X, strip.Y).A)
                    Assert.Equal(0, resized.GetPixel(99 - strip.X, 99 - strip.Y).A)
                End Using
            End Using
        Next
    End Sub
End Class
