' Builds the rows of a turnover statement for synthetic accounts: opening balance, debit and
' credit turnovers and closing balance over a period, as NCC and as currency amounts, optionally
' broken down by partner and by two analytic groups. MakeSQLCommand picks one of three commands
' and records in bForOneAcc whether a single leaf account is reported. BeforeFillRows maps the
' columns that command returns, ProcessDataReaderRow turns each reader row into an AccTurnoverRow,
' and AfterFillRows finishes and emits the buffered rows. For one account, figures are fetched per
' currency afterwards; the hierarchical views sum children into parents by path depth, hide zero
' or filtered rows and emit parents first; the flat last-level view emits each row as it is read.
' bForOneAcc, the column ordinals and COA_Rows carry state between these overrides, so they must
' run in that order.
Imports QuataVik.Core
Imports QuataVik.Core.MetaData
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports System.Data.SqlClient


Namespace Reports

    ''' <summary>
    ''' Rows are emitted as the nested DataRow type; the private AccTurnoverRow subclass adds the
    ''' working fields used only while the rows are being built.
    ''' </summary>
    Public Class SyntheticAccountsTurnoversDataProvider
        Inherits DataProviderBase(Of DataRow, BusinessObjectsServer)

        'Parameters'''''''''''''''''''
        <DataProviderParameterAttribute("DateBegin")>
        Public Property DateBegin As Date
        ''' <summary>
        ''' DateBegin and DateEnd bound the period passed to the turnover commands and, in
        ''' single-account mode, to GetTurnFullByAccount.
        ''' </summary>
        <DataProviderParameterAttribute("DateEnd")>
        Public Property DateEnd As Date
        ''' <summary>
        ''' A blank AccountCode means no single account; a code that resolves to a leaf account may
        ''' switch on single-account mode, see MakeSQLCommand.
        ''' </summary>
        <DataProviderParameterAttribute("AccountCode")>
        Public Property AccountCode As String = ""
        ''' <summary>
        ''' Blank CurrCode means no currency filter: leaf rows of every currency are kept and summed
        ''' into parents, and parents lose their currency columns. A non-blank code hides leaf rows
        ''' of other currencies and is compared after Trim.
        ''' </summary>
        <DataProviderParameterAttribute("CurrCode")>
        Public Property CurrCode As String = ""
        ''' <summary>
        ''' Only compared with "1": when it is "1" and CurrCode is blank, no fCUR column is read,
        ''' and in single-account mode one row is built instead of one per currency.
        ''' </summary>
        <DataProviderParameterAttribute("ReportCurrTypes")>
        Public Property ReportCurrTypes As String = ""
        <DataProviderParameterAttribute("SyntAccBalanceTypes")>
        Public Property SyntAccBalanceTypes As String = ""
        ''' <summary>
        ''' ShowLastLevel without ShowAsTree selects the flat path, where rows are split and emitted
        ''' in ProcessDataReaderRow and AfterFillRows adds nothing. Without ShowLastLevel the
        ''' fPARENT column is read.
        ''' </summary>
        <DataProviderParameterAttribute("ShowLastLevel")>
        Public Property ShowLastLevel As Boolean
        <DataProviderParameterAttribute("ShowPartners")>
        Public Property ShowPartners As Boolean
        <DataProviderParameterAttribute("ShowAnalytic1")>
        Public Property ShowAnalytic1 As Boolean
        <DataProviderParameterAttribute("ShowAnalytic2")>
        Public Property ShowAnalytic2 As Boolean
        <DataProviderParameterAttribute("ShowNullRows")>
        Public Property ShowNullRows As Boolean
        ''' <summary>
        ''' ShowAsTree keeps every row in the buffer, reads fROWTYPE and builds "!"-joined node keys
        ''' in AccCodeForTree and Parent.
        ''' </summary>
        <DataProviderParameterAttribute("ShowAsTree")>
        Public Property ShowAsTree As Boolean
        '#############

        'indexes for datareader
        Dim fAccOrdinal, fCurOrdinal, fPartIDOrdinal, fPartCodeOrdinal, fPartCaptionOrdinal, _
                fAnalytic1CodeOrdinal, fAnalytic1CaptionOrdinal, fAnalytic2CodeOrdinal, fAnalytic2CaptionOrdinal, _
                fCaptionOrdinal, fAccTypeOrdinal As Integer
        ''' <summary>
        ''' BeforeFillRows sets ordinals only for columns the chosen command returns;
        ''' ProcessDataReaderRow must test the same conditions before using one, or it would read
        ''' column 0 from the unassigned default.
        ''' </summary>
        Dim fAccLeafOrdinal, fIdentOrdinal, fOffBalanceOrdinal, fPathOrdinal, fAnalytic1Ordinal, fAnalytic2Ordinal, _
                fParentOrdinal As Integer
        Dim fCurRemOrdinal, fRemOrdinal, fTurnDbSummOrdinal, fTurnDbCurSummOrdinal, fTurnCrSummOrdinal, fTurnCrCurSummOrdinal As Integer
        Dim fRowTypeOrdinal As Integer
        ''' <summary>
        ''' Decimal scratch fields that receive the currency debit and credit split from SplitRem
        ''' before it is copied into the nullable currency properties of a row; nothing in them is
        ''' kept from one row to the next.
        ''' </summary>
        Dim StartRemDbCurr, StartRemCrCurr, EndRemDbCurr, EndRemCrCurr As Decimal

        'list for storing reader data
        Dim COA_Rows As List(Of AccTurnoverRow)

        ''' <summary>
        ''' Set in MakeSQLCommand and read by BeforeFillRows, ProcessDataReaderRow and
        ''' AfterFillRows, so MakeSQLCommand must run before them.
        ''' </summary>
        Dim bForOneAcc As Boolean

        Public Sub New(ByVal BOS As BusinessObjectsServer)
            MyBase.New(BOS)
            ' The schema is built from the public DataRow type, not from AccTurnoverRow, and every
            ' row created below receives this same schema.
            Schema = New ExtendableRowSchema(GetType(DataRow))
        End Sub

        ''' <summary>
        ''' Refreshes the caches used later and returns the command for the selected mode.
        ''' </summary>
        Protected Overrides Function MakeSQLCommand() As Global.System.Data.SqlClient.SqlCommand

            ' Partners, accounts and both analytic groups are looked up by code while rows are
            ' built, so these caches are brought up to date first.
            Me.BOS.Cache.Partners.ReloadIfNecessary()
            Me.BOS.Cache.Accounts.ReloadIfNecessary()
            Me.BOS.Cache.AnalyticGroup1.ReloadIfNecessary()
            Me.BOS.Cache.AnalyticGroup2.ReloadIfNecessary()
            '#############################################

            bForOneAcc = False
            ' Single-account mode needs a non-blank code that the account cache resolves to a
            ' leaf, plus either no partner or analytic breakdown requested or an account with none
            ' of Ident, Analytic1 and Analytic2. Example: a leaf with Ident set and ShowPartners
            ' on stays on the general path, so its partner rows come from the SQL.
            If Not String.IsNullOrWhiteSpace(AccountCode) Then
                Dim TempAccount = BOS.Cache.Accounts.GetAccountByCode(AccountCode, False)
                If Not TempAccount Is Nothing AndAlso TempAccount.Leaf AndAlso ((Not ShowPartners AndAlso Not ShowAnalytic1 AndAlso _
                        Not ShowAnalytic2) OrElse (Not TempAccount.Ident AndAlso Not TempAccount.Analytic1 AndAlso Not TempAccount.Analytic2)) Then
                    bForOneAcc = True
                End If
            End If

            If bForOneAcc Then
                ' In this mode the reader supplies only descriptive columns; turnovers are fetched
                ' per row in AfterFillRows.
                Return BOS.CS.NewGetCOARowsForRems(AccountCode, SyntAccBalanceTypes)
            ElseIf Me.ShowAsTree Then
                ' The tree and list commands take the same arguments; judging by BeforeFillRows,
                ' the tree result also has fROWTYPE and lacks the partner and analytic caption
                ' columns.
                Return BOS.CS.NewCreateRSForAccRemAndTurnOverForTreeView(AccountCode, SyntAccBalanceTypes, DateBegin, DateEnd, CurrCode, ReportCurrTypes, ShowLastLevel, ShowPartners, ShowAnalytic1, ShowAnalytic2, ShowNullRows)
            Else
                Return BOS.CS.NewCreateRSForAccRemAndTurnOver(AccountCode, SyntAccBalanceTypes, DateBegin, DateEnd, CurrCode, ReportCurrTypes, ShowLastLevel, ShowPartners, ShowAnalytic1, ShowAnalytic2, ShowNullRows)
            End If

        End Function

        ''' <summary>
        ''' Maps column names to ordinals once before rows are read and starts an empty buffer.
        ''' GetOrdinal throws when a name is absent, so each condition here must match what the
        ''' chosen command returns.
        ''' </summary>
        Protected Overrides Sub BeforeFillRows(ByVal reader As System.Data.SqlClient.SqlDataReader)

            With reader
                fAccOrdinal = .GetOrdinal("fACC")
                fCaptionOrdinal = .GetOrdinal("fCAPTION")
                fAccTypeOrdinal = .GetOrdinal("fTYPE")
                fAccLeafOrdinal = .GetOrdinal("fLEAF")
                fIdentOrdinal = .GetOrdinal("fIDENT")
                fOffBalanceOrdinal = .GetOrdinal("fOFFBALANCE")

                ' In single-account mode the analytic flags come from fANALYTIC1 and fANALYTIC2;
                ' on the other paths those names hold analytic codes and the flags come from
                ' fBYAN1 and fBYAN2.
                If bForOneAcc Then
                    fAnalytic1Ordinal = .GetOrdinal("fANALYTIC1")
                    fAnalytic2Ordinal = .GetOrdinal("fANALYTIC2")
                Else
                    ' fCUR is read when a currency is filtered or ReportCurrTypes is not "1";
                    ' ProcessDataReaderRow guards its read with the same test.
                    If Not String.IsNullOrWhiteSpace(CurrCode) OrElse ReportCurrTypes <> "1" Then fCurOrdinal = .GetOrdinal("fCUR")
                    If ShowPartners Then
                        fPartIDOrdinal = .GetOrdinal("fPARTID")
                        fPartCodeOrdinal = .GetOrdinal("fPARTCODE")
                        ' Tree results have no partner caption column; ProcessDataReaderRow uses
                        ' the row's own fCAPTION instead.
                        If Not ShowAsTree Then fPartCaptionOrdinal = .GetOrdinal("fPARTCAPTION")
                    End If
                    If ShowAnalytic1 Then
                        fAnalytic1CodeOrdinal = .GetOrdinal("fANALYTIC1")
                        If Not ShowAsTree Then fAnalytic1CaptionOrdinal = .GetOrdinal("fANALYTIC1CAPTION")
                    End If
                    If ShowAnalytic2 Then
                        fAnalytic2CodeOrdinal = .GetOrdinal("fANALYTIC2")
                        If Not ShowAsTree Then fAnalytic2CaptionOrdinal = .GetOrdinal("fANALYTIC2CAPTION")
                    End If

                    fPathOrdinal = .GetOrdinal("fPATH")
                    fAnalytic1Ordinal = .GetOrdinal("fBYAN1")
                    fAnalytic2Ordinal = .GetOrdinal("fBYAN2")
                    ' fPARENT is read only outside the last-level view, matching the guarded read
                    ' of Parent in ProcessDataReaderRow.
                    If (Not ShowLastLevel) Then fParentOrdinal = .GetOrdinal("fPARENT")

                    fRemOrdinal = .GetOrdinal("fREM")
                    fCurRemOrdinal = .GetOrdinal("fCURREM")

                    fTurnDbSummOrdinal = .GetOrdinal("fTURNDBSUMM")
                    fTurnDbCurSummOrdinal = .GetOrdinal("fTURNDBCURSUMM")
                    fTurnCrSummOrdinal = .GetOrdinal("fTURNCRSUMM")
                    fTurnCrCurSummOrdinal = .GetOrdinal("fTURNCRCURSUMM")
                    ' fROWTYPE tells partner, analytic 1 and analytic 2 rows apart in the tree
                    ' result.
                    If ShowAsTree Then fRowTypeOrdinal = .GetOrdinal("fROWTYPE")
                End If

            End With

            'Instantiate list to store data
            COA_Rows = New List(Of AccTurnoverRow)
            '####################################

        End Sub

        ''' <summary>
        ''' Single-account rows keep only descriptive fields and are buffered. Other rows also get
        ''' codes, cache links and amounts, and are then either buffered for AfterFillRows or, in
        ''' the flat last-level view, split and emitted at once.
        ''' </summary>
        Protected Overrides Sub ProcessDataReaderRow(ByVal reader As Global.System.Data.SqlClient.SqlDataReader)

            Dim row = New AccTurnoverRow(Schema)
            With row
                'Basic properties
                .AccCode = reader.GetString(fAccOrdinal)
                .Caption = reader.GetString(fCaptionOrdinal)
                .AccType = reader.GetString(fAccTypeOrdinal)
                .Leaf = reader.GetBoolean(fAccLeafOrdinal)
                .Ident = reader.GetBoolean(fIdentOrdinal)
                .OffBalance = reader.GetBoolean(fOffBalanceOrdinal)

                ' These read whichever flag columns BeforeFillRows chose for the mode:
                ' fANALYTIC1/2 or fBYAN1/2.
                .Analytic1 = reader.GetBoolean(fAnalytic1Ordinal)
                .Analytic2 = reader.GetBoolean(fAnalytic2Ordinal)
                .DatabaseName = Me.BOS.DatabaseName

                If bForOneAcc Then
                    COA_Rows.Add(row)
                Else
                    ' Without the fCUR column CurrCode keeps its empty default, and AfterFillRows
                    ' then tests such rows on NCC figures.
                    If Not String.IsNullOrWhiteSpace(CurrCode) OrElse ReportCurrTypes <> "1" Then .CurrCode = reader.GetString(fCurOrdinal)
                    If ShowPartners Then
                        .PartID = reader.GetInt32(fPartIDOrdinal)
                        .PartCode = reader.GetString(fPartCodeOrdinal)
                        If ShowAsTree Then
                            ' In tree results the row's own caption serves as the partner caption;
                            ' the analytic captions below follow the same rule.
                            .PartCaption = .Caption
                        Else
                            .PartCaption = reader.GetString(fPartCaptionOrdinal)
                        End If
                        ' Partner links the row to its cache entry, which ReferenceValue reads.
                        .Partner = Me.BOS.Cache.Partners.GetPartnerByCode(.PartCode, False)
                    End If
                    If ShowAnalytic1 Then
                        .Analytic1Code = reader.GetString(fAnalytic1CodeOrdinal)
                        If ShowAsTree Then
                            .Analytic1Caption = .Caption
                        Else
                            .Analytic1Caption = reader.GetString(fAnalytic1CaptionOrdinal)
                        End If
                        .AnalyticGroup1 = Me.BOS.Cache.AnalyticGroup1.GetAnalyticGroup1ByCode(.Analytic1Code, False)
                    End If
                    If ShowAnalytic2 Then
                        .Analytic2Code = reader.GetString(fAnalytic2CodeOrdinal)
                        If ShowAsTree Then
                            .Analytic2Caption = .Caption
                        Else
                            .Analytic2Caption = reader.GetString(fAnalytic2CaptionOrdinal)
                        End If
                        .AnalyticGroup2 = Me.BOS.Cache.AnalyticGroup2.GetAnalyticGroup2ByCode(.Analytic2Code, False)
                    End If
                    ' AfterFillRows splits Path on "!" to get the depth of the row.
                    .Path = reader.GetString(fPathOrdinal)
                    If (Not ShowLastLevel) Then .Parent = reader.GetString(fParentOrdinal)

                    .EndRemNCC = reader.GetDecimal(fRemOrdinal)
                    .EndRemCurr = reader.GetDecimal(fCurRemOrdinal)

                    .TurnOverDbNCC = reader.GetDecimal(fTurnDbSummOrdinal)
                    .TurnOverDbCurr = reader.GetDecimal(fTurnDbCurSummOrdinal)
                    .TurnOverCrNCC = reader.GetDecimal(fTurnCrSummOrdinal)
                    .TurnOverCrCurr = reader.GetDecimal(fTurnCrCurSummOrdinal)

                    ' The reader gives closing balances only, so the opening balance is End −
                    ' Debit + Credit. Example: closing 100, debit turnover 30, credit turnover 10
                    ' gives opening 80.
                    .StartRemNCC = .EndRemNCC - .TurnOverDbNCC + .TurnOverCrNCC
                    ' .Value is read on the nullable turnovers, which the two assignments above
                    ' have just set.
                    .StartRemCurr = .EndRemCurr - .TurnOverDbCurr.Value + .TurnOverCrCurr.Value

                    ' Row types "2", "3" and "4" flag partner, analytic 1 and analytic 2 rows; any
                    ' other value leaves the row as an account row.
                    If Me.ShowAsTree Then
                        Select Case reader.GetString(fRowTypeOrdinal)
                            Case "2" : .PartnerRow = True
                            Case "3" : .Analytic1Row = True
                            Case "4" : .Analytic2Row = True
                        End Select
                    End If

                    ' The hierarchical views need the whole result before parents can be summed,
                    ' so rows are buffered; the flat last-level view computes no totals and emits
                    ' each row here.
                    If Not Me.ShowLastLevel OrElse Me.ShowAsTree Then
                        COA_Rows.Add(row)
                    Else
                        ' NCC balances are split straight into the row's properties; currency
                        ' balances go through the Decimal scratch fields, which are then copied
                        ' into the nullable properties.
                        BOS.CS.SplitRem(.StartRemNCC, .StartRemDbNCC, .StartRemCrNCC, .AccType)
                        BOS.CS.SplitRem(.StartRemCurr, StartRemDbCurr, StartRemCrCurr, .AccType)
                        .StartRemDbCurr = StartRemDbCurr
                        .StartRemCrCurr = StartRemCrCurr

                        BOS.CS.SplitRem(.EndRemNCC, .EndRemDbNCC, .EndRemCrNCC, .AccType)
                        BOS.CS.SplitRem(.EndRemCurr, EndRemDbCurr, EndRemCrCurr, .AccType)
                        .EndRemDbCurr = EndRemDbCurr
                        .EndRemCrCurr = EndRemCrCurr

                        AddRow(row)
                    End If
                End If

            End With

        End Sub

        ''' <summary>
        ''' Single-account mode fetches period figures per account and currency. The hierarchical
        ''' views sum children into parents, decide which rows to hide and emit the rest. In the
        ''' flat last-level view nothing was buffered and neither branch runs.
        ''' </summary>
        Protected Overrides Sub AfterFillRows(ByVal callback As RowProcessedCallback)

            Dim bSkip As Boolean

            If bForOneAcc Then

                Dim StartRemCurr As Decimal
                Dim TurnOverDbCurr As Decimal
                Dim TurnOverCrCurr As Decimal
                Dim EndRemCurr As Decimal

                'Для выбранного лицевого счета
                For Each sw In COA_Rows

                    ' With a currency given, or ReportCurrTypes "1", each account gets one row for
                    ' CurrCode, which may be blank; otherwise one row is built per currency the
                    ' account allows.
                    If Not String.IsNullOrWhiteSpace(CurrCode) OrElse ReportCurrTypes = "1" Then
                        With sw
                            .CurrCode = CurrCode
                            ' The period figures come back through the trailing arguments:
                            ' currency values into the locals, NCC values straight into the row.
                            ' The currency closing balance is only split here and is never stored
                            ' in EndRemCurr.
                            BOS.CS.GetTurnFullByAccount(.AccCode, DateBegin, DateEnd, .CurrCode, StartRemCurr, TurnOverDbCurr, TurnOverCrCurr, EndRemCurr, .StartRemNCC, .TurnOverDbNCC, .TurnOverCrNCC, .EndRemNCC)
                            .StartRemCurr = StartRemCurr
                            .TurnOverDbCurr = TurnOverDbCurr
                            .TurnOverCrCurr = TurnOverCrCurr
                            BOS.CS.SplitRem(.StartRemNCC, .StartRemDbNCC, .StartRemCrNCC, .AccType)
                            BOS.CS.SplitRem(.EndRemNCC, .EndRemDbNCC, .EndRemCrNCC, .AccType)
                            BOS.CS.SplitRem(StartRemCurr, StartRemDbCurr, StartRemCrCurr, .AccType)
                            .StartRemDbCurr = StartRemDbCurr
                            .StartRemCrCurr = StartRemCrCurr
                            BOS.CS.SplitRem(EndRemCurr, EndRemDbCurr, EndRemCrCurr, .AccType)
                            .EndRemDbCurr = EndRemDbCurr
                            .EndRemCrCurr = EndRemCrCurr

                            If ShowNullRows Then
                                AddRow(sw)
                            Else
                                ' A row is dropped when its opening balance and turnovers are all
                                ' zero in both NCC and currency; the closing balance is not
                                ' tested. Continue For moves on to the next account.
                                If .StartRemNCC = 0 AndAlso .TurnOverDbNCC = 0 AndAlso .TurnOverCrNCC = 0 AndAlso .StartRemCurr = 0 AndAlso _
                                        .TurnOverDbCurr.GetValueOrDefault = 0 AndAlso .TurnOverCrCurr.GetValueOrDefault = 0 Then Continue For
                                AddRow(sw)
                            End If
                        End With

                    Else
                        ' An account that the cache does not return produces no rows.
                        Dim Account = BOS.Cache.Accounts.GetAccountByCode(sw.AccCode, False)
                        If Not Account Is Nothing Then
                            ' The cached account's CurrString limits the currency list; each
                            ' currency gets a copy of the account's descriptive fields and its own
                            ' figures.
                            Dim Currencies = BOS.Cache.Currencies.GetList(False, Account.CurrString)

                            For Each crrncy In Currencies
                                Dim CurrRow = New AccTurnoverRow(Schema)
                                With CurrRow
                                    .AccCode = sw.AccCode
                                    .CurrCode = crrncy.Curr
                                    ' Tree key of a currency row: account code and currency joined
                                    ' by "!", e.g. "1010" and "USD" give "1010!USD".
                                    If ShowAsTree Then .AccCodeForTree = .AccCode & "!" & .CurrCode

                                    .Caption = sw.Caption
                                    .AccType = sw.AccType
                                    .Leaf = sw.Leaf
                                    .Ident = sw.Ident
                                    .OffBalance = sw.OffBalance
                                    .Analytic1 = sw.Analytic1
                                    .Analytic2 = sw.Analytic2

                                    BOS.CS.GetTurnFullByAccount(.AccCode, DateBegin, DateEnd, .CurrCode, StartRemCurr, TurnOverDbCurr, TurnOverCrCurr, EndRemCurr, .StartRemNCC, .TurnOverDbNCC, .TurnOverCrNCC, .EndRemNCC)
                                    .StartRemCurr = StartRemCurr
                                    .TurnOverDbCurr = TurnOverDbCurr
                                    .TurnOverCrCurr = TurnOverCrCurr
                                    BOS.CS.SplitRem(.StartRemNCC, .StartRemDbNCC, .StartRemCrNCC, .AccType)
                                    BOS.CS.SplitRem(.EndRemNCC, .EndRemDbNCC, .EndRemCrNCC, .AccType)
                                    BOS.CS.SplitRem(StartRemCurr, StartRemDbCurr, StartRemCrCurr, .AccType)
                                    .StartRemDbCurr = StartRemDbCurr
                                    .StartRemCrCurr = StartRemCrCurr
                                    BOS.CS.SplitRem(EndRemCurr, EndRemDbCurr, EndRemCrCurr, .AccType)
                                    .EndRemDbCurr = EndRemDbCurr
                                    .EndRemCrCurr = EndRemCrCurr

                                    If ShowNullRows Then
                                        AddRow(CurrRow)
                                    Else
                                        ' Continue For here skips only this currency and goes on
                                        ' with the next currency of the same account.
                                        If .StartRemNCC = 0 AndAlso .TurnOverDbNCC = 0 AndAlso .TurnOverCrNCC = 0 AndAlso .StartRemCurr = 0 AndAlso _
                                                .TurnOverDbCurr.GetValueOrDefault = 0 AndAlso .TurnOverCrCurr.GetValueOrDefault = 0 Then Continue For
                                        AddRow(CurrRow)
                                    End If
                                End With
                            Next
                        End If
                    End If
                Next

            ElseIf Not ShowLastLevel OrElse ShowAsTree Then

                'Summing up within a parent account
                Dim iAccTurnoverRow, iAccTurn As Integer
                ' tLastParent holds, per depth, running totals of the rows read since the last
                ' parent at that depth. arrNotSkip holds, per depth, whether any row there is
                ' visible under the currency filter, kept in its Skip flag.
                Dim tLastParent As New List(Of ParentAccSumsRow)
                Dim outParentAccSumsRow As ParentAccSumsRow
                Dim arrNotSkip As New List(Of ArrNotSkipRow)
                Dim tstArrNotSkipRow As ArrNotSkipRow

                For Each sw In COA_Rows

                    ' Depth is the count of "!" separators in Path: "01!0102!010203" gives 2, and
                    ' a path without separators gives 0.
                    iAccTurnoverRow = UBound(Split(sw.Path.Trim, "!"))

                    'make list tLastParent
                    If tLastParent.Count - 1 < iAccTurnoverRow Then
                        ' Both per-depth lists grow until the current depth is a valid index.
                        ' Entries are never removed; a deeper entry left by an earlier branch is
                        ' reused after a parent has reset it.
                        For i = tLastParent.Count To iAccTurnoverRow
                            outParentAccSumsRow = New ParentAccSumsRow
                            tLastParent.Add(outParentAccSumsRow)

                            tstArrNotSkipRow = New ArrNotSkipRow
                            arrNotSkip.Add(tstArrNotSkipRow)
                        Next
                    End If

                    ' Leaf rows feed totals upward. A parent reads those totals when it arrives,
                    ' so the reader must list each parent after its children.
                    If sw.Leaf Then 'AccTurnoverRow
                        'Current row of the DetailBand
                        If String.IsNullOrWhiteSpace(CurrCode) Then
                            sw.Skip = False
                        Else
                            sw.Skip = CurrCode.Trim <> sw.CurrCode.Trim
                        End If

                        ' A leaf at depth 0 has no parent to add into. Leaves hidden by the
                        ' currency filter still add their amounts; only the visibility flag leaves
                        ' them out.
                        If Not ShowAsTree Then
                            'Current row of the DetailBand
                            If iAccTurnoverRow Then
                                arrNotSkip(iAccTurnoverRow).Skip = arrNotSkip(iAccTurnoverRow).Skip Or Not sw.Skip
                                tLastParent(iAccTurnoverRow - 1).SummStartRemNCC += sw.StartRemNCC
                                tLastParent(iAccTurnoverRow - 1).SummStartRemCurr += sw.StartRemCurr
                                tLastParent(iAccTurnoverRow - 1).SummTurnOverDbNCC += sw.TurnOverDbNCC
                                tLastParent(iAccTurnoverRow - 1).SummTurnOverCrNCC += sw.TurnOverCrNCC
                                tLastParent(iAccTurnoverRow - 1).SummTurnOverDbCurr += sw.TurnOverDbCurr.Value
                                tLastParent(iAccTurnoverRow - 1).SummTurnOverCrCurr += sw.TurnOverCrCurr.Value
                                tLastParent(iAccTurnoverRow - 1).SummEndRemNCC += sw.EndRemNCC
                                tLastParent(iAccTurnoverRow - 1).SummEndRemCurr += sw.EndRemCurr
                            End If
                        ElseIf iAccTurnoverRow AndAlso String.IsNullOrWhiteSpace(sw.PartCode) AndAlso String.IsNullOrWhiteSpace(sw.Analytic1Code) AndAlso String.IsNullOrWhiteSpace(sw.Analytic2Code) Then
                            ' In tree mode only a plain account row with no partner or analytic
                            ' code adds into the parent, so partner and analytic rows stay out of
                            ' the parent totals.
                            arrNotSkip(iAccTurnoverRow).Skip = arrNotSkip(iAccTurnoverRow).Skip Or Not sw.Skip
                            tLastParent(iAccTurnoverRow - 1).SummStartRemNCC += sw.StartRemNCC
                            tLastParent(iAccTurnoverRow - 1).SummStartRemCurr += sw.StartRemCurr
                            tLastParent(iAccTurnoverRow - 1).SummTurnOverDbNCC += sw.TurnOverDbNCC
                            tLastParent(iAccTurnoverRow - 1).SummTurnOverCrNCC += sw.TurnOverCrNCC
                            tLastParent(iAccTurnoverRow - 1).SummTurnOverDbCurr += sw.TurnOverDbCurr.Value
                            tLastParent(iAccTurnoverRow - 1).SummTurnOverCrCurr += sw.TurnOverCrCurr.Value
                            tLastParent(iAccTurnoverRow - 1).SummEndRemNCC += sw.EndRemNCC
                            tLastParent(iAccTurnoverRow - 1).SummEndRemCurr += sw.EndRemCurr
                        End If

                        ' Display code: two spaces per depth, two more for a partner row, and for
                        ' analytic rows two more for each of partner and analytic 1 present.
                        ' Example: an analytic 2 row at depth 1 under both a partner and an
                        ' analytic 1 gets 2·1+6 = 8 spaces.
                        If sw.PartnerRow Then
                            sw.AccCodeForTree = Space(2 * iAccTurnoverRow + 2) & sw.PartCode
                        ElseIf sw.Analytic1Row Then
                            If String.IsNullOrWhiteSpace(sw.PartCode) Then
                                sw.AccCodeForTree = Space(2 * iAccTurnoverRow + 2)
                            Else
                                sw.AccCodeForTree = Space(2 * iAccTurnoverRow + 4)
                            End If
                            sw.AccCodeForTree &= sw.Analytic1Code
                        ElseIf sw.Analytic2Row Then
                            If String.IsNullOrWhiteSpace(sw.PartCode) AndAlso String.IsNullOrWhiteSpace(sw.Analytic1Code) Then
                                sw.AccCodeForTree = Space(2 * iAccTurnoverRow + 2)
                            ElseIf Not String.IsNullOrWhiteSpace(sw.PartCode) AndAlso Not String.IsNullOrWhiteSpace(sw.Analytic1Code) Then
                                sw.AccCodeForTree = Space(2 * iAccTurnoverRow + 6)
                            Else
                                sw.AccCodeForTree = Space(2 * iAccTurnoverRow + 4)
                            End If
                            sw.AccCodeForTree &= sw.Analytic2Code
                        Else
                            sw.AccCodeForTree = Space(2 * iAccTurnoverRow) & sw.AccCode
                        End If

                    Else 'ParentAccSumsRow

                        'A parent row

                        If String.IsNullOrWhiteSpace(CurrCode) Then
                            ' With no currency filter parents are always shown. Otherwise a parent
                            ' is hidden unless the flag one level down reports a visible child; a
                            ' parent at the deepest depth seen so far has no level below and is
                            ' hidden.
                            sw.Skip = False
                        ElseIf arrNotSkip.Count - 1 > iAccTurnoverRow Then
                            sw.Skip = Not arrNotSkip(iAccTurnoverRow + 1).Skip
                        ElseIf arrNotSkip.Count - 1 = iAccTurnoverRow Then
                            sw.Skip = True
                        End If

                        ' The parent's figures are replaced by the totals gathered at its depth,
                        ' and that accumulator is then zeroed so the next parent at this depth
                        ' starts from nothing.
                        sw.StartRemNCC = tLastParent(iAccTurnoverRow).SummStartRemNCC
                        sw.StartRemCurr = tLastParent(iAccTurnoverRow).SummStartRemCurr
                        sw.TurnOverDbNCC = tLastParent(iAccTurnoverRow).SummTurnOverDbNCC
                        sw.TurnOverCrNCC = tLastParent(iAccTurnoverRow).SummTurnOverCrNCC
                        sw.TurnOverDbCurr = tLastParent(iAccTurnoverRow).SummTurnOverDbCurr
                        sw.TurnOverCrCurr = tLastParent(iAccTurnoverRow).SummTurnOverCrCurr
                        sw.EndRemNCC = tLastParent(iAccTurnoverRow).SummEndRemNCC
                        sw.EndRemCurr = tLastParent(iAccTurnoverRow).SummEndRemCurr

                        tLastParent(iAccTurnoverRow).SummStartRemNCC = 0
                        tLastParent(iAccTurnoverRow).SummStartRemCurr = 0
                        tLastParent(iAccTurnoverRow).SummTurnOverDbNCC = 0
                        tLastParent(iAccTurnoverRow).SummTurnOverCrNCC = 0
                        tLastParent(iAccTurnoverRow).SummTurnOverDbCurr = 0
                        tLastParent(iAccTurnoverRow).SummTurnOverCrCurr = 0
                        tLastParent(iAccTurnoverRow).SummEndRemNCC = 0
                        tLastParent(iAccTurnoverRow).SummEndRemCurr = 0

                        ' Child-level visibility is folded into this level so the grandparent sees
                        ' it, and the child flag is reset for the next parent's children.
                        If arrNotSkip.Count - 1 > iAccTurnoverRow Then
                            arrNotSkip(iAccTurnoverRow).Skip = arrNotSkip(iAccTurnoverRow).Skip Or arrNotSkip(iAccTurnoverRow + 1).Skip
                        End If
                        If iAccTurnoverRow + 1 <= arrNotSkip.Count - 1 Then
                            arrNotSkip(iAccTurnoverRow + 1).Skip = False
                        End If

                        ' The parent's totals, which now include its children, move one level up;
                        ' this is how sums climb to the top accounts.
                        If iAccTurnoverRow > 0 Then
                            tLastParent(iAccTurnoverRow - 1).SummStartRemNCC += sw.StartRemNCC
                            tLastParent(iAccTurnoverRow - 1).SummStartRemCurr += sw.StartRemCurr
                            tLastParent(iAccTurnoverRow - 1).SummTurnOverDbNCC += sw.TurnOverDbNCC
                            tLastParent(iAccTurnoverRow - 1).SummTurnOverCrNCC += sw.TurnOverCrNCC
                            tLastParent(iAccTurnoverRow - 1).SummTurnOverDbCurr += sw.TurnOverDbCurr.Value
                            tLastParent(iAccTurnoverRow - 1).SummTurnOverCrCurr += sw.TurnOverCrCurr.Value
                            tLastParent(iAccTurnoverRow - 1).SummEndRemNCC += sw.EndRemNCC
                            tLastParent(iAccTurnoverRow - 1).SummEndRemCurr += sw.EndRemCurr
                        End If

                        ' Parents get the same indent-per-depth display code as account leaves.
                        sw.AccCodeForTree = Space(2 * iAccTurnoverRow) & sw.AccCode
                    End If

                Next

                Dim tAccCode As String
                Dim FoundRow As AccTurnoverRow
                tAccCode = ""
                ' Walking backwards emits each parent ahead of the children that precede it in the
                ' buffer.
                For iAccTurn = COA_Rows.Count - 1 To 0 Step -1

                    Dim sw = COA_Rows(iAccTurn)

                    ' The currency Skip always hides a row. With ShowNullRows nothing else does;
                    ' without it, the zero test decides for the rows left.
                    If ShowNullRows OrElse COA_Rows(iAccTurn).Skip Then
                        bSkip = COA_Rows(iAccTurn).Skip
                    Else
                        ' Zero means opening balance and turnovers, in NCC and in currency, are
                        ' all zero; the closing balance is not tested.
                        If COA_Rows(iAccTurn).StartRemNCC = 0 AndAlso COA_Rows(iAccTurn).TurnOverDbNCC = 0 AndAlso COA_Rows(iAccTurn).TurnOverCrNCC = 0 AndAlso COA_Rows(iAccTurn).StartRemCurr = 0 AndAlso _
                                COA_Rows(iAccTurn).TurnOverDbCurr = 0 AndAlso COA_Rows(iAccTurn).TurnOverCrCurr = 0 Then
                            ' With breakdowns, a zero analytic 2 row is hidden, and any other zero
                            ' row is kept only if a matching row with non-zero figures exists.
                            If ShowPartners OrElse ShowAnalytic1 OrElse ShowAnalytic2 Then
                                If COA_Rows(iAccTurn).Analytic2Row Then
                                    bSkip = True
                                Else
                                    ' Rows without a currency code are matched on NCC figures,
                                    ' rows with one on currency figures of the same currency. The
                                    ' key narrows by row type: account, then partner code, then
                                    ' analytic 1 code; a parent account matches any row whose
                                    ' Parent equals its code.
                                    If String.IsNullOrWhiteSpace(COA_Rows(iAccTurn).CurrCode) Then
                                        If COA_Rows(iAccTurn).Analytic1Row Then
                                            FoundRow = COA_Rows.Find(Function(x) x.AccCode = sw.AccCode AndAlso x.PartCode = sw.PartCode AndAlso _
                                                                                        x.Analytic1Code = sw.Analytic1Code AndAlso (x.StartRemNCC <> 0 OrElse _
                                                                                        x.TurnOverDbNCC <> 0 OrElse x.TurnOverCrNCC <> 0))
                                        ElseIf COA_Rows(iAccTurn).PartnerRow Then
                                            FoundRow = COA_Rows.Find(Function(x) x.AccCode = sw.AccCode AndAlso x.PartCode = sw.PartCode AndAlso _
                                                                                        (x.StartRemNCC <> 0 OrElse x.TurnOverDbNCC <> 0 OrElse x.TurnOverCrNCC <> 0))
                                        ElseIf COA_Rows(iAccTurn).Leaf Then
                                            FoundRow = COA_Rows.Find(Function(x) x.AccCode = sw.AccCode AndAlso (x.StartRemNCC <> 0 OrElse x.TurnOverDbNCC <> 0 OrElse _
                                                                                        x.TurnOverCrNCC <> 0))
                                        Else
                                            FoundRow = COA_Rows.Find(Function(x) x.Parent = sw.AccCode AndAlso (x.StartRemNCC <> 0 OrElse x.TurnOverDbNCC <> 0 OrElse _
                                                                                        x.TurnOverCrNCC <> 0))
                                        End If
                                    ElseIf COA_Rows(iAccTurn).Analytic1Row Then
                                        FoundRow = COA_Rows.Find(Function(x) x.AccCode = sw.AccCode AndAlso x.PartCode = sw.PartCode AndAlso _
                                                                                        x.Analytic1Code = sw.Analytic1Code AndAlso x.CurrCode = sw.CurrCode AndAlso (x.StartRemCurr <> 0 OrElse _
                                                                                        x.TurnOverDbCurr.Value <> 0 OrElse x.TurnOverCrCurr.Value <> 0))
                                    ElseIf COA_Rows(iAccTurn).PartnerRow Then
                                        FoundRow = COA_Rows.Find(Function(x) x.AccCode = sw.AccCode AndAlso x.PartCode = sw.PartCode AndAlso _
                                                                                        x.CurrCode = sw.CurrCode AndAlso (x.StartRemCurr <> 0 OrElse _
                                                                                        x.TurnOverDbCurr.Value <> 0 OrElse x.TurnOverCrCurr.Value <> 0))
                                    ElseIf COA_Rows(iAccTurn).Leaf Then
                                        FoundRow = COA_Rows.Find(Function(x) x.AccCode = sw.AccCode AndAlso x.CurrCode = sw.CurrCode AndAlso (x.StartRemCurr <> 0 OrElse _
                                                                                        x.TurnOverDbCurr.Value <> 0 OrElse x.TurnOverCrCurr.Value <> 0))
                                    Else
                                        FoundRow = COA_Rows.Find(Function(x) x.Parent = sw.AccCode AndAlso x.CurrCode = sw.CurrCode AndAlso (x.StartRemCurr <> 0 OrElse _
                                                                                        x.TurnOverDbCurr.Value <> 0 OrElse x.TurnOverCrCurr.Value <> 0))
                                    End If
                                    ' Example: a zero account row is kept when one of its partner
                                    ' rows, which share its AccCode, has a non-zero amount.
                                    bSkip = FoundRow Is Nothing
                                End If
                            Else
                                ' A zero row with no breakdown requested is always hidden.
                                bSkip = True
                            End If
                        Else
                            bSkip = False
                        End If
                    End If 'ShowNullRows

                    If bSkip Then Continue For

                    ' tAccCode keeps the account code before AccCode may be replaced by its
                    ' display form.
                    tAccCode = COA_Rows(iAccTurn).AccCode
                    ' Unless ShowLastLevel is set, the visible account code becomes the indented
                    ' AccCodeForTree built in the first pass.
                    If Not ShowLastLevel Then COA_Rows(iAccTurn).AccCode = COA_Rows(iAccTurn).AccCodeForTree

                    With COA_Rows(iAccTurn)
                        Dim LastCurr As String
                        ' LastCurr is the filter currency when one is set, otherwise the row's own
                        ' currency, which may be blank.
                        LastCurr = If(String.IsNullOrWhiteSpace(CurrCode), .CurrCode, CurrCode).Trim
                        ' Tree keys list the row's codes from the most specific one to the
                        ' account, then the currency, joined by "!", and Parent is that key
                        ' without its first part. Example: analytic 1 row A1 under partner P1 of
                        ' account 6111 in USD gets key "A1!P1!6111!USD" and Parent "P1!6111!USD",
                        ' the key of that partner row.
                        If Me.ShowAsTree Then
                            If COA_Rows(iAccTurn).PartnerRow Then
                                .AccCodeForTree = COA_Rows(iAccTurn).PartCode & "!" & tAccCode
                                COA_Rows(iAccTurn).Parent = tAccCode
                                If Not String.IsNullOrWhiteSpace(LastCurr) Then
                                    .AccCodeForTree &= "!" & LastCurr
                                    .Parent &= "!" & LastCurr
                                End If
                                ' After its key is built, a partner row's PartCode holds the
                                ' account code.
                                .PartCode = tAccCode
                            ElseIf COA_Rows(iAccTurn).Analytic1Row Then
                                .AccCodeForTree = .Analytic1Code
                                COA_Rows(iAccTurn).Parent = ""
                                If Not String.IsNullOrWhiteSpace(.PartCode) Then
                                    .AccCodeForTree &= "!" & .PartCode
                                    COA_Rows(iAccTurn).Parent = .PartCode & "!"
                                End If
                                .AccCodeForTree &= "!" & tAccCode
                                COA_Rows(iAccTurn).Parent &= tAccCode
                                If Not String.IsNullOrWhiteSpace(LastCurr) Then
                                    .AccCodeForTree &= "!" & LastCurr
                                    .Parent &= "!" & LastCurr
                                End If
                            ElseIf COA_Rows(iAccTurn).Analytic2Row Then
                                ' An analytic 2 row's Parent is the key of the analytic 1 row
                                ' above it, or of the partner or account row when those codes are
                                ' blank.
                                .AccCodeForTree = .Analytic2Code
                                COA_Rows(iAccTurn).Parent = ""
                                If Not String.IsNullOrWhiteSpace(.Analytic1Code) Then
                                    .AccCodeForTree &= "!" & .Analytic1Code
                                    .Parent = .Analytic1Code & "!"
                                End If
                                If Not String.IsNullOrWhiteSpace(.PartCode) Then
                                    .AccCodeForTree &= "!" & .PartCode
                                    .Parent &= .PartCode & "!"
                                End If
                                .AccCodeForTree &= "!" & tAccCode
                                .Parent &= tAccCode
                                If Not String.IsNullOrWhiteSpace(LastCurr) Then
                                    .AccCodeForTree &= "!" & LastCurr
                                    .Parent &= "!" & LastCurr
                                End If
                            Else
                                ' Account rows: the key is the account code plus currency; the
                                ' Parent read from the reader gets the currency appended only when
                                ' a currency filter is set.
                                .AccCodeForTree = tAccCode
                                If Not String.IsNullOrWhiteSpace(LastCurr) Then .AccCodeForTree &= "!" & LastCurr
                                If Not String.IsNullOrWhiteSpace(CurrCode) Then .Parent &= "!" & LastCurr
                            End If
                        End If

                        BOS.CS.SplitRem(.StartRemNCC, .StartRemDbNCC, .StartRemCrNCC, .AccType)
                        BOS.CS.SplitRem(.EndRemNCC, .EndRemDbNCC, .EndRemCrNCC, .AccType)
                        ' Without a currency filter, parent totals add up leaves of different
                        ' currencies, so a parent's currency columns are set to Nothing instead of
                        ' being split.
                        If String.IsNullOrWhiteSpace(CurrCode) AndAlso Not .Leaf Then
                            .StartRemDbCurr = New Decimal?
                            .StartRemCrCurr = New Decimal?
                            .TurnOverDbCurr = New Decimal?
                            .TurnOverCrCurr = New Decimal?
                            .EndRemDbCurr = New Decimal?
                            .EndRemCrCurr = New Decimal?
                        Else
                            BOS.CS.SplitRem(.StartRemCurr, StartRemDbCurr, StartRemCrCurr, .AccType)
                            .StartRemDbCurr = StartRemDbCurr
                            .StartRemCrCurr = StartRemCrCurr
                            BOS.CS.SplitRem(.EndRemCurr, EndRemDbCurr, EndRemCrCurr, .AccType)
                            .EndRemDbCurr = EndRemDbCurr
                            .EndRemCrCurr = EndRemCrCurr
                        End If
                    End With

                    ' Only rows that passed the visibility tests reach AddRow, parents ahead of
                    ' their children.
                    AddRow(COA_Rows(iAccTurn))

                Next

            End If

        End Sub

        ''' <summary>
        ''' Row handed out by the provider: account descriptors, NCC figures as Decimal and currency
        ''' figures as Decimal?, which AfterFillRows sets to Nothing on parents without a currency
        ''' filter, plus tree keys, partner and analytic codes and their cache entries.
        ''' </summary>
        Public Class DataRow
            Inherits ExtendableRow

            Public Sub New(ByVal schema As ExtendableRowSchema)
                MyBase.New(schema)
            End Sub

            '''Основной лицевой счет
            Public Property AccCode As String = ""
            '''Валюта
            Public Property CurrCode As String = ""
            '''Наименование лицевого счета
            Public Property Caption As String = ""
            ''Начальный остаток-Дт
            Public Property StartRemDbCurr As Decimal?
            ''Начальный остаток-Кт
            Public Property StartRemCrCurr As Decimal?
            ''Начальный остаток-Дт НЦВ
            Public Property StartRemDbNCC As Decimal
            ''Начальный остаток-Кт НЦВ
            Public Property StartRemCrNCC As Decimal
            ''Оборот-Дт
            Public Property TurnOverDbCurr As Decimal?
            ''Оборот-Кт
            Public Property TurnOverCrCurr As Decimal?
            ''Оборот-Дт НЦВ
            Public Property TurnOverDbNCC As Decimal
            ''Оборот-Кт НЦВ
            Public Property TurnOverCrNCC As Decimal
            ''Конечный остаток-Дт
            Public Property EndRemDbCurr As Decimal?
            ''Конечный остаток-Кт
            Public Property EndRemCrCurr As Decimal?
            ''Конечный остаток-Дт НЦВ
            Public Property EndRemDbNCC As Decimal
            ''Конечный остаток-Кт НЦВ
            Public Property EndRemCrNCC As Decimal
            '''Забалансовый
            Public Property OffBalance As Boolean
            '''Тип лицевого счета
            Public Property AccType As String = ""
            '''Конечный
            Public Property Leaf As Boolean
            '''Признак наличия субсчетов
            Public Property Ident As Boolean
            '''Путь 
            Public Property Path As String = ""
            '''Строка содержащая ID доступных валют
            Public Property CurrString As String = ""

            '''Счёт-родитель
            Public Property Parent As String = ""
            ''' <summary>
            ''' Holds the indented display code in the list views and the "!"-joined node key in
            ''' tree mode.
            ''' </summary>
            Public Property AccCodeForTree As String = ""
            Public Property PartnerRow As Boolean = False
            Public Property PartCode As String = ""
            Public Property PartCaption As String = ""
            ''' <summary>
            ''' Stays -1 unless the partner ID column was read.
            ''' </summary>
            Public Property PartID As Integer = -1
            Public Property Analytic1Code As String = ""
            Public Property Analytic1Caption As String = ""
            Public Property Analytic2Code As String = ""
            Public Property Analytic2Caption As String = ""
            Public Property Analytic1 As Boolean
            Public Property Analytic2 As Boolean
            Public Property Analytic1Row As Boolean = False
            Public Property Analytic2Row As Boolean = False

            Public Property Partner As PartnersCacheRow
            Public Property AnalyticGroup1 As AnalyticGroup1CacheRow
            Public Property AnalyticGroup2 As AnalyticGroup2CacheRow

            Public Property DatabaseName As String = String.Empty

            ''' <summary>
            ''' Every referenced value is taken from the linked partner cache row through Source,
            ''' whatever Name is; a row without a partner returns Nothing.
            ''' </summary>
            Public Overrides Function ReferenceValue(ByVal Name As String, ByVal Source As String) As Object

                If Not Partner Is Nothing Then
                    Return Partner.GetReferenceValue(Source)
                Else
                    Return Nothing
                End If

            End Function

        End Class

        ''' <summary>
        ''' Working row: adds undivided opening and closing balances, which SplitRem later turns
        ''' into debit and credit columns, and the Skip flag set by the currency filter.
        ''' </summary>
        Private Class AccTurnoverRow
            Inherits DataRow

            Public AccCodeForTurn As String
            Public StartRemCurr, StartRemNCC, EndRemCurr, EndRemNCC As Decimal
            Public Skip As Boolean

            ''' <summary>
            ''' Leaf starts True and all turnovers at zero, so the .Value reads on the nullable
            ''' currency turnovers in the summing code never meet Nothing.
            ''' </summary>
            Sub New(ByVal schema As ExtendableRowSchema)
                MyBase.New(schema)
                AccCodeForTurn = ""
                StartRemCurr = 0
                StartRemNCC = 0
                EndRemCurr = 0
                EndRemNCC = 0
                Skip = False

                Leaf = True
                TurnOverDbCurr = 0
                TurnOverCrCurr = 0
                TurnOverDbNCC = 0
                TurnOverCrNCC = 0
            End Sub
        End Class '###

        ''' <summary>
        ''' Per-depth accumulator of a parent's totals; it is zeroed when the parent takes them.
        ''' </summary>
        Private Class ParentAccSumsRow
            Public SummStartRemCurr, SummStartRemNCC, SummTurnOverDbCurr, SummTurnOverCrCurr As Decimal
            Public SummTurnOverDbNCC, SummTurnOverCrNCC, SummEndRemCurr, SummEndRemNCC As Decimal

            Sub New()
                SummStartRemCurr = 0
                SummStartRemNCC = 0
                SummTurnOverDbCurr = 0
                SummTurnOverCrCurr = 0
                SummTurnOverDbNCC = 0
                SummTurnOverCrNCC = 0
                SummEndRemCurr = 0
                SummEndRemNCC = 0
            End Sub
        End Class '###

        ''' <summary>
        ''' Per-depth flag; its Skip is set True when some row at that depth is visible under the
        ''' currency filter.
        ''' </summary>
        Private Class ArrNotSkipRow
            Public Skip As Boolean

            Sub New()
            End Sub
        End Class '###

    End Class
End Namespace
