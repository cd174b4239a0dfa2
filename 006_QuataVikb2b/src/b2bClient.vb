' Wraps two SOAP service clients behind one COM-visible class. A public client serves reference
' data, catalogue lookups, calendars, exchange rates, update checks and change requests. A
' subscriber client handles session-bound work on actors, units, prices, products, orders,
' documents and attachments. Most public methods open an OperationContextScope through
' CheckPublicServiceClient or CheckSubscriberServiceClient, which create or repair the channel,
' attach the optional token header, and leave the caller to make one or more calls inside that
' scope. Session-bound calls share a lazily started session: the first one obtains credentials
' from AuthenticationProvider, and each call passes SessionId with the current SeqNum and then
' advances SeqNum. Large result sets and byte payloads move in chunks, with follow-up NextChunk
' calls until offset plus count reaches the reported total.
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.Threading
Imports QuataVik.b2b.b2b
Imports QuataVik.b2b.Updates
Imports System.Runtime.InteropServices
Imports System.IO

''' <summary>
''' Exposed to COM with an auto-dual class interface and a fixed GUID. Members marked
''' ComVisible(False) are reachable from .NET only, so several operations also have a COM-visible
''' variant that takes string ids or returns arrays instead of Guid values and generic lists.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual), Guid("72C22CEF-CE14-47F1-91B0-F6E9B079C1D6"), ComVisible(True)> _
Public Class b2bClient
    Implements IDisposable

    ''' <summary>
    ''' Consulted only when a subscriber session has to be started. It must be set before the first
    ''' session-bound call, or CheckSubscriberServiceClient fails with a NullReferenceException when
    ''' it calls Authenticate on it.
    ''' </summary>
    Public AuthenticationProvider As IAuthenticate
    ''' <summary>
    ''' Selects the text of GetMessage: 1 picks the first text of each pair, and any other value
    ''' picks the English one. Both constructors set 1 when the thread's UI culture is hy-AM and 2
    ''' otherwise.
    ''' </summary>
    Public Language As Int16

    Private _Token As String

    ''' <summary>
    ''' When non-empty, AddMessageHeader sends this value as the ApiToken header on every call made
    ''' through either client. Both constructors reset it to an empty string, which sends no header
    ''' at all.
    ''' </summary>
    Public Property Token As String
        Get
            Return _Token
        End Get
        Set(ByVal Value As String)
            _Token = Value
        End Set
    End Property

    ''' <summary>
    ''' InitClient appends the service file name directly to this value, so it has to end with a
    ''' slash. Changing it affects only channels created afterwards, not ones already open.
    ''' </summary>
    Private serviceBaseAddress As String
    ''' <summary>
    ''' When this default is passed to a constructor or to BaseAddress on a pre-NT-6 Windows system,
    ''' the legacy address below is stored instead. The comparison ignores case.
    ''' </summary>
    Private Const b2bQuataVikServiceBaseAddress As String = "https://services.vendor.example:4443/"
    Private Const b2bPatverHartakServiceBaseAddressForXP As String = "https://legacy.vendor.example/ITAdmin/"

    ''' <summary>
    ''' Name and namespace together identify the token header. AddMessageHeader searches for this
    ''' exact pair before adding, so one outgoing message never carries the token twice.
    ''' </summary>
    Private Const TokenHeaderName As String = "ApiToken"
    Private Const TokenHeaderNamespace As String = "http://b2b.vendor.example/"


    ''' <summary>
    ''' Chooses the legacy address on Windows older than NT 6.0 and the default address otherwise.
    ''' It then derives Language from the UI culture, upper-cased before comparing, so "hy-AM" and
    ''' "HY-AM" both give 1.
    ''' </summary>
    Sub New()
        If IsOSVersionWindowsXPOrSmaller() Then
            serviceBaseAddress = b2bPatverHartakServiceBaseAddressForXP
        Else
            serviceBaseAddress = b2bQuataVikServiceBaseAddress
        End If

        If Thread.CurrentThread.CurrentUICulture.Name.ToUpper = "HY-AM" Then
            Language = 1
        Else
            Language = 2
        End If
        Token = ""
    End Sub

    ''' <summary>
    ''' Accepts any base address, but only the built-in default is swapped for the legacy address on
    ''' old systems. A custom address is kept exactly as given, even on those systems.
    ''' </summary>
    Sub New(serviceBaseAddress As String)
        If String.Compare(serviceBaseAddress, b2bQuataVikServiceBaseAddress, True) = 0 AndAlso IsOSVersionWindowsXPOrSmaller() Then
            Me.serviceBaseAddress = b2bPatverHartakServiceBaseAddressForXP
        Else
            Me.serviceBaseAddress = serviceBaseAddress
        End If
        If Thread.CurrentThread.CurrentUICulture.Name.ToUpper = "HY-AM" Then
            Language = 1
        Else
            Language = 2
        End If
        Token = ""
    End Sub

    ''' <summary>
    ''' Returns True for platform ids at or below Win32Windows (Win32S and Win32Windows) and for
    ''' Win32NT with a major version below 6. For example, 5.1 gives True and 6.1 gives False. Other
    ''' platform ids, such as Unix, fall through to False.
    ''' </summary>
    Private Function IsOSVersionWindowsXPOrSmaller() As Boolean
        Dim os = Environment.OSVersion
        If os.Platform <= PlatformID.Win32Windows Then
            Return True
        End If
        If os.Platform = PlatformID.Win32NT AndAlso os.Version.Major < 6 Then
            Return True
        End If
        Return False
    End Function


    ''' <summary>
    ''' Rebuilt by InitClient(True) whenever CheckPublicServiceClient finds it missing, not in the
    ''' Opened state, or failing its periodic GetVersion probe.
    ''' </summary>
    Private InnerPublicServiceClient As b2b.PublicServiceClient
    ''' <summary>
    ''' Time of the last channel creation or successful probe. CheckPublicServiceClient probes again
    ''' only after more than 30 seconds have passed since this moment.
    ''' </summary>
    Private LastPublicServiceClientCheck As Date
    ''' <summary>
    ''' Created by CheckSubscriberServiceClient when a session starts and reused for the rest of
    ''' that session. Authenticate temporarily replaces it with a throwaway channel and restores it
    ''' afterwards.
    ''' </summary>
    Private InnerSubscriberServiceClient As b2bSubscriber.SubscriberServiceClient
    ''' <summary>
    ''' Nothing until a session is started. Dispose clears it, and while it is Nothing the next
    ''' session-bound call starts a new session.
    ''' </summary>
    Private SessionId As Guid?
    ''' <summary>
    ''' Sent with every session-bound call. It is reset to 1 when a session starts and raised by
    ''' stepSeqNum after each call that returns normally, so a call that throws leaves it unchanged.
    ''' </summary>
    Private SeqNum As UInt32 = 1
    Private Const stepSeqNum As UInt32 = 1


    ''' <summary>
    ''' Byte size of each uploaded chunk. InitClient also uses it as the reader quota for array
    ''' length, so a full chunk fits within the binding's limits.
    ''' </summary>
    Private Const chunkSize As Integer = 200000  '200kb
    ''' <summary>
    ''' Upper bound for any single received message, in bytes. InitClient derives the buffer size
    ''' (500,000) and the buffer pool size (4,000,000) from it.
    ''' </summary>
    Private Const maxReceivedMessageSize As Long = 500000

#Region "Support functions"
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Runs the cleanup at most once. With disposing True, it closes the open public channel, stops
    ''' the session and closes the subscriber channel. With disposing False, it only marks the
    ''' instance as disposed.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposed Then
            If disposing Then
                ' Only channels in the Opened state are closed. A faulted or never-created channel
                ' is skipped.
                If Not InnerPublicServiceClient Is Nothing AndAlso InnerPublicServiceClient.State = CommunicationState.Opened Then
                    InnerPublicServiceClient.Close()
                End If
                If Not InnerSubscriberServiceClient Is Nothing AndAlso InnerSubscriberServiceClient.State = CommunicationState.Opened Then
                    ' The session is stopped on the server before Close, while the subscriber
                    ' channel is still open to carry that call.
                    If SessionId.HasValue Then
                        InnerSubscriberServiceClient.StopSession(SessionId)
                    End If
                    InnerSubscriberServiceClient.Close()
                End If
                SessionId = Nothing
            End If

            ' Set outside the disposing branch, so any second call to Dispose does nothing.
            Me.disposed = True

        End If
    End Sub
    Private disposed As Boolean = False

    ''' <summary>
    ''' Builds a new HTTPS BasicHttpBinding for each call and opens a channel to either
    ''' PublicService.svc or SubscriberService.svc under serviceBaseAddress. Opening, closing and
    ''' sending time out after one minute, and receiving after ten minutes. The binding name only
    ''' labels the configuration.
    ''' </summary>
    Private Sub InitClient(IsPublic As Boolean)
        Dim ejBinding As New BasicHttpBinding
        With ejBinding
            .Name = If(IsPublic, "PublicServiceSoap", "SubscriberServiceSoap")
            .CloseTimeout = New TimeSpan(0, 1, 0)
            .OpenTimeout = New TimeSpan(0, 1, 0)
            .ReceiveTimeout = New TimeSpan(0, 10, 0)
            .SendTimeout = New TimeSpan(0, 1, 0)
            .AllowCookies = False
            .BypassProxyOnLocal = False
            .HostNameComparisonMode = HostNameComparisonMode.StrongWildcard
            .MaxReceivedMessageSize = maxReceivedMessageSize
            ' MaxBufferSize is an Integer, hence the CInt. With buffered transfer it has to equal
            ' MaxReceivedMessageSize, here 500,000 bytes, or the binding is rejected.
            .MaxBufferSize = CInt(.MaxReceivedMessageSize)
            .MaxBufferPoolSize = .MaxReceivedMessageSize * 8
            .MessageEncoding = WSMessageEncoding.Text
            .TextEncoding = New System.Text.UTF8Encoding
            .TransferMode = TransferMode.Buffered
            .UseDefaultWebProxy = True
            With .ReaderQuotas
                .MaxDepth = 32
                .MaxStringContentLength = 250000
                ' Arrays in a received message may hold up to chunkSize elements, which matches
                ' the 200,000-byte chunk size used for uploads.
                .MaxArrayLength = chunkSize
                .MaxBytesPerRead = 4096
                .MaxNameTableCharCount = 16384
            End With
            .Security = New BasicHttpSecurity
            ' Transport security means the channel uses HTTPS, so serviceBaseAddress must use the
            ' https scheme or channel creation fails.
            .Security.Mode = BasicHttpSecurityMode.Transport
        End With

        Dim ejEndpoint As New EndpointAddress(serviceBaseAddress & If(IsPublic, "PublicService.svc", "SubscriberService.svc"))

        If IsPublic Then
            ' The previous public channel is aborted rather than closed, which also works when it
            ' is faulted. The subscriber branch simply overwrites its field.
            If Not InnerPublicServiceClient Is Nothing Then InnerPublicServiceClient.Abort()
            InnerPublicServiceClient = New b2b.PublicServiceClient(ejBinding, ejEndpoint)
            InnerPublicServiceClient.Open()
        Else
            InnerSubscriberServiceClient = New b2bSubscriber.SubscriberServiceClient(ejBinding, ejEndpoint)
            InnerSubscriberServiceClient.Open()
        End If

    End Sub

    ''' <summary>
    ''' Returns a scope on a usable public channel, which the caller must dispose; every caller does
    ''' so with Using. If the channel is missing or not open, it is rebuilt. If it is open but was
    ''' last checked over 30 seconds ago, GetVersion probes it. For example, with a last check at
    ''' 10:00:00, a call at 10:00:20 skips the probe and a call at 10:00:31 runs it.
    ''' </summary>
    Private Function CheckPublicServiceClient() As OperationContextScope

        If InnerPublicServiceClient Is Nothing OrElse InnerPublicServiceClient.State <> CommunicationState.Opened Then
            InitClient(True)
            LastPublicServiceClientCheck = Date.Now
        ElseIf LastPublicServiceClientCheck.Add(New TimeSpan(0, 0, 30)) < Date.Now Then
            Try
                InnerPublicServiceClient.GetVersion()
                LastPublicServiceClientCheck = Date.Now
            Catch ex As Exception
                ' On a failed probe the channel is rebuilt, but the timestamp is not refreshed, so
                ' the next call after this one probes the new channel again.
                InitClient(True)
            End Try
        End If

        ' The scope has to exist before AddMessageHeader runs. The header is added to
        ' OperationContext.Current, which this scope has just made current for the public channel.
        Dim result = New OperationContextScope(InnerPublicServiceClient.InnerChannel)
        AddMessageHeader()
        Return result
    End Function

    Private Sub AddMessageHeader()
        ' A Nothing or empty token adds no header, so calls go out without authentication data.
        If Not String.IsNullOrEmpty(Me.Token) Then
            Dim headers = OperationContext.Current.OutgoingMessageHeaders
            ' FindHeader returns -1 when the header is absent. The check keeps a repeated call
            ' within one scope from adding a second copy.
            If headers.FindHeader(TokenHeaderName, TokenHeaderNamespace) = -1 Then
                headers.Add(MessageHeader.CreateHeader(TokenHeaderName, TokenHeaderNamespace, Me.Token))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Starts a session only while SessionId is Nothing. Both credentials start empty,
    ''' AuthenticationProvider.Authenticate receives them, and whatever they hold afterwards goes to
    ''' StartSession on a freshly created subscriber channel. Once a session id exists, later calls
    ''' reuse the same channel as it is.
    ''' </summary>
    Private Function CheckSubscriberServiceClient() As OperationContextScope
        If SessionId Is Nothing Then
            Dim User, Password As String
            User = ""
            Password = ""
            AuthenticationProvider.Authenticate(User, Password)
            InitClient(False)
            SessionId = InnerSubscriberServiceClient.StartSession(User, Password)
            ' Each new session numbers its calls from 1 again.
            SeqNum = 1
        End If
        ' As on the public side, the scope must be current before AddMessageHeader so the token
        ' lands on the subscriber call.
        Dim result = New OperationContextScope(InnerSubscriberServiceClient.InnerChannel)
        AddMessageHeader()
        Return result
    End Function
    ''' <summary>
    ''' Matches the application name exactly and case-sensitively. Any other text, including
    ''' "accountant" in lower case or an empty string, maps to Undefined. CheckUpdate and both
    ''' change-request methods use this overload.
    ''' </summary>
    Private Function EncodeSystem(SystemName As String) As b2b.SystemType
        Select Case SystemName
            Case "Accountant"
                Return b2b.SystemType.Accountant
            Case "BookKeeper"
                Return b2b.SystemType.BookKeeper
            Case "Enterprise"
                Return b2b.SystemType.Enterprise
            Case "MarketPlace"
                Return b2b.SystemType.MarketPlace
            Case "SalesManagement"
                Return b2b.SystemType.SalesManagement
            Case "Trade"
                Return b2b.SystemType.Trade
            Case "Web"
                Return b2b.SystemType.Web
            Case Else
                Return b2b.SystemType.Undefined
        End Select
    End Function
    ''' <summary>
    ''' Numeric codes map as 1 to Accountant, 2 to BookKeeper, 3 to Trade, 5 to MarketPlace and 6 to
    ''' SalesManagement. The codes 0, 4 and any other value give Undefined, and Enterprise and Web
    ''' cannot be produced this way. RegisterAppKey uses this overload.
    ''' </summary>
    Private Function EncodeSystem(SystemType As Int16) As b2b.SystemType
        Select Case SystemType
            Case 1
                Return b2b.SystemType.Accountant
            Case 2
                Return b2b.SystemType.BookKeeper
            Case 3
                Return b2b.SystemType.Trade
            Case 5
                Return b2b.SystemType.MarketPlace
            Case 6
                Return b2b.SystemType.SalesManagement
            Case Else
                Return b2b.SystemType.Undefined
        End Select
    End Function
    ''' <summary>
    ''' Maps 1 to Armenian and 2 to Georgian; every other code, including 0, gives Undefined.
    ''' </summary>
    Private Function EncodeLocalization(LocalizationType As Int16) As b2b.CultureEnum
        Select Case LocalizationType
            Case 1
                Return b2b.CultureEnum.Armenian
            Case 2
                Return b2b.CultureEnum.Georgian
            Case Else
                Return b2b.CultureEnum.Undefined
        End Select
    End Function

    ''' <summary>
    ''' Picks a message by id and by Language; ids outside 1 to 5 return an empty string. Ids 3 to 5
    ''' are format strings. The purchase-order methods fill {0} with the line code, {1} with the
    ''' seller's name and {2} with the unit. UploadProductImage fills {0} with the size limit.
    ''' </summary>
    Private Function GetMessage(id As Int16) As String
        Select Case id
            Case 1
                If Me.Language = 1 Then
                    Return "Սերվերը անհասանելի է:"
                Else
                    Return "Server unreachable."
                End If
            Case 2
                If Me.Language = 1 Then
                    Return "Ձախողվեց կապի խնդիրների պատճառով: Ստուգեք կապը պատվերների հարթակի հետ:"
                Else
                    Return "Failed due to communication errors. Check your connection."
                End If
            Case 3
                If Me.Language = 1 Then
                    Return "'{0}' կոդով ապրանքը բացակայում է '{1}' մատակարարի ապրանքացանկում։"
                Else
                    Return "product '{0}' is missing in the '{1}' supplyer products list."
                End If
            Case 4
                If Me.Language = 1 Then
                    Return "'{1}' մատակարարի '{0}' կոդով ապրանքում բացակայում է '{2}' չափման միավորը։"
                Else
                    Return "For '{1}' supplyer '{0}' product '{2}' unit is missing."
                End If
            Case 5
                If Me.Language = 1 Then
                    Return "Նկարի չափսը գերազանցում է մաքսիմալ արժեքին {0}։"
                Else
                    Return "Size of picture exceeded maximum quota {0}."
                End If
            Case Else
                Return ""
        End Select
    End Function

