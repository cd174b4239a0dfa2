' Builds a list of partner balances in one of two modes, chosen by OldVersion or ShowExpByDate. In
' the direct mode the query already returns balances (fREM, fCURREM), and each reader row is split
' into debit and credit columns and added at once. In the deferred mode the reader rows are only
' collected in InnerListRows. AfterFillRows then filters them against the optional selection and
' fetches each balance separately, either per date or as one balance. The mode test is repeated in
' MakeSQLCommand, BeforeFillRows, ProcessDataReaderRow and AfterFillRows, so the flags must not
' change during a fill. Rows carry their cached partner, whose Body feeds the extension columns
' and whose reference values ReferenceValue returns.
Imports System.Data.SqlClient
Imports Quatavik.Core.GE

Imports QuataVik.Core
Imports QuataVik.Core.Data
Imports QuataVik.Core.Data.Common
Imports QuataVik.Core.MetaData
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Documents
Imports QuataVik.Accountant.BusinessObjects.Operations
Imports QuataVik.Accountant.BusinessObjects.Reports
Namespace Reports

    ' Provider to retrieve Partners' remains lists
    Public Class PartnersRemainsDataProvider
        Inherits DataProviderBase(Of PartnersRemainsDataProvider.DataRow, BusinessObjectsServer)

        ''' <summary>
        ''' Passed to the query only in the direct mode; in the deferred mode it is used in
        ''' AfterFillRows for the per-partner balance calls.
        ''' </summary>
        <DataProviderParameterAttribute("Date")> _
        Public Property [Date]() As DateTime

        <DataProviderParameterAttribute("PartnerGroup")> _
        Public Property PartnerGroup() As String = String.Empty
        <DataProviderParameterAttribute("PartnerCode")> _
        Public Property PartnerCode() As String = String.Empty
        <DataProviderParameterAttribute("AccountCode")> _
        Public Property AccountCode() As String = String.Empty
        <DataProviderParameterAttribute("CurrCode")> _
        Public Property CurrCode() As String = String.Empty
        ''' <summary>
        ''' Passed to both queries. In the per-date branch, "1" keeps only entries with a nonzero
        ''' NCC pair and "2" only those with a nonzero Curr pair.
        ''' </summary>
        <DataProviderParameterAttribute("ReportCurrTypes")> _
        Public Property ReportCurrTypes() As String = String.Empty
        <DataProviderParameterAttribute("SyntAccBalanceTypes")> _
        Public Property SyntAccBalanceTypes() As String = String.Empty
        ''' <summary>
        ''' In the direct mode it goes to the query; in the deferred mode without ShowExpByDate it
        ''' keeps rows whose two balances are both zero.
        ''' </summary>
        <DataProviderParameterAttribute("ShowNullRows")> _
        Public Property ShowNullRows() As Boolean
        <DataProviderParameterAttribute("ShowExpByDate")> _
        Public Property ShowExpByDate() As Boolean
        <DataProviderParameterAttribute("OldVersion")> _
        Public Property OldVersion() As Boolean

        ''' <summary>
        ''' remRepCurr and selectedRows affect only the deferred mode. A Nothing selection turns the
        ''' filter off entirely, decided once here through _isSelectedRows.
        ''' </summary>
        Public Sub New(ByVal bos As BusinessObjectsServer, Optional ByVal remRepCurr As Boolean = False, Optional ByVal selectedRows As List(Of ListOfSelectedSyntheticAccAndAnalyticAndCurrCode) = Nothing)
            MyBase.New(bos)
            ' The schema holds the DataRow properties plus the XML columns of the Partner
            ' extension under "Body". Every DataRow is built with it, so it must be set before any
            ' row is created.
            Me.Schema = New ExtendableRowSchema(GetType(DataRow))
            Me.Schema.AddXMLColumns(bos.MetaDataInfo.GetDocumentExtensionDefinition("Partner"), "Body")
            LockMode = LockReplacmentMode.ReadUnCommitted
            _remRepCurr = remRepCurr
            _selectedRows = selectedRows
            _isSelectedRows = _selectedRows IsNot Nothing
        End Sub

        Protected Overrides Function MakeSQLCommand() As SqlClient.SqlCommand
            ' Refreshed before the query, since each reader row looks up its partner in this
            ' cache.
            BOS.Cache.Partners.ReloadIfNecessary()
            ' The turnover query receives ShowExpByDate but not Date.
            If OldVersion OrElse ShowExpByDate Then

                Return BOS.CS.CreateRSForPartRemAndTurnOver(AccountCode, _
                                                                                PartnerCode, _
                                                                                CurrCode, _
                                                                                PartnerGroup, _
                                                                                ReportCurrTypes, _
                                                                                SyntAccBalanceTypes, _
                                                                                ShowExpByDate)
            Else

                Return BOS.CS.CreateRSForPartRem([Date], _
                                                                  AccountCode, _
                                                                  PartnerCode, _
                                                                  CurrCode, _
                                                                  PartnerGroup, _
                                                                  ReportCurrTypes, _
                                                                  SyntAccBalanceTypes, _
                                                                  ShowNullRows)
            End If
        End Function

        ''' <summary>
        ''' fRemOrdinal and fCurRemOrdinal are filled only in the direct mode, whose query returns
        ''' those columns.
        ''' </summary>
        Dim fPartIDOrdinal, fPartCodeOrdinal, fPartCaptionOrdinal, fAccOrdinal, _
                    fOffBalanceOrdinal, fCurrCodeOrdinal, fAccTypeOrdinal, _
                    fRemOrdinal, fCurRemOrdinal As Integer

        ''' <summary>
        ''' Recreated in BeforeFillRows for each deferred fill; it holds the reader rows until
        ''' AfterFillRows processes them.
        ''' </summary>
        Dim InnerListRows As List(Of DataRow)

        Private ReadOnly _remRepCurr As Boolean
        Private ReadOnly _selectedRows As List(Of ListOfSelectedSyntheticAccAndAnalyticAndCurrCode)
        Private ReadOnly _isSelectedRows As Boolean
        Protected Overrides Sub BeforeFillRows(ByVal reader As System.Data.SqlClient.SqlDataReader)
            With reader
                fPartIDOrdinal = .GetOrdinal("fPARTID")
                fPartCodeOrdinal = .GetOrdinal("fPARTCODE")
                fPartCaptionOrdinal = .GetOrdinal("fPARTCAPTION")
                fAccOrdinal = .GetOrdinal("fACC")
                fCurrCodeOrdinal = .GetOrdinal("fCUR")
                fOffBalanceOrdinal = .GetOrdinal("fOFFBALANCE")
                fAccTypeOrdinal = .GetOrdinal("fACCTYPE")
                ' The deferred query is not read for balances, so no balance ordinals are looked
                ' up here.
                If OldVersion OrElse ShowExpByDate Then
                    InnerListRows = New List(Of DataRow)
                Else
                    fRemOrdinal = .GetOrdinal("fREM")
                    fCurRemOrdinal = .GetOrdinal("fCURREM")
                End If
            End With
        End Sub

        Protected Overrides Sub ProcessDataReaderRow(ByVal reader As System.Data.SqlClient.SqlDataReader)
            Dim curRow As DataRow = New DataRow(Schema)
            With curRow
                .PartID = reader.GetInt32(fPartIDOrdinal)
                .PartCode = reader.GetString(fPartCodeOrdinal)
                .PartCaption = reader.GetString(fPartCaptionOrdinal)
                .AccountCode = reader.GetString(fAccOrdinal)

                .CurrCode = reader.GetString(fCurrCodeOrdinal)
                .OffBalance = reader.GetBoolean(fOffBalanceOrdinal)
                .AccType = reader.GetString(fAccTypeOrdinal)

                ' The partner must be present in the cache, because its Body is copied on the next
                ' line without a check.
                .Partner = BOS.Cache.Partners.GetPartnerByID(.PartID, False)
                .Body = .Partner.Body

                .DatabaseName = BOS.DatabaseName
            End With
            If OldVersion OrElse ShowExpByDate Then
                InnerListRows.Add(curRow)
            Else
                With curRow
                    Dim [Rem] As Decimal = reader.GetDecimal(fRemOrdinal)
                    Dim ReportCurrRem As Decimal = reader.GetDecimal(fCurRemOrdinal)
                    ' "1" stores both balances as debit and "2" stores them negated as credit,
                    ' whatever their sign. Any other type splits each balance by sign. For
                    ' example, Rem = -40 and ReportCurrRem = 25 give RemCrNCC = 40 and RemDbCurr =
                    ' 25.
                    Select Case curRow.AccType
                        Case "1"
                            curRow.RemDbNCC = [Rem]
                            curRow.RemDbCurr = ReportCurrRem
                        Case "2"
                            curRow.RemCrNCC = -[Rem]
                            curRow.RemCrCurr = -ReportCurrRem
                        Case Else
                            If [Rem] >= 0 Then
                                curRow.RemDbNCC = [Rem]
                            Else
                                curRow.RemCrNCC = -[Rem]
                            End If
                            If ReportCurrRem >= 0 Then
                                curRow.RemDbCurr = ReportCurrRem
                            Else
                                curRow.RemCrCurr = -ReportCurrRem
                            End If
                    End Select
                End With
                AddRow(curRow)
            End If
        End Sub

        ''' <summary>
        ''' In the direct mode rows were already added during reading, so nothing happens here.
        ''' </summary>
        Protected Overrides Sub AfterFillRows(ByVal callback As QuataVik.Core.RowProcessedCallback)

            If OldVersion OrElse ShowExpByDate Then
                For cnt = 0 To InnerListRows.Count - 1
                    Dim curRow = InnerListRows(cnt)

                    Dim RowIsDropped As Boolean = False

                    ' With a selection, a row survives only if some entry matches. An empty
                    ' selection list therefore drops every row.
                    If _isSelectedRows Then
                        RowIsDropped = True
                        For Each rows As ListOfSelectedSyntheticAccAndAnalyticAndCurrCode In _selectedRows
                            ' When the row has a currency and remRepCurr is set, a selection entry
                            ' must match both the trimmed account and the currency. Otherwise the
                            ' account alone decides; for example, entry account "361", currency
                            ' "EUR" keeps a row with account "361" and currency "USD" only in the
                            ' second case.
                            If Not String.IsNullOrWhiteSpace(curRow.CurrCode) AndAlso _remRepCurr Then
                                If (rows.AccCode.Trim <> curRow.AccountCode.Trim OrElse rows.CurrCode.Trim <> curRow.CurrCode.Trim) Then
                                    Continue For
                                End If
                                RowIsDropped = False
                                Exit For
                            Else
                                If (rows.AccCode.Trim = curRow.AccountCode.Trim) Then
                                    RowIsDropped = False
                                    Exit For
                                End If
                            End If
                        Next
                    End If

                    If Not RowIsDropped Then
                        If ShowExpByDate Then
                            ' One call runs per surviving row. It passes the row's Analytic codes,
                            ' which the reader loop does not fill.
                            Dim PartnerRem = BOS.CS.GetPartnerRemByDate(curRow.AccountCode, curRow.PartID, curRow.Analytic1Code, curRow.Analytic2Code, curRow.CurrCode, [Date], curRow.AccType)
                            For Each item In PartnerRem
                                ' Each dated balance becomes a new row copying the partner and
                                ' account fields of curRow. The analytic fields are not copied.
                                Dim newRow As DataRow = New DataRow(Schema) With {
                                    .PartID = curRow.PartID,
                                    .Partner = curRow.Partner,
                                    .Body = curRow.Body,
                                    .AccountCode = curRow.AccountCode,
                                    .CurrCode = curRow.CurrCode,
                                    .PartCode = curRow.PartCode,
                                    .PartCaption = curRow.PartCaption,
                                    .AccType = curRow.AccType,
                                    .OffBalance = curRow.OffBalance,
                                    .DatabaseName = curRow.DatabaseName
                                }
                                With item
                                    ' Entries whose four amounts sum to zero are skipped in every
                                    ' ReportCurrTypes case.
                                    If (.RemDbCurr + .RemDbNCC + .RemCrCurr + .RemCrNCC) <> 0 Then
                                        ' Under "1" an entry with only currency amounts, such as
                                        ' RemDbCurr = 10 with both NCC amounts 0, is dropped.
                                        ' Under "2" the reverse holds, and any other value adds
                                        ' every remaining entry.
                                        If ReportCurrTypes = "1" Then
                                            If (.RemDbNCC + .RemCrNCC) <> 0 Then
                                                newRow.RemDbCurr = .RemDbCurr
                                                newRow.RemDbNCC = .RemDbNCC
                                                newRow.RemCrCurr = .RemCrCurr
                                                newRow.RemCrNCC = .RemCrNCC
                                                newRow.Date = .RemDate
                                                AddRow(newRow)
                                            End If
                                        ElseIf ReportCurrTypes = "2" Then
                                            If (.RemDbCurr + .RemCrCurr) <> 0 Then
                                                newRow.RemDbCurr = .RemDbCurr
                                                newRow.RemDbNCC = .RemDbNCC
                                                newRow.RemCrCurr = .RemCrCurr
                                                newRow.RemCrNCC = .RemCrNCC
                                                newRow.Date = .RemDate
                                                AddRow(newRow)
                                            End If
                                        Else
                                            newRow.RemDbCurr = .RemDbCurr
                                            newRow.RemDbNCC = .RemDbNCC
                                            newRow.RemCrCurr = .RemCrCurr
                                            newRow.RemCrNCC = .RemCrNCC
                                            newRow.Date = .RemDate
                                            AddRow(newRow)
                                        End If
                                    End If
                                End With
                            Next
                        Else
                            With curRow
                                Dim [Rem] As Decimal
                                Dim ReportCurrRem As Decimal
                                ' Returns both balances through the last two arguments, the
                                ' report-currency balance first.
                                BOS.CS.GetRemByPartner(.AccountCode, .PartID, .CurrCode, [Date], ReportCurrRem, [Rem])

                                ' Here a row is also dropped for a zero balance with ShowNullRows
                                ' off. With ShowNullRows on, rows with both balances zero are
                                ' still added.
                                RowIsDropped = (Not ShowNullRows AndAlso [Rem] = 0 AndAlso ReportCurrRem = 0)

                                If Not RowIsDropped Then
                                    Dim RemDb As Decimal
                                    Dim RemCr As Decimal

                                    ' RemDb and RemCr are overwritten by the second SplitRem call.
                                    ' Each pair must be stored before that call runs.
                                    BOS.CS.SplitRem(ReportCurrRem, RemDb, RemCr, .AccType)
                                    .RemDbCurr = RemDb
                                    .RemCrCurr = RemCr

                                    BOS.CS.SplitRem([Rem], RemDb, RemCr, .AccType)
                                    .RemDbNCC = RemDb
                                    .RemCrNCC = RemCr
                                    AddRow(curRow)
                                End If
                            End With
                        End If
                    End If
                Next
            End If
        End Sub
        ''' <summary>
        ''' A report row backed by the shared schema. The extension columns come from Body, and
        ''' reference lookups go through Partner.
        ''' </summary>
        Public Class DataRow
            Inherits ExtendableRow

            Public Sub New(ByVal schema As ExtendableRowSchema)
                MyBase.New(schema)
            End Sub
            ''' <summary>
            ''' Set only for rows produced by the per-date branch; other rows keep the default
            ''' value.
            ''' </summary>
            Public Property [Date]() As DateTime
            Public Property PartID() As Integer
            Public Property PartCode() As String = String.Empty
            Public Property PartCaption() As String = String.Empty
            Public Property AccountCode() As String = String.Empty
            Public Property Analytic1Code() As String = String.Empty
            Public Property Analytic1Caption() As String = String.Empty
            Public Property Analytic2Code() As String = String.Empty
            Public Property Analytic2Caption() As String = String.Empty
            Public Property CurrCode() As String = String.Empty
            ''' <summary>
            ''' In the direct mode, credit amounts are stored negated, so a credit balance of -150
            ''' appears as 150.
            ''' </summary>
            Public Property RemDbCurr() As Decimal
            Public Property RemCrCurr() As Decimal
            Public Property RemDbNCC() As Decimal
            Public Property RemCrNCC() As Decimal
            Public Property OffBalance() As Boolean
            Public Property AccType() As String = String.Empty
            Public Property Body() As String = String.Empty

            Public Property Partner() As PartnersCacheRow
            Public Property DatabaseName() As String = String.Empty
            ''' <summary>
            ''' Ignores name and asks the cached partner row for source, giving Nothing when no
            ''' partner is set.
            ''' </summary>
            Public Overrides Function ReferenceValue(ByVal name As String, ByVal source As String) As Object
                Return If(Partner IsNot Nothing, Partner.GetReferenceValue(source), Nothing)
            End Function

        End Class

    End Class

End Namespace
