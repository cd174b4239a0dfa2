' Connects to a SOAP exchange-rate service over HTTPS and moves its data into the accounting
' database. ExchangeRatesClient builds the service proxy in code. Its methods fetch the supported
' ISO codes, walk each currency's published rates over a date range, check whether local rates
' exist for a range, and replace them in one transaction. AvailableCurrenciesDataProvider shares
' that client and narrows the locally known currencies to those the service lists. The local code
' RUR and the service's RUB are treated as the same currency and translated in both directions.
Imports System
Imports System.Collections.Generic
Imports System.ServiceModel
Imports QuataVik.Accountant
Imports QuataVik.Core
Imports QuataVik.Core.Directories


Namespace InternetBank.cba

    Public Class AvailableCurrenciesDataProvider
        Inherits DataProviderBase(Of CurrencyRow, BusinessObjectsServer)
        Private cbaClient As ExchangeRatesClient
        Private cbaAvailableCurrencies() As String
        Friend Sub New(ByVal BOS As BusinessObjectsServer, ByVal cbaClient As ExchangeRatesClient)
            MyBase.New(BOS)
            Me.cbaClient = cbaClient
        End Sub
        Public Overrides ReadOnly Property IsSSQLBased As Boolean
            Get
                Return False
            End Get
        End Property
        ''' <summary>
        ''' The service list is fetched again on every fill. A missing endpoint becomes an
        ''' ASException with a resource message. Any other failure is rethrown as a plain Exception
        ''' carrying only the message, so its original type and stack trace are lost.
        ''' </summary>
        Protected Overrides Sub FillData(ByVal callback As QuataVik.Core.RowProcessedCallback, ByRef TS() As Byte)
            Try
                cbaAvailableCurrencies = cbaClient.GetCurrencyList()
            Catch ex As EndpointNotFoundException
                Throw New ASException(Core.Resources.IBEndpointNotFound)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            ' Each local currency is compared with every service code, and local RUR matches
            ' service RUB. A local row is added once per matching service code, so a code repeated
            ' in the service list would add that row twice.
            For Each currencyRow As CurrencyRow In BOS.Cache.Currencies().GetList(False, "")
                For Each cur As String In cbaAvailableCurrencies
                    If currencyRow.Curr = "RUR" AndAlso cur = "RUB" Then
                        MyBase.AddRow(currencyRow)
                    ElseIf cur = currencyRow.Curr Then
                        MyBase.AddRow(currencyRow)
                    End If
                Next
            Next
        End Sub
        ''' <summary>
        ''' Returns False whatever timestamp is passed, so this provider never reports its data as
        ''' stale.
        ''' </summary>
        Public Overrides Function ReloadRequired(ByVal CachedTS() As Byte) As Boolean
            Return False
        End Function
    End Class

    Public Class ExchangeRatesClient

        Private cbaClient As GateSoapClient
        ''' <summary>
        ''' The binding is built in code, not read from configuration. Transport security mode needs
        ''' an https address, which the endpoint below has. In buffered transfer mode MaxBufferSize
        ''' must equal MaxReceivedMessageSize, so both are 65536 and must change together. A
        ''' response larger than that fails the call.
        ''' </summary>
        Public Sub New()
            Dim binding As BasicHttpBinding = New BasicHttpBinding()
            binding.Name = "GateSoap"
            binding.CloseTimeout = TimeSpan.FromMinutes(1)
            binding.OpenTimeout = TimeSpan.FromMinutes(1)
            binding.ReceiveTimeout = TimeSpan.FromMinutes(10)
            binding.SendTimeout = TimeSpan.FromMinutes(1)
            binding.AllowCookies = False
            binding.BypassProxyOnLocal = False
            binding.HostNameComparisonMode = HostNameComparisonMode.StrongWildcard
            binding.MaxBufferSize = 65536
            binding.MaxBufferPoolSize = 524288
            binding.MaxReceivedMessageSize = 65536
            binding.MessageEncoding = WSMessageEncoding.Text
            binding.TextEncoding = New System.Text.UTF8Encoding()
            binding.TransferMode = TransferMode.Buffered
            binding.UseDefaultWebProxy = True
            binding.ReaderQuotas.MaxDepth = 32
            binding.ReaderQuotas.MaxStringContentLength = 8192
            binding.ReaderQuotas.MaxArrayLength = 16384
            binding.ReaderQuotas.MaxBytesPerRead = 4096
            binding.ReaderQuotas.MaxNameTableCharCount = 16384
            binding.Security = New BasicHttpSecurity
            binding.Security.Mode = BasicHttpSecurityMode.Transport
            Dim endpointAddress As EndpointAddress = New EndpointAddress("https://api.cba.am/exchangerates.asmx")
            cbaClient = New GateSoapClient(binding, endpointAddress)
        End Sub
        Public Sub Open()
            cbaClient.Open()
        End Sub
        Public Function GetCurrencyList() As String()
            Return cbaClient.ISOCodes()
        End Function
        Public Function GetAvailableCurrenciesDataProvider(BOS As BusinessObjectsServer) As AvailableCurrenciesDataProvider
            Return New AvailableCurrenciesDataProvider(BOS, Me)
        End Function

        ''' <summary>
        ''' For each currency, the loop starts at dateBegin and asks the service for that date. The
        ''' reply gives its actual CurrentDate and the NextAvailableDate to ask for next. The walk
        ''' stops when there is no reply, no next date, or the date passes dateEnd. Example: with
        ''' dateBegin 1 March and dateEnd 3 March, a reply for 1 March naming 3 March as next adds a
        ''' 1 March row. Then a 3 March row is added, and the walk stops if the next date is 4 March
        ''' or absent.
        ''' </summary>
        Public Function GetExchangeRates(ByVal dateBegin As Date, ByVal dateEnd As Date, ByVal currencies As List(Of String)) As List(Of RatesOfExchangeRow)
            Dim list As New List(Of RatesOfExchangeRow)
            Dim rates As ExchangeRates = Nothing
            Dim isRuB As Boolean = False
            For Each curr As String In currencies
                Dim nextAvailableDate As Date? = dateBegin
                Do While nextAvailableDate.HasValue AndAlso nextAvailableDate.Value <= dateEnd
                    Try
                        ' RUR is sent to the service as RUB. The flag then stays set for later
                        ' currencies in the same call, and rates whose first ISO code is RUB are
                        ' recorded as RUR.
                        If curr = "RUR" Then
                            isRuB = True
                            curr = "RUB"
                        End If
                        rates = cbaClient.ExchangeRatesByDateByISO(nextAvailableDate.Value, curr)
                    Catch ex As TimeoutException
                        cbaClient.Abort()
                        Throw New ASException(String.Format(Core.Resources.ServiceCallTimeOut, "ExchangeRates"))
                    Catch ex As CommunicationException
                        cbaClient.Abort()
                        Throw New ASException(String.Format(Core.Resources.CommunicationFail, "ExchangeRates"))
                    Catch ex As Exception
                        cbaClient.Abort()
                        Throw New ASException(String.Format(Core.Resources.ServiceCallUnexpectedError, "ExchangeRates"))
                    End Try
                    If Not rates Is Nothing Then
                        ' A reply dated before the requested date, or one with no rates, adds
                        ' nothing but still supplies the next date. Only the first rate in the
                        ' reply is used, and its Amount is stored as Base.
                        If rates.CurrentDate >= nextAvailableDate.Value AndAlso rates.Rates.Count > 0 Then
                            Dim row As New RatesOfExchangeRow
                            row.Date = rates.CurrentDate
                            If isRuB AndAlso rates.Rates(0).ISO = "RUB" Then
                                row.Curr = "RUR"
                            Else
                                row.Curr = rates.Rates(0).ISO
                            End If
                            row.Rate = CDec(rates.Rates(0).Rate)
                            row.Base = CDec(rates.Rates(0).Amount)
                            list.Add(row)
                        End If
                    End If
                    If rates Is Nothing Then
                        nextAvailableDate = Nothing
                    Else
                        nextAvailableDate = rates.NextAvailableDate
                    End If
                Loop
            Next
            Return list
        End Function

        Public Function ExistsExchangeRates(ByVal BOS As BusinessObjectsServer, ByVal dateBegin As Date, ByVal dateEnd As Date, ByVal currencies As List(Of String)) As Boolean
            Using cmd As New SqlClient.SqlCommand()
                With cmd
                    .Connection = BOS.Connection()
                    .CommandText = " IF EXISTS(SELECT * FROM CURREXCHG " _
                                 & " WHERE fCUR = @Curr " _
                                 & "   AND fDATE BETWEEN @DateBegin AND @DateEnd) " _
                                 & " SELECT 1 ELSE SELECT 0 "
                    .Parameters.Add("@DateBegin", SqlDbType.SmallDateTime).Value = dateBegin
                    .Parameters.Add("@DateEnd", SqlDbType.SmallDateTime).Value = dateEnd
                    .Parameters.Add("@Curr", SqlDbType.NChar, 3)
                    For Each curr As String In currencies
                        .Parameters.Item("@Curr").Value = curr
                        If CInt(.ExecuteScalar()) = 1 Then Return True
                    Next
                End With
            End Using
            Return False
        End Function

        ''' <summary>
        ''' Inside one transaction, existing rows for every listed currency in the inclusive range
        ''' are deleted first. Each fetched row is then added through RatesOfExchangeDataProvider,
        ''' so re-importing a range replaces earlier rates instead of adding to them. The rows
        ''' passed in are changed in place: when the local currency list has RUR, rows coded RUB are
        ''' renamed RUR before they are stored.
        ''' </summary>
        Public Sub StoreExchangeRates(ByVal BOS As BusinessObjectsServer, ByVal dateBegin As Date, ByVal dateEnd As Date, ByVal currencies As List(Of String), ByVal rows As List(Of RatesOfExchangeRow))
            Dim isRuB As Boolean = False
            If Not BOS.Cache.Currencies() _
                        .GetCurrencyByCode("RUR", True) Is Nothing Then
                isRuB = True
            End If

            BOS.BeginTrans()
            Using cmd As New SqlClient.SqlCommand()
                With cmd
                    .Connection = BOS.Connection()
                    .CommandText = "DELETE FROM CURREXCHG " _
                                & "WHERE fCUR=@Curr " _
                                & "AND fDATE BETWEEN @DateBegin AND @DateEnd "
                    .Parameters.Add("@DateBegin", SqlDbType.SmallDateTime).Value = dateBegin
                    .Parameters.Add("@DateEnd", SqlDbType.SmallDateTime).Value = dateEnd
                    .Parameters.Add("@Curr", SqlDbType.NChar, 3)
                    For Each curr As String In currencies
                        .Parameters.Item("@Curr").Value = curr
                        .ExecuteScalar()
                    Next
                End With
            End Using
            Dim dp As New RatesOfExchangeDataProvider(BOS)
            For Each row As RatesOfExchangeRow In rows
                If isRuB AndAlso row.Curr = "RUB" Then
                    row.Curr = "RUR"
                End If
                dp.Add(row.Date, row.Curr, row.Rate, row.Base)
            Next
            BOS.CommitTrans()
        End Sub
    End Class

End Namespace