#End Region

#Region "Public methods "
    ''' <summary>
    ''' Setting the built-in default on an old Windows system stores the legacy address, so reading
    ''' the property back can return a different value than was set. Channels that are already open
    ''' keep their old address until InitClient runs again.
    ''' </summary>
    Public Property BaseAddress As String
        Get
            Return serviceBaseAddress
        End Get
        Set(ByVal value As String)
            If String.Compare(value, b2bQuataVikServiceBaseAddress, True) = 0 AndAlso IsOSVersionWindowsXPOrSmaller() Then
                Me.serviceBaseAddress = b2bPatverHartakServiceBaseAddressForXP
            Else
                Me.serviceBaseAddress = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Wraps each service bank record in the local Bank type, keeping the server's order.
    ''' </summary>
    Public Function GetBanks() As Bank()
        Dim list As New List(Of Bank)
        Using ejScope As OperationContextScope = CheckPublicServiceClient()
            For Each b As b2b.Bank In InnerPublicServiceClient.GetBanks()
                list.Add(New Bank(b))
            Next
        End Using
        Return list.ToArray()
    End Function
    ''' <summary>
    ''' Returns Nothing when the service finds no organization. Otherwise a second call in the same
    ''' scope loads the organization's accounts by the record's Id.
    ''' </summary>
    Public Function GetOrganizationByTaxCode(TaxCode As String) As Organization
        Using ejScope As OperationContextScope = CheckPublicServiceClient()
            Dim rec As b2b.Organization = InnerPublicServiceClient.GetOrganizationByTaxCode(TaxCode)
            If rec Is Nothing Then
                Return Nothing
            Else
                Dim result As New Organization(rec)
                FillOrganizationLists(result, rec.Id)
                Return result
            End If
        End Using
    End Function

    ''' <summary>
    ''' Relies on the caller's public scope being current, since it calls the public client
    ''' directly. It replaces result.Accounts with a new array built from the service's account
    ''' list.
    ''' </summary>
    Private Sub FillOrganizationLists(result As Organization, id As Integer)
        Dim lc As New List(Of Account)
        For Each x In InnerPublicServiceClient.GetOrganizationAccounts(id)
            lc.Add(New Account(x))
        Next
        result.Accounts = lc.ToArray()
    End Sub
    ''' <summary>
    ''' With loadLists False the per-organization account call is skipped and Accounts is set to an
    ''' empty array. For example, 20 matches then cost 1 service call instead of 21.
    ''' </summary>
    Public Function GetOrganizationsByName(name As String, Optional loadLists As Boolean = True) As Organization()
        Dim list As New List(Of Organization)
        Using ejScope As OperationContextScope = CheckPublicServiceClient()
            Dim x = InnerPublicServiceClient.GetOrganizationsByName(name)
            For Each rec As b2b.Organization In x
                Dim result As New Organization(rec)
                If loadLists Then
                    FillOrganizationLists(result, rec.Id)
                Else
                    result.Accounts = {}
                End If
                list.Add(result)
            Next
        End Using
        Return list.ToArray()
    End Function

    ''' <summary>
    ''' Trims the organization's text fields in place, so the caller's object changes. Every trimmed
    ''' field, including those on Manager and Accountant, must be non-null or Trim throws. The
    ''' trimmed object is XML-serialized using its runtime type and sent as the request Description,
    ''' with PertainType O.
    ''' </summary>
    Public Sub CreateOrganizationChangeRequest(SystemName As String, Version As String, Environment As String, LoginName As String, Source As String, ContactInfo As String, org As Organization)
        Using ejScope As OperationContextScope = CheckPublicServiceClient()
            org.FullName = org.FullName.Trim()
            org.TaxCode = org.TaxCode.Trim()
            org.MailAddress = org.MailAddress.Trim()
            org.Description = org.Description.Trim()
            org.Manager.Name = org.Manager.Name.Trim()
            org.Manager.Position = org.Manager.Position.Trim()
            org.Accountant.Name = org.Accountant.Name.Trim()
            org.Accountant.Position = org.Accountant.Position.Trim()

            Dim s As New Xml.Serialization.XmlSerializer(org.GetType)
            Dim descr As String = ""
            Using sw As New StringWriter
                s.Serialize(sw, org)
                descr = sw.ToString()
            End Using
            Dim r As New b2b.ChangeRequest With {.System = EncodeSystem(SystemName), .Version = Version}
            With r
                ' When SystemName encodes to the enum value 0, the raw name is sent in Environment
                ' so the server still receives it. Otherwise the Environment argument is sent
                ' unchanged.
                .Environment = If(.System = 0, SystemName, Environment)
                .LoginName = LoginName
                .Source = Source
                .ContactInfo = ContactInfo
                .Date = Date.Now
                .PertainType = b2b.PertainType.O
                .Description = descr
            End With
            InnerPublicServiceClient.CreateChangeRequest(r)

        End Using

    End Sub


    ''' <summary>
    ''' Sends info to add an address to the organization.
    ''' </summary>
    Public Sub CreateSalesPointChangeRequest(SystemName As String, Version As String, Environment As String, LoginName As String, Source As String, ContactInfo As String, sp As SalesPoint)
        ' Follows the organization request flow for a sales point. The name, tax code, mail
        ' address, description and the four real-address parts are trimmed in place, and each must
        ' be non-null. The object is then serialized to XML and sent with PertainType C.
        Using ejScope As OperationContextScope = CheckPublicServiceClient()
            sp.Name = sp.Name.Trim()
            sp.TaxCode = sp.TaxCode.Trim()
            sp.MailAddress = sp.MailAddress.Trim()
            sp.Description = sp.Description.Trim()

            sp.RealAddress.City = sp.RealAddress.City.Trim()
            sp.RealAddress.Region = sp.RealAddress.Region.Trim()
            sp.RealAddress.Commune = sp.RealAddress.Commune.Trim()
            sp.RealAddress.Street = sp.RealAddress.Street.Trim()

            Dim s As New Xml.Serialization.XmlSerializer(sp.GetType)
            Dim descr As String = ""
            Using sw As New StringWriter
                s.Serialize(sw, sp)
                descr = sw.ToString()
            End Using
            Dim r As New b2b.ChangeRequest With {.System = EncodeSystem(SystemName), .Version = Version}
            With r
                .Environment = If(.System = 0, SystemName, Environment)
                .Source = Source
                .LoginName = LoginName
                .ContactInfo = ContactInfo
                .Date = Date.Now
                .PertainType = b2b.PertainType.C
                .Description = descr
            End With
            InnerPublicServiceClient.CreateChangeRequest(r)
        End Using
    End Sub

#Region "Modification Numbers "
    ''' <summary>
    ''' Returns the server's modification version number for the named list. This method is not
    ''' exposed to COM.
    ''' </summary>
    <ComVisible(False)>
    Public Function GetVersionNumber(ListName As String) As UInt64
        Using ejScope As OperationContextScope = CheckPublicServiceClient()
            Return InnerPublicServiceClient.GetModificationsVersionNumber(ListName)
        End Using
    End Function
#End Region


