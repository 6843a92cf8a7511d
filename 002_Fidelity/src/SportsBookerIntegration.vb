' Wraps a remote booking web service for the rest of the program. Each public Shared function
' builds a form-encoded query from the credentials and endpoint in a sportBookerArgs, sends it
' with a WebClient and reads back an XML reply. Every reply first goes through GetErrors, which
' reads the reported version and error list into sba.anyErrors; any entry there makes the call
' return Nothing or False. Otherwise ConvertResponseToObjects walks the reply and
' SetPropertiesFromXML fills the nested data classes by reflection and late binding. Outgoing
' objects travel the other way through their PostData properties and ConvertObjectToPostData.
Imports System.Collections.Specialized
Imports System.Net
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml

Imports System.Reflection
Imports System.Drawing
Imports System.Drawing.Imaging

Public Class SportsBookerIntegration
    ''' <summary>
    ''' Joins multi-valued parameters before escaping. A list {"3","5"} is sent as 3|5, and where
    ''' Uri.EscapeDataString wraps the join it arrives in the query as 3%7C5.
    ''' </summary>
    Private Const char_seperator As Char = "|"c
    ''' <summary>
    ''' Each constant below is sent as the webService parameter that selects the operation at the
    ''' endpoint. GetUsers and GetUser both send getUser and differ only in the other parameters
    ''' they add.
    ''' </summary>
    Private Const getUserUri As String = "getUser"
    Private Const addUserUri As String = "addUser"
    Private Const updateUserUri As String = "updUser"
    Private Const getMembershipUri As String = "getMembership"
    Private Const getAvailabilityUri As String = "getAvailability"
    Private Const getOrderUri As String = "getOrder"
    Private Const addOrderItemUri As String = "addOrderItem"
    Private Const delOrderItemUri As String = "delOrderItem"
    Private Const getCheckoutUri As String = "getCheckout"
    Private Const getPaymentsUri As String = "getPaymentMethod"
    Private Const getActivitiesUri As String = "getActivity"
    Private Const getProductPriceUri As String = "getProductPrice"
    Private Const getActivityPriceBandUri As String = "getActivityPriceBand"

    Private Const getAttendanceUri As String = "getAttendance"
    Private Const updateAttendanceUri As String = "updAttendance"

    Private Const getUserFunctionUri As String = "getUser.php"
    Private Const getBookingUri As String = "getBooking"

    Private Const updateUserImageUri As String = "updUserImage"
    ''' <summary>
    ''' GetErrors compares the version each reply reports against these three Shared fields. With
    ''' all three at 1.1, a reply of 1.1 matches exactly, 1.1.0 counts as compatible, 1.0 is too old
    ''' and 1.2 too new. They are public and mutable, so changing one changes the check for every
    ''' later call in the process.
    ''' </summary>
    Public Shared API_VERSION_MAXIMUM As Version = New Version(1, 1)
    Public Shared API_VERSION_TARGET As Version = New Version(1, 1)
    Public Shared API_VERSION_MINIMUM As Version = New Version(1, 1)

    ''' <summary>
    ''' Progress callback held by sportBookerArgs. Every request method invokes it several times
    ''' without checking for Nothing, so a caller must always supply one.
    ''' </summary>
    Public Delegate Sub Message(Msg As String)

    ''' <summary>
    ''' Outcome of the version comparison in GetErrors. VersionMatch and VersionCompatible add
    ''' nothing, while each of the other three adds one error entry, and that entry makes the
    ''' calling method fail.
    ''' </summary>
    Public Enum VersionResult
        VersionMatch = 0
        VersionCompatible = 1
        VersionTooOld = 2
        VersionTooNew = 3
        VersionError = 4
    End Enum

    ''' <summary>
    ''' Per-call context passed to every request method: credentials, endpoint, progress callback,
    ''' and the error list that the method fills in.
    ''' </summary>
    Public Class sportBookerArgs
        Inherits EventArgs

        ''' <summary>
        ''' Replaced rather than appended to after each reply, because GetErrors returns a new list
        ''' that the methods assign here, so only the last call's errors remain. The catch blocks
        ''' add to whatever list is present, creating one if it is Nothing.
        ''' </summary>
        Public anyErrors As List(Of [Error])
        Public UserName As String
        Public Password As String
        Public MessageFunction As Message
        Public SportsBookerURI As String

        ''' <summary>
        ''' The list argument is stored by reference. Each request then assigns a fresh list to the
        ''' field, so a caller's own list variable does not see errors from later calls; read
        ''' sba.anyErrors instead.
        ''' </summary>
        Public Sub New(ByRef anyErrors As List(Of [Error]), userName As String, userPassword As String, MessageFunction As Message, sportsBookerUri As String)
            Me.anyErrors = anyErrors
            Me.UserName = userName
            Me.Password = userPassword
            Me.MessageFunction = MessageFunction
            Me.SportsBookerURI = sportsBookerUri
        End Sub
    End Class

    ''' <summary>
    ''' Holds the version reported in a reply's webService element. GetErrors creates one per reply
    ''' and compares its parts against the API_VERSION fields.
    ''' </summary>
    Public Class WebService
        Private sVersion As String
        Public Property Version() As String
            Get
                Return Me.sVersion
            End Get
            Set(value As String)
                ' The text is stored first and then parsed with System.Version, which needs at
                ' least major and minor parts. 1.1 parses with Build -1, while 1, an empty string
                ' or non-numeric text throws and leaves the previous VersionObject in place.
                Me.sVersion = value
                Me.VersionObject = New Version(Me.sVersion)
            End Set
        End Property
        Private Property VersionObject As Version
        Public ReadOnly Property VersionMajor As Integer
            Get
                ' Returns 0 when nothing has been parsed, since Nothing converts to the Integer
                ' default, so a reply without a usable version compares as 0.0.
                If Not Me.VersionObject Is Nothing Then
                    Return Me.VersionObject.Major
                End If
                Return Nothing
            End Get
        End Property
        Public ReadOnly Property VersionMinor As Integer
            Get
                If Not Me.VersionObject Is Nothing Then
                    Return Me.VersionObject.Minor
                End If
                Return Nothing
            End Get
        End Property
        ''' <summary>
        ''' System.Version reports -1 for a missing build part, so 1.1 gives -1 here and 1.1.0 gives
        ''' 0; GetErrors treats these two differently.
        ''' </summary>
        Public ReadOnly Property VersionBuild As Integer
            Get
                If Not Me.VersionObject Is Nothing Then
                    Return Me.VersionObject.Build
                End If
                Return Nothing
            End Get
        End Property
        Public Sub New()
            Me.VersionObject = Nothing
        End Sub
        ''' <summary>
        ''' Goes through the Version setter, so the text is parsed immediately and malformed input
        ''' throws from the constructor.
        ''' </summary>
        Public Sub New(sVersion As String)
            Me.VersionObject = Nothing
            Me.Version = sVersion
        End Sub
    End Class

    ''' <summary>
    ''' One error, either reported by the service or added locally. GetErrors fills Description from
    ''' each child of the reply's errors element, and the request methods add their own Internal
    ''' Exception entries.
    ''' </summary>
    Public Class [Error]

        Public Property Description As String

        Public Sub New()

        End Sub

        Public Sub New(errorDescription As String)
            Me.Description = errorDescription
        End Sub
    End Class

    ''' <summary>
    ''' Builds the error list for a reply in two passes over the same XML. First the webService
    ''' element is read into VersionObject and classified against the API_VERSION fields. Then the
    ''' errors element is read into the list, and one more entry is appended for an unacceptable
    ''' version. An empty result means the caller may go on to parse the data, and the ByRef
    ''' VersionObject hands the parsed version back to a caller that asks for it.
    ''' </summary>
    Private Shared Function GetErrors(sXML As String, Optional ByRef VersionObject As WebService = Nothing) As List(Of [Error])
        Dim oReturn As New List(Of [Error])
        Try
            Dim res As VersionResult = Nothing

            ' A fresh WebService is always created, so any object a caller passed is replaced.
            ' With no list, ConvertResponseToObjects fills it from the first webService element it
            ' meets and stops there.
            VersionObject = New WebService
            ConvertResponseToObjects(sXML, Nothing, VersionObject)
            ' A reply whose version element is empty leaves Version as an empty string; it is
            ' treated as 1.0 and so ends up too old. With no webService element at all, Version is
            ' still Nothing, reading Length throws, and the catch turns that into a single
            ' Exception entry.
            If VersionObject.Version.Length = 0 Then
                VersionObject.Version = "1.0"
            End If

            res = -1
            ' An exact match needs all three parts equal. Target 1.1 has Build -1, so only a reply
            ' reading 1.1 lands here; 1.1.0 has Build 0 and falls to the next test.
            If VersionObject.VersionMajor = API_VERSION_TARGET.Major AndAlso VersionObject.VersionMinor = API_VERSION_TARGET.Minor AndAlso VersionObject.VersionBuild = API_VERSION_TARGET.Build Then
                res = VersionResult.VersionMatch
            ElseIf VersionObject.VersionMajor <= API_VERSION_TARGET.Major AndAlso VersionObject.VersionMajor >= API_VERSION_MINIMUM.Major AndAlso
                VersionObject.VersionMinor <= API_VERSION_TARGET.Minor AndAlso VersionObject.VersionMinor >= API_VERSION_MINIMUM.Minor Then
                ' Between minimum and target on both major and minor. With all fields at 1.1 this
                ' catches 1.1.0 or 1.1.5, but not 1.0.
                res = VersionResult.VersionCompatible
            ElseIf VersionObject.VersionMajor >= API_VERSION_TARGET.Major AndAlso VersionObject.VersionMajor <= API_VERSION_MAXIMUM.Major AndAlso
                VersionObject.VersionMinor >= API_VERSION_TARGET.Minor AndAlso VersionObject.VersionMinor <= API_VERSION_MAXIMUM.Minor Then
                ' Between target and maximum, the upward counterpart of the test above. It only
                ' differs from that test once MAXIMUM is raised above TARGET.
                res = VersionResult.VersionCompatible
            ElseIf VersionObject.VersionMajor <= API_VERSION_MINIMUM.Major AndAlso VersionObject.VersionMinor < API_VERSION_MINIMUM.Minor Then
                ' Minor below the minimum with major not above it, for example 1.0 against a
                ' minimum of 1.1.
                res = VersionResult.VersionTooOld
            ElseIf VersionObject.VersionMajor >= API_VERSION_MAXIMUM.Major AndAlso VersionObject.VersionMinor > API_VERSION_MAXIMUM.Minor Then
                ' Minor above the maximum with major not below it, for example 1.2 against a
                ' maximum of 1.1.
                res = VersionResult.VersionTooNew
            Else
                ' Anything the tests above miss, such as 2.1. Major 2 exceeds the maximum, yet
                ' minor 1 is not above it, so no earlier branch fits.
                res = VersionResult.VersionError
            End If
            Dim oErr As New [Error]
            ' oErr is a template. Each child of the errors element fills it, is added to oReturn,
            ' and is swapped for a new Error through the ByRef parameter. Service errors therefore
            ' come first in the list and the version entry, if any, comes last.
            ConvertResponseToObjects(sXML, oReturn, oErr)
            Select Case res
                Case VersionResult.VersionCompatible, VersionResult.VersionMatch
                Case VersionResult.VersionTooNew
                    oReturn.Add(New [Error](String.Concat("API Version is not compatible - Too New (", VersionObject.Version, ")")))
                Case VersionResult.VersionTooOld
                    oReturn.Add(New [Error](String.Concat("API Version is not compatible - Too Old (", VersionObject.Version, ")")))
                Case VersionResult.VersionError
                    oReturn.Add(New [Error](String.Concat("API Version Error (", VersionObject.Version, ")")))
            End Select
            ' Only the first entry is checked. A leading error whose Description is blank or
            ' whitespace is dropped, so that it alone does not make the call fail.
            If oReturn.Count > 0 AndAlso oReturn(0).Description.Trim.Length = 0 Then
                oReturn.RemoveAt(0)
            End If
        Catch ex As Exception
            ' Any failure while reading the reply, including text that is not well-formed XML,
            ' becomes one error, so callers stop instead of parsing the data.
            oReturn.Add(New [Error](String.Concat("Exception:", ex.Message)))
        End Try
        Return oReturn
    End Function
    ''' <summary>
    ''' Fetches activity price bands, optionally only those changed since a given time. Like every
    ''' request method here, it sends the credentials in the query string, runs GetErrors on the
    ''' reply, and on any error returns Nothing with the errors left in sba.anyErrors. Exceptions
    ''' are appended to that list with their stack trace. On success the list is returned even when
    ''' the reply held no entries.
    ''' </summary>
    Public Shared Function GetActivityPriceBands(ByRef sba As sportBookerArgs, SinceDateModified As DateTime) As List(Of ActivityPriceBand)
        Try
            ' Assigning the function name first makes this list the return value when the method
            ' runs off its end after a successful parse.
            GetActivityPriceBands = New List(Of ActivityPriceBand)
            Dim sPostData As String

            sPostData = String.Format("webService={0}&username={1}&password={2}", _
                                      Uri.EscapeDataString(getActivityPriceBandUri), _
                                      Uri.EscapeDataString(sba.UserName), _
                                      Uri.EscapeDataString(sba.Password))
            ' A DateTime left at its default equals Nothing, that is DateTime.MinValue, so passing
            ' no real time omits the dateTime filter. The colons in the format string take the
            ' current culture's time separator.
            If SinceDateModified.Equals(Nothing) = False Then
                sPostData &= String.Format("&dateTime={0:yyyy-MM-dd HH:mm:ss}", SinceDateModified)
            End If

            ' The logged query has the password value replaced by MaskPasswords; the unmasked
            ' string is what goes on the wire.
            Logger.LogEvent(MaskPasswords(sPostData))

            Dim client As New Net.WebClient()
            ' Set before the headers are echoed to MessageFunction. The parameters themselves
            ' travel in the query string of the GET made by DownloadString below.
            client.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
            sba.MessageFunction("Resulting Request Headers: ")
            sba.MessageFunction(client.Headers.ToString)

            Dim sUri As String = sba.SportsBookerURI

            sba.MessageFunction(String.Format("Uploading to {0} - {1} bytes...", sUri & "?" & MaskPasswords(sPostData), sPostData.Length))
            ' DownloadString issues an HTTP GET to the endpoint with the full query appended and
            ' decodes the reply as text. Network or HTTP failures throw and end up in the catch
            ' below.
            Dim response As String = client.DownloadString(sUri & "?" & sPostData)
            ' In a VB string, \n is two literal characters rather than a line break, so the
            ' message shows them exactly as written.
            sba.MessageFunction(String.Format("\n{1} Bytes in Response received was {0}", response, response.Length))

            ' Overwrites any earlier errors. GetErrors always returns a list, never Nothing, so
            ' reading Count here is always possible.
            sba.anyErrors = GetErrors(response)
            If sba.anyErrors.Count > 0 Then
                Logger.Log(sba.anyErrors.Count & " errors :( " & sba.anyErrors(0).Description)
                Return Nothing
            End If

            ' The Boolean result is ignored, so a reply with no activityPriceBands entries still
            ' returns the empty list rather than Nothing.
            If ConvertResponseToObjects(response, GetActivityPriceBands, New ActivityPriceBand) Then
            End If

        Catch ex As Exception
            If sba.anyErrors Is Nothing Then
                sba.anyErrors = New List(Of [Error])
            End If
            ' An exception after GetErrors appends to its list. One raised before it, such as a
            ' missing MessageFunction or a Nothing user name that EscapeDataString rejects,
            ' appends to whatever list the caller left in sba.
            sba.anyErrors.Add(New [Error]("Internal Exception: " & ex.Message & " - " & ex.StackTrace.ToString()))
            GetActivityPriceBands = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Filled from each child of the activityPriceBands element. Nested activity and priceBand
    ''' elements become Activity and PriceBand objects through the type switch in
    ''' SetPropertiesFromXML.
    ''' </summary>
    Public Class ActivityPriceBand
        Property Id As Integer
        Property Activity As Activity
        Property Occurences As Integer
        Property PriceBand As PriceBand
        Property StandardPrice As Double
        Property PeakPrice As Double
        Property ModifiedDate As DateTime
        Property CreatedDate As DateTime
    End Class

    ''' <summary>
    ''' Same request and error pattern as GetActivityPriceBands, asking for product prices. Entries
    ''' come from the children of the productPrices element, and an empty reply still returns an
    ''' empty list.
    ''' </summary>
    Public Shared Function GetProductPrices(ByRef sba As sportBookerArgs, SinceDateModified As DateTime) As List(Of ProductPrice)
        Try
            GetProductPrices = New List(Of ProductPrice)
            Dim sPostData As String

            sPostData = String.Format("webService={0}&username={1}&password={2}", _
                                      Uri.EscapeDataString(getProductPriceUri), _
                                      Uri.EscapeDataString(sba.UserName), _
                                      Uri.EscapeDataString(sba.Password))
            If SinceDateModified.Equals(Nothing) = False Then
                sPostData &= String.Format("&dateTime={0:yyyy-MM-dd HH:mm:ss}", SinceDateModified)
            End If

            Logger.LogEvent(MaskPasswords(sPostData))

            Dim client As New Net.WebClient()
            client.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
            sba.MessageFunction("Resulting Request Headers: ")
            sba.MessageFunction(client.Headers.ToString)

            Dim sUri As String = sba.SportsBookerURI

            sba.MessageFunction(String.Format("Uploading to {0} - {1} bytes...", sUri & "?" & MaskPasswords(sPostData), sPostData.Length))
            Dim response As String = client.DownloadString(sUri & "?" & sPostData)
            sba.MessageFunction(String.Format("\n{1} Bytes in Response received was {0}", response, response.Length))

            sba.anyErrors = GetErrors(response)
            If sba.anyErrors.Count > 0 Then
                Logger.Log(sba.anyErrors.Count & " errors :( " & sba.anyErrors(0).Description)
                Return Nothing
            End If

            If ConvertResponseToObjects(response, GetProductPrices, New ProductPrice) Then
            End If

        Catch ex As Exception
            If sba.anyErrors Is Nothing Then
                sba.anyErrors = New List(Of [Error])
            End If
            sba.anyErrors.Add(New [Error]("Internal Exception: " & ex.Message & " - " & ex.StackTrace.ToString()))
            GetProductPrices = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Element names in each productPrices entry must match these property names exactly, or differ
    ''' only by a ProductPrice prefix, because that is how SetPropertiesFromXML resolves them;
    ''' ProductPriceId, for example, is stripped to Id.
    ''' </summary>
    Public Class ProductPrice
        Property Id As Integer
        Property Product As Product
        Property Occurences As Integer
        Property Amount As Double
        Property ModifiedDate As DateTime
        Property CreatedDate As DateTime
    End Class

    ''' <summary>
    ''' Fetches attendance-bearing sessions for one activity. Unlike the date filter, activityId is
    ''' always sent, so 0 goes out as activityId=0 rather than being omitted. Sessions are read from
    ''' an areaActivitySessions list or from separate areaActivitySession elements, each with its
    ''' nested bookings.
    ''' </summary>
    Public Shared Function GetAttendance(ByRef sba As sportBookerArgs, SinceDateModified As DateTime, ActivityId As Integer) As List(Of AreaActivitySession)
        Try
            GetAttendance = New List(Of AreaActivitySession)
            Dim sPostData As String

            sPostData = String.Format("webService={0}&username={1}&password={2}", _
                                      Uri.EscapeDataString(getAttendanceUri), _
                                      Uri.EscapeDataString(sba.UserName), _
                                      Uri.EscapeDataString(sba.Password))
            If SinceDateModified.Equals(Nothing) = False Then
                sPostData &= String.Format("&dateTime={0:yyyy-MM-dd HH:mm:ss}", SinceDateModified)
            End If
            sPostData &= String.Format("&activityId={0}", ActivityId)

            Logger.LogEvent(MaskPasswords(sPostData))

            Dim client As New Net.WebClient()
            client.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
            sba.MessageFunction("Resulting Request Headers: ")
            sba.MessageFunction(client.Headers.ToString)

            Dim sUri As String = sba.SportsBookerURI

            sba.MessageFunction(String.Format("Uploading to {0} - {1} bytes...", sUri & "?" & MaskPasswords(sPostData), sPostData.Length))
            Dim response As String = client.DownloadString(sUri & "?" & sPostData)
            sba.MessageFunction(String.Format("\n{1} Bytes in Response received was {0}", response, response.Length))

            sba.anyErrors = GetErrors(response)
            If sba.anyErrors.Count > 0 Then
                Logger.Log(sba.anyErrors.Count & " errors :( " & sba.anyErrors(0).Description)
                Return Nothing
            End If

            ' Sessions may arrive as an areaActivitySessions list or as single areaActivitySession
            ' elements, and both add to the same list.
            If ConvertResponseToObjects(response, GetAttendance, New AreaActivitySession) Then
            End If

        Catch ex As Exception
            If sba.anyErrors Is Nothing Then
                sba.anyErrors = New List(Of [Error])
            End If
            sba.anyErrors.Add(New [Error]("Internal Exception: " & ex.Message & " - " & ex.StackTrace.ToString()))
            GetAttendance = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Records attendance for one booking and returns the booking the service sends back. It
    ''' returns Nothing when the reply reports errors, and also when the reply parses but carries no
    ''' booking entry, because the Try block then ends without assigning the result.
    ''' </summary>
    Public Shared Function UpdateAttendance(ByRef sba As sportBookerArgs, userId As Integer, userEmail As String,
                                            userMembershipNumber As String, bookingId As Integer, attendance As Integer,
                                            note As String, simpleResponse As String) As Booking
        Try
            Dim myBookingResponse As New Booking

            Dim sPostData As String

            ' Every string argument passes through Uri.EscapeDataString, which throws on Nothing,
            ' so email, membership number, note and simpleResponse must all be non-Nothing. The
            ' integers are formatted directly.
            sPostData = "webService={0}&username={1}&password={2}&userId={3}&userEmail={4}&userMembershipNumber={5}&bookingId={6}&attendance={7}&attendanceNote={8}&simpleResponse={9}"
            sPostData = String.Format(sPostData, _
                                      Uri.EscapeDataString(updateAttendanceUri), _
                                      Uri.EscapeDataString(sba.UserName), _
                                      Uri.EscapeDataString(sba.Password),
                                      userId, Uri.EscapeDataString(userEmail), Uri.EscapeDataString(userMembershipNumber),
                                      bookingId, attendance, Uri.EscapeDataString(note), Uri.EscapeDataString(simpleResponse))
            Logger.LogEvent(MaskPasswords(sPostData))

            Dim client As New Net.WebClient()
            client.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
            sba.MessageFunction("Resulting Request Headers: ")
            sba.MessageFunction(client.Headers.ToString)

            Dim sUri As String = sba.SportsBookerURI

            sba.MessageFunction(String.Format("Uploading to {0} - {1} bytes...", sUri & "?" & MaskPasswords(sPostData), sPostData.Length))
            Dim response As String = client.DownloadString(sUri & "?" & sPostData)
            sba.MessageFunction(String.Format("\n{1} Bytes in Response received was {0}", response, response.Length))

            sba.anyErrors = GetErrors(response)
            If sba.anyErrors.Count > 0 Then
                Logger.Log(sba.anyErrors.Count & " errors :( " & sba.anyErrors(0).Description)
                Return Nothing
            End If

            ' With no list, ConvertResponseToObjects fills myBookingResponse from the first
            ' booking element, or from the first child of a bookings element, and returns True at
            ' once.
            If ConvertResponseToObjects(response, Nothing, myBookingResponse) Then
                Return myBookingResponse
            End If

        Catch ex As Exception
            If sba.anyErrors Is Nothing Then
                sba.anyErrors = New List(Of [Error])
            End If
            sba.anyErrors.Add(New [Error]("Internal Exception: " & ex.Message & " - " & ex.StackTrace.ToString()))
            UpdateAttendance = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fetches activities changed since the given time, following the same request and error
    ''' pattern as GetActivityPriceBands. Entries come from the activities element.
    ''' </summary>
    Public Shared Function GetActivities(ByRef sba As sportBookerArgs, SinceDateModified As DateTime) As List(Of Activity)
        Try
            GetActivities = New List(Of Activity)
            Dim sPostData As String

            ' The fourth argument has no placeholder, and String.Format ignores it. The time is
            ' only sent through the conditional append below.
            sPostData = String.Format("webService={0}&username={1}&password={2}", _
                                      Uri.EscapeDataString(getActivitiesUri), _
                                      Uri.EscapeDataString(sba.UserName), _
                                      Uri.EscapeDataString(sba.Password),
                                      SinceDateModified)
            If SinceDateModified.Equals(Nothing) = False Then
                sPostData &= String.Format("&dateTime={0:yyyy-MM-dd HH:mm:ss}", SinceDateModified)
            End If

            Logger.LogEvent(MaskPasswords(sPostData))

            Dim client As New Net.WebClient()
            client.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
            sba.MessageFunction("Resulting Request Headers: ")
            sba.MessageFunction(client.Headers.ToString)

            Dim sUri As String = sba.SportsBookerURI

            sba.MessageFunction(String.Format("Uploading to {0} - {1} bytes...", sUri & "?" & MaskPasswords(sPostData), sPostData.Length))
            Dim response As String = client.DownloadString(sUri & "?" & sPostData)
            sba.MessageFunction(String.Format("\n{1} Bytes in Response received was {0}", response, response.Length))

            sba.anyErrors = GetErrors(response)
            If sba.anyErrors.Count > 0 Then
                Logger.Log(sba.anyErrors.Count & " errors :( " & sba.anyErrors(0).Description)
                Return Nothing
            End If

            If ConvertResponseToObjects(response, GetActivities, New Activity) Then
            End If

        Catch ex As Exception
            If sba.anyErrors Is Nothing Then
                sba.anyErrors = New List(Of [Error])
            End If
            sba.anyErrors.Add(New [Error]("Internal Exception: " & ex.Message & " - " & ex.StackTrace.ToString()))
            GetActivities = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists payment methods. The request carries only the operation and the credentials, and the
    ''' entries come from the paymentMethods element.
    ''' </summary>
    Public Shared Function GetPayments(ByRef sba As sportBookerArgs) As List(Of PaymentMethod)
        Try
            GetPayments = New List(Of PaymentMethod)
            Dim sPostData As String

            sPostData = String.Format("webService={0}&username={1}&password={2}", _
                                      Uri.EscapeDataString(getPaymentsUri), _
                                      Uri.EscapeDataString(sba.UserName), _
                                      Uri.EscapeDataString(sba.Password))

            Logger.LogEvent(MaskPasswords(sPostData))

            Dim client As New Net.WebClient()
            client.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
            sba.MessageFunction("Resulting Request Headers: ")
            sba.MessageFunction(client.Headers.ToString)

            Dim sUri As String = sba.SportsBookerURI

            sba.MessageFunction(String.Format("Uploading to {0} - {1} bytes...", sUri & "?" & MaskPasswords(sPostData), sPostData.Length))
            Dim response As String = client.DownloadString(sUri & "?" & sPostData)
            sba.MessageFunction(String.Format("\n{1} Bytes in Response received was {0}", response, response.Length))

            sba.anyErrors = GetErrors(response)
            If sba.anyErrors.Count > 0 Then
                Logger.Log(sba.anyErrors.Count & " errors :( " & sba.anyErrors(0).Description)
                Return Nothing
            End If

            If ConvertResponseToObjects(response, GetPayments, New PaymentMethod) Then
            End If

        Catch ex As Exception
            If sba.anyErrors Is Nothing Then
                sba.anyErrors = New List(Of [Error])
            End If
            sba.anyErrors.Add(New [Error]("Internal Exception: " & ex.Message & " - " & ex.StackTrace.ToString()))
            GetPayments = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Checks out an order and returns it with its bookings. Payment method ids and values are each
    ''' joined with the separator into one parameter, and the ByRef simpleResponse is only read.
    ''' Returns Nothing on reported errors or an exception. If the reply has no order element, it
    ''' returns an empty Order whose Bookings list is never set.
    ''' </summary>
    Public Shared Function GetCheckout(ByRef sba As sportBookerArgs, userId As Integer, userEmail As String, userMembershipNumber As String,
                                       orderId As Integer, operatorName As String, paymentMethodId As List(Of String),
                                       paymentValue As List(Of String), bookingReference As String, transactionDescription As String,
                                       ByRef simpleResponse As String) As Order
        Try
            Dim sPostData As String

            sPostData = "webService={0}&username={1}&password={2}&userId={3}&userEmail={4}&userMembershipNumber={5}&orderId={6}&operatorName={7}&paymentMethodId={8}&paymentValue={9}&bookingReference={10}&transactionDescription={11}&simpleResponse={12}"
            ' Integers are converted with CStr and escaped like the strings. paymentMethodId and
            ' paymentValue must be non-Nothing lists, and an empty list joins to an empty
            ' parameter value.
            sPostData = String.Format(sPostData, _
                                      Uri.EscapeDataString(getCheckoutUri), _
                                      Uri.EscapeDataString(sba.UserName), _
                                      Uri.EscapeDataString(sba.Password),
                                      Uri.EscapeDataString(CStr(userId)), Uri.EscapeDataString(userEmail), Uri.EscapeDataString(userMembershipNumber),
                                      Uri.EscapeDataString(CStr(orderId)), Uri.EscapeDataString(operatorName),
                                      Uri.EscapeDataString(String.Join(char_seperator, paymentMethodId.ToArray())),
                                      Uri.EscapeDataString(String.Join(char_seperator, paymentValue.ToArray())),
                                      Uri.EscapeDataString(bookingReference), Uri.EscapeDataString(transactionDescription),
                                      Uri.EscapeDataString(simpleResponse))

            Logger.LogEvent(MaskPasswords(sPostData))

            Dim client As New Net.WebClient()
            client.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
            sba.MessageFunction("Resulting Request Headers: ")
            sba.MessageFunction(client.Headers.ToString)

            Dim sUri As String = sba.SportsBookerURI

            sba.MessageFunction(String.Format("Uploading to {0} - {1} bytes...", sUri & "?" & MaskPasswords(sPostData), sPostData.Length))
            Dim response As String = client.DownloadString(sUri & "?" & sPostData)
            sba.MessageFunction(String.Format("\n{1} Bytes in Response received was {0}", response, response.Length))

            sba.anyErrors = GetErrors(response)
            If sba.anyErrors.Count > 0 Then
                Logger.Log(sba.anyErrors.Count & " errors :( " & sba.anyErrors(0).Description)
                Return Nothing
            End If

            GetCheckout = New Order
            ' The order element fills the Order, including any bookings nested inside it. The next
            ' step replaces that list with one built from the reply's top-level booking or
            ' bookings elements, so the nested bookings do not survive.
            If ConvertResponseToObjects(response, Nothing, GetCheckout) Then
                GetCheckout.Bookings = New List(Of Booking)
                If ConvertResponseToObjects(response, GetCheckout.Bookings, New Booking) Then
                End If
            End If

        Catch ex As Exception
            If sba.anyErrors Is Nothing Then
                sba.anyErrors = New List(Of [Error])
            End If
            sba.anyErrors.Add(New [Error]("Internal Exception: " & ex.Message & " - " & ex.StackTrace.ToString()))
            GetCheckout = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Removes one item from an order and returns the updated order parsed from the reply's order
    ''' element. With no such element it returns an empty Order, and on reported errors it returns
    ''' Nothing.
    ''' </summary>
    Public Shared Function DelOrderItem(ByRef sba As sportBookerArgs, userId As Integer, userEmail As String, userMembershipNumber As String,
                                        orderId As Integer, orderItemId As Integer, ByRef simpleResponse As String) As Order
        Try
            Dim sPostData As String

            sPostData = "webService={0}&username={1}&password={2}&userId={3}&userEmail={4}&userMembershipNumber={5}&orderId={6}&orderItemId={7}&simpleResponse={8}"
            sPostData = String.Format(sPostData, _
                                      Uri.EscapeDataString(delOrderItemUri), _
                                      Uri.EscapeDataString(sba.UserName), _
                                      Uri.EscapeDataString(sba.Password),
                                      Uri.EscapeDataString(CStr(userId)), Uri.EscapeDataString(userEmail), Uri.EscapeDataString(userMembershipNumber),
                                      Uri.EscapeDataString(CStr(orderId)), Uri.EscapeDataString(CStr(orderItemId)),
                                      Uri.EscapeDataString(simpleResponse))

            Logger.LogEvent(MaskPasswords(sPostData))

            Dim client As New Net.WebClient()
            client.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
            sba.MessageFunction("Resulting Request Headers: ")
            sba.MessageFunction(client.Headers.ToString)

            Dim sUri As String = sba.SportsBookerURI

            sba.MessageFunction(String.Format("Uploading to {0} - {1} bytes...", sUri & "?" & MaskPasswords(sPostData), sPostData.Length))
            Dim response As String = client.DownloadString(sUri & "?" & sPostData)
            sba.MessageFunction(String.Format("\n{1} Bytes in Response received was {0}", response, response.Length))

            sba.anyErrors = GetErrors(response)
            If sba.anyErrors.Count > 0 Then
                Logger.Log(sba.anyErrors.Count & " errors :( " & sba.anyErrors(0).Description)
                Return Nothing
            End If

            DelOrderItem = New Order
            If ConvertResponseToObjects(response, Nothing, DelOrderItem) Then
            End If

        Catch ex As Exception
            If sba.anyErrors Is Nothing Then
                sba.anyErrors = New List(Of [Error])
            End If
            sba.anyErrors.Add(New [Error]("Internal Exception: " & ex.Message & " - " & ex.StackTrace.ToString()))
            DelOrderItem = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Adds an item to an order with all its options and returns the order from the reply. The
    ''' multi-valued inputs (group member names and price bands, product ids and quantities) are
    ''' joined with the separator, so each list must be non-Nothing. Any string parameter left as
    ''' Nothing makes EscapeDataString throw, which lands in the catch.
    ''' </summary>
    Public Shared Function AddOrderItem(ByRef sba As sportBookerArgs, userId As Integer, userEmail As String, userMembershipNumber As String,
                                        orderId As Integer, areaActivitySessionId As String, consecutiveOccurences As Integer, Quantity As Integer,
                                        groupMemberNames As List(Of String), groupMemberPriceBandIds As List(Of Integer),
                                        opponentId As Integer, opponentEmail As String, opponentMembershipNumber As String,
                                        guestName As String, guestEmail As String, bookingNote As String,
                                        productId As List(Of String), productQuantity As List(Of String),
                                        costOverride As Double, costOverrideNote As String, vouchercode As String, voucherSecurityCode As String) As Order
        Try
            ' Price band ids are turned into strings so they can be joined like the other lists.
            ' For example, {2, 7} becomes 2|7, and since this join is not escaped below, it
            ' appears in the query as 2|7.
            Dim priceBandIds As List(Of String) = groupMemberPriceBandIds.Select(Function(id) id.ToString()).ToList()
            Dim sPostData As String

            sPostData = "webService={0}&username={1}&password={2}&userId={3}&userEmail={4}&userMembershipNumber={5}&orderId={6}&areaActivitySessionId={7}&consecutiveOccurences={8}&quantity={9}&groupMemberNames={10}&groupMemberPriceBandIds={11}&opponentId={12}&opponentEmail={13}&opponentMembershipNumber={14}&guestName={15}&guestEmail={16}&bookingNote={17}&productId={18}&productQuantity={19}&costOverride={20}&costOverrideNote={21}&voucherCode={22}&voucherSecurityCode={23}"
            ' A consecutiveOccurences of 0 or less sends an empty value. costOverride goes through
            ' CStr, which follows the current culture, so 12.5 is sent as 12,5 wherever the
            ' decimal separator is a comma.
            sPostData = String.Format(sPostData, _
                                      Uri.EscapeDataString(addOrderItemUri), _
                                      Uri.EscapeDataString(sba.UserName), _
                                      Uri.EscapeDataString(sba.Password),
                                      Uri.EscapeDataString(CStr(userId)), Uri.EscapeDataString(userEmail), Uri.EscapeDataString(userMembershipNumber),
                                      Uri.EscapeDataString(CStr(orderId)), Uri.EscapeDataString(areaActivitySessionId),
                                      IIf(consecutiveOccurences > 0, Uri.EscapeDataString(CStr(consecutiveOccurences)), String.Empty),
                                      Uri.EscapeDataString(CStr(Quantity)),
                                      Uri.EscapeDataString(String.Join(char_seperator, groupMemberNames.ToArray())),
                                      String.Join(char_seperator, priceBandIds.ToArray()),
                                      Uri.EscapeDataString(CStr(opponentId)), Uri.EscapeDataString(opponentEmail), Uri.EscapeDataString(opponentMembershipNumber),
                                      Uri.EscapeDataString(guestName), Uri.EscapeDataString(guestEmail), Uri.EscapeDataString(bookingNote),
                                      Uri.EscapeDataString(String.Join(char_seperator, productId.ToArray())),
                                      Uri.EscapeDataString(String.Join(char_seperator, productQuantity.ToArray())),
                                      Uri.EscapeDataString(CStr(costOverride)), Uri.EscapeDataString(costOverrideNote),
                                      Uri.EscapeDataString(vouchercode), Uri.EscapeDataString(voucherSecurityCode))
            Logger.LogEvent(MaskPasswords(sPostData))

            Dim client As New Net.WebClient()
            client.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
            sba.MessageFunction("Resulting Request Headers: ")
            sba.MessageFunction(client.Headers.ToString)

            Dim sUri As String = sba.SportsBookerURI

            sba.MessageFunction(String.Format("Uploading to {0} - {1} bytes...", sUri & "?" & MaskPasswords(sPostData), sPostData.Length))
            ' Writes the masked URL to the console as well as to MessageFunction.
            Console.WriteLine(sUri & "?" & MaskPasswords(sPostData))
            Dim response As String = client.DownloadString(sUri & "?" & sPostData)
            sba.MessageFunction(String.Format("\n{1} Bytes in Response received was {0}", response, response.Length))

            sba.anyErrors = GetErrors(response)
            If sba.anyErrors.Count > 0 Then
                Logger.Log(sba.anyErrors.Count & " errors :( " & sba.anyErrors(0).Description)
                Return Nothing
            End If

            AddOrderItem = New Order
            If ConvertResponseToObjects(response, Nothing, AddOrderItem) Then
            End If

        Catch ex As Exception
            If sba.anyErrors Is Nothing Then
                sba.anyErrors = New List(Of [Error])
            End If
            sba.anyErrors.Add(New [Error]("Internal Exception: " & ex.Message & " - " & ex.StackTrace.ToString()))
            AddOrderItem = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fetches orders for a user: one order, or, when orderId is 0 or less, the request carries an
    ''' empty orderId parameter. Returns Nothing both on errors and when the reply holds no order
    ''' element, unlike the list getters that return an empty list.
    ''' </summary>
    Public Shared Function GetOrder(ByRef sba As sportBookerArgs, userId As Integer, userEmail As String, userMembershipNumber As String, orderId As Integer) As List(Of Order)
        Try
            Dim sPostData As String

            sPostData = "webService={0}&username={1}&password={2}&userId={3}&userEmail={4}&userMembershipNumber={5}&orderId={6}"
            ' IIf returns an Object, so CStr turns orderId 15 into 15 and a non-positive id into
            ' an empty string before escaping.
            sPostData = String.Format(sPostData, _
                                      Uri.EscapeDataString(getOrderUri), _
                                      Uri.EscapeDataString(sba.UserName), _
                                      Uri.EscapeDataString(sba.Password),
                                      Uri.EscapeDataString(CStr(userId)), Uri.EscapeDataString(userEmail), Uri.EscapeDataString(userMembershipNumber),
                                      Uri.EscapeDataString(CStr(IIf(orderId > 0, orderId, String.Empty))))

            Logger.LogEvent(MaskPasswords(sPostData))

            Dim client As New Net.WebClient()
            client.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
            sba.MessageFunction("Resulting Request Headers: ")
            sba.MessageFunction(client.Headers.ToString)

            Dim sUri As String = sba.SportsBookerURI

            sba.MessageFunction(String.Format("Uploading to {0} - {1} bytes...", sUri & "?" & MaskPasswords(sPostData), sPostData.Length))
            Dim response As String = client.DownloadString(sUri & "?" & sPostData)
            sba.MessageFunction(String.Format("\n{1} Bytes in Response received was {0}", response, response.Length))

            sba.anyErrors = GetErrors(response)
            If sba.anyErrors.Count > 0 Then
                Logger.Log(sba.anyErrors.Count & " errors :( " & sba.anyErrors(0).Description)
                Return Nothing
            End If

            GetOrder = New List(Of Order)
            ' Each top-level order element becomes one Order, and ConvertResponseToObjects returns
            ' True only when at least one was added.
            If ConvertResponseToObjects(response, GetOrder, New Order) Then
                Return GetOrder
            End If

            Return Nothing

        Catch ex As Exception
            If sba.anyErrors Is Nothing Then
                sba.anyErrors = New List(Of [Error])
            End If
            sba.anyErrors.Add(New [Error]("Internal Exception: " & ex.Message & " - " & ex.StackTrace.ToString()))
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fetches bookable sessions for a number of days starting at myDate, optionally for one
    ''' activity; an activityId of 0 or less sends an empty value. Like GetOrder, it returns Nothing
    ''' when no sessions are parsed.
    ''' </summary>
    Public Shared Function GetAvailability(ByRef sba As sportBookerArgs, userId As Integer, userEmail As String, userMembershipNumber As String,
                                           myDate As DateTime, days As Integer, activityId As Integer) As List(Of AreaActivitySession)
        Try
            Dim sPostData As String

            ' The date is formatted by its placeholder and is not passed through EscapeDataString,
            ' so its space and colons reach the query unescaped.
            sPostData = "webService={0}&username={1}&password={2}&userId={3}&userEmail={4}&userMembershipNumber={5}&dateTime={6:yyyy-MM-dd HH:mm:ss}&days={7}&activityId={8}"
            sPostData = String.Format(sPostData, _
                                      Uri.EscapeDataString(getAvailabilityUri), _
                                      Uri.EscapeDataString(sba.UserName), _
                                      Uri.EscapeDataString(sba.Password),
                                      Uri.EscapeDataString(CStr(userId)), Uri.EscapeDataString(userEmail), Uri.EscapeDataString(userMembershipNumber),
                                      myDate, Uri.EscapeDataString(CStr(days)),
                                      Uri.EscapeDataString(CStr(IIf(activityId > 0, activityId, String.Empty))))

            Logger.LogEvent(MaskPasswords(sPostData))

            Dim client As New Net.WebClient()
            client.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
            sba.MessageFunction("Resulting Request Headers: ")
            sba.MessageFunction(client.Headers.ToString)

            Dim sUri As String = sba.SportsBookerURI

            sba.MessageFunction(String.Format("Uploading to {0} - {1} bytes...", sUri & "?" & MaskPasswords(sPostData), sPostData.Length))
            Dim response As String = client.DownloadString(sUri & "?" & sPostData)
            sba.MessageFunction(String.Format("\n{1} Bytes in Response received was {0}", response, response.Length))

            sba.anyErrors = GetErrors(response)
            If sba.anyErrors.Count > 0 Then
                Logger.Log(sba.anyErrors.Count & " errors :( " & sba.anyErrors(0).Description)
                Return Nothing
            End If

            GetAvailability = New List(Of AreaActivitySession)
            ' Sessions may come as an areaActivitySessions list or as separate areaActivitySession
            ' elements, and both feed this list.
            If ConvertResponseToObjects(response, GetAvailability, New AreaActivitySession) Then
                Return GetAvailability
            End If

            Return Nothing

        Catch ex As Exception
            If sba.anyErrors Is Nothing Then
                sba.anyErrors = New List(Of [Error])
            End If
            sba.anyErrors.Add(New [Error]("Internal Exception: " & ex.Message & " - " & ex.StackTrace.ToString()))
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' A payment method as listed by GetPayments. The string constructor parses a whole reply and
    ''' fills this instance from the first paymentMethods entry.
    ''' </summary>
    Public Class PaymentMethod
        Property Id As Integer
        Property Name As String
        Property Code As String

        Public Sub New()

        End Sub

        Public Sub New(xmlResponseData As String)
            ConvertResponseToObjects(xmlResponseData, Nothing, Me)
        End Sub
    End Class

    ''' <summary>
    ''' An order as returned by the order and checkout calls. OrderItems and Bookings are filled
    ''' from nested lists by SetPropertiesFromXML, which appends to an existing list rather than
    ''' replacing it.
    ''' </summary>
    Public Class Order
        Property Id As String
        Property CheckoutDate As DateTime
        Property CreatedDate As DateTime
        Property ModifiedDate As DateTime
        Property User As User
        Property OrderItems As List(Of OrderItem)
        Property Bookings As List(Of Booking)

        Public Sub New()

        End Sub

        Public Sub New(xmlResponseData As String)
            ConvertResponseToObjects(xmlResponseData, Nothing, Me)
        End Sub
    End Class

    ''' <summary>
    ''' Filled from the userImage element of an UpdateUserImage reply.
    ''' </summary>
    Public Class UserImage
        Property UserId As Integer
        Property Filename As String
    End Class

    Public Class Voucher
        Property Id As Integer
        Property Name As String
    End Class

    Public Class Discount
        Property Id As Integer
        Property Name As String
    End Class

    ''' <summary>
    ''' Products appear nested in sessions, bookings and order items. ConsecutiveSessions is filled
    ''' entry by entry from the children of its element.
    ''' </summary>
    Public Class Product
        Property Id As Integer
        Property Name As String
        Property Availability As Integer
        Property MinimumQuantity As Integer
        Property MaximumQuantity As Integer
        Property ConsecutiveSessions As List(Of ConsecutiveSession)
        Property Quantity As Integer
    End Class

    Public Class ConsecutiveSession
        Property Sessions As Integer
        Property Cost As Double
    End Class

    ''' <summary>
    ''' One line of an order. Note is typed Object, so the default case of SetPropertiesFromXML
    ''' stores the element text there as a String.
    ''' </summary>
    Public Class OrderItem
        Property Id As String
        Property AreaActivity As AreaActivity
        Property Product As Product
        Property Discount As Discount
        Property Voucher As Voucher
        Property StartDateTime As DateTime
        Property EndDateTime As DateTime
        Property Occurences As Integer
        Property Number As Integer
        Property Cost As Double
        Property Quantity As Integer
        Property Note As Object
        Property Opponent As User
        Property MembershipNumber As String
        Property OtherName As String
        Property OtherEmail As String
        Property GroupMemberNames As String
        Property ParentOrderItemId As Integer
        Property OrderDependencyId As Integer
        Property CreatedDate As DateTime
        Property ModifiedDate As DateTime
        Property GposLineRef As Short

        ''' <summary>
        ''' GposLineRef is excluded, and every other readable property goes through
        ''' ConvertObjectToPostData with no prefix. A nested object that is not Nothing cannot be
        ''' turned into a string, so the result is only non-empty while AreaActivity, Product,
        ''' Discount, Voucher and Opponent are Nothing.
        ''' </summary>
        Public ReadOnly Property PostData As String
            Get
                Dim oNotIncluded As New List(Of String)
                oNotIncluded.Add("GposLineRef")
                Return ConvertObjectToPostData(Me, "", oNotIncluded)
            End Get
        End Property

        Public Sub New()

        End Sub

        Public Sub New(xmlResponseData As String)
            ConvertResponseToObjects(xmlResponseData, Nothing, Me)
        End Sub
    End Class

    ''' <summary>
    ''' A booking. As a top-level element it is read by UpdateAttendance and GetCheckout, and nested
    ''' under a user it fills User.Bookings. PriceBand, User and Opponent are separate nested
    ''' objects, and SetPropertiesFromXML chooses between User and Opponent by property name.
    ''' </summary>
    Public Class Booking
        Property Id As Integer
        Property Reference As String
        Property PriceBand As PriceBand
        Property User As User
        Property StartDateTime As DateTime
        Property EndDateTime As DateTime
        Property Occurences As Integer
        Property Number As Integer
        Property Lead As Integer
        Property GroupId As Integer
        Property Note As String
        Property Opponent As User
        Property OtherName As String
        Property OtherEmail As String
        Property Standby As Integer
        Property Attendance As Integer
        Property AttendanceNote As String
        Property OrderItemId As Integer
        Property CreatedDate As DateTime
        Property ModifiedDate As DateTime
        Property Products As List(Of Product)
        Property AreaActivity As AreaActivity

        ''' <summary>
        ''' No exclusions and no prefix, so every readable property is sent under its own name, with
        ''' the same limit on nested objects as OrderItem.PostData.
        ''' </summary>
        Public ReadOnly Property PostData As String
            Get
                Dim oNotIncluded As New List(Of String)
                Return ConvertObjectToPostData(Me, "", oNotIncluded)
            End Get
        End Property

        Public Sub New()

        End Sub

        Public Sub New(xmlResponseData As String)
            ConvertResponseToObjects(xmlResponseData, Nothing, Me)
        End Sub
    End Class

    ''' <summary>
    ''' One bookable slot, returned by GetAvailability and GetAttendance. An element named Date maps
    ''' to the bracketed [Date] property, and the nested activity, area, instructor, products and
    ''' bookings become objects or lists.
    ''' </summary>
    Public Class AreaActivitySession
        Property Id As String
        Property [Date] As DateTime
        Property StartTime As String
        Property EndTime As String
        Property PrimaryAvailability As Integer
        Property StandbyAvailability As Integer
        Property Cost As Double
        Property Activity As Activity
        Property Area As Area
        Property Instructor As Instructor
        Property AreaActivity As AreaActivity
        Property Products As List(Of Product)
        Property Bookings As List(Of Booking)

        Public ReadOnly Property PostData As String
            Get
                Dim oNotIncluded As New List(Of String)
                Return ConvertObjectToPostData(Me, "", oNotIncluded)
            End Get
        End Property

        Public Sub New()

        End Sub

        Public Sub New(xmlResponseData As String)
            ConvertResponseToObjects(xmlResponseData, Nothing, Me)
        End Sub
    End Class

    Public Class ActivityType
        Property Id As Integer
        Property Name As String
        Property Description As String
    End Class

    Public Class Activity
        Property Id As Integer
        Property Name As String
        Property DisplayName As String
        Property ActivityType As ActivityType
        Property Participants As Integer
        Property Fixed As Integer
        Property OneClickBooking As Integer
        Property AllowMultipleBooking As Integer
        Property AllowOpponent As Integer
        Property AllowBookingOccurences As Integer
        Property AllowBookingOccurencesMinimum As Integer
        Property StandbyParticipants As Integer
        Property StandbyDescription As String
        Property OverbookParticipants As Integer
        Property GroupParticipants As Integer
        Property GroupDescription As String
        Property AvailabilityDisplayPercentage As Integer
        Property AllowNote As Integer
        Property MandatoryNote As Integer
        Property NoteLabel As String
        Property GuestSupplement As Integer
        Property GuestPeakSupplement As Integer
        Property Duration As Integer
        Property Description As String
        Property BookingNoticePeriod As Integer
        Property Live As Integer
        Property ModifiedDate As DateTime
        Property CreatedDate As DateTime
    End Class

    ''' <summary>
    ''' Has both AreaId/AreaName and Id/Name. An element named Id or Name fills the latter directly,
    ''' and the prefixed properties are only filled when the reply sends AreaId or AreaName.
    ''' </summary>
    Public Class Area
        Property AreaId As Integer
        Property AreaName As String
        Property Id As Integer
        Property Name As String
    End Class

    ''' <summary>
    ''' Has only prefixed names, so the second lookup in SetPropertiesFromXML maps an element Id to
    ''' InstructorId and Name to InstructorName.
    ''' </summary>
    Public Class Instructor
        Property InstructorId As Integer
        Property InstructorName As String
    End Class

    ''' <summary>
    ''' Reached from sessions, order items and bookings alike, and its own Activity and Area are
    ''' filled recursively.
    ''' </summary>
    Public Class AreaActivity
        Property AreaActivityId As Integer
        Property Level As String
        Property [Event] As Integer
        Property Location As String
        Property StartDate As DateTime
        Property EndDate As DateTime
        Property StartTime As String
        Property Duration As String
        Property Occurences As Integer
        Property Participants As Integer
        Property StandbyParticipants As Integer
        Property StandbyDescription As String
        Property EnableGroupBookings As Integer
        Property GroupParticipants As Integer
        Property GroupDescription As String
        Property Id As Integer
        Property Activity As Activity
        Property Area As Area
    End Class

    ''' <summary>
    ''' A membership type from GetMemberships, or one nested in a user. A top-level user element has
    ''' its Membership child skipped, while users read from a users list or nested elsewhere keep
    ''' it.
    ''' </summary>
    Public Class Membership
        Property Id As Integer
        Property Name As String
        Property Level As Integer
        Property AnnualFee As Double
        Property MonthlySubscription As Double
        Property AllowUpgrade As Integer
        Property ModifiedDate As DateTime
        Property CreatedDate As DateTime

        ''' <summary>
        ''' Uses the same user prefix as User.PostData, so fields go out as userId, userName and so
        ''' on.
        ''' </summary>
        Public ReadOnly Property PostData As String
            Get
                Dim oNotIncluded As New List(Of String)
                Return ConvertObjectToPostData(Me, "user", oNotIncluded)
            End Get
        End Property

        Public Sub New()

        End Sub

        Public Sub New(xmlResponseData As String)
            ConvertResponseToObjects(xmlResponseData, Nothing, Me)
        End Sub
    End Class

    Public Class PriceBand
        Property Id As Integer
        Property Level As Integer
        Property Name As String
    End Class

    Public Class Userlevel
        Property Id As Integer
        Property Name As String
    End Class

    Public Class PaymentStatus
        Property Active As Integer
    End Class

    ''' <summary>
    ''' A member record. Name in the reply maps to DisplayName, and the read-only MembershipId is
    ''' derived from Membership, so an element of that name is only logged.
    ''' </summary>
    Public Class User
        Property Id As Integer
        Property FirstName As String
        Property LastName As String
        Property DisplayName As String
        Property Email As String
        Property Password As String
        Property MembershipNumber As String
        Property MembershipReference As String
        Property MembershipCode As String

        Property Address1 As String
        Property Address2 As String
        Property Address3 As String
        Property Address4 As String
        Property Address5 As String

        Property HomeTelephone As String
        Property MobileTelephone As String
        Property WorkTelephone As String
        Property EmergencyTelephone As String
        Property AcceptClubTerms As String
        Property AcceptSiteTerms As String
        Property PriceBandLevel As Integer
        ReadOnly Property MembershipId As Integer
            Get
                ' 0 when Membership is Nothing, as a single user element leaves it. PostData reads
                ' this property too, since only Membership itself is on its ignore list.
                If Me.Membership Is Nothing Then Return 0
                Return Me.Membership.Id
            End Get
        End Property
        Property DisclaimerCompleted As String
        Property DisclaimerReference As String
        Property Note As String
        Property UserLevel As Userlevel
        Property PriceBand As PriceBand
        Property Membership As Membership
        Property Bookings As List(Of Booking)
        Property PaymentStatus As PaymentStatus
        Property Postcode As String
        Property BirthDate As DateTime
        Property JoinedDate As DateTime
        Property RenewalDate As DateTime
        Property Disabled As String
        Property ModifiedDate As DateTime
        Property CreatedDate As DateTime

        ''' <summary>
        ''' Sends every field except these five under a user prefix; for example, FirstName A
        ''' becomes userFirstName=A. Id is left out so UpdateUser can append userId itself. Bookings
        ''' and PaymentStatus are not excluded and must be Nothing for a non-empty result, and
        ''' DateTime fields use the month-first format of ConvertObjectToPostData.
        ''' </summary>
        Public ReadOnly Property PostData As String
            Get
                Dim oNotIncluded As New List(Of String)
                oNotIncluded.Add("Id")
                oNotIncluded.Add("Disabled")
                oNotIncluded.Add("UserLevel")
                oNotIncluded.Add("PriceBand")
                oNotIncluded.Add("Membership")
                Return ConvertObjectToPostData(Me, "user", oNotIncluded)
            End Get
        End Property

        ''' <summary>
        ''' Fills this user from the first user entry of a whole reply; GetUser builds its result
        ''' this way.
        ''' </summary>
        Public Sub New(xmlResponseData As String)
            ConvertResponseToObjects(xmlResponseData, Nothing, Me)
        End Sub
        Public Sub New()

        End Sub
    End Class

    ''' <summary>
    ''' Creates a user from the PostData of myUser and, on success, fills the same object from the
    ''' reply's user element, so server-assigned values such as Id come back to the caller. Returns
    ''' False on reported errors, on an exception, or when the reply carries no user entry.
    ''' </summary>
    Public Shared Function AddUser(ByRef sba As sportBookerArgs, ByRef myUser As User) As Boolean
        Try
            Dim sPostData As String
            sPostData = String.Format("webService={0}&username={1}&password={2}&{3}", _
                                      Uri.EscapeDataString(addUserUri), _
                                      Uri.EscapeDataString(sba.UserName), _
                                      Uri.EscapeDataString(sba.Password),
                                      myUser.PostData)
            Logger.LogEvent(MaskPasswords(sPostData))

            Dim client As New Net.WebClient()
            client.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
            sba.MessageFunction("Resulting Request Headers: ")
            sba.MessageFunction(client.Headers.ToString)

            Dim sUri As String = sba.SportsBookerURI

            sba.MessageFunction(String.Format("Uploading to {0} - {1} bytes...", sUri & "?" & MaskPasswords(sPostData), sPostData.Length))
            Dim response As String = client.DownloadString(sUri & "?" & sPostData)
            sba.MessageFunction(String.Format("\n{1} Bytes in Response received was {0}", response, response.Length))

            sba.anyErrors = GetErrors(response)
            If sba.anyErrors.Count > 0 Then
                Logger.Log(sba.anyErrors.Count & " errors :( " & sba.anyErrors(0).Description)
                Return False
            End If

            ' A top-level user element leaves PriceBand, Membership and UserLevel untouched on
            ' myUser, because that case lists them as ignored names.
            If ConvertResponseToObjects(response, Nothing, myUser) Then
                Return True
            End If

            Return False

        Catch ex As Exception
            If sba.anyErrors Is Nothing Then
                sba.anyErrors = New List(Of [Error])
            End If
            sba.anyErrors.Add(New [Error]("Internal Exception: " & ex.Message & " - " & ex.StackTrace.ToString()))
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sends the fields of myUser plus its Id and, like AddUser, overwrites myUser with what the
    ''' reply returns. The raw reply is also passed to Logger.Log.
    ''' </summary>
    Public Shared Function UpdateUser(ByRef sba As sportBookerArgs, ByRef myUser As User) As Boolean
        Console.WriteLine("UpdateUser")
        Try
            Dim sPostData As String
            ' PostData omits Id, so userId is appended here. The integer concatenates as plain
            ' digits, so 42 gives &userId=42.
            sPostData = String.Format("webService={0}&username={1}&password={2}&{3}", _
                                      Uri.EscapeDataString(updateUserUri), _
                                      Uri.EscapeDataString(sba.UserName), _
                                      Uri.EscapeDataString(sba.Password),
                                      myUser.PostData & "&userId=" & myUser.Id)
            Logger.LogEvent(MaskPasswords(sPostData))

            Dim client As New Net.WebClient()
            client.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
            sba.MessageFunction("Resulting Request Headers: ")
            sba.MessageFunction(client.Headers.ToString)

            Dim sUri As String = sba.SportsBookerURI

            sba.MessageFunction(String.Format("Uploading to {0} - {1} bytes...", sUri & "?" & MaskPasswords(sPostData), sPostData.Length))
            Dim response As String = client.DownloadString(sUri & "?" & sPostData)
            sba.MessageFunction(String.Format("\n{1} Bytes in Response received was {0}", response, response.Length))
            Logger.Log(response)

            sba.anyErrors = GetErrors(response)
            If sba.anyErrors.Count > 0 Then
                Logger.Log(sba.anyErrors.Count & " errors :( " & sba.anyErrors(0).Description)
                Return False
            End If

            If ConvertResponseToObjects(response, Nothing, myUser) Then
                Return True
            End If

            Return False

        Catch ex As Exception
            If sba.anyErrors Is Nothing Then
                sba.anyErrors = New List(Of [Error])
            End If
            sba.anyErrors.Add(New [Error]("Internal Exception: " & ex.Message & " - " & ex.StackTrace.ToString()))
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Lists users changed since a given time, optionally filtered by membership number. Unlike the
    ''' other getters, the dateTime parameter is always sent, so a default DateTime asks from its
    ''' minimum value instead of being dropped. userMembershipNumber must not be Nothing.
    ''' </summary>
    Public Shared Function GetUsers(ByRef sba As sportBookerArgs, SinceDateModified As DateTime, userMembershipNumber As String) As List(Of User)
        Try
            Dim sPostData As String

            sPostData = String.Format("webService={0}&username={1}&password={2}&dateTime={3:yyyy-MM-dd HH:mm:ss}&userMembershipNumber={4}", _
                                      Uri.EscapeDataString(getUserUri), _
                                      Uri.EscapeDataString(sba.UserName), _
                                      Uri.EscapeDataString(sba.Password),
                                      SinceDateModified, Uri.EscapeDataString(userMembershipNumber))

            Logger.LogEvent(MaskPasswords(sPostData))

            Dim client As New Net.WebClient()
            client.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
            sba.MessageFunction("Resulting Request Headers: ")
            sba.MessageFunction(client.Headers.ToString)

            Dim sUri As String = sba.SportsBookerURI

            sba.MessageFunction(String.Format("Uploading to {0} - {1} bytes...", sUri & "?" & MaskPasswords(sPostData), sPostData.Length))
            Dim response As String = client.DownloadString(sUri & "?" & sPostData)
            sba.MessageFunction(String.Format("\n{1} Bytes in Response received was {0}", response, response.Length))

            sba.anyErrors = GetErrors(response)
            If sba.anyErrors.Count > 0 Then
                Logger.Log(sba.anyErrors.Count & " errors :( " & sba.anyErrors(0).Description)
                Return Nothing
            End If

            ' Users come from the children of a users element or from separate user elements, and
            ' the list is returned even when empty.
            GetUsers = New List(Of User)
            ConvertResponseToObjects(response, GetUsers, New User)
            Return GetUsers

        Catch ex As Exception
            If sba.anyErrors Is Nothing Then
                sba.anyErrors = New List(Of [Error])
            End If
            sba.anyErrors.Add(New [Error]("Internal Exception: " & ex.Message & " - " & ex.StackTrace.ToString()))
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Lists all membership types. The request carries only the credentials, and the entries come
    ''' from the memberships element.
    ''' </summary>
    Public Shared Function GetMemberships(ByRef sba As sportBookerArgs) As List(Of Membership)
        Try
            Dim sPostData As String
            sPostData = String.Format("webService={0}&username={1}&password={2}", _
                                      Uri.EscapeDataString(getMembershipUri), _
                                      Uri.EscapeDataString(sba.UserName), _
                                      Uri.EscapeDataString(sba.Password))

            Logger.LogEvent(MaskPasswords(sPostData))

            Dim client As New Net.WebClient()
            client.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
            sba.MessageFunction("Resulting Request Headers: ")
            sba.MessageFunction(client.Headers.ToString)

            Dim sUri As String = sba.SportsBookerURI

            sba.MessageFunction(String.Format("Uploading to {0} - {1} bytes...", sUri & "?" & MaskPasswords(sPostData), sPostData.Length))
            Dim response As String = client.DownloadString(sUri & "?" & sPostData)
            sba.MessageFunction(String.Format("\n{1} Bytes in Response received was {0}", response, response.Length))

            sba.anyErrors = GetErrors(response)
            If sba.anyErrors.Count > 0 Then
                Logger.Log(sba.anyErrors.Count & " errors :( " & sba.anyErrors(0).Description)
                Return Nothing
            End If

            GetMemberships = New List(Of Membership)
            ConvertResponseToObjects(response, GetMemberships, New Membership)
            Return GetMemberships

        Catch ex As Exception
            If sba.anyErrors Is Nothing Then
                sba.anyErrors = New List(Of [Error])
            End If
            sba.anyErrors.Add(New [Error]("Internal Exception: " & ex.Message & " - " & ex.StackTrace.ToString()))
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns an empty User, not Nothing, when the reply has no user element. PriceBand,
    ''' Membership and UserLevel stay Nothing on the result, so its MembershipId is 0.
    ''' </summary>
    Public Shared Function GetUser(ByRef sba As sportBookerArgs, userId As Integer, userEmail As String, userMembershipNumber As String) As User
        Try
            Dim sPostData As String
            Dim sResponse As String
            ' Nothing is turned into an empty string because Uri.EscapeDataString throws
            ' ArgumentNullException on Nothing. userId is always sent, so 0 goes out as userId=0.
            If userEmail Is Nothing Then
                userEmail = String.Empty
            End If
            If userMembershipNumber Is Nothing Then
                userMembershipNumber = String.Empty
            End If
            sPostData = "webService={0}&username={1}&password={2}&userId={3}&userEmail={4}&userMembershipNumber={5}"
            sPostData = String.Format(sPostData, _
                                      Uri.EscapeDataString(getUserUri), _
                                      Uri.EscapeDataString(sba.UserName), _
                                      Uri.EscapeDataString(sba.Password),
                                      userId, Uri.EscapeDataString(userEmail), Uri.EscapeDataString(userMembershipNumber))

            Logger.LogEvent(MaskPasswords(sPostData))

            Dim client As New Net.WebClient()
            client.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
            sba.MessageFunction("Resulting Request Headers: ")
            sba.MessageFunction(client.Headers.ToString)

            Dim sUri As String = sba.SportsBookerURI

            sba.MessageFunction(String.Format("Uploading to {0} - {1} bytes...", sUri & "?" & MaskPasswords(sPostData), sPostData.Length))
            sResponse = client.DownloadString(sUri & "?" & sPostData)
            sba.MessageFunction(String.Format("\n{1} Bytes in Response received was {0}", sResponse, sResponse.Length))
            Logger.LogEvent(sResponse)

            sba.anyErrors = GetErrors(sResponse)
            If sba.anyErrors.Count > 0 Then
                Logger.Log(sba.anyErrors.Count & " errors :( " & sba.anyErrors(0).Description)
                Return Nothing
            End If

            ' Parsing happens in the User constructor, which keeps only the first user entry of
            ' the reply.
            Return New User(sResponse)

        Catch ex As Exception
            If sba.anyErrors Is Nothing Then
                sba.anyErrors = New List(Of [Error])
            End If
            sba.anyErrors.Add(New [Error]("Internal Exception: " & ex.Message & " - " & ex.StackTrace.ToString()))
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Fetches a user's bookings between two times and returns them as a User, whose Bookings list
    ''' is filled from the nested bookings element; attendance=1 is always sent. Returns Nothing on
    ''' reported errors or when the reply has no user entry.
    ''' </summary>
    Public Shared Function GetBooking(ByRef sba As sportBookerArgs, userId As Integer, userEmail As String, userMembershipNumber As String, startDate As DateTime, endDate As DateTime) As User
        Try
            Dim sPostData As String
            Dim sResponse As String

            ' Both times are formatted by their placeholders and are not escaped. userEmail and
            ' userMembershipNumber must not be Nothing here, because this method does not
            ' substitute an empty string as GetUser does.
            sPostData = "webService={0}&username={1}&password={2}&userId={3}&userEmail={4}&userMembershipNumber={5}&startDateTime={6:yyyy-MM-dd HH:mm:ss}&endDateTime={7:yyyy-MM-dd HH:mm:ss}&attendance=1"
            sPostData = String.Format(sPostData, _
                                      Uri.EscapeDataString(getBookingUri), _
                                      Uri.EscapeDataString(sba.UserName), _
                                      Uri.EscapeDataString(sba.Password),
                                      userId, Uri.EscapeDataString(userEmail), Uri.EscapeDataString(userMembershipNumber),
                                      startDate, endDate)

            Logger.LogEvent(MaskPasswords(sPostData))

            Dim client As New Net.WebClient()
            client.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
            sba.MessageFunction("Resulting Request Headers: ")
            sba.MessageFunction(client.Headers.ToString)

            Dim sUri As String = sba.SportsBookerURI

            sba.MessageFunction(String.Format("Uploading to {0} - {1} bytes...", sUri & "?" & MaskPasswords(sPostData), sPostData.Length))
            sResponse = client.DownloadString(sUri & "?" & sPostData)
            sba.MessageFunction(String.Format("\n{1} Bytes in Response received was {0}", sResponse, sResponse.Length))

            sba.anyErrors = GetErrors(sResponse)
            If sba.anyErrors.Count > 0 Then
                Logger.Log(sba.anyErrors.Count & " errors :( " & sba.anyErrors(0).Description)
                Return Nothing
            End If

            ' A top-level user element skips PriceBand, Membership and UserLevel, but its bookings
            ' child still fills Bookings through the list case.
            GetBooking = New User
            If ConvertResponseToObjects(sResponse, Nothing, GetBooking) Then
                Return GetBooking
            End If

            Return Nothing

        Catch ex As Exception
            If sba.anyErrors Is Nothing Then
                sba.anyErrors = New List(Of [Error])
            End If
            sba.anyErrors.Add(New [Error]("Internal Exception: " & ex.Message & " - " & ex.StackTrace.ToString()))
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Uploads a user's picture as base64 JPEG in a form POST and fills oUserImage from the reply.
    ''' The query string built below only feeds the messages and the log; the values actually sent
    ''' are those in myParams. Returns False on an exception or when the reply has no userImage
    ''' element. On reported errors it returns Nothing, which a Boolean turns into False.
    ''' </summary>
    Public Shared Function UpdateUserImage(ByRef sba As sportBookerArgs, userId As Integer, userEmail As String, userMembershipNumber As String, ByRef imageData As Image, ByRef oUserImage As UserImage) As Boolean
        Try
            Dim ImageString As String = imageToBase64(imageData)
            ' UploadValues posts this collection form-encoded in the request body, so these values
            ' are not escaped by hand. userId becomes its string form when added.
            Dim myParams As New NameValueCollection()

            myParams.Add("webService", updateUserImageUri)
            myParams.Add("username", sba.UserName)
            myParams.Add("password", sba.Password)
            myParams.Add("userId", userId)
            myParams.Add("userEmail", userEmail)
            myParams.Add("userMembershipNumber", userMembershipNumber)
            ' An image that cannot be saved as JPEG gives an empty string from imageToBase64,
            ' which is then sent as an empty imageData value.
            myParams.Add("imageData", ImageString)

            Dim sPostData As String

            sPostData = "webService={0}&username={1}&password={2}&userId={3}&userEmail={4}&userMembershipNumber={5}"
            sPostData = String.Format(sPostData, _
                                      Uri.EscapeDataString(updateUserImageUri), _
                                      Uri.EscapeDataString(sba.UserName), _
                                      Uri.EscapeDataString(sba.Password),
                                      userId, Uri.EscapeDataString(userEmail), Uri.EscapeDataString(userMembershipNumber))

            Logger.LogEvent(MaskPasswords(sPostData))

            Dim client As New Net.WebClient()
            client.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
            sba.MessageFunction("Resulting Request Headers: ")
            sba.MessageFunction(client.Headers.ToString)

            Logger.LogEvent("Resulting Request Headers: ")
            Logger.LogEvent(client.Headers.ToString)

            Dim sUri As String = sba.SportsBookerURI

            sba.MessageFunction(String.Format("Uploading to {0} - {1} bytes...", sUri & "?" & MaskPasswords(sPostData), sPostData.Length))
            Logger.LogEvent(String.Format("Uploading to {0} - {1} bytes...", sUri & "?" & MaskPasswords(sPostData), sPostData.Length))

            Dim responsebytes As Byte()
            ' Posts to the bare endpoint, without the query string the other methods append.
            responsebytes = client.UploadValues(sba.SportsBookerURI, myParams)

            ' The reply bytes are decoded as ASCII, so any non-ASCII characters in it become
            ' question marks before parsing.
            Dim responsebody As String = System.Text.Encoding.ASCII.GetString(responsebytes)

            sba.MessageFunction(String.Format("\n{1} Bytes in Response received was {0}", responsebody, responsebody.Length))
            Logger.LogEvent(String.Format("\n{1} Bytes in Response received was {0}", responsebody, responsebody.Length))

            sba.anyErrors = GetErrors(responsebody)
            If sba.anyErrors.Count > 0 Then
                Logger.LogEvent(sba.anyErrors.Count & " errors :( " & sba.anyErrors(0).Description)
                Return Nothing
            End If

            ' A caller may pass Nothing and receive a new UserImage back through the ByRef
            ' parameter.
            If oUserImage Is Nothing Then
                oUserImage = New UserImage
            End If
            If ConvertResponseToObjects(responsebody, Nothing, oUserImage) Then
                Return True
            End If

            Return False

        Catch ex As Exception
            If sba.anyErrors Is Nothing Then
                sba.anyErrors = New List(Of [Error])
            End If
            sba.anyErrors.Add(New [Error]("Internal Exception: " & ex.Message & " - " & ex.StackTrace.ToString()))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replaces whatever follows password= up to the next &amp; with four asterisks, ignoring case.
    ''' So webService=getUser&amp;username=u&amp;password=x1&amp;userId=3 is logged as
    ''' ...&amp;password=****&amp;userId=3. It also masks the userPassword field from User.PostData,
    ''' since that name ends in password=.
    ''' </summary>
    Private Shared Function MaskPasswords(sPostData As String) As String
        Return Regex.Replace(sPostData, "(password=)[^&]*", "$1****", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Turns the public properties of an object into name=value pairs joined by &amp;, with each
    ''' name prefixed; prefix user and property Email give userEmail=. Properties come in the order
    ''' reflection returns them. Any exception, including a nested object that cannot become a
    ''' string, is logged and yields an empty string for the whole object rather than a partial one.
    ''' </summary>
    Private Shared Function ConvertObjectToPostData(ByRef o As Object, prefix As String, Optional Ignore As List(Of String) = Nothing) As String

        Try
            Dim sb As New System.Text.StringBuilder
            Dim newObject As Object
            Dim prop As PropertyInfo()
            Dim pinfo As PropertyInfo
            prop = o.GetType.GetProperties()
            For Each pinfo In prop
                ' Skips the PostData property itself, whose getter calls this function and would
                ' otherwise recurse without end.
                If pinfo.Name.ToUpper = "POSTDATA" Then
                Else
                    Dim bIgnore As Boolean = False
                    If Ignore Is Nothing = False Then
                        ' Ignore names are compared case-sensitively against property names.
                        If Ignore.Contains(pinfo.Name) Then
                            bIgnore = True
                        End If
                    End If
                    If bIgnore = False Then
                        If pinfo.CanRead Then

                            ' Reads each value by name through late-bound invocation, so read-only
                            ' properties such as MembershipId are included.
                            newObject = o.GetType().InvokeMember(pinfo.Name, BindingFlags.GetProperty, Nothing, o, Nothing)

                            ' Nothing becomes an empty value, so unset strings and nested objects
                            ' are still sent, as name=.
                            If newObject Is Nothing Then
                                newObject = String.Empty
                            End If
                            ' Formats dates month first with 24-hour time. The slashes follow the
                            ' current culture's date separator and are then escaped as %2F.
                            If pinfo.PropertyType Is GetType(DateTime) Then
                                newObject = Format(newObject, "MM/dd/yyyy HH:mm:ss")
                            End If
                            If sb.Length > 0 Then
                                sb.Append("&")
                            End If
                            ' newObject is converted to String for escaping. Integers and doubles
                            ' convert via CStr under the current culture, while a class or list
                            ' value cannot convert and throws into the catch below.
                            sb.Append(Uri.EscapeDataString(prefix & pinfo.Name) & "=" & Uri.EscapeDataString(newObject))
                        Else
                            Logger.Log("Write only propertY:(")
                        End If
                    End If
                End If
            Next
            ConvertObjectToPostData = sb.ToString
        Catch ex As Exception
            Logger.Log("Exception converting object to post data " & ex.Message)
            ConvertObjectToPostData = String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Parses an XML reply and fills objects of the type of o from the children of the document's
    ''' second top-level node. With oList Nothing, it fills o from the first matching entry and
    ''' returns True at once. With a list, it adds each entry and replaces o through ByRef with a
    ''' fresh instance for the next one. Both the element name and the type of o must match a case
    ''' below; a matching name with another type is only logged.
    ''' </summary>
    Private Shared Function ConvertResponseToObjects(ByRef sXML As String, ByRef oList As Object, ByRef o As Object) As Boolean
        Try
            Using reader As XmlReader = XmlReader.Create(New StringReader(sXML))

                Dim xmlDocument As New XmlDocument
                ' The whole reply is loaded into an XmlDocument, so text that is not well-formed
                ' XML throws here and the method returns False.
                xmlDocument.Load(reader)

                ' ChildNodes.Item(1) is the second top-level node, normally the root after an XML
                ' declaration. A reply without a declaration has a single top-level node, so
                ' nothing is read and any list stays empty.
                If xmlDocument.ChildNodes.Count >= 2 Then
                    For Each oItem As XmlNode In xmlDocument.ChildNodes.Item(1).ChildNodes
                        ' Only the names of the root's children are compared in upper case. The
                        ' names inside each entry must match property names exactly in
                        ' SetPropertiesFromXML.
                        Select Case oItem.Name.ToUpper
                            Case "USERIMAGE"
                                If o.GetType.Equals(GetType(UserImage)) Then
                                    SetPropertiesFromXML(oItem, o, New List(Of String))
                                    ' Singular elements such as userImage, order, booking, user,
                                    ' webService and areaActivitySession each describe one entry
                                    ' themselves. Plural elements are lists whose children are the
                                    ' entries.
                                    If Not oList Is Nothing Then
                                        CType(oList, List(Of UserImage)).Add(o)
                                        o = New UserImage
                                    Else
                                        Return True
                                    End If
                                Else
                                    Logger.Log(oItem.Name & " EXISTS IN " & o.GetType().Name & ", but NOT processing!")
                                End If
                            Case "CONSECUTIVESESSIONS"
                                If o.GetType.Equals(GetType(ConsecutiveSession)) Then
                                    For Each sItem As XmlNode In oItem.ChildNodes
                                        ' The ignore list holds only an empty string, which
                                        ' matches no element name, so every field is applied.
                                        SetPropertiesFromXML(sItem, o, New List(Of String)({""}))
                                        If Not oList Is Nothing Then
                                            CType(oList, List(Of ConsecutiveSession)).Add(o)
                                            o = New ConsecutiveSession
                                        Else
                                            Return True
                                        End If
                                    Next
                                Else
                                    Logger.Log(oItem.Name & " EXISTS IN " & o.GetType().Name & ", but NOT processing!")
                                End If
                            Case "USERS"
                                If o.GetType.Equals(GetType(User)) Then
                                    For Each sItem As XmlNode In oItem.ChildNodes
                                        SetPropertiesFromXML(sItem, o, New List(Of String)({""}))
                                        If Not oList Is Nothing Then
                                            CType(oList, List(Of User)).Add(o)
                                            o = New User
                                        Else
                                            Return True
                                        End If
                                    Next
                                Else
                                    Logger.Log(oItem.Name & " EXISTS IN " & o.GetType().Name & ", but NOT processing!")
                                End If
                            Case "PRODUCTPRICES"
                                If o.GetType.Equals(GetType(ProductPrice)) Then
                                    For Each sItem As XmlNode In oItem.ChildNodes
                                        SetPropertiesFromXML(sItem, o, New List(Of String)({""}))
                                        If Not oList Is Nothing Then
                                            CType(oList, List(Of ProductPrice)).Add(o)
                                            o = New ProductPrice
                                        Else
                                            Return True
                                        End If
                                    Next
                                Else
                                    Logger.Log(oItem.Name & " EXISTS IN " & o.GetType().Name & ", but NOT processing!")
                                End If
                            Case "ACTIVITYPRICEBANDS"
                                If o.GetType.Equals(GetType(ActivityPriceBand)) Then
                                    For Each sItem As XmlNode In oItem.ChildNodes
                                        SetPropertiesFromXML(sItem, o, New List(Of String)({""}))
                                        If Not oList Is Nothing Then
                                            CType(oList, List(Of ActivityPriceBand)).Add(o)
                                            o = New ActivityPriceBand
                                        Else
                                            Return True
                                        End If
                                    Next
                                Else
                                    Logger.Log(oItem.Name & " EXISTS IN " & o.GetType().Name & ", but NOT processing!")
                                End If
                            Case "ACTIVITIES"
                                If o.GetType.Equals(GetType(Activity)) Then
                                    For Each sItem As XmlNode In oItem.ChildNodes
                                        SetPropertiesFromXML(sItem, o, New List(Of String)({""}))
                                        If Not oList Is Nothing Then
                                            CType(oList, List(Of Activity)).Add(o)
                                            o = New Activity
                                        Else
                                            Return True
                                        End If
                                    Next
                                Else
                                    Logger.Log(oItem.Name & " EXISTS IN " & o.GetType().Name & ", but NOT processing!")
                                End If
                            Case "ORDERITEMS"
                                If o.GetType.Equals(GetType(OrderItem)) Then
                                    For Each sItem As XmlNode In oItem.ChildNodes
                                        SetPropertiesFromXML(sItem, o, New List(Of String)({""}))
                                        If Not oList Is Nothing Then
                                            CType(oList, List(Of OrderItem)).Add(o)
                                            o = New OrderItem
                                        Else
                                            Return True
                                        End If
                                    Next
                                Else
                                    Logger.Log(oItem.Name & " EXISTS IN " & o.GetType().Name & ", but NOT processing!")
                                End If
                            Case "PAYMENTMETHODS"
                                If o.GetType.Equals(GetType(PaymentMethod)) Then
                                    For Each sItem As XmlNode In oItem.ChildNodes
                                        SetPropertiesFromXML(sItem, o, New List(Of String)({""}))
                                        If Not oList Is Nothing Then
                                            CType(oList, List(Of PaymentMethod)).Add(o)
                                            o = New PaymentMethod
                                        Else
                                            Return True
                                        End If
                                    Next
                                Else
                                    Logger.Log(oItem.Name & " EXISTS IN " & o.GetType().Name & ", but NOT processing!")
                                End If
                            ' GetOrder passes a list and collects every order element.
                            ' DelOrderItem, AddOrderItem and GetCheckout pass none and take the
                            ' first one.
                            Case "ORDER"
                                If o.GetType.Equals(GetType(Order)) Then
                                    SetPropertiesFromXML(oItem, o, New List(Of String))
                                    If Not oList Is Nothing Then
                                        CType(oList, List(Of Order)).Add(o)
                                        o = New Order
                                    Else
                                        Return True
                                    End If
                                Else
                                    Logger.Log(oItem.Name & " EXISTS IN " & o.GetType().Name & ", but NOT processing!")
                                End If
                            Case "BOOKING"
                                If o.GetType.Equals(GetType(Booking)) Then
                                    SetPropertiesFromXML(oItem, o, New List(Of String))
                                    If Not oList Is Nothing Then
                                        CType(oList, List(Of Booking)).Add(o)
                                        o = New Booking
                                    Else
                                        Return True
                                    End If
                                Else
                                    Logger.Log(oItem.Name & " EXISTS IN " & o.GetType().Name & ", but NOT processing!")
                                End If
                            ' GetCheckout reaches this case with a list and collects every child.
                            ' UpdateAttendance passes none and gets the first child filled.
                            Case "BOOKINGS"
                                If o.GetType.Equals(GetType(Booking)) Then
                                    For Each bItem As XmlNode In oItem.ChildNodes
                                        SetPropertiesFromXML(bItem, o, New List(Of String)({""}))
                                        If Not oList Is Nothing Then
                                            CType(oList, List(Of Booking)).Add(o)
                                            o = New Booking
                                        Else
                                            Return True
                                        End If
                                    Next
                                Else
                                    Logger.Log(oItem.Name & " EXISTS IN " & o.GetType().Name & ", but NOT processing!")
                                End If
                            Case "AREAACTIVITYSESSIONS"
                                If o.GetType.Equals(GetType(AreaActivitySession)) Then
                                    For Each sItem As XmlNode In oItem.ChildNodes
                                        SetPropertiesFromXML(sItem, o, New List(Of String)({""}))
                                        If Not oList Is Nothing Then
                                            CType(oList, List(Of AreaActivitySession)).Add(o)
                                            o = New AreaActivitySession
                                        Else
                                            Return True
                                        End If
                                    Next
                                Else
                                    Logger.Log(oItem.Name & " EXISTS IN " & o.GetType().Name & ", but NOT processing!")
                                End If
                            Case "AREAACTIVITYSESSION"
                                If o.GetType.Equals(GetType(AreaActivitySession)) Then
                                    SetPropertiesFromXML(oItem, o, New List(Of String)({""}))
                                    If Not oList Is Nothing Then
                                        CType(oList, List(Of AreaActivitySession)).Add(o)
                                        o = New AreaActivitySession
                                    Else
                                        Return True
                                    End If
                                Else
                                    Logger.Log(oItem.Name & " EXISTS IN " & o.GetType().Name & ", but NOT processing!")
                                End If
                            Case "MEMBERSHIPS"
                                If o.GetType.Equals(GetType(Membership)) Then
                                    For Each sItem As XmlNode In oItem.ChildNodes
                                        SetPropertiesFromXML(sItem, o, New List(Of String)({""}))
                                        If Not oList Is Nothing Then
                                            CType(oList, List(Of Membership)).Add(o)
                                            o = New Membership
                                        Else
                                            Return True
                                        End If
                                    Next
                                Else
                                    Logger.Log(oItem.Name & " EXISTS IN " & o.GetType().Name & ", but NOT processing!")
                                End If
                            ' Users read from a users list keep their PriceBand, Membership and
                            ' UserLevel children. A single top-level user element drops those
                            ' three by name.
                            Case "USER"
                                If o.GetType.Equals(GetType(User)) Then
                                    SetPropertiesFromXML(oItem, o, New List(Of String)({"PriceBand", "Membership", "UserLevel"}))
                                    If Not oList Is Nothing Then
                                        CType(oList, List(Of User)).Add(o)
                                        o = New User
                                    Else
                                        Return True
                                    End If
                                Else
                                    Logger.Log(oItem.Name & " EXISTS IN " & o.GetType().Name & ", but NOT processing!")
                                End If
                            ' GetErrors reaches this case with no list, so the first webService
                            ' element sets the version and parsing stops there. Any errors element
                            ' is read in the separate second pass.
                            Case "WEBSERVICE"
                                If o.GetType.Equals(GetType(WebService)) Then
                                    SetPropertiesFromXML(oItem, o, New List(Of String)({""}))
                                    If Not oList Is Nothing Then
                                        CType(oList, List(Of WebService)).Add(o)
                                        o = New WebService
                                    Else
                                        Return True
                                    End If
                                Else
                                    Logger.Log(oItem.Name & " EXISTS IN " & o.GetType().Name & ", but NOT processing!")
                                End If
                            ' Each child of the errors element becomes one Error, with its
                            ' Description taken from the child's own elements. GetErrors is the
                            ' caller that supplies a list.
                            Case "ERRORS"
                                If o.GetType.Equals(GetType([Error])) Then
                                    For Each sItem As XmlNode In oItem.ChildNodes
                                        SetPropertiesFromXML(sItem, o, New List(Of String)({""}))
                                        If Not oList Is Nothing Then
                                            CType(oList, List(Of [Error])).Add(o)
                                            o = New [Error]
                                        Else
                                            Return True
                                        End If
                                    Next
                                Else
                                    Logger.Log(oItem.Name & " EXISTS IN " & o.GetType().Name & ", but NOT processing!")
                                End If
                        End Select
                    Next
                End If
            End Using
            ' A list that received at least one entry makes the call succeed. With no list,
            ' reaching this point means no entry matched, and the function returns False by
            ' default.
            If Not oList Is Nothing AndAlso oList.Count > 0 Then
                Return True
            End If
        Catch ex As Exception
            ' Only an Error template records the exception text, through late binding on its
            ' Description property. For other types the exception is dropped and False is
            ' returned.
            If o.GetType.Equals(GetType([Error])) Then
                If o Is Nothing Then
                    o = New [Error]("Exception Converting response to object " & ex.Message & " - " & ex.StackTrace)
                Else
                    o.description = "Exception_Converting response to object " & ex.Message & " - " & ex.StackTrace
                End If
                If Not oList Is Nothing Then
                    CType(oList, List(Of [Error])).Add(o)
                    o = New [Error]
                End If
            End If
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Copies each child element of xmlData onto the property of o with the same name, converting
    ''' the text to the property's type and building nested objects and lists recursively. The
    ''' property lookup is case-sensitive and tries up to three names in turn. A field that fails is
    ''' logged and skipped without stopping the rest. Nested objects are assigned by late binding on
    ''' fixed property names, so each such case needs o to have a property of that name.
    ''' </summary>
    Private Shared Function SetPropertiesFromXML(ByRef xmlData As XmlNode, ByRef o As Object, Optional Ignore As List(Of String) = Nothing) As Boolean
        Try
            For Each oItem As XmlNode In xmlData.ChildNodes
                Dim bIgnore As Boolean = False
                If Ignore Is Nothing = False Then
                    ' Ignore matching is case-sensitive on element names, so PriceBand is skipped
                    ' but priceband is not.
                    If Ignore.Contains(oItem.Name) Then
                        bIgnore = True
                    End If
                End If
                If bIgnore = False Then
                    Dim propertyName As String = oItem.Name
                    ' Users carry their display name in a Name element, and User has no property
                    ' called Name.
                    If o.GetType.Equals(GetType(User)) AndAlso propertyName = "Name" Then
                        propertyName = "DisplayName"
                    End If
                    Dim objProperty As PropertyInfo = o.GetType.GetProperty(propertyName)
                    If objProperty Is Nothing = True Then
                        ' The second lookup prefixes the type name, so on Instructor an element Id
                        ' becomes InstructorId.
                        Dim s As String = o.GetType.Name & propertyName
                        Logger.Log("2nd property name check " & s)
                        objProperty = o.GetType.GetProperty(s)
                        If objProperty Is Nothing = False Then
                            Logger.Log("2nd property name check OK " & s)
                            propertyName = s
                        Else
                            Logger.Log("2nd property name check FAILED " & s)
                            Dim t As String = propertyName

                            ' The third lookup strips a leading type name. On Activity,
                            ' ActivityName fails the first two checks (the second tries
                            ' ActivityActivityName) and resolves here to Name.
                            If t.StartsWith(o.GetType.Name) Then
                                t = propertyName.Substring(o.GetType.Name.Length, t.Length - o.GetType.Name.Length)
                            End If
                            Logger.Log("3rd property name check " & t)
                            objProperty = o.GetType.GetProperty(t)
                            If objProperty Is Nothing = False Then
                                Logger.Log("3rd property name check OK " & t)
                                propertyName = t
                            Else
                                Logger.Log("3rd property name check FAILED " & t)
                            End If
                        End If
                    End If

                    If objProperty Is Nothing = False Then
                        Logger.Log("Property Item match for " & propertyName & "=" & oItem.InnerText)

                        ' Read-only properties such as User.MembershipId are never written; a
                        ' matching element is only logged.
                        If objProperty.CanWrite = True Then

                            ' This inner Try lets one malformed field be logged while the
                            ' remaining fields are still applied.
                            Try
                                ' Dispatch is on the full type name of the property, so the list
                                ' cases match only the exact generic types written here.
                                Select Case objProperty.PropertyType.ToString
                                    ' Each child becomes a new Booking, added to the list before
                                    ' its fields are filled. An existing list is kept and appended
                                    ' to, so parsing twice into the same object doubles the
                                    ' entries.
                                    Case GetType(List(Of Booking)).ToString
                                        If o.Bookings Is Nothing = True Then
                                            o.Bookings = New List(Of Booking)
                                        End If
                                        For Each b As Object In oItem.ChildNodes
                                            Dim oB As New Booking
                                            o.Bookings.add(oB)
                                            SetPropertiesFromXML(b, oB)
                                        Next
                                    Case GetType(List(Of ConsecutiveSession)).ToString
                                        If o.ConsecutiveSessions Is Nothing = True Then
                                            o.ConsecutiveSessions = New List(Of ConsecutiveSession)
                                        End If
                                        For Each cs As Object In oItem.ChildNodes
                                            Dim oCS As New ConsecutiveSession
                                            o.ConsecutiveSessions.add(oCS)
                                            SetPropertiesFromXML(cs, oCS)
                                        Next
                                    Case GetType(List(Of Product)).ToString
                                        If o.Products Is Nothing = True Then
                                            o.Products = New List(Of Product)
                                        End If
                                        For Each item As Object In oItem.ChildNodes
                                            Dim obj As New Product
                                            o.products.add(obj)
                                            SetPropertiesFromXML(item, obj)
                                        Next
                                    Case GetType(List(Of OrderItem)).ToString
                                        If o.orderitems Is Nothing = True Then
                                            o.orderitems = New List(Of OrderItem)
                                        End If
                                        For Each sItem As Object In oItem.ChildNodes
                                            Dim oI As New OrderItem
                                            o.orderitems.add(oI)
                                            SetPropertiesFromXML(sItem, oI)
                                        Next
                                    Case GetType(ActivityPriceBand).ToString
                                        o.PriceBand = New PriceBand
                                        SetPropertiesFromXML(oItem, o.PriceBand)

                                    Case GetType(ConsecutiveSession).ToString
                                        o.ConsecutiveSession = New ConsecutiveSession
                                        SetPropertiesFromXML(oItem, o.ConsecutiveSession)
                                    ' Nested objects are assigned through the fixed property name
                                    ' Membership rather than through objProperty, which works
                                    ' because the property and its type share the name. The cases
                                    ' below follow the same pattern.
                                    Case GetType(Membership).ToString
                                        o.Membership = New Membership
                                        SetPropertiesFromXML(oItem, o.Membership)
                                    ' The property is named UserLevel, and VB late binding ignores
                                    ' case, so o.Userlevel still reaches it.
                                    Case GetType(Userlevel).ToString
                                        o.Userlevel = New Userlevel
                                        SetPropertiesFromXML(oItem, o.Userlevel)
                                    Case GetType(PriceBand).ToString
                                        o.PriceBand = New PriceBand
                                        SetPropertiesFromXML(oItem, o.PriceBand)
                                    Case GetType(PaymentStatus).ToString
                                        o.PaymentStatus = New PaymentStatus
                                        SetPropertiesFromXML(oItem, o.PaymentStatus)
                                    Case GetType(ActivityType).ToString
                                        o.ActivityType = New ActivityType
                                        SetPropertiesFromXML(oItem, o.ActivityType)
                                    Case GetType(Product).ToString
                                        o.Product = New Product
                                        SetPropertiesFromXML(oItem, o.Product)
                                    Case GetType(Discount).ToString
                                        o.Discount = New Discount
                                        SetPropertiesFromXML(oItem, o.Discount)
                                    Case GetType(Voucher).ToString
                                        o.Voucher = New Voucher
                                        SetPropertiesFromXML(oItem, o.Voucher)
                                    ' Two User-typed properties occur, User and Opponent, so this
                                    ' case alone chooses its target by the actual property name.
                                    Case GetType(User).ToString
                                        If objProperty.Name = "Opponent" Then
                                            o.Opponent = New User
                                            SetPropertiesFromXML(oItem, o.Opponent)
                                        Else
                                            o.User = New User
                                            SetPropertiesFromXML(oItem, o.User)
                                        End If
                                    Case GetType(Activity).ToString
                                        o.Activity = New Activity
                                        SetPropertiesFromXML(oItem, o.Activity)
                                    Case GetType(Area).ToString
                                        o.Area = New Area
                                        SetPropertiesFromXML(oItem, o.Area)
                                    Case GetType(Instructor).ToString
                                        o.Instructor = New Instructor
                                        SetPropertiesFromXML(oItem, o.Instructor)
                                    Case GetType(AreaActivity).ToString
                                        o.AreaActivity = New AreaActivity
                                        SetPropertiesFromXML(oItem, o.AreaActivity)

                                    ' Text that IsNumeric accepts is converted using the current
                                    ' culture; text it rejects leaves the old value.
                                    Case GetType(Double).ToString
                                        If IsNumeric(oItem.InnerText) = True Then
                                            objProperty.SetValue(o, Convert.ToDouble(oItem.InnerText), Nothing)
                                        End If
                                    ' Text such as 3.5 passes IsNumeric but makes Convert.ToInt32
                                    ' throw, so the inner catch logs it and the property keeps its
                                    ' value.
                                    Case GetType(Integer).ToString
                                        If IsNumeric(oItem.InnerText) = True Then
                                            objProperty.SetValue(o, Convert.ToInt32(oItem.InnerText), Nothing)
                                        End If
                                    Case GetType(Boolean).ToString
                                        If IsNumeric(oItem.InnerText) = True Then
                                            objProperty.SetValue(o, CBool(oItem.InnerText), Nothing)
                                        End If
                                    ' Dates are parsed with the current culture. Text that IsDate
                                    ' rejects, such as an empty element, leaves the DateTime at
                                    ' its default.
                                    Case GetType(DateTime).ToString
                                        If IsDate(oItem.InnerText) = True Then
                                            objProperty.SetValue(o, DateTime.Parse(oItem.InnerText), Nothing)
                                        End If
                                    ' String properties and the Object-typed OrderItem.Note
                                    ' receive the raw text. A property type that cannot hold a
                                    ' string makes SetValue throw into the inner catch.
                                    Case Else
                                        objProperty.SetValue(o, oItem.InnerText, Nothing)
                                End Select
                            Catch ex As Exception
                                Logger.Log("Exception setting property " & ex.Message)
                            End Try
                        Else
                            Logger.Log("Read only propertY:(")
                        End If
                    Else
                        Logger.Log("No match for Property Item " & oItem.Name & "=" & oItem.InnerText)
                    End If
                End If
            Next
            ' True only means the walk finished; fields that failed individually have already been
            ' logged.
            Return True
        Catch ex As Exception
            Logger.Log("Set Properties Exception " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Encodes the image as JPEG and returns the bytes as base64. Any failure to save returns an
    ''' empty string instead of throwing.
    ''' </summary>
    Private Shared Function imageToBase64(ByRef myImage As Image) As String
        Try
            Using ms As New IO.MemoryStream()
                myImage.Save(ms, ImageFormat.Jpeg)
                Return Convert.ToBase64String(ms.ToArray())
            End Using
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function
    ''' <summary>
    ''' Copies any Image into a Bitmap so the Bitmap overload can do the work. The result is a
    ''' separate bitmap drawn by that overload, so disposing the copy on return does not affect it.
    ''' </summary>
    Public Shared Function ResizeImage(SourceImage As Image, TargetWidth As Integer, TargetHeight As Integer) As Bitmap
        Using oDestinationImage As New Bitmap(SourceImage)
            Return ResizeImage(oDestinationImage, TargetWidth, TargetHeight)
        End Using
    End Function
    ''' <summary>
    ''' Scales the whole source to fit inside a TargetWidth by TargetHeight bitmap while keeping its
    ''' aspect ratio, and centres it. The unused margins stay transparent because a new 32bpp ARGB
    ''' bitmap starts with all pixels zero. The caller owns the returned bitmap and must dispose it.
    ''' </summary>
    Public Shared Function ResizeImage(bmSource As Bitmap, TargetWidth As Integer, TargetHeight As Integer) As Bitmap

        ' Make a bitmap for the result.
        Dim bmDest As New Bitmap(TargetWidth, TargetHeight, PixelFormat.Format32bppArgb)

        ' The / operator on two Integers gives a Double in VB, so the ratio keeps its fraction; a
        ' 400 by 300 source gives about 1.333.
        Dim src_aspect As Double =
            bmSource.Width / bmSource.Height
        Dim dest_aspect As Double =
            bmDest.Width / bmDest.Height

        Dim dest_x As Integer = 0
        Dim dest_y As Integer = 0

        Dim dest_width As Integer = bmDest.Width
        Dim dest_height As Integer = bmDest.Height

        If dest_aspect = src_aspect Then
            ' They have the same aspect ratios.
        ElseIf dest_aspect > src_aspect Then
            ' The destination is wider than the source.
            ' We will truncate the source left and
            ' right to match its Size.Height/Size.Width ratio.
            dest_width =
                Math.Floor(src_aspect * dest_height)
            ' Example: a 200 by 400 source (aspect 0.5) drawn into 100 by 100 is 50 wide,
            ' floor(0.5 * 100), starting at x 25, which leaves 25-pixel bands on the left and
            ' right.
            dest_x = Math.Floor(
                (bmDest.Width - dest_width) / 2)
        Else
            ' The destination is taller than the source.
            ' We will truncate the top and bottom of the
            ' source image to match its Size.Height/Size.Width
            ' ratio.
            dest_height =
                Math.Floor((1 / src_aspect) * dest_width)
            ' Example: a 400 by 200 source (aspect 2) drawn into 100 by 100 is 50 high, floor(0.5
            ' * 100), starting at y 25, which leaves 25-pixel bands above and below.
            dest_y = Math.Floor(
                (bmDest.Height - dest_height) / 2)
        End If

        ' Make a Graphics object for the result Bitmap.
        Using gr_dest As Graphics = Graphics.FromImage(bmDest)
            ' High-quality bicubic settings trade speed for smoother scaling, and SourceOver
            ' blends the source onto the transparent destination.
            With gr_dest
                .CompositingQuality =
                    Drawing2D.CompositingQuality.HighQuality
                .InterpolationMode =
                    Drawing2D.InterpolationMode.HighQualityBicubic
                .PixelOffsetMode =
                    Drawing2D.PixelOffsetMode.HighQuality
                .SmoothingMode =
                    Drawing2D.SmoothingMode.AntiAlias

                ' Copy the source image into
                ' the destination bitmap.
                .CompositingMode =
                    Drawing2D.CompositingMode.SourceOver
                ' Draws the entire source into the computed rectangle, so the whole picture
                ' appears, scaled, inside the margins.
                .DrawImage(bmSource, dest_x, dest_y,
                    dest_width, dest_height)

            End With
        End Using
        Return bmDest
    End Function
End Class
