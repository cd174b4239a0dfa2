' Runs two checks against the caller's open SqlConnection: it imports currency exchange rates from
' an NBRatesClient and a b2b service, and it compares the database's auto-checked time-sheet
' tables with the b2b calendar. LoadParams reads the settings that IsNotificationsEnabled uses.
' IsNotificationsEnabled also reads the ExchangeRatesChecked and TimeSheetUpdatesChecked flags to
' decide whether any check is still due. TryImportExchangeRates and TryCheckTabelUpdates catch
' their own errors and report the outcome as a small integer code plus a ByRef message. Rates are
' written through the asp_addCurrRate stored procedure, while CURR, CURREXCHG and WTABELS are read
' with plain queries.
Imports QuataVik.Core
Imports System.ServiceModel
Imports System.Data.SqlClient
Imports QuataVik.Core.Directories
Imports System.Globalization
Imports QuataVik.Core.GE
Imports QuataVik.b2b
Public Class NotificationsProcessor
    Inherits QuataVik.Core.NotificationsProcessorBase

    Public Property UseB2BNotifications As Boolean = False
    Property OneB2BErrorShown As Boolean
    Public Property ImportExchangeRates As Boolean
    ''' <summary>
    ''' IsNotificationsEnabled reads this flag and TimeSheetUpdatesChecked, but nothing in this
    ''' class sets either of them.
    ''' </summary>
    Public Property ExchangeRatesChecked As Boolean = False
    Public Property TimeSheetUpdatesChecked As Boolean = False
    Public Property StatisticsQuenchCounter As Integer = 1
    Public Property TaxCode As String

    Dim OrderCounter As Integer
    Dim b2bPurchaseOrders As List(Of b2bPurchaseOrder)
    Dim b2bDocuments As List(Of b2b.DocumentInfo) = Nothing
    Dim b2bStatistics As List(Of B2BStatistics.B2BStatisticsRow) = Nothing
    Dim b2bSenders As Dictionary(Of Integer, Actor)

    ''' <summary>
    ''' Both arguments go to the base class, and ExistAutoCheckTabel later gets its b2b client
    ''' through B2BClientFactory.
    ''' </summary>
    Public Sub New(UserId As Int16, B2BClientFactory As QuataVik.Core.IB2BClientFactory)
        MyBase.New(UserId, B2BClientFactory)
    End Sub

    ''' <summary>
    ''' NotificationsCheckPreviousDays is fixed at 31 whatever the settings say. ImportExchangeRates
    ''' comes from the database parameters and turns on the exchange-rate branch of
    ''' IsNotificationsEnabled.
    ''' </summary>
    Public Overrides Sub LoadParams(connection As SqlConnection)
        Dim params As New ParamManager(connection)
        NotificationsCheckInterval = SettingsHelper.NotificationsCheckInterval
        NotificationsCheckPreviousDays = 31

        ImportExchangeRates = params.ImportExchangeRates
    End Sub

    ''' <summary>
    ''' Returns True while an exchange-rate import is enabled but not yet checked. Otherwise it
    ''' returns False only when B2B notifications are off, the base's IsCheckedUpdateVersion is set
    ''' and time-sheet updates are checked, so any pending check keeps notifications on.
    ''' </summary>
    Public Overrides Function IsNotificationsEnabled() As Boolean
        If ImportExchangeRates AndAlso Not ExchangeRatesChecked Then
            Return True
        End If

        If Not UseB2BNotifications AndAlso Me.IsCheckedUpdateVersion AndAlso TimeSheetUpdatesChecked Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Result codes: 0 means nothing was inserted and no stored rate differs, 2 means only
    ''' NBRatesClient rates were inserted, 3 means a b2b rate was inserted, 1 means a stored rate
    ''' disagrees with a fetched one, and -1 means something threw and message is set. Once 1 is
    ''' set, no later insert changes it: for example, an insert gives 2, a mismatch gives 1, and a
    ''' b2b insert after that still leaves 1.
    ''' </summary>
    Function TryImportExchangeRates(connection As SqlConnection, dBegin As Date, dEnd As Date, ByRef message As String) As Int16
        Dim returnValue As Int16 = 0
        Dim NBRatesClient As QuataVik.Core.GE.NBRatesClient
        Try
            NBRatesClient = New QuataVik.Core.GE.NBRatesClient
            NBRatesClient.Open()

            ' Starts as the default Date and is passed ByRef, so GetCurrencyList can supply the
            ' single date whose stored rates are compared below.
            Dim rateDate As New Date
            Dim currencies = GetAvailableForImportCurrencies(connection, NBRatesClient, rateDate)

            Dim IBExchangeRates = NBRatesClient.GetExchangeRates(currencies)
            Dim DBExchangeRates = GetDBExchangeRates(connection, rateDate, rateDate, currencies)

            ' Each fetched rate is matched to a stored row by currency and date. Missing rates are
            ' inserted; existing rows are only compared and never overwritten.
            For Each IBExchangeRate In IBExchangeRates
                Dim DBExchangeRate As RatesOfExchangeRow = Nothing
                For Each Rate As RatesOfExchangeRow In DBExchangeRates
                    If Rate.Curr = IBExchangeRate.Curr AndAlso IBExchangeRate.Date = Rate.Date Then
                        DBExchangeRate = Rate
                        Exit For
                    End If
                Next
                If DBExchangeRate Is Nothing Then
                    ImportExchangeRate(connection, IBExchangeRate)
                    If returnValue = 0 Then returnValue = 2
                Else
                    ' Either a different base or a different rate counts as a mismatch and forces
                    ' result 1, even after earlier inserts.
                    If (DBExchangeRate.Base <> IBExchangeRate.Base) OrElse (DBExchangeRate.Rate <> IBExchangeRate.Rate) Then
                        returnValue = 1
                    End If
                End If
            Next


            Dim exchangeRates As QuataVik.b2b.ExchangeRate()
            Using b2bClient1 = New QuataVik.b2b.b2bClient(QuataVik.Core.SettingsHelper.B2BServiceBaseAddress)
                exchangeRates = b2bClient1.GetExchangeRates(QuataVik.b2b.CountryEnum.GE, currencies, dBegin, dEnd)
            End Using
            If exchangeRates IsNot Nothing AndAlso exchangeRates.Count > 0 Then
                ' Reloaded over dBegin to dEnd after the first loop, so rows just inserted within
                ' that range are found. Inserting the same currency and date again could make
                ' asp_addCurrRate return status 2, which ImportExchangeRate turns into an
                ' exception and this call into -1.
                DBExchangeRates = GetDBExchangeRates(connection, dBegin, dEnd, currencies)
                For Each exchangeRate In exchangeRates
                    ' Rates for currencies outside the list built by
                    ' GetAvailableForImportCurrencies are skipped, even if the service returns
                    ' them.
                    If currencies.Contains(exchangeRate.Currency) Then
                        Dim DBExchangeRate As RatesOfExchangeRow = Nothing
                        For Each Rate As RatesOfExchangeRow In DBExchangeRates
                            If Rate.Curr = exchangeRate.Currency AndAlso exchangeRate.CreationDate = Rate.Date Then
                                DBExchangeRate = Rate
                                Exit For
                            End If
                        Next
                        If DBExchangeRate Is Nothing Then
                            ImportExchangeRate(connection, exchangeRate)
                            ' 3 replaces 0 or 2 but never 1.
                            If returnValue = 0 OrElse returnValue = 2 Then returnValue = 3
                        Else
                            If (DBExchangeRate.Base <> exchangeRate.Base) OrElse (DBExchangeRate.Rate <> exchangeRate.Rate) Then
                                returnValue = 1
                            End If
                        End If
                    End If
                Next
            End If

        Catch ex As Exception
            returnValue = -1
            message = ex.Message
        Finally
            ' NBRatesClient is still Nothing if its constructor threw. Errors from Close are
            ' swallowed so cleanup cannot replace returnValue or message.
            If NBRatesClient IsNot Nothing Then
                Try
                    NBRatesClient.Close()
                Catch
                End Try
            End If
        End Try

        Return returnValue
    End Function
    Private Sub ImportExchangeRate(connection As SqlConnection, row As RatesOfExchangeRow)
        Using cmd As New SqlCommand
            cmd.Connection = connection
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "asp_addCurrRate"
            With cmd
                .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = row.Date
                .Parameters.Add("@Cur", SqlDbType.NChar, 3).Value = row.Curr
                .Parameters.Add("@Rate", SqlDbType.Money).Value = row.Rate
                .Parameters.Add("@Base", SqlDbType.Money).Value = row.Base
                .Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output
                .ExecuteNonQuery()
                If CInt(.Parameters("@Status").Value) = 2 Then
                    Throw New ASException(String.Format(Core.Resources.RowWithCodeAndDateAlreadyExists, row.Curr, Format(row.Date, "d"), Core.Resources.ExchangeRate))
                End If
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Same insert for a b2b.ExchangeRate, using CreationDate as the rate date and Currency as the
    ''' code.
    ''' </summary>
    Private Sub ImportExchangeRate(connection As SqlConnection, row As b2b.ExchangeRate)
        Using cmd As New SqlCommand
            cmd.Connection = connection
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "asp_addCurrRate"
            With cmd
                .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = row.CreationDate
                .Parameters.Add("@Cur", SqlDbType.NChar, 3).Value = row.Currency
                .Parameters.Add("@Rate", SqlDbType.Money).Value = row.Rate
                .Parameters.Add("@Base", SqlDbType.Money).Value = row.Base
                .Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output
                .ExecuteNonQuery()
                If CInt(.Parameters("@Status").Value) = 2 Then
                    Throw New ASException(String.Format(Core.Resources.RowWithCodeAndDateAlreadyExists, row.Currency, Format(row.CreationDate, "d"), Core.Resources.ExchangeRate))
                End If
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Returns the database currencies that the rates client also lists, in database order:
    ''' database USD, EUR, GBP and service EUR, USD give USD, EUR. A code the service lists twice is
    ''' added twice. An unreachable endpoint becomes ASException with the IBEndpointNotFound
    ''' resource, and any other failure becomes a plain Exception that carries only the message.
    ''' </summary>
    Private Function GetAvailableForImportCurrencies(connection As SqlConnection, NBRatesClient As NBRatesClient, ByRef RateDate As Date) As List(Of String)
        Dim returnValue As New List(Of String)()
        Dim availableCurrencies As List(Of String)
        Try
            availableCurrencies = NBRatesClient.GetCurrencyList(RateDate)
        Catch ex As EndpointNotFoundException
            Throw New ASException(Core.Resources.IBEndpointNotFound)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        For Each crcurrency In GetCurrencies(connection)
            For Each availableCurrency In availableCurrencies
                If availableCurrency = crcurrency Then
                    returnValue.Add(crcurrency)
                End If
            Next
        Next
        Return returnValue
    End Function
    Private Function GetCurrencies(connection As SqlConnection) As List(Of String)
        Dim returnValue As New List(Of String)()
        Using cmd As New SqlCommand
            cmd.Connection = connection
            ' Reads every currency code in the table; GetString expects fCUR to be non-null text.
            cmd.CommandText = " SELECT fCUR FROM CURR "
            Using reader = cmd.ExecuteReader()
                While reader.Read()
                    returnValue.Add(reader.GetString(0))
                End While
            End Using
        End Using
        Return returnValue
    End Function
    Private Function GetDBExchangeRates(connection As SqlConnection, dateBegin As DateTime, dateEnd As DateTime, currencies As List(Of String)) As List(Of RatesOfExchangeRow)
        Dim returnValue As New List(Of RatesOfExchangeRow)()
        Using cmd As New SqlCommand
            cmd.Connection = connection
            ' BETWEEN is inclusive and the query returns every currency in the range. Filtering by
            ' the currencies list happens while reading, so that list must not be Nothing.
            cmd.CommandText = " SELECT fDATE,fCUR,fRATE,fBASE,fTS FROM CURREXCHG  WHERE fDATE BETWEEN @DateBegin AND @DateEnd"
            With cmd
                .Parameters.Add("@DateBegin", SqlDbType.SmallDateTime).Value = dateBegin
                .Parameters.Add("@DateEnd", SqlDbType.SmallDateTime).Value = dateEnd
                Using reader = .ExecuteReader()
                    Dim fDATEIdx As Integer = reader.GetOrdinal("fDATE")
                    Dim fCURIdx As Integer = reader.GetOrdinal("fCUR")
                    Dim fRATEIdx As Integer = reader.GetOrdinal("fRATE")
                    Dim fBASEIdx As Integer = reader.GetOrdinal("fBASE")
                    Dim fTSIdx As Integer = reader.GetOrdinal("fTS")
                    While reader.Read()
                        If currencies.IndexOf(reader.GetString(fCURIdx)) >= 0 Then
                            Dim row As New RatesOfExchangeRow()
                            With row
                                .Curr = reader.GetString(fCURIdx)
                                .Date = reader.GetDateTime(fDATEIdx)
                                .Base = reader.GetDecimal(fBASEIdx)
                                .Rate = reader.GetDecimal(fRATEIdx)
                                ' Copies up to 8 bytes of fTS into the row's TS buffer.
                                reader.GetBytes(fTSIdx, 0, .TS, 0, 8)
                            End With
                            returnValue.Add(row)
                        End If
                    End While
                End Using
            End With
        End Using
        Return returnValue
    End Function

    ''' <summary>
    ''' Returns 1 when an auto-checked table for the year differs from the b2b calendar, with
    ''' message holding the collected update descriptions. It returns 0 when no table differs or no
    ''' calendar exists, and -1 with an error text when something throws. For result 1 the message
    ''' can be empty when the stored version is already current.
    ''' </summary>
    Function TryCheckTabelUpdates(connection As SqlConnection, ByRef message As String) As Int16
        Dim returnValue As Int16 = -1

        Dim updateDescrption As String = ""

        Try
            Dim version As Integer = ExistAutoCheckTabel(connection, updateDescrption)
            If version >= 0 Then
                returnValue = 1
                message = updateDescrption
            Else
                returnValue = 0
            End If
        Catch erx As EndpointNotFoundException
            message = Core.Resources.IBEndpointNotFound
        Catch ex As Exception
            message = ex.Message
        End Try
        Return returnValue
    End Function

    ''' <summary>
    ''' Uses the year of the WgCalcDate parameter, which must hold a value. Returns -1 when the
    ''' calendar is missing or no WTABELS row differs; otherwise it returns a version derived from
    ''' the first differing row.
    ''' </summary>
    Private Function ExistAutoCheckTabel(connection As SqlConnection, ByRef UpdatesDescriptions As String) As Integer
        Dim version1 As Integer = -1
        Dim version2 As Integer = -1

        Dim params As New ParamManager(connection)
        Dim currentYear As Integer = Year(params.WgCalcDate.Value)

        Using b2bClient1 = B2BClientFactory.CreateB2BClient()

            Dim calendar = b2bClient1.GetCalendar(CountryEnum.AM, currentYear, 0)
            If calendar Is Nothing Then
                Return version1
            End If

            ' Indexed 0 to 11 as months 1 to 12 below, so the calendar must hold at least twelve
            ' entries.
            Dim TimeSheet() = calendar.TimeSheet

            ' The latest calendar version known to the service, compared below with the stored
            ' fVERSION.
            version2 = b2bClient1.GetVersionNumber("CALENDAR.GE")

            Using cmd As New SqlCommand
                cmd.Connection = connection
                ' Selects the year's auto-checked tables whose months disagree with the calendar.
                ' For fHOURS 8, any month that differs from its workday count qualifies. For
                ' fHOURS 1, a row qualifies only when no month equals 1 and some month differs
                ' from its 40-hour-week hours.
                cmd.CommandText = " SELECT fCODE, fVERSION  FROM WTABELS " _
                                  & " WHERE fYEAR = @Year AND fAUTOCHECK = @AutoCheck " _
                                  & "   AND ((fHOURS = 8 AND " _
                                  & "          (fMONTH01 <> @MONTH01 OR fMONTH02 <> @MONTH02 OR fMONTH03 <> @MONTH03 OR " _
                                  & "           fMONTH04 <> @MONTH04 OR fMONTH05 <> @MONTH05 OR fMONTH06 <> @MONTH06 OR " _
                                  & "           fMONTH07 <> @MONTH07 OR fMONTH08 <> @MONTH08 OR fMONTH09 <> @MONTH09 OR " _
                                  & "           fMONTH10 <> @MONTH10 OR fMONTH11 <> @MONTH11 OR fMONTH12 <> @MONTH12 )" _
                                  & "         )" _
                                  & "     OR (fHOURS = 1 AND " _
                                  & "           fMONTH01 <> 1 AND fMONTH02 <> 1 AND fMONTH03 <> 1 AND " _
                                  & "           fMONTH04 <> 1 AND fMONTH05 <> 1 AND fMONTH06 <> 1 AND " _
                                  & "           fMONTH07 <> 1 AND fMONTH08 <> 1 AND fMONTH09 <> 1 AND " _
                                  & "           fMONTH10 <> 1 AND fMONTH11 <> 1 AND fMONTH12 <> 1 AND " _
                                  & "          (fMONTH01 <> @HOURS01 OR fMONTH02 <> @HOURS02 OR fMONTH03 <> @HOURS03 OR " _
                                  & "           fMONTH04 <> @HOURS04 OR fMONTH05 <> @HOURS05 OR fMONTH06 <> @HOURS06 OR " _
                                  & "           fMONTH07 <> @HOURS07 OR fMONTH08 <> @HOURS08 OR fMONTH09 <> @HOURS09 OR " _
                                  & "           fMONTH10 <> @HOURS10 OR fMONTH11 <> @HOURS11 OR fMONTH12 <> @HOURS12 )" _
                                  & "         )) "
                With cmd
                    .Parameters.Add("@Year", SqlDbType.SmallInt).Value = currentYear
                    .Parameters.Add("@AutoCheck", SqlDbType.Bit).Value = 1

                    .Parameters.Add("@MONTH01", SqlDbType.SmallInt).Value = TimeSheet(0).WorkdaysCount
                    .Parameters.Add("@MONTH02", SqlDbType.SmallInt).Value = TimeSheet(1).WorkdaysCount
                    .Parameters.Add("@MONTH03", SqlDbType.SmallInt).Value = TimeSheet(2).WorkdaysCount
                    .Parameters.Add("@MONTH04", SqlDbType.SmallInt).Value = TimeSheet(3).WorkdaysCount
                    .Parameters.Add("@MONTH05", SqlDbType.SmallInt).Value = TimeSheet(4).WorkdaysCount
                    .Parameters.Add("@MONTH06", SqlDbType.SmallInt).Value = TimeSheet(5).WorkdaysCount
                    .Parameters.Add("@MONTH07", SqlDbType.SmallInt).Value = TimeSheet(6).WorkdaysCount
                    .Parameters.Add("@MONTH08", SqlDbType.SmallInt).Value = TimeSheet(7).WorkdaysCount
                    .Parameters.Add("@MONTH09", SqlDbType.SmallInt).Value = TimeSheet(8).WorkdaysCount
                    .Parameters.Add("@MONTH10", SqlDbType.SmallInt).Value = TimeSheet(9).WorkdaysCount
                    .Parameters.Add("@MONTH11", SqlDbType.SmallInt).Value = TimeSheet(10).WorkdaysCount
                    .Parameters.Add("@MONTH12", SqlDbType.SmallInt).Value = TimeSheet(11).WorkdaysCount

                    .Parameters.Add("@HOURS01", SqlDbType.SmallInt).Value = TimeSheet(0).Week40HoursCount
                    .Parameters.Add("@HOURS02", SqlDbType.SmallInt).Value = TimeSheet(1).Week40HoursCount
                    .Parameters.Add("@HOURS03", SqlDbType.SmallInt).Value = TimeSheet(2).Week40HoursCount
                    .Parameters.Add("@HOURS04", SqlDbType.SmallInt).Value = TimeSheet(3).Week40HoursCount
                    .Parameters.Add("@HOURS05", SqlDbType.SmallInt).Value = TimeSheet(4).Week40HoursCount
                    .Parameters.Add("@HOURS06", SqlDbType.SmallInt).Value = TimeSheet(5).Week40HoursCount
                    .Parameters.Add("@HOURS07", SqlDbType.SmallInt).Value = TimeSheet(6).Week40HoursCount
                    .Parameters.Add("@HOURS08", SqlDbType.SmallInt).Value = TimeSheet(7).Week40HoursCount
                    .Parameters.Add("@HOURS09", SqlDbType.SmallInt).Value = TimeSheet(8).Week40HoursCount
                    .Parameters.Add("@HOURS10", SqlDbType.SmallInt).Value = TimeSheet(9).Week40HoursCount
                    .Parameters.Add("@HOURS11", SqlDbType.SmallInt).Value = TimeSheet(10).Week40HoursCount
                    .Parameters.Add("@HOURS12", SqlDbType.SmallInt).Value = TimeSheet(11).Week40HoursCount
                    Using reader = .ExecuteReader()
                        ' Only the first matching row is used, even if several tables differ.
                        If reader.Read Then
                            Dim fVERSION2Idx As Integer = reader.GetOrdinal("fVERSION")
                            version1 = reader.GetInt16(fVERSION2Idx)
                            ' With fVERSION 3 and a service version of 5, descriptions for
                            ' versions 4 and 5 are appended and 6 is returned. With fVERSION 5,
                            ' nothing is appended and 5 is returned, which TryCheckTabelUpdates
                            ' still reports as an update.
                            If version1 < version2 Then
                                version1 += 1 ' Բազայի աղյուսակը պետք է թարմացվի վերջին հաստատված տարբերակի նկատմամբ

                                'Մանրամասների ցուցադրման համար` բոլոր չներմուծած տարբերակների նկարագրություններ

                                Do While version1 <= version2
                                    ' Each returned line is appended, followed by a line break, to
                                    ' the caller's ByRef string.
                                    Dim updateDescriptions() As String = b2bClient1.GetCalendarUpdates(CountryEnum.AM, CUShort(version1))
                                    For i As Integer = 0 To updateDescriptions.Length - 1
                                        Dim updateDescription As String = updateDescriptions(i)
                                        UpdatesDescriptions &= updateDescription & vbNewLine
                                    Next
                                    version1 += 1
                                Loop

                            End If
                        End If
                    End Using
                End With
            End Using

        End Using

        Return version1
    End Function
End Class
#Region "B2B statistics"
''' <summary>
''' Holds the document counts and document list of one b2b statistics request, with flags for first
''' and extended calls. NotificationsProcessor refers only to the nested row type, as the element
''' type of its b2bStatistics field.
''' </summary>
Public Class B2BStatistics
    Public Property IsFirstCall As Boolean
    Public Property IsExtended As Boolean
    Public Property SourceQuench As Integer
    Public Statistics As List(Of B2BStatisticsRow)
    Public Documents As List(Of QuataVik.b2b.DocumentInfo)
    ''' <summary>
    ''' One document type together with its count.
    ''' </summary>
    Public Class B2BStatisticsRow
        Public Type As QuataVik.b2b.DocumentType
        Public Count As Integer
    End Class
End Class
#End Region