#Region "Commons"
    Public Function GetRegions() As String()
        Using ejScope As OperationContextScope = CheckPublicServiceClient()
            Return InnerPublicServiceClient.GetRegions().ToArray()
        End Using
    End Function
    ''' <summary>
    ''' The optional filters default to empty strings and are passed to the service unchanged.
    ''' </summary>
    Public Function GetCities(Optional region As String = "") As String()
        Using ejScope As OperationContextScope = CheckPublicServiceClient()
            Return InnerPublicServiceClient.GetCities(region).ToArray()
        End Using
    End Function
    Public Function GetDistricts(Optional region As String = "", Optional city As String = "") As String()
        Using ejScope As OperationContextScope = CheckPublicServiceClient()
            Return InnerPublicServiceClient.GetDistricts(region, city).ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Converts each key/value pair from the service into an IdNamePair, keeping the order
    ''' received.
    ''' </summary>
    Public Function GetDimensions() As IdNamePair()
        Dim list As New List(Of IdNamePair)
        Using ejScope As OperationContextScope = CheckPublicServiceClient()
            For Each rec In InnerPublicServiceClient.GetDimensionTypes()
                list.Add(New IdNamePair(rec.Key, rec.Value))
            Next
        End Using
        Return list.ToArray()
    End Function
    Public Function GetSpheres() As IdNamePair()
        Dim list As New List(Of IdNamePair)
        Using ejScope As OperationContextScope = CheckPublicServiceClient()
            For Each rec In InnerPublicServiceClient.GetSpheres()
                list.Add(New IdNamePair(rec.Key, rec.Value))
            Next
        End Using
        Return list.ToArray()
    End Function
#End Region

#Region "Products"
    ''' <summary>
    ''' The first call returns a chunk with Offset, Total and a server-side Id, and further chunks
    ''' are requested by that Id until Offset plus Rows.Count equals Total. For example, with Total
    ''' 250 in chunks of 100, the sums after offsets 0, 100 and 200 are 100, 200 and 250, and the
    ''' loop ends. A chunk whose Rows is Nothing ends it at once.
    ''' </summary>
    Public Function GetProducts(actorId As Integer, name As String, barcode As String, category As String, showUnits As Boolean, showClosed As Boolean) As Product()
        Dim list As New List(Of Product)
        Using ejScope As OperationContextScope = CheckPublicServiceClient()
            Dim chunk As ChunkedResultExtOfProduct
            chunk = InnerPublicServiceClient.GetProducts(actorId, name, barcode, category, showUnits, showClosed)
            If Not chunk.Rows Is Nothing Then
                For Each rec In chunk.Rows
                    list.Add(New Product(rec))
                Next
            End If
            Do While Not chunk.Rows Is Nothing AndAlso chunk.Offset + chunk.Rows.Count <> chunk.Total
                chunk = InnerPublicServiceClient.GetProductsNextChunk(chunk.Id)
                If Not chunk.Rows Is Nothing Then
                    For Each rec In chunk.Rows
                        list.Add(New Product(rec))
                    Next
                End If
            Loop
        End Using
        Return list.ToArray()
    End Function

    Public Function GetProduct(Id As Integer) As Product
        Using ejScope As OperationContextScope = CheckPublicServiceClient()
            Dim x = InnerPublicServiceClient.GetProduct(Id)
            ' A returned record with Id 0 is treated the same as no record.
            If x Is Nothing OrElse x.Id = 0 Then
                Return Nothing
            End If
            Return New Product(x)
        End Using
    End Function

    ''' <summary>
    ''' Looks the code up within one actor's catalogue. The purchase-order methods use it to resolve
    ''' each line to a product id and its units.
    ''' </summary>
    Public Function GetProductByCode(actorId As Integer, code As String) As Product
        Using ejScope As OperationContextScope = CheckPublicServiceClient()
            Dim x = InnerPublicServiceClient.GetProductByCode(actorId, code)
            If x Is Nothing Then
                Return Nothing
            End If
            Return New Product(x)
        End Using
    End Function

#End Region

#Region "Actors"
    Public Function GetActors(name As String, TaxCode As String, showClosed As Boolean) As Actor()
        Dim x As List(Of b2b.Actor)
        Dim result As List(Of Actor)
        Using ejScope As OperationContextScope = CheckPublicServiceClient()
            ' The final id-list argument is Nothing, so the search uses only name, tax code and
            ' the closed flag.
            x = InnerPublicServiceClient.GetActors(name, TaxCode, showClosed, Nothing)
            result = New List(Of Actor)
            For Each rec In x
                result.Add(New Actor(rec))
            Next
            Return result.ToArray()
        End Using

    End Function

    ''' <summary>
    ''' Searches by ids alone, with empty name and tax code and with closed actors included. A
    ''' Nothing array is passed on as a Nothing id list.
    ''' </summary>
    Public Function GetActorsByIds(ByRef Ids As Integer()) As Actor()
        Dim x As List(Of b2b.Actor)
        Dim result As List(Of Actor)
        Using ejScope As OperationContextScope = CheckPublicServiceClient()
            Dim idsList As List(Of Integer)
            If Not Ids Is Nothing Then
                idsList = New List(Of Integer)(Ids)
            End If
            x = InnerPublicServiceClient.GetActors("", "", True, idsList)
            result = New List(Of Actor)
            For Each rec In x
                result.Add(New Actor(rec))
            Next
            Return result.ToArray()
        End Using
    End Function
    ''' <summary>
    ''' The tax code defaults to empty, and each returned row is wrapped in DocumentStatistics.
    ''' </summary>
    Public Function GetActorStatistics(startDate As Date, receiverActorId As Integer, Optional receiverActorTaxCode As String = "") As DocumentStatistics()
        Using ejScope As OperationContextScope = CheckPublicServiceClient()
            Dim x = InnerPublicServiceClient.GetActorStatistics(startDate, receiverActorId, receiverActorTaxCode)
            Dim result As New List(Of DocumentStatistics)
            For Each rec In x
                result.Add(New DocumentStatistics(rec))
            Next
            Return result.ToArray()
        End Using
    End Function
    Public Function GetActorStatisticsV2(startDate As Date, receiverActorId As Integer) As DocumentStatisticsResult
        Using ejScope As OperationContextScope = CheckPublicServiceClient()
            Dim x = InnerPublicServiceClient.GetActorStatisticsV2(startDate, receiverActorId)
            Return New DocumentStatisticsResult(x)
        End Using
    End Function
    ''' <summary>
    ''' The purchase-order methods also call this to get the seller's name for their error messages.
    ''' </summary>
    Public Function GetActor(Id As Integer) As Actor
        Using ejScope As OperationContextScope = CheckPublicServiceClient()
            Dim x = InnerPublicServiceClient.GetActor(Id)
            Return New Actor(x)
        End Using
    End Function
#End Region


#Region "CPA"
    ''' <summary>
    ''' Pages through the service 1000 rows at a time, where offset counts pages, so the start row
    ''' is offset * 1000. A page shorter than 1000 ends the loop. For example, 2,350 codes take
    ''' pages of 1000, 1000 and 350, while exactly 2,000 need a third call that returns 0 rows.
    ''' </summary>
    Public Function GetCPACodes() As CPA()
        Dim chunk As List(Of b2b.CPA)
        Dim offset As Integer = 0
        Dim list As New List(Of CPA)
        Using ejScope As OperationContextScope = CheckPublicServiceClient()
            Do
                chunk = InnerPublicServiceClient.GetCPAs(offset * 1000, 1000)
                For Each rec As b2b.CPA In chunk
                    list.Add(New CPA(rec))
                Next
                If chunk.Count < 1000 Then
                    Exit Do
                Else
                    offset += 1
                End If
            Loop
        End Using
        Return list.ToArray()
    End Function

#End Region

#Region "Product Categories"
    ''' <summary>
    ''' Uses the same paging as GetCPACodes: pages of 1000 starting at offset * 1000, ending with
    ''' the first page shorter than 1000.
    ''' </summary>
    Public Function GetCategories() As CodeNamePair()
        Dim chunk As List(Of KeyValuePair(Of String, String))
        Dim offset As Integer = 0
        Dim list As New List(Of CodeNamePair)
        Using ejScope As OperationContextScope = CheckPublicServiceClient()
            Do
                chunk = InnerPublicServiceClient.GetCategories(offset * 1000, 1000)
                For Each rec In chunk
                    list.Add(New CodeNamePair(rec.Key, rec.Value))
                Next
                If chunk.Count < 1000 Then
                    Exit Do
                Else
                    offset += 1
                End If
            Loop
        End Using
        Return list.ToArray()
    End Function

    Public Function GetCategoryName(code As String) As String
        Using ejScope As OperationContextScope = CheckPublicServiceClient()
            Return InnerPublicServiceClient.GetCategoryName(code)
        End Using
    End Function

#End Region

    Public Function GetUnits(actorId As Integer) As UnitsListRow()
        Using ejScope As OperationContextScope = CheckPublicServiceClient()
            Dim z = InnerPublicServiceClient.GetUnits(actorId)
            Dim result As New List(Of UnitsListRow)
            For Each u In z
                result.Add(New UnitsListRow(u))
            Next
            Return result.ToArray()
        End Using
    End Function

#Region "User registration and access"
    ''' <summary>
    ''' The service takes the password before the e-mail, so the arguments are passed in a different
    ''' order than this method's parameters.
    ''' </summary>
    Public Sub RequestRegisterUser(UserName As String, Email As String, Password As String, ActorId As Integer)
        Using ejScope As OperationContextScope = CheckPublicServiceClient()
            InnerPublicServiceClient.RegisterUser(UserName, Password, Email, ActorId)
        End Using
    End Sub
    Public Sub RequestAccessUserToActor(UserName As String, ActorId As Integer)
    End Sub
#End Region

#Region "Program Updates"
    ''' <summary>
    ''' Checks for updates and returns update description if any available.
    ''' </summary>
    ''' <param name="request">The request containing application, key, computer and environment information.</param>
    ''' <returns>The description of update if any, <c>Nothing</c> otherwise.</returns>
    Public Function CheckUpdate(request As Updates.ApplicationUpdateRequest) As Updates.ApplicationUpdateResponse
        ' Copies every field of the request into the service request, converting the application
        ' name with the string overload of EncodeSystem and the localization code with
        ' EncodeLocalization. When the server returns Nothing, so does this method.
        Using ejScope As OperationContextScope = CheckPublicServiceClient()
            Dim serverRequest As New AppUpdateRequest With {.System = EncodeSystem(request.Application), .Culture = EncodeLocalization(request.Localization),
                                                            .KeyCode = request.KeySerialNumber, .KeyInfo = request.KeyInfo, .ComputerGuid = request.ComputerId, .ComputerName = request.ComputerName, .Fingerprint = request.Fingerprint, .BaseDirectory = request.BaseDirectory,
                                                            .AppVersion = request.ApplicationVersion, .OSVersion = request.OSVersion, .NetVersion = request.DotNetVersion,
                                                            .SqlServerName = request.SqlServerName, .SqlServerEdition = request.SqlServerEdition, .SqlServerVersion = request.SqlServerVersion, .SqlObjectVersion = request.SqlObjectVersion,
                                                            .DatabaseId = request.DatabaseId, .DatabaseName = request.DatabaseName, .TaxCode = request.TaxCode, .CompanyName = request.CompanyName, .ActorId = request.ActorId}

            Dim serverResponse As AppUpdateResponse = InnerPublicServiceClient.CheckForApplicationUpdate(serverRequest)
            If serverResponse Is Nothing Then
                Return Nothing
            End If
            Return New Updates.ApplicationUpdateResponse(serverResponse)
        End Using
    End Function
#End Region

#Region "Calendar"
    ''' <summary>
    ''' Converts the country between the local and the service enum by member name through
    ''' Enum.Parse. Both enums must therefore define the same names, or an ArgumentException is
    ''' thrown. A month of 0 is passed on as is.
    ''' </summary>
    Public Function GetCalendar(country As CountryEnum, year As UInt16, Optional month As Byte = 0) As Calendar
        Using ejScope As OperationContextScope = CheckPublicServiceClient()
            Dim c = InnerPublicServiceClient.GetCalendar(DirectCast([Enum].Parse(GetType(b2b.CountryEnum), country.ToString()), b2b.CountryEnum), year, month)
            Return New Calendar(c)
        End Using
    End Function

    ''' <summary>
    ''' The period overload is not exposed to COM. It uses the same by-name conversion of the
    ''' country.
    ''' </summary>
    <ComVisible(False)>
    Public Function GetCalendar(country As CountryEnum, startDate As Date, endDate As Date) As Calendar
        Using ejScope As OperationContextScope = CheckPublicServiceClient()
            Dim c = InnerPublicServiceClient.GetCalendarForPeriod(DirectCast([Enum].Parse(GetType(b2b.CountryEnum), country.ToString()), b2b.CountryEnum), startDate, endDate)
            Return New Calendar(c)
        End Using
    End Function

    ''' <summary>
    ''' COM-visible entry point for period calendars. It forwards to the overload that is hidden
    ''' from COM.
    ''' </summary>
    Public Function GetCalendarForPeriodCOM(country As CountryEnum, startDate As Date, endDate As Date) As Calendar
        Return GetCalendar(country, startDate, endDate)
    End Function

    Public Function GetCalendarAnnualHolidays(country As CountryEnum) As String()
        Using ejScope As OperationContextScope = CheckPublicServiceClient()
            Dim a = InnerPublicServiceClient.GetCalendarAnnualHolidays(DirectCast([Enum].Parse(GetType(b2b.CountryEnum), country.ToString()), b2b.CountryEnum))
            ' Each holiday item is converted to its string form, so the result is a plain string
            ' array.
            Return a.Select(Function(item) item.ToString).ToArray()
        End Using
    End Function

    Public Function GetCalendarUpdates(country As CountryEnum, version As UInt16) As String()
        Using ejScope As OperationContextScope = CheckPublicServiceClient()
            Return InnerPublicServiceClient.GetCalendarUpdates(DirectCast([Enum].Parse(GetType(b2b.CountryEnum), country.ToString()), b2b.CountryEnum), version).ToArray()
        End Using
    End Function

#End Region

#Region "AppKey tokens"
    Public Function GetAppKeyToken(KeyCode As String) As String
        Using ejScope As OperationContextScope = CheckPublicServiceClient()
            Return InnerPublicServiceClient.GetAppKeyToken(KeyCode)
        End Using
    End Function

    ''' <summary>
    ''' Both numeric codes are converted before sending: System through EncodeSystem(Int16) and
    ''' Localization through EncodeLocalization. Unknown codes arrive at the server as Undefined.
    ''' </summary>
    Public Sub RegisterAppKey(KeyCode As String, System As Int16, Localization As Int16, KeyInfo As String)
        Using ejScope As OperationContextScope = CheckPublicServiceClient()
            Dim key As New b2b.AppKeyBase With {.Code = KeyCode, .Info = KeyInfo, .System = EncodeSystem(System), .Culture = EncodeLocalization(Localization)}
            InnerPublicServiceClient.RegisterAppKey(key)
        End Using
    End Sub
#End Region

#Region "Exchange rates"
    ''' <summary>
    ''' Pages 300 rows at a time, with offset counting rows (0, 300, 600 and so on), and stops at
    ''' the first page shorter than 300. For example, 700 rates take three calls that return 300,
    ''' 300 and 100 rows.
    ''' </summary>
    <ComVisible(False)>
    Public Function GetExchangeRates(country As CountryEnum, currencyCodes As List(Of String), startDate As Date?, endDate As Date?) As ExchangeRate()
        Dim chunk As List(Of b2b.ExchangeRate)
        Dim result As New List(Of ExchangeRate)
        Dim offset As Integer = 0
        Using ejScope As OperationContextScope = CheckPublicServiceClient()
            Do
                chunk = InnerPublicServiceClient.GetExchangeRates(DirectCast([Enum].Parse(GetType(b2b.CountryEnum), country.ToString), b2b.CountryEnum), currencyCodes, startDate, endDate, offset, 300)
                For Each rec In chunk
                    result.Add(New ExchangeRate(rec))
                Next
                If chunk.Count < 300 Then
                    Exit Do
                End If
                offset += 300
            Loop
            Return result.ToArray()
        End Using
    End Function
#End Region


    Public Function GetCurrencies(country As CountryEnum) As CodeNamePair()
        Dim result As New List(Of CodeNamePair)
        Using ejScope As OperationContextScope = CheckPublicServiceClient()
            ' Uses the same by-name country conversion as the calendar methods and returns the
            ' code/name pairs in the order received.
            For Each rec In InnerPublicServiceClient.GetCurrencies(DirectCast([Enum].Parse(GetType(b2b.CountryEnum), country.ToString), b2b.CountryEnum))
                result.Add(New CodeNamePair(rec.Key, rec.Value))
            Next
        End Using
        Return result.ToArray()
    End Function


    ''' <summary>
    ''' Passes the ids with PertainType C, the same marker the sales-point change request uses.
    ''' </summary>
    Public Function GetPointsMapUrl(ByRef IdArr As Integer()) As String
        Using ejScope As OperationContextScope = CheckPublicServiceClient()
            Dim idsList As New List(Of Integer)(IdArr)
            Return InnerPublicServiceClient.GetPointsMapUrl(idsList, b2b.PertainType.C)
        End Using
    End Function
    ''' <summary>
    ''' Each MapMarker becomes a service Marker with a GeoLocation from its coordinates. Its Color
    ''' value is sent as the marker Type.
    ''' </summary>
    Public Function GetMarkersMapUrl(ByRef markers As MapMarker()) As String
        Using ejScope As OperationContextScope = CheckPublicServiceClient()
            Dim list As New List(Of b2b.Marker)
            For Each m As MapMarker In markers
                Dim mkr As New b2b.Marker With {.Location = New b2b.GeoLocation With {.Latitude = m.Latitude, .Longitude = m.Longitude}, .Title = m.Title, .Type = m.Color}
                list.Add(mkr)
            Next
            Return InnerPublicServiceClient.GetMarkersMapUrl(list)
        End Using
    End Function

    Public Function GetRegistrationUrl(actorId As Integer, Optional appKeyCode As String = "") As String
        Using ejScope As OperationContextScope = CheckPublicServiceClient()
            Return InnerPublicServiceClient.GetRegistrationUrl(actorId, appKeyCode)
        End Using
    End Function

    Public Function GetCalendarUrl() As String
        Using ejScope As OperationContextScope = CheckPublicServiceClient()
            Return InnerPublicServiceClient.GetCalendarUrl()
        End Using
    End Function

    ''' <summary>
    ''' Passes the optional flag through to the service unchanged; it defaults to False.
    ''' </summary>
    Public Function GetActorProductsUrl(actorId As Integer, Optional isUrlInPatverQuatavik As Boolean = False) As String
        Using ejScope As OperationContextScope = CheckPublicServiceClient()
            Return InnerPublicServiceClient.GetActorProductsUrl(actorId, isUrlInPatverQuatavik)
        End Using
    End Function


#Region "Factory functions"
    ''' <summary>
    ''' Each factory returns a new, empty instance typed as Object, so COM clients can obtain these
    ''' types through the client object.
    ''' </summary>
    Public Function CreateAddress() As Object
        Return New Address
    End Function
    Public Function CreateOrganization() As Object
        Return New Organization
    End Function
    Public Function CreateContact() As Object
        Return New Contact
    End Function
    Public Function CreatePerson() As Object
        Return New Person
    End Function
    Public Function CreateAccount() As Object
        Return New Account
    End Function
    Public Function CreateSalesPoint() As Object
        Return New SalesPoint
    End Function
    Public Function CreateProduct() As Object
        Return New Product
    End Function
    Public Function CreateMapMarker() As Object
        Return New MapMarker
    End Function
#End Region

#End Region

#Region "Subscriber"
    ''' <summary>
    ''' Checks credentials on a separate, short-lived subscriber channel without starting a session.
    ''' It returns 1 on success and -1 on failure, with msg set. It returns 0 when a coded fault
    ''' mentions Digipass and Key is blank. The session's channel is saved first, InitClient(False)
    ''' replaces it, Using disposes the replacement, and Finally restores the saved channel, so
    ''' SessionId and SeqNum stay valid.
    ''' </summary>
    Public Function Authenticate(UserName As String, Password As String, Key As String, ByRef msg As String) As Int32
        Dim sessionClient = InnerSubscriberServiceClient
        Try
            InitClient(False)
            Using InnerSubscriberServiceClient
                InnerSubscriberServiceClient.Authenticate(UserName, Password, Key)
            End Using
        Catch ex As ServiceModel.EndpointNotFoundException
            ' An unreachable endpoint gives message 1. The FaultException handler must stay before
            ' the CommunicationException one, because FaultException derives from it and only the
            ' first matching handler runs.
            msg = GetMessage(1)
            Return -1
        Catch ex As ServiceModel.FaultException
            ' Faults whose code starts with 1 to 4 copy the server's message into msg. If that
            ' message mentions Digipass and no Key was given, 0 is returned. Every other fault
            ' with a named code returns -1.
            If Not String.IsNullOrWhiteSpace(ex.Code.Name) Then
                Select Case Left(ex.Code.Name, 1)
                    Case "1", "2", "3", "4"
                        msg = ex.Message
                        If msg.Contains("Digipass") AndAlso String.IsNullOrWhiteSpace(Key) Then
                            Return 0
                        End If
                End Select
                Return -1
            End If
        Catch ex As ServiceModel.CommunicationException
            msg = GetMessage(2)
            Return -1
        Catch ex As Exception
            msg = ex.Message
            Return -1
        Finally
            ' Runs on every exit path, including the early returns in the handlers, so the session
            ' channel is always put back.
            InnerSubscriberServiceClient = sessionClient
        End Try
        Return 1
    End Function

    ''' <summary>
    ''' Follows the session-bound pattern used by every method below. The scope starts a session if
    ''' needed, the call carries SessionId and the current SeqNum, and SeqNum advances only after
    ''' the call returns.
    ''' </summary>
    Public Function AccessToActor(actorId As Integer) As Boolean
        Dim result As Boolean
        Using ejScope As OperationContextScope = CheckSubscriberServiceClient()
            result = InnerSubscriberServiceClient.AccessToActor(SessionId, SeqNum, actorId)
            SeqNum += stepSeqNum
        End Using
        Return result
    End Function

    Public Function IsRobot() As Boolean
        Dim result As Boolean
        Using ejScope As OperationContextScope = CheckSubscriberServiceClient()
            result = InnerSubscriberServiceClient.IsRobot(SessionId, SeqNum)
            SeqNum += stepSeqNum
        End Using
        Return result
    End Function

#Region "Combined DB record for actor"
    Public Function GetActorCombined(Id As Integer) As ActorCombined
        Using ejScope As OperationContextScope = CheckSubscriberServiceClient()
            ' The sequence number is advanced before the record is wrapped, because the server
            ' call has already completed at this point.
            Dim x = InnerSubscriberServiceClient.GetActorCombined(SessionId, SeqNum, Id)
            SeqNum += stepSeqNum
            Return New ActorCombined(x)
        End Using
    End Function
    Public Sub EditActorCombined(actor As ActorCombined)
        Using ejScope As OperationContextScope = CheckSubscriberServiceClient()
            ' The local record is converted through the subscriber type's constructor before it is
            ' sent.
            Dim x As New b2bSubscriber.ActorCombined(actor)
            InnerSubscriberServiceClient.EditActorCombined(SessionId, SeqNum, x)
            SeqNum += stepSeqNum
        End Using
    End Sub
    ''' <summary>
    ''' Sets actor's LastUpdateDate.
    ''' </summary>
    ''' <param name="id">Actor Id.</param>
    Public Sub SetActorLastUpdateDate(id As Integer)
        Using _
            ejScope _
                As OperationContextScope = CheckSubscriberServiceClient()
            InnerSubscriberServiceClient.SetActorLastUpdateDate(SessionId, SeqNum, id)
            SeqNum += stepSeqNum
        End Using
    End Sub

#End Region

#Region "Sales Points"
    ''' <summary>
    ''' Argument order differs from this method's parameters: the service takes showClosed before
    ''' Region, and City before District. Unlike the public GetProducts, follow-up chunk requests
    ''' carry no result id, only SessionId and SeqNum. Each one uses up a sequence number.
    ''' </summary>
    Public Function GetSalesPoints(TaxCode As String, Name As String, Spheres As Integer, Region As String, District As String, City As String, Street As String, showClosed As Boolean, showAddresses As Boolean) As SalesPoint()
        Using ejScope As OperationContextScope = CheckSubscriberServiceClient()
            Dim chunk = InnerSubscriberServiceClient.GetSalesPoints(SessionId, SeqNum, TaxCode, Name, Spheres, showClosed, Region, City, District, Street, showAddresses)
            SeqNum += stepSeqNum
            Dim list As New List(Of SalesPoint)
            If Not chunk.Rows Is Nothing Then
                For Each rec In chunk.Rows
                    list.Add(New SalesPoint(rec))
                Next
            End If
            Do While Not chunk.Rows Is Nothing AndAlso chunk.Offset + chunk.Rows.Count <> chunk.Total
                chunk = InnerSubscriberServiceClient.GetSalesPointsNextChunk(SessionId, SeqNum)
                SeqNum += stepSeqNum
                If Not chunk.Rows Is Nothing Then
                    For Each rec In chunk.Rows
                        list.Add(New SalesPoint(rec))
                    Next
                End If
            Loop
            Return list.ToArray()
        End Using
    End Function

    Public Function GetSalesPoint(id As Integer) As SalesPoint
        Using ejScope As OperationContextScope = CheckSubscriberServiceClient()
            Dim x = InnerSubscriberServiceClient.GetSalesPoint(SessionId, SeqNum, id)
            SeqNum += stepSeqNum
            ' A missing sales point returns Nothing instead of an empty object.
            If x Is Nothing Then
                Return Nothing
            Else
                Return New SalesPoint(x)
            End If
        End Using
    End Function

#End Region

#Region "Actor's Units"
    ''' <summary>
    ''' Sends Id 0 to mark a new unit and returns the service's Int16 result.
    ''' </summary>
    Public Function AddUnit(actorId As Integer, name As String) As Int16
        Using ejScope As OperationContextScope = CheckSubscriberServiceClient()
            Dim p As New b2bSubscriber.Unit
            p.Name = name
            p.ActorId = actorId
            p.Id = 0
            Dim result = InnerSubscriberServiceClient.AddUnit(SessionId, SeqNum, p)
            SeqNum += stepSeqNum
            Return result
        End Using
    End Function

    ''' <summary>
    ''' Sends the given unitId with the name and returns the service's Int16 result.
    ''' </summary>
    Public Function AddOrEditUnit(actorId As Integer, unitId As Int16, name As String) As Int16
        Using ejScope As OperationContextScope = CheckSubscriberServiceClient()
            Dim p As New b2bSubscriber.Unit
            p.Name = name
            p.ActorId = actorId
            p.Id = unitId
            Dim result = InnerSubscriberServiceClient.AddOrEditUnit(SessionId, SeqNum, p)
            SeqNum += stepSeqNum
            Return result
        End Using
    End Function

    Public Sub DeleteUnit(actorId As Integer, unitId As Int16)
        Using ejScope As OperationContextScope = CheckSubscriberServiceClient()
            InnerSubscriberServiceClient.DeleteUnit(SessionId, SeqNum, actorId, unitId)
            SeqNum += stepSeqNum
        End Using
    End Sub
#End Region

#Region "Prices"
    ''' <summary>
    ''' The price is converted to the subscriber type through its constructor, and the service's
    ''' integer result is returned.
    ''' </summary>
    Public Function AddPrice(p As Price) As Integer
        Using ejScope As OperationContextScope = CheckSubscriberServiceClient()
            Dim price As New b2bSubscriber.Price(p)
            Dim result = InnerSubscriberServiceClient.AddPrice(SessionId, SeqNum, price)
            SeqNum += stepSeqNum
            Return result
        End Using
    End Function

    Public Function AddOrEditPrice(p As Price) As Integer
        Using ejScope As OperationContextScope = CheckSubscriberServiceClient()
            Dim price As New b2bSubscriber.Price(p)
            Dim result = InnerSubscriberServiceClient.AddOrEditPrice(SessionId, SeqNum, price)
            SeqNum += stepSeqNum
            Return result
        End Using
    End Function

    Public Sub DeletePrice(actorId As Integer, priceId As Integer)
        Using ejScope As OperationContextScope = CheckSubscriberServiceClient()
            InnerSubscriberServiceClient.DeletePrice(SessionId, SeqNum, actorId, priceId)
            SeqNum += stepSeqNum
        End Using
    End Sub
#End Region

#Region "Products"
    ''' <summary>
    ''' Pages like GetSalesPoints: a first call, then NextChunk calls carrying only the session,
    ''' until Offset plus Rows.Count equals Total or Rows is Nothing.
    ''' </summary>
    Public Function GetActorProducts(actorId As Integer, name As String, code As String, showClosed As Boolean) As Product()
        Using scope As OperationContextScope = CheckSubscriberServiceClient()
            Dim chunk = InnerSubscriberServiceClient.GetProducts(SessionId, SeqNum, actorId, name, code, showClosed)
            SeqNum += stepSeqNum
            Dim list As New List(Of Product)
            If Not chunk.Rows Is Nothing Then
                For Each rec In chunk.Rows
                    list.Add(New Product(rec))
                Next
            End If
            Do While Not chunk.Rows Is Nothing AndAlso chunk.Offset + chunk.Rows.Count <> chunk.Total
                chunk = InnerSubscriberServiceClient.GetProductsNextChunk(SessionId, SeqNum)
                SeqNum += stepSeqNum
                If Not chunk.Rows Is Nothing Then
                    For Each rec In chunk.Rows
                        list.Add(New Product(rec))
                    Next
                End If
            Loop
            Return list.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Converts the product through the subscriber type's constructor and returns the integer the
    ''' service returns.
    ''' </summary>
    Public Function AddProduct(p As Product) As Integer
        Using ejScope As OperationContextScope = CheckSubscriberServiceClient()
            Dim prd As New b2bSubscriber.Product(p)

            Dim result = InnerSubscriberServiceClient.AddProduct(SessionId, SeqNum, prd)
            SeqNum += stepSeqNum
            Return result
        End Using
    End Function

    Public Function AddOrEditProduct(p As Product) As Integer
        Using ejScope As OperationContextScope = CheckSubscriberServiceClient()
            Dim prd As New b2bSubscriber.Product(p)

            Dim result = InnerSubscriberServiceClient.AddOrEditProduct(SessionId, SeqNum, prd)
            SeqNum += stepSeqNum
            Return result
        End Using
    End Function

    Public Sub DeleteProduct(actorId As Integer, productId As Integer)
        Using ejScope As OperationContextScope = CheckSubscriberServiceClient()
            InnerSubscriberServiceClient.DeleteProduct(SessionId, SeqNum, actorId, productId)
            SeqNum += stepSeqNum
        End Using
    End Sub

    ''' <summary>
    ''' CType between the two enums converts by numeric value, so ProductState values must line up
    ''' with b2bSubscriber.StateEnum values.
    ''' </summary>
    Public Sub ChangeProductState(actorId As Integer, productId As Integer, state As ProductState)
        Using ejScope As OperationContextScope = CheckSubscriberServiceClient()
            InnerSubscriberServiceClient.ChangeProductState(SessionId, SeqNum, actorId, productId, CType(state, b2bSubscriber.StateEnum))
            SeqNum += stepSeqNum
        End Using
    End Sub

    <ComVisible(True)>
    Public Function GetProductAdditionalInfo(actorId As Integer, productId As Integer) As ProductAdditionalInfo
        Using ejScope As OperationContextScope = CheckSubscriberServiceClient()
            Dim x = InnerSubscriberServiceClient.GetProductAdditionalInfo(SessionId, SeqNum, actorId, productId)
            SeqNum += stepSeqNum
            Return New ProductAdditionalInfo(x)
        End Using
    End Function

    <ComVisible(True)>
    Public Sub UploadProductDescription(actorId As Integer, productId As Integer, description As String)
        Using ejScope As OperationContextScope = CheckSubscriberServiceClient()
            InnerSubscriberServiceClient.UploadProductDescription(SessionId, SeqNum, actorId, productId, description)
            SeqNum += stepSeqNum
        End Using
    End Sub

    <ComVisible(True)>
    Public Sub UploadProductImage(actorId As Integer, productId As Integer, image As Byte())
        ' A Nothing image sends nothing. Images over 1,000,000 bytes are rejected with message 5
        ' before any call is made. Images up to chunkSize (200,000) bytes go in one
        ' UploadProductImage call. Larger ones start with UploadProductImage and continue with
        ' UploadProductImageNextChunk, and each chunk carries the full length as Total and its own
        ' start as Offset.
        If Not image Is Nothing Then
            Using ejScope As OperationContextScope = CheckSubscriberServiceClient()
                Dim Result As New b2bSubscriber.ChunkedBytes
                Result.Offset = 0
                Result.Total = image.Length
                If Result.Total > 1000000 Then
                    Throw New InvalidOperationException(String.Format(GetMessage(5), CStr(1000000)))
                End If
                If image.Length > chunkSize Then
                    Dim chunkContent As Byte() = New Byte(chunkSize - 1) {}
                    Array.Copy(image, chunkContent, chunkSize)
                    Dim tryCount As Integer = 0
                    Do
                        Result.Content = chunkContent
                        If Result.Offset = 0 Then
                            InnerSubscriberServiceClient.UploadProductImage(SessionId, SeqNum, actorId, productId, Result)
                            SeqNum += stepSeqNum
                        Else
                            InnerSubscriberServiceClient.UploadProductImageNextChunk(SessionId, SeqNum, productId, Result)
                            SeqNum += stepSeqNum
                        End If
                        ' Example with 450,000 bytes: after bytes 0 to 199,999 are sent, the
                        ' offset is 200,000 and a full chunk is copied. After that one, the offset
                        ' is 400,000, so the buffer is shrunk to the remaining 50,000 bytes and
                        ' filled. After the third send the remainder is negative and the loop
                        ' exits.
                        Result.Offset += chunkSize
                        If Result.Total - Result.Offset > 0 Then
                            If (Result.Total - Result.Offset < chunkSize) Then
                                ReDim Preserve chunkContent(Result.Total - Result.Offset - 1)
                            End If
                            Array.Copy(image, Result.Offset, chunkContent, 0, chunkContent.Length)
                        Else
                            Exit Do
                        End If
                        ' Counts the chunks sent after the first. The 1,000,000-byte limit needs
                        ' at most five chunks, and the condition still allows the fifth: after the
                        ' fourth send tryCount is 4, the loop repeats, and the fifth chunk brings
                        ' the offset to 1,000,000 and exits.
                        tryCount += 1
                    Loop While tryCount <= 4
                Else
                    Result.Content = image
                    InnerSubscriberServiceClient.UploadProductImage(SessionId, SeqNum, actorId, productId, Result)
                    SeqNum += stepSeqNum
                End If
            End Using
        End If
    End Sub

#End Region

#Region "Organizations"
    Public Function GetOrganizations(ByRef TaxCodes As String()) As Organization()
        Dim result As New List(Of Organization)
        Dim tc As New List(Of String)
        ' AddRange throws when TaxCodes is Nothing, so callers must pass an array, even an empty
        ' one.
        tc.AddRange(TaxCodes)
        Using ejScope As OperationContextScope = CheckSubscriberServiceClient()
            Dim chunk = InnerSubscriberServiceClient.GetOrganizations(SessionId, SeqNum, tc)
            SeqNum += stepSeqNum
            If Not chunk.Rows Is Nothing Then
                For Each rec In chunk.Rows
                    result.Add(New Organization(rec))
                Next
            End If
            Do While Not chunk.Rows Is Nothing AndAlso chunk.Offset + chunk.Rows.Count <> chunk.Total
                chunk = InnerSubscriberServiceClient.GetOrganizationsNextChunk(SessionId, SeqNum)
                SeqNum += stepSeqNum
                If Not chunk.Rows Is Nothing Then
                    For Each rec In chunk.Rows
                        result.Add(New Organization(rec))
                    Next
                End If
            Loop
            Return result.ToArray()
        End Using

    End Function
#End Region

#Region "Purchase Orders"
    ''' <summary>
    ''' Builds the service order from the purchase order and sends it with the given state. Each
    ''' line is resolved to a product id and unit id in the seller's catalogue. A line whose code or
    ''' unit is not found throws InvalidOperationException with message 3 or 4 before anything is
    ''' sent.
    ''' </summary>
    Public Sub SendPurchaseOrder(po As PurchaseOrder, Optional state As DocumentState = DocumentState.Pending)
        Using ejScope As OperationContextScope = CheckSubscriberServiceClient()
            Dim result As New b2bSubscriber.Order
            With result
                .Id = po.IdAsGuid
                ' The delivery date is sent only when the purchase order flags it as specified;
                ' otherwise it is sent as Nothing.
                If po.DeliveryDateAsStringSpecified Then
                    .DeliveryDate = po.DeliveryDate
                Else
                    .DeliveryDate = Nothing
                End If
                .BuyerId = po.Buyer.ActorId
                .SellerId = po.Supplier.ActorId
                .Comment = po.Buyer.AdditionalData
                .State = DocumentInfo.EncodeDocumentState(state)
                .TotalAmount = po.TotalAmount

                result.OrderDetails = New List(Of b2bSubscriber.OrderDetail)
                For Each line In po.Lines
                    Dim detail As New b2bSubscriber.OrderDetail
                    ' Each line costs a public GetProductByCode call. Its scope is nested inside
                    ' the subscriber scope and disposed before SendOrder, which makes the
                    ' subscriber context current again.
                    Dim product = GetProductByCode(.SellerId, line.Code)
                    If product Is Nothing Then
                        Dim act = GetActor(.SellerId)
                        Throw New InvalidOperationException(String.Format(GetMessage(3), line.Code, act.Name))
                    End If
                    detail.ProductId = product.Id
                    detail.Quantity = line.QTY
                    ' The value -1 marks that no unit was found. Names are compared after trimming
                    ' and lower-casing both sides, so " Kg" matches "kg".
                    detail.UnitId = -1
                    For Each u In product.Units
                        If u.Name.Trim.ToLower = line.Unit.Trim.ToLower Then
                            detail.UnitId = u.UnitId
                            Exit For
                        End If
                    Next
                    If detail.UnitId = -1 Then
                        Dim act = GetActor(.SellerId)
                        Throw New InvalidOperationException(String.Format(GetMessage(4), line.Code, act.Name, line.Unit))
                    End If
                    result.OrderDetails.Add(detail)
                Next

                ' The whole purchase order is also serialized into Description, next to the
                ' structured details. GetPurchaseOrder prefers this text when it is present.
                .Description = po.SaveToString()
            End With
            InnerSubscriberServiceClient.SendOrder(SessionId, SeqNum, result)
            SeqNum += stepSeqNum
        End Using
    End Sub

    Public Sub DeleteOrder(actorId As Integer, id As String)
        ' Guid.Parse throws FormatException for text that is not a GUID. Every string-id overload
        ' below behaves the same way.
        DeleteOrder(actorId, Guid.Parse(id))
    End Sub
    <ComVisible(False)>
    Public Sub DeleteOrder(actorId As Integer, Id As Guid)
        Using ejScope As OperationContextScope = CheckSubscriberServiceClient()
            Dim result As New b2bSubscriber.Order
            InnerSubscriberServiceClient.DeleteOrder(SessionId, SeqNum, actorId, Id)
            SeqNum += stepSeqNum
        End Using
    End Sub

    ''' <summary>
    ''' Returns the order typed as b2bDocument and forwards to the Guid overload, which is hidden
    ''' from COM.
    ''' </summary>
    Public Function GetPurchaseOrder(id As String) As b2bDocument
        Return GetPurchaseOrder(Guid.Parse(id))
    End Function
    <ComVisible(False)>
    Public Function GetPurchaseOrder(id As Guid) As PurchaseOrder
        Using ejScope As OperationContextScope = CheckSubscriberServiceClient()
            Dim x = InnerSubscriberServiceClient.GetOrder(SessionId, SeqNum, id)
            SeqNum += stepSeqNum
            If x Is Nothing Then
                Return Nothing
            Else
                Dim result As PurchaseOrder
                ' When Description is blank, the order is rebuilt from the structured fields.
                ' Buyer and seller organizations come from the public client by actor id, and each
                ' detail's product is fetched by id to fill code, name, the service flag and the
                ' unit name. A detail whose UnitId matches none of the product's units keeps Unit
                ' unset.
                If String.IsNullOrWhiteSpace(x.Description) Then
                    result = New PurchaseOrder
                    result.IdAsGuid = x.Id
                    result.CreationDate = x.CreationDate
                    result.ModifiedDate = x.ModifiedDate
                    If x.DeliveryDate.HasValue Then
                        result.DeliveryDate = x.DeliveryDate.Value
                    End If
                    Using ejScope1 As OperationContextScope = CheckPublicServiceClient()
                        Dim org = InnerPublicServiceClient.GetOrganizationByActorId(x.BuyerId)
                        result.Buyer = New WayBillActorInfo(x.BuyerId, org)
                        result.Buyer.AdditionalData = x.Comment
                        org = InnerPublicServiceClient.GetOrganizationByActorId(x.SellerId)
                        result.Supplier = New WayBillActorInfo(x.SellerId, org)
                    End Using
                    result.ExistAttachment = x.HasAttachment.GetValueOrDefault()
                    If x.OrderDetails.Count > 0 Then
                        For Each detail In x.OrderDetails
                            Dim rec As New POLine
                            Dim product = GetProduct(detail.ProductId)
                            rec.Code = product.Code
                            rec.IsService = product.IsService
                            rec.Name = product.Name
                            For Each u In product.Units
                                If u.UnitId = detail.UnitId Then
                                    rec.Unit = u.Name
                                    Exit For
                                End If
                            Next
                            rec.QTY = detail.Quantity
                            result.Lines.Add(rec)
                        Next
                    End If
                Else
                    ' When Description is present, it is parsed as the full document. Only
                    ' ModifiedDate and the attachment flag are taken from the server record.
                    result = PurchaseOrder.Parse(x.Description)
                    result.ModifiedDate = x.ModifiedDate ' Костыль - на случай, если внутренний документ сохранен в старом формате и 
                    result.ExistAttachment = x.HasAttachment.GetValueOrDefault()
                End If
                Return result
            End If
        End Using
    End Function

    Public Function GetPurchaseOrderInfo(id As String) As PurchaseOrderInfo
        Return GetPurchaseOrderInfo(Guid.Parse(id))
    End Function
    <ComVisible(False)>
    Public Function GetPurchaseOrderInfo(id As Guid) As PurchaseOrderInfo
        Using ejScope As OperationContextScope = CheckSubscriberServiceClient()
            Dim x = InnerSubscriberServiceClient.GetOrder(SessionId, SeqNum, id)
            SeqNum += stepSeqNum
            If x Is Nothing Then
                Return Nothing
            Else
                ' A missing order returns Nothing; otherwise the server record is wrapped without
                ' being parsed.
                Return New PurchaseOrderInfo(x)
            End If
        End Using
    End Function

    ''' <summary>
    ''' Differs from SendPurchaseOrder in four ways: DeliveryDate is always sent, each line also
    ''' carries Price from DiscountPrice and Amount, the state is converted numerically to
    ''' AppStateEnum, and the server call is UpdateOrder. Line resolution and its errors are the
    ''' same.
    ''' </summary>
    Public Sub UpdatePurchaseOrder(po As PurchaseOrder, state As PurchaseOrderState)
        Using ejScope As OperationContextScope = CheckSubscriberServiceClient()
            Dim result As New b2bSubscriber.Order
            With result
                .Id = po.IdAsGuid
                .DeliveryDate = po.DeliveryDate
                .BuyerId = po.Buyer.ActorId
                .SellerId = po.Supplier.ActorId
                .Comment = po.Buyer.AdditionalData
                .State = CType(state, b2bSubscriber.AppStateEnum)
                .TotalAmount = po.TotalAmount

                result.OrderDetails = New List(Of b2bSubscriber.OrderDetail)
                For Each line In po.Lines
                    Dim detail As New b2bSubscriber.OrderDetail
                    Dim product = GetProductByCode(.SellerId, line.Code)
                    If product Is Nothing Then
                        Dim act = GetActor(.SellerId)
                        Throw New InvalidOperationException(String.Format(GetMessage(3), line.Code, act.Name))
                    End If
                    detail.ProductId = product.Id
                    detail.Quantity = line.QTY
                    detail.Price = line.DiscountPrice
                    detail.Amount = line.Amount
                    detail.UnitId = -1
                    For Each u In product.Units
                        If u.Name.Trim.ToLower = line.Unit.Trim.ToLower Then
                            detail.UnitId = u.UnitId
                            Exit For
                        End If
                    Next
                    If detail.UnitId = -1 Then
                        Dim act = GetActor(.SellerId)
                        Throw New InvalidOperationException(String.Format(GetMessage(4), line.Code, act.Name, line.Unit))
                    End If
                    result.OrderDetails.Add(detail)
                Next

                .Description = po.SaveToString()
            End With
            InnerSubscriberServiceClient.UpdateOrder(SessionId, SeqNum, result)
            SeqNum += stepSeqNum
        End Using
    End Sub

    Public Function GetPurchaseOrderState(id As String) As PurchaseOrderState
        Return GetPurchaseOrderState(Guid.Parse(id))
    End Function

    <ComVisible(False)>
    Public Function GetPurchaseOrderState(id As Guid) As PurchaseOrderState
        Using ejScope As OperationContextScope = CheckSubscriberServiceClient()
            Dim x = InnerSubscriberServiceClient.GetOrder(SessionId, SeqNum, id)
            SeqNum += stepSeqNum
            ' Returns Undefined when no order exists. Otherwise the server state is decoded
            ' through PurchaseOrderInfo.
            If x Is Nothing Then
                Return PurchaseOrderState.Undefined
            Else
                Return PurchaseOrderInfo.DecodeAppState(x.State)
            End If
        End Using
    End Function

    Public Sub ChangePurchaseOrderState(actorId As Integer, orderId As String, state As PurchaseOrderState, Optional comment As String = Nothing)
        ChangePurchaseOrderState(actorId, Guid.Parse(orderId), state, comment)
    End Sub

    <ComVisible(False)>
    Public Sub ChangePurchaseOrderState(actorId As Integer, orderId As Guid, state As PurchaseOrderState, Optional comment As String = Nothing)
        Using ejScope As OperationContextScope = CheckSubscriberServiceClient()
            ' The state is converted to AppStateEnum by numeric value. The optional comment
            ' defaults to Nothing and is passed through.
            InnerSubscriberServiceClient.ChangeOrderState(SessionId, SeqNum, actorId, orderId, CType(state, b2bSubscriber.AppStateEnum), comment)
            SeqNum += stepSeqNum
        End Using
    End Sub

    ''' <summary>
    ''' An empty orderId lists orders by date range. Otherwise it parses the id and returns only
    ''' that order, still as an array.
    ''' </summary>
    Public Function GetOutgoingOrdersCOM(actorId As Integer, dateFrom As Date, dateTo As Date, Optional orderId As String = "") As PurchaseOrderInfo()
        If String.IsNullOrEmpty(orderId) Then
            Return GetOutgoingOrders(actorId, dateFrom, dateTo).ToArray()
        Else
            Return GetOutgoingOrders(actorId, dateFrom, dateTo, Guid.Parse(orderId)).ToArray()
        End If
    End Function
    <ComVisible(False)>
    Public Function GetOutgoingOrders(actorId As Integer, dateFrom As Date?, dateTo As Date?, Optional orderId As Guid? = Nothing) As List(Of PurchaseOrderInfo)
        Dim result As New List(Of PurchaseOrderInfo)
        Using ejScope As OperationContextScope = CheckSubscriberServiceClient()
            ' A non-empty orderId fetches just that order, ignoring actorId and the dates.
            ' Otherwise outgoing orders for actorId in the range are paged in chunks, with either
            ' date allowed to be Nothing.
            If Not orderId Is Nothing AndAlso orderId.HasValue AndAlso orderId.Value <> Guid.Empty Then
                Dim x = InnerSubscriberServiceClient.GetOrder(SessionId, SeqNum, orderId)
                SeqNum += stepSeqNum
                result.Add(New PurchaseOrderInfo(x))
            Else
                Dim chunk = InnerSubscriberServiceClient.GetOutgoingOrders(SessionId, SeqNum, actorId, dateFrom, dateTo)
                SeqNum += stepSeqNum
                If Not chunk.Rows Is Nothing Then
                    For Each Doc In chunk.Rows
                        result.Add(New PurchaseOrderInfo(Doc))
                    Next
                End If
                Do While Not chunk.Rows Is Nothing AndAlso chunk.Offset + chunk.Rows.Count <> chunk.Total
                    chunk = InnerSubscriberServiceClient.GetOutgoingOrdersNextChunk(SessionId, SeqNum)
                    SeqNum += stepSeqNum
                    If Not chunk.Rows Is Nothing Then
                        For Each Doc In chunk.Rows
                            result.Add(New PurchaseOrderInfo(Doc))
                        Next
                    End If
                Loop
            End If

            Return result
        End Using

    End Function
    Public Function GetIncomingOrdersCOM(actorId As Integer, dateFrom As Date, dateTo As Date, Optional orderId As String = "") As PurchaseOrderInfo()
        If String.IsNullOrEmpty(orderId) Then
            Return GetIncomingOrders(actorId, dateFrom, dateTo).ToArray()
        Else
            Return GetIncomingOrders(actorId, dateFrom, dateTo, Guid.Parse(orderId)).ToArray()
        End If
    End Function
    <ComVisible(False)>
    Public Function GetIncomingOrders(actorId As Integer, dateFrom As Date?, dateTo As Date?, Optional orderId As Guid? = Nothing) As List(Of PurchaseOrderInfo)
        Dim result As New List(Of PurchaseOrderInfo)
        Using ejScope As OperationContextScope = CheckSubscriberServiceClient()
            ' Same choice as GetOutgoingOrders: a non-empty id fetches one order, and otherwise
            ' incoming orders are paged in chunks through the session.
            If Not orderId Is Nothing AndAlso orderId.HasValue AndAlso orderId.Value <> Guid.Empty Then
                Dim x = InnerSubscriberServiceClient.GetOrder(SessionId, SeqNum, orderId)
                SeqNum += stepSeqNum
                result.Add(New PurchaseOrderInfo(x))
            Else
                Dim chunk = InnerSubscriberServiceClient.GetIncomingOrders(SessionId, SeqNum, actorId, dateFrom, dateTo)
                SeqNum += stepSeqNum
                If Not chunk.Rows Is Nothing Then
                    For Each Doc In chunk.Rows
                        result.Add(New PurchaseOrderInfo(Doc))
                    Next
                End If
                Do While Not chunk.Rows Is Nothing AndAlso chunk.Offset + chunk.Rows.Count <> chunk.Total
                    chunk = InnerSubscriberServiceClient.GetIncomingOrdersNextChunk(SessionId, SeqNum)
                    SeqNum += stepSeqNum
                    If Not chunk.Rows Is Nothing Then
                        For Each Doc In chunk.Rows
                            result.Add(New PurchaseOrderInfo(Doc))
                        Next
                    End If
                Loop
            End If
            Return result
        End Using

    End Function

    <ComVisible(False)>
    Public Function GetIncomingPendingOrders(actorId As Integer) As List(Of PurchaseOrderInfo)
        Using ejScope As OperationContextScope = CheckSubscriberServiceClient()
            ' Pending incoming orders are paged like the other order lists, with no date filter.
            Dim chunk = InnerSubscriberServiceClient.GetIncomingPendingOrders(SessionId, SeqNum, actorId)
            SeqNum += stepSeqNum
            Dim result As New List(Of PurchaseOrderInfo)
            If Not chunk.Rows Is Nothing Then
                For Each rec In chunk.Rows
                    result.Add(New PurchaseOrderInfo(rec))
                Next
            End If
            Do While Not chunk.Rows Is Nothing AndAlso chunk.Offset + chunk.Rows.Count <> chunk.Total
                chunk = InnerSubscriberServiceClient.GetIncomingPendingOrdersNextChunk(SessionId, SeqNum)
                SeqNum += stepSeqNum
                If Not chunk.Rows Is Nothing Then
                    For Each rec In chunk.Rows
                        result.Add(New PurchaseOrderInfo(rec))
                    Next
                End If
            Loop
            Return result
        End Using
    End Function

#End Region

#Region "Documents (WayBills, Reconciliation Statement abd Invoice for payment documents)"
    ''' <summary>
    ''' Rejects only objects whose exact runtime type is PurchaseOrder, because orders have their
    ''' own send and update methods.
    ''' </summary>
    Private Sub CheckDocumentType(doc As b2bDocument)
        If doc.GetType Is GetType(PurchaseOrder) Then
            Throw New InvalidOperationException("Invalid document type")
        End If
    End Sub

    Public Sub SendDocument(doc As b2bDocument, Optional state As DocumentState = DocumentState.Pending)
        CheckDocumentType(doc)
        Using ejScope As OperationContextScope = CheckSubscriberServiceClient()
            Dim result As New b2bSubscriber.Document
            With result
                .Id = doc.IdAsGuid
                .SenderId = doc.SenderId()
                .ReceiverId = doc.ReceiverId()
                .Comment = doc.Comment()
                ' Types are compared exactly. InvoiceForPayment and WayBill get their own document
                ' types, and every other type, including subclasses of those two, is sent as
                ' ReconciliationStatement.
                If doc.GetType Is GetType(InvoiceForPayment) Then
                    .Type = b2bSubscriber.DocumentType.InvoiceForPayment
                ElseIf doc.GetType Is GetType(WayBill) Then
                    .Type = b2bSubscriber.DocumentType.WayBill
                Else
                    .Type = b2bSubscriber.DocumentType.ReconciliationStatement
                End If
                ' The full document goes into Description, and GetDocument parses it back
                ' according to Type.
                .Description = doc.SaveToString()
                .State = DocumentInfo.EncodeDocumentState(state)
                .Number = doc.Number
                .TotalAmount = doc.TotalAmount
            End With
            InnerSubscriberServiceClient.SendDocument(SessionId, SeqNum, result)
            SeqNum += stepSeqNum
        End Using
    End Sub

    ''' <summary>
    ''' Builds the same fields as SendDocument except State, which is left unset here. State changes
    ''' go through ChangeDocumentState.
    ''' </summary>
    Public Sub UpdateDocument(doc As b2bDocument)
        CheckDocumentType(doc)
        Using ejScope As OperationContextScope = CheckSubscriberServiceClient()
            Dim result As New b2bSubscriber.Document
            With result
                .Id = doc.IdAsGuid
                .SenderId = doc.SenderId()
                .ReceiverId = doc.ReceiverId()
                .Comment = doc.Comment()
                If doc.GetType Is GetType(InvoiceForPayment) Then
                    .Type = b2bSubscriber.DocumentType.InvoiceForPayment
                ElseIf doc.GetType Is GetType(WayBill) Then
                    .Type = b2bSubscriber.DocumentType.WayBill
                Else
                    .Type = b2bSubscriber.DocumentType.ReconciliationStatement
                End If
                .Description = doc.SaveToString()
                .Number = doc.Number
                .TotalAmount = doc.TotalAmount
            End With
            InnerSubscriberServiceClient.UpdateDocument(SessionId, SeqNum, result)
            SeqNum += stepSeqNum
        End Using
    End Sub

    Public Sub DeleteDocument(actorId As Integer, id As String)
        DeleteDocument(actorId, Guid.Parse(id))
    End Sub

    <ComVisible(False)>
    Public Sub DeleteDocument(actorId As Integer, Id As Guid)
        Using ejScope As OperationContextScope = CheckSubscriberServiceClient()
            Dim result As New b2bSubscriber.Document
            InnerSubscriberServiceClient.DeleteDocument(SessionId, SeqNum, actorId, Id)
            SeqNum += stepSeqNum
        End Using
    End Sub

    Public Function GetDocument(id As String) As b2bDocument
        Return GetDocument(Guid.Parse(id))
    End Function

    <ComVisible(False)>
    Public Function GetDocument(id As Guid) As b2bDocument
        Using ejScope As OperationContextScope = CheckSubscriberServiceClient()
            Dim x = InnerSubscriberServiceClient.GetDocument(SessionId, SeqNum, id)
            SeqNum += stepSeqNum
            If x Is Nothing Then
                Return Nothing
            Else
                Dim result As b2bDocument = Nothing
                ' Description is parsed according to the server's document type. A type not listed
                ' here leaves result as Nothing, and Nothing is returned.
                Select Case x.Type
                    Case b2bSubscriber.DocumentType.InvoiceForPayment
                        result = InvoiceForPayment.Parse(x.Description)
                    Case b2bSubscriber.DocumentType.WayBill
                        result = WayBill.Parse(x.Description)
                    Case b2bSubscriber.DocumentType.ReconciliationStatement
                        result = ReconciliationStatement.Parse(x.Description)
                End Select
                If Not result Is Nothing Then
                    result.ModifiedDate = x.ModifiedDate ' Костыль - на случай, если внутренний документ сохранен в старом формате и
                    result.ExistAttachment = x.HasAttachment.Value '    не содержит информацию о количестве приложений
                End If
                Return result
            End If
        End Using
    End Function

    Public Function GetDocumentState(id As String) As DocumentState
        Return GetDocumentState(Guid.Parse(id))
    End Function

    <ComVisible(False)>
    Public Function GetDocumentState(id As Guid) As DocumentState
        Using ejScope As OperationContextScope = CheckSubscriberServiceClient()
            Dim x = InnerSubscriberServiceClient.GetDocument(SessionId, SeqNum, id)
            SeqNum += stepSeqNum
            ' Returns Undefined when no document exists. Otherwise the server state is decoded
            ' through DocumentInfo.
            If x Is Nothing Then
                Return DocumentState.Undefined
            Else
                Return DocumentInfo.DecodeDocumentState(x.State)
            End If
        End Using
    End Function

    Public Function GetDocumentInfo(id As String) As DocumentInfo
        Return GetDocumentInfo(Guid.Parse(id))
    End Function

    <ComVisible(False)>
    Public Function GetDocumentInfo(id As Guid) As DocumentInfo
        Using ejScope As OperationContextScope = CheckSubscriberServiceClient()
            Dim x = InnerSubscriberServiceClient.GetDocument(SessionId, SeqNum, id)
            SeqNum += stepSeqNum
            If x Is Nothing Then
                Return Nothing
            Else
                Return New DocumentInfo(x)
            End If
        End Using
    End Function

    Public Sub ChangeDocumentState(actorId As Integer, Id As String, state As DocumentState, Optional comment As String = Nothing)
        ChangeDocumentState(actorId, Guid.Parse(Id), state, comment)
    End Sub

    <ComVisible(False)>
    Public Sub ChangeDocumentState(actorId As Integer, Id As Guid, state As DocumentState, Optional comment As String = Nothing)
        Using ejScope As OperationContextScope = CheckSubscriberServiceClient()

            ' The state is converted to AppStateEnum by numeric value, and the optional comment is
            ' passed through.
            InnerSubscriberServiceClient.ChangeDocumentState(SessionId, SeqNum, actorId, Id, CType(state, b2bSubscriber.AppStateEnum), comment)
            SeqNum += stepSeqNum
        End Using
    End Sub

    ''' <summary>
    ''' docTypeFlag and statesFlag are Int16 values that the Guid overload converts numerically into
    ''' the service's document-type and state enums. An empty documentId lists by range; any other
    ''' value fetches that single document.
    ''' </summary>
    Public Function GetOutgoingDocumentsCOM(actorId As Integer, dateFrom As Date, dateTo As Date, docTypeFlag As Int16, statesFlag As Int16, Optional documentId As String = "") As DocumentInfo()
        If String.IsNullOrEmpty(documentId) Then
            Return GetOutgoingDocuments(actorId, dateFrom, dateTo, docTypeFlag, statesFlag, Nothing).ToArray()
        Else
            Return GetOutgoingDocuments(actorId, dateFrom, dateTo, docTypeFlag, statesFlag, Guid.Parse(documentId)).ToArray()
        End If
    End Function

    <ComVisible(False)>
    Public Function GetOutgoingDocuments(actorId As Integer, dateFrom As Date?, dateTo As Date?, docTypeFlag As Int16, statesFlag As Int16, Optional documentId As Guid? = Nothing) As List(Of DocumentInfo)
        Dim result As New List(Of DocumentInfo)
        Using ejScope As OperationContextScope = CheckSubscriberServiceClient()
            ' A non-empty documentId fetches only that document. Otherwise outgoing documents
            ' matching actorId, type flag, date range and state flag are paged in chunks.
            If Not documentId Is Nothing AndAlso documentId.HasValue AndAlso documentId.Value <> Guid.Empty Then
                Dim x = InnerSubscriberServiceClient.GetDocument(SessionId, SeqNum, documentId)
                SeqNum += stepSeqNum
                result.Add(New DocumentInfo(x))
            Else
                Dim chunk = InnerSubscriberServiceClient.GetOutgoingDocuments(SessionId, SeqNum, actorId, CType(docTypeFlag, b2bSubscriber.DocumentType), dateFrom, dateTo, CType(statesFlag, b2bSubscriber.AppStateEnum))
                SeqNum += stepSeqNum
                If Not chunk.Rows Is Nothing Then
                    For Each Doc In chunk.Rows
                        result.Add(New DocumentInfo(Doc))
                    Next
                End If
                Do While Not chunk.Rows Is Nothing AndAlso chunk.Offset + chunk.Rows.Count <> chunk.Total
                    chunk = InnerSubscriberServiceClient.GetOutgoingDocumentsNextChunk(SessionId, SeqNum)
                    SeqNum += stepSeqNum
                    If Not chunk.Rows Is Nothing Then
                        For Each Doc In chunk.Rows
                            result.Add(New DocumentInfo(Doc))
                        Next
                    End If
                Loop
            End If

            Return result
        End Using
    End Function

    Public Function GetIncomingDocumentsCOM(actorId As Integer, dateFrom As Date, dateTo As Date, docTypeFlag As Int16, statesFlag As Int16, Optional documentId As String = "") As DocumentInfo()
        If String.IsNullOrEmpty(documentId) Then
            Return GetIncomingDocuments(actorId, dateFrom, dateTo, docTypeFlag, statesFlag, Nothing).ToArray()
        Else
            Return GetIncomingDocuments(actorId, dateFrom, dateTo, docTypeFlag, statesFlag, Guid.Parse(documentId)).ToArray()
        End If
    End Function

    <ComVisible(False)>
    Public Function GetIncomingDocuments(actorId As Integer, dateFrom As Date?, dateTo As Date?, docTypeFlag As Int16, statesFlag As Int16, Optional documentId As Guid? = Nothing) As List(Of DocumentInfo)
        Dim result As New List(Of DocumentInfo)
        Using ejScope As OperationContextScope = CheckSubscriberServiceClient()
            ' Same choice as GetOutgoingDocuments, but the listing branch queries incoming
            ' documents.
            If Not documentId Is Nothing AndAlso documentId.HasValue AndAlso documentId.Value <> Guid.Empty Then
                Dim x = InnerSubscriberServiceClient.GetDocument(SessionId, SeqNum, documentId)
                SeqNum += stepSeqNum
                result.Add(New DocumentInfo(x))
            Else
                Dim chunk = InnerSubscriberServiceClient.GetIncomingDocuments(SessionId, SeqNum, actorId, CType(docTypeFlag, b2bSubscriber.DocumentType), dateFrom, dateTo, CType(statesFlag, b2bSubscriber.AppStateEnum))
                SeqNum += stepSeqNum
                If Not chunk.Rows Is Nothing Then
                    For Each Doc In chunk.Rows
                        result.Add(New DocumentInfo(Doc))
                    Next
                End If
                Do While Not chunk.Rows Is Nothing AndAlso chunk.Offset + chunk.Rows.Count <> chunk.Total
                    chunk = InnerSubscriberServiceClient.GetIncomingDocumentsNextChunk(SessionId, SeqNum)
                    SeqNum += stepSeqNum
                    If Not chunk.Rows Is Nothing Then
                        For Each Doc In chunk.Rows
                            result.Add(New DocumentInfo(Doc))
                        Next
                    End If
                Loop
            End If

            Return result
        End Using
    End Function


#Region "Document's Attachments"

    Public Function GetDocumentAttachments(actorId As Integer, documentId As String) As Attachment()
        Return GetDocumentAttachments(actorId, Guid.Parse(documentId)).ToArray()
    End Function
    <ComVisible(False)>
    Public Function GetDocumentAttachments(actorId As Integer, documentId As Guid) As List(Of Attachment)
        Using ejScope As OperationContextScope = CheckSubscriberServiceClient()
            ' The attachment list comes back in one call, without chunking, and each entry is
            ' wrapped in Attachment.
            Dim chunk = InnerSubscriberServiceClient.GetDocumentAttachments(SessionId, SeqNum, actorId, documentId)
            SeqNum += stepSeqNum
            Dim result As New List(Of Attachment)
            For Each x In chunk
                result.Add(New Attachment(x))
            Next
            Return result
        End Using
    End Function


    Public Function AddDocumentAttachment(actorId As Integer, documentId As String, Attachment As Attachment) As Integer
        Return AddDocumentAttachment(actorId, Guid.Parse(documentId), Attachment)
    End Function
    <ComVisible(False)>
    Public Function AddDocumentAttachment(actorId As Integer, documentId As Guid, Attachment As Attachment) As Integer
        Using ejScope As OperationContextScope = CheckSubscriberServiceClient()
            ' The attachment is tied to its document through the subscriber type's constructor,
            ' which receives documentId.
            Dim d As New b2bSubscriber.Attachment(Attachment, documentId)
            Dim result = InnerSubscriberServiceClient.AddDocumentAttachment(SessionId, SeqNum, actorId, d)
            SeqNum += stepSeqNum
            Return result
        End Using
    End Function

    Public Sub DeleteDocumentAttachment(actorId As Integer, documentId As String, AttachmentId As Integer)
        DeleteDocumentAttachment(actorId, Guid.Parse(documentId), AttachmentId)
    End Sub
    <ComVisible(False)>
    Public Sub DeleteDocumentAttachment(actorId As Integer, documentId As Guid, AttachmentId As Integer)
        Using ejScope As OperationContextScope = CheckSubscriberServiceClient()
            ' documentId is not sent to the service; only actorId and AttachmentId identify the
            ' attachment.
            InnerSubscriberServiceClient.DeleteDocumentAttachment(SessionId, SeqNum, actorId, AttachmentId)
            SeqNum += stepSeqNum
        End Using
    End Sub
    Public Sub EditDocumentAttachment(actorId As Integer, documentId As String, Attachment As Attachment)
        EditDocumentAttachment(actorId, Guid.Parse(documentId), Attachment)
    End Sub
    <ComVisible(False)>
    Public Sub EditDocumentAttachment(actorId As Integer, documentId As Guid, Attachment As Attachment)
        Using ejScope As OperationContextScope = CheckSubscriberServiceClient()
            Dim d As New b2bSubscriber.Attachment(Attachment, documentId)
            InnerSubscriberServiceClient.EditDocumentAttachment(SessionId, SeqNum, actorId, d)
            SeqNum += stepSeqNum
        End Using
    End Sub
    Public Sub UploadDocumentAttachment(actorId As Integer, documentId As String, AttachmentId As Integer, fileName As String)
        UploadDocumentAttachment(actorId, Guid.Parse(documentId), AttachmentId, fileName)
    End Sub
    <ComVisible(False)>
    Public Sub UploadDocumentAttachment(actorId As Integer, documentId As Guid, AttachmentId As Integer, fileName As String)
        Using ejScope As OperationContextScope = CheckSubscriberServiceClient()
            'вставку файла надо разбивать на отдельные Chunk-и
            Dim Result As New b2bSubscriber.ChunkedBytes
            ' Reads the file in 200,000-byte chunks. The first chunk goes through
            ' UploadDocumentAttachment and later ones through UploadDocumentAttachmentNextChunk,
            ' with Total set to the file length. An empty file sends nothing.
            Using fs As New FileStream(fileName, FileMode.Open, FileAccess.Read)
                Dim chunkContent As Byte() = New Byte(chunkSize - 1) {}
                Result.Total = CInt(fs.Length)
                Result.Offset = 0
                Dim nByte As Integer = fs.Read(chunkContent, 0, chunkSize)
                ' Loops while a read fills the whole buffer. For example, a 450,000-byte file
                ' reads 200,000 (first call), then 200,000 (next-chunk call at offset 200,000),
                ' then 50,000, which ends the loop. A file of exactly 400,000 bytes ends with a
                ' read of 0 and nothing more is sent.
                Do While nByte = chunkSize
                    Result.Content = chunkContent
                    If Result.Offset = 0 Then
                        InnerSubscriberServiceClient.UploadDocumentAttachment(SessionId, SeqNum, actorId, documentId, AttachmentId, Result)
                        SeqNum += stepSeqNum
                    Else
                        InnerSubscriberServiceClient.UploadDocumentAttachmentNextChunk(SessionId, SeqNum, documentId, AttachmentId, Result)
                        SeqNum += stepSeqNum
                    End If
                    Result.Offset += chunkSize
                    nByte = fs.Read(chunkContent, 0, chunkSize)
                Loop
                If nByte > 0 Then
                    ' The trailing partial chunk is trimmed to the bytes actually read. It goes
                    ' through the first-chunk call when the whole file was smaller than one chunk.
                    ReDim Preserve chunkContent(nByte - 1)
                    Result.Content = chunkContent
                    If Result.Offset = 0 Then
                        InnerSubscriberServiceClient.UploadDocumentAttachment(SessionId, SeqNum, actorId, documentId, AttachmentId, Result)
                        SeqNum += stepSeqNum
                    Else
                        InnerSubscriberServiceClient.UploadDocumentAttachmentNextChunk(SessionId, SeqNum, documentId, AttachmentId, Result)
                        SeqNum += stepSeqNum
                    End If
                End If
            End Using
        End Using
    End Sub
    Public Sub DownloadDocumentAttachment(actorId As Integer, documentId As String, AttachmentId As Integer, fileName As String)
        DownloadDocumentAttachment(actorId, Guid.Parse(documentId), AttachmentId, fileName)
    End Sub
    <ComVisible(False)>
    Public Sub DownloadDocumentAttachment(actorId As Integer, documentId As Guid, AttachmentId As Integer, fileName As String)
        ' The target file is created or truncated before any service call, so a failed download
        ' leaves an empty or partial file behind.
        Using fs As New FileStream(fileName, FileMode.Create)
            Using ejScope As OperationContextScope = CheckSubscriberServiceClient()
                Dim Result As b2bSubscriber.ChunkedBytes
                Result = InnerSubscriberServiceClient.DownloadDocumentAttachment(SessionId, SeqNum, actorId, documentId, AttachmentId)
                SeqNum += stepSeqNum
                If Not Result.Content Is Nothing AndAlso Result.Content.Count > 0 Then
                    fs.Write(Result.Content, 0, Result.Content.Count)
                End If
                ' Keeps requesting chunks until Offset plus the chunk's byte count equals Total. A
                ' chunk with Content Nothing ends the loop, and empty chunks are not written.
                Do While Not Result.Content Is Nothing AndAlso Result.Offset + Result.Content.Count <> Result.Total
                    Result = InnerSubscriberServiceClient.DownloadDocumentAttachmentNextChunk(SessionId, SeqNum)
                    SeqNum += stepSeqNum
                    If Not Result.Content Is Nothing AndAlso Result.Content.Count > 0 Then
                        fs.Write(Result.Content, 0, Result.Content.Count)
                    End If
                Loop
            End Using
        End Using
    End Sub


#End Region


#End Region


#Region "Product's Attachments"

    Public Function GetProductAttachments(actorId As Integer, productId As String) As Attachment()
        Return GetProductAttachments(actorId, Guid.Parse(productId)).ToArray()
    End Function
    <ComVisible(False)>
    Public Function GetProductAttachments(actorId As Integer, productId As Guid) As List(Of Attachment)
        Using ejScope As OperationContextScope = CheckSubscriberServiceClient()
            Dim chunk = InnerSubscriberServiceClient.GetProductAttachments(SessionId, SeqNum, actorId, productId)
            SeqNum += stepSeqNum
            Dim result As New List(Of Attachment)
            For Each x In chunk
                result.Add(New Attachment(x))
            Next
            Return result
        End Using
    End Function


    Public Function AddProductAttachment(actorId As Integer, productId As String, Attachment As Attachment) As Integer
        Return AddProductAttachment(actorId, Guid.Parse(productId), Attachment)
    End Function
    <ComVisible(False)>
    Public Function AddProductAttachment(actorId As Integer, productId As Guid, Attachment As Attachment) As Integer
        Using ejScope As OperationContextScope = CheckSubscriberServiceClient()
            ' The attachment is bound to the product through the subscriber type's constructor,
            ' which receives productId.
            Dim d As New b2bSubscriber.Attachment(Attachment, productId)
            Dim result = InnerSubscriberServiceClient.AddProductAttachment(SessionId, SeqNum, actorId, d)
            SeqNum += stepSeqNum
            Return result
        End Using
    End Function

    Public Sub DeleteProductAttachment(actorId As Integer, productId As String, AttachmentId As Integer)
        DeleteProductAttachment(actorId, Guid.Parse(productId), AttachmentId)
    End Sub
    <ComVisible(False)>
    Public Sub DeleteProductAttachment(actorId As Integer, productId As Guid, AttachmentId As Integer)
        Using ejScope As OperationContextScope = CheckSubscriberServiceClient()
            ' productId is not sent to the service; actorId and AttachmentId alone identify the
            ' attachment.
            InnerSubscriberServiceClient.DeleteProductAttachment(SessionId, SeqNum, actorId, AttachmentId)
            SeqNum += stepSeqNum
        End Using
    End Sub
    Public Sub EditProductAttachment(actorId As Integer, productId As String, Attachment As Attachment)
        EditProductAttachment(actorId, Guid.Parse(productId), Attachment)
    End Sub
    <ComVisible(False)>
    Public Sub EditProductAttachment(actorId As Integer, productId As Guid, Attachment As Attachment)
        Using ejScope As OperationContextScope = CheckSubscriberServiceClient()
            Dim d As New b2bSubscriber.Attachment(Attachment, productId)
            InnerSubscriberServiceClient.EditProductAttachment(SessionId, SeqNum, actorId, d)
            SeqNum += stepSeqNum
        End Using
    End Sub
    Public Sub UploadProductAttachment(actorId As Integer, productId As String, AttachmentId As Integer, fileName As String)
        UploadProductAttachment(actorId, Guid.Parse(productId), AttachmentId, fileName)
    End Sub
    <ComVisible(False)>
    Public Sub UploadProductAttachment(actorId As Integer, productId As Guid, AttachmentId As Integer, fileName As String)
        Using ejScope As OperationContextScope = CheckSubscriberServiceClient()
            'вставку файла надо разбивать на отдельные Chunk-и
            Dim Result As New b2bSubscriber.ChunkedBytes
            ' Uses the same chunked upload as document attachments: 200,000-byte reads, a first
            ' call and then next-chunk calls, and a trailing partial chunk trimmed to the bytes
            ' read.
            Using fs As New FileStream(fileName, FileMode.Open, FileAccess.Read)
                Dim chunkContent As Byte() = New Byte(chunkSize - 1) {}
                Result.Total = CInt(fs.Length)
                Result.Offset = 0
                Dim nByte As Integer = fs.Read(chunkContent, 0, chunkSize)
                Do While nByte = chunkSize
                    Result.Content = chunkContent
                    If Result.Offset = 0 Then
                        InnerSubscriberServiceClient.UploadProductAttachment(SessionId, SeqNum, actorId, productId, AttachmentId, Result)
                        SeqNum += stepSeqNum
                    Else
                        InnerSubscriberServiceClient.UploadProductAttachmentNextChunk(SessionId, SeqNum, productId, AttachmentId, Result)
                        SeqNum += stepSeqNum
                    End If
                    Result.Offset += chunkSize
                    nByte = fs.Read(chunkContent, 0, chunkSize)
                Loop
                If nByte > 0 Then
                    ReDim Preserve chunkContent(nByte - 1)
                    Result.Content = chunkContent
                    If Result.Offset = 0 Then
                        InnerSubscriberServiceClient.UploadProductAttachment(SessionId, SeqNum, actorId, productId, AttachmentId, Result)
                        SeqNum += stepSeqNum
                    Else
                        InnerSubscriberServiceClient.UploadProductAttachmentNextChunk(SessionId, SeqNum, productId, AttachmentId, Result)
                        SeqNum += stepSeqNum
                    End If
                End If
            End Using
        End Using
    End Sub
    Public Sub DownloadProductAttachment(actorId As Integer, productId As String, AttachmentId As Integer, fileName As String)
        DownloadProductAttachment(actorId, Guid.Parse(productId), AttachmentId, fileName)
    End Sub
    <ComVisible(False)>
    Public Sub DownloadProductAttachment(actorId As Integer, productId As Guid, AttachmentId As Integer, fileName As String)
        ' Uses the same download loop as document attachments. The file is created before the
        ' first call, and chunks are written until Offset plus count reaches Total.
        Using fs As New FileStream(fileName, FileMode.Create)
            Using ejScope As OperationContextScope = CheckSubscriberServiceClient()
                Dim Result As b2bSubscriber.ChunkedBytes
                Result = InnerSubscriberServiceClient.DownloadProductAttachment(SessionId, SeqNum, actorId, productId, AttachmentId)
                SeqNum += stepSeqNum
                If Not Result.Content Is Nothing AndAlso Result.Content.Count > 0 Then
                    fs.Write(Result.Content, 0, Result.Content.Count)
                End If
                Do While Not Result.Content Is Nothing AndAlso Result.Offset + Result.Content.Count <> Result.Total
                    Result = InnerSubscriberServiceClient.DownloadProductAttachmentNextChunk(SessionId, SeqNum)
                    SeqNum += stepSeqNum
                    If Not Result.Content Is Nothing AndAlso Result.Content.Count > 0 Then
                        fs.Write(Result.Content, 0, Result.Content.Count)
                    End If
                Loop
            End Using
        End Using
    End Sub


#End Region


#End Region

End Class
