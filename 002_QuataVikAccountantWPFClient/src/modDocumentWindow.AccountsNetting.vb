' Builds a netting memorial order between two accounts from a dialog, then opens it for editing.
' The validation handler checks that the two account codes differ, exist, and have the same
' partner, Analytic1, Analytic2 and off-balance flags. It then reads the first account's remains
' per currency, broken down by the dimensions its flags enable. For each breakdown, the helper
' looks up the second account's remain for the same dimensions and adds an entry when the two
' balances have opposite signs. The entries' NCC sums are accumulated into one total that must be
' non-zero before the order window is shown.
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects

Partial Module modDocumentWindow
    ''' <summary>
    ''' Runs as the dialog's validation step, so any ASException thrown here stops the netting with
    ''' that message and no document is opened.
    ''' </summary>
    Private Sub AccountsNettingDialoqValidation(ByVal Dialog As QuataVik.Core.UI.DialogWindow, ByVal args As QuataVik.Core.UI.DialogWindowValidationArgs)
        Dim BeginDate As DateTime = CType(Dialog.Value("Date"), DateTime)
        Dim SyntAccount1 As String = CType(Dialog.Value("SyntAccount1"), String).Trim
        Dim SyntAccount2 As String = CType(Dialog.Value("SyntAccount2"), String).Trim

        ' The codes are compared after trimming, so codes that differ only by surrounding spaces
        ' count as equal and are rejected.
        If SyntAccount1 = SyntAccount2 Then Throw New ASException(BusinessObjects.Resources.Resources.AccNettingAccMustBeDifferent)

        Dim SyntAcc1Row As BusinessObjects.Directories.AccountsCacheRow = BOS.Cache.Accounts.GetAccountByCode(SyntAccount1, True)
        If SyntAcc1Row Is Nothing Then Throw New ASException(String.Format(BusinessObjects.Resources.Resources.AccNotExist, SyntAccount1))
        Dim SyntAcc2Row As BusinessObjects.Directories.AccountsCacheRow = BOS.Cache.Accounts.GetAccountByCode(SyntAccount2, True)
        If SyntAcc2Row Is Nothing Then Throw New ASException(String.Format(BusinessObjects.Resources.Resources.AccNotExist, SyntAccount2))

        ' Every lookup for the second account reuses the first account's partner and analytic
        ' values, so the two accounts must agree on each flag; Xor is True exactly when one flag
        ' is set and the other is not.
        If SyntAcc1Row.Ident Xor SyntAcc2Row.Ident Then Throw New ASException(BusinessObjects.Resources.Resources.AccountsMustByPartSameTime)
        If SyntAcc1Row.Analytic1 Xor SyntAcc2Row.Analytic1 Then Throw New ASException(BusinessObjects.Resources.Resources.AccountsMustByAnalytic1SameTime)
        If SyntAcc1Row.Analytic2 Xor SyntAcc2Row.Analytic2 Then Throw New ASException(BusinessObjects.Resources.Resources.AccountsMustByAnalytic2SameTime)
        If SyntAcc1Row.OffBalance Xor SyntAcc2Row.OffBalance Then Throw New ASException(BusinessObjects.Resources.Resources.AccountsMustByOffBalanceTypeSameTime)

        ' Passed ByRef to every helper call, which adds each created entry's NCC sum to it; it
        ' ends up as the document sum.
        Dim TotalRemNCC As Decimal = CDec(0)
        Dim MemOrder As New MemOrder(BOS)
        MemOrder.DocDate = BeginDate
        ' The comment is the first code, the AndWord resource, the second code and the dialog
        ' caption, separated by single spaces, and each entry copies it.
        MemOrder.Comment = SyntAccount1 & Space(1) & BusinessObjects.Resources.Resources.AndWord & Space(1) & SyntAccount2 & Space(1) & Dialog.Caption


        ' Collapses the three flags into one of eight AccType values, for example Ident True,
        ' Analytic1 False, Analytic2 True gives IdentAndAnalytic2. The same value then selects
        ' both the remains query below and the second-account lookup in the helper.
        Dim SyntAcc1Type As Common.CommonConst.AccType
        If SyntAcc1Row.Ident Then
            If SyntAcc1Row.Analytic1 Then
                If SyntAcc1Row.Analytic2 Then
                    SyntAcc1Type = Common.CommonConst.AccType.IdentAnalytic1AndAnalytic2
                Else
                    SyntAcc1Type = Common.CommonConst.AccType.IdentAndAnalytic1
                End If
            ElseIf SyntAcc1Row.Analytic2 Then
                SyntAcc1Type = Common.CommonConst.AccType.IdentAndAnalytic2
            Else
                SyntAcc1Type = Common.CommonConst.AccType.OnlyIdent
            End If
        Else
            If SyntAcc1Row.Analytic1 Then
                If SyntAcc1Row.Analytic2 Then
                    SyntAcc1Type = Common.CommonConst.AccType.Analytic1AndAnalytic2
                Else
                    SyntAcc1Type = Common.CommonConst.AccType.OnlyAnalytic1
                End If
            ElseIf SyntAcc1Row.Analytic2 Then
                SyntAcc1Type = Common.CommonConst.AccType.OnlyAnalytic2
            Else
                SyntAcc1Type = Common.CommonConst.AccType.SyntAcc
            End If
        End If


        ' Each branch asks a remains provider for the first account at BeginDate, turning on only
        ' the breakdowns the type needs. SyntAccBalanceTypes is "2" for off-balance accounts and
        ' "1" otherwise, and null rows are not requested.
        Select Case SyntAcc1Type
            Case Common.CommonConst.AccType.SyntAcc
                Dim dpSyntAccTabel As New List(Of BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow)
                ' Missing currency remains are passed as 0, while the NCC remains are passed as
                ' they are.
                dpSyntAccTabel = New BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider(BOS) With {.Date = BeginDate, .ReportCurrTypes = "3", .SyntAccBalanceTypes = If(SyntAcc1Row.OffBalance, "2", "1"), .AccountCode = SyntAccount1, .ShowLastLevel = True, .ShowNullRows = False}.Execute
                For Each DpSyntAccRow As BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow In dpSyntAccTabel
                    CalculateRemainsAndAddEntryRowForAccountsNetting(MemOrder, SyntAcc1Type, SyntAccount1, SyntAccount2, DpSyntAccRow.CurrCode, -1, "", "", "",
                                                                     If(DpSyntAccRow.RemDbCurr.HasValue, DpSyntAccRow.RemDbCurr.Value, 0), DpSyntAccRow.RemDbNCC,
                                                                     If(DpSyntAccRow.RemCrCurr.HasValue, DpSyntAccRow.RemCrCurr.Value, 0), DpSyntAccRow.RemCrNCC, TotalRemNCC)
                Next
            Case Common.CommonConst.AccType.OnlyIdent
                Dim DpPSRemPartnersTabel As New List(Of BusinessObjects.Reports.PartnersRemainsDataProvider.DataRow)
                ' Partner-only accounts use the partner remains provider, and each row supplies
                ' its PartID and PartCode to the entry.
                DpPSRemPartnersTabel = New BusinessObjects.Reports.PartnersRemainsDataProvider(BOS, False, Nothing) With {.Date = BeginDate, .ReportCurrTypes = "3", .SyntAccBalanceTypes = If(SyntAcc1Row.OffBalance, "2", "1"), .AccountCode = SyntAccount1, .ShowNullRows = False}.Execute
                For Each DpPSRemPartnerRow As BusinessObjects.Reports.PartnersRemainsDataProvider.DataRow In DpPSRemPartnersTabel
                    CalculateRemainsAndAddEntryRowForAccountsNetting(MemOrder, SyntAcc1Type, SyntAccount1, SyntAccount2, DpPSRemPartnerRow.CurrCode, DpPSRemPartnerRow.PartID, DpPSRemPartnerRow.PartCode, "", "",
                                                                     DpPSRemPartnerRow.RemDbCurr, DpPSRemPartnerRow.RemDbNCC, DpPSRemPartnerRow.RemCrCurr, DpPSRemPartnerRow.RemCrNCC, TotalRemNCC)
                Next
            Case Common.CommonConst.AccType.OnlyAnalytic1
                Dim DpAnalytic1RemTabel As New List(Of BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow)
                DpAnalytic1RemTabel = New BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider(BOS) With {.Date = BeginDate, .ReportCurrTypes = "3", .SyntAccBalanceTypes = If(SyntAcc1Row.OffBalance, "2", "1"), .AccountCode = SyntAccount1, .ShowNullRows = False, .ShowPartners = False, .ShowAnalytics1 = True, .ShowAnalytics2 = False}.Execute
                For Each DpAnalytic1RemRow As BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow In DpAnalytic1RemTabel
                    ' Rows whose Analytic1 flag is not set are skipped, so only rows carrying an
                    ' Analytic1 code are netted.
                    If DpAnalytic1RemRow.Analytic1 Then
                        With DpAnalytic1RemRow
                            CalculateRemainsAndAddEntryRowForAccountsNetting(MemOrder, SyntAcc1Type, SyntAccount1, SyntAccount2, .CurrCode, -1, "", .Analytic1Code, "", .RemDbCurr.GetValueOrDefault(), .RemDbNCC, .RemCrCurr.GetValueOrDefault(), .RemCrNCC, TotalRemNCC)
                        End With
                    End If
                Next
            Case Common.CommonConst.AccType.OnlyAnalytic2
                Dim DpAnalytic2RemTabel As New List(Of BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow)
                DpAnalytic2RemTabel = New BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider(BOS) With {.Date = BeginDate, .ReportCurrTypes = "3", .SyntAccBalanceTypes = If(SyntAcc1Row.OffBalance, "2", "1"), .AccountCode = SyntAccount1, .ShowNullRows = False, .ShowPartners = False, .ShowAnalytics1 = False, .ShowAnalytics2 = True}.Execute
                For Each DpAnalytic2RemRow As BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow In DpAnalytic2RemTabel
                    ' Same filter as the Analytic1 case, applied to the Analytic2 flag.
                    If DpAnalytic2RemRow.Analytic2 Then
                        With DpAnalytic2RemRow
                            CalculateRemainsAndAddEntryRowForAccountsNetting(MemOrder, SyntAcc1Type, SyntAccount1, SyntAccount2, .CurrCode, -1, "", "", .Analytic2Code, .RemDbCurr.GetValueOrDefault(), .RemDbNCC, .RemCrCurr.GetValueOrDefault(), .RemCrNCC, TotalRemNCC)
                        End With
                    End If
                Next
            Case Common.CommonConst.AccType.IdentAndAnalytic1
                Dim DpPAnalytic1RemTabel As New List(Of BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow)
                DpPAnalytic1RemTabel = New BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider(BOS) With {.Date = BeginDate, .ReportCurrTypes = "3", .SyntAccBalanceTypes = If(SyntAcc1Row.OffBalance, "2", "1"), .AccountCode = SyntAccount1, .ShowNullRows = False, .ShowPartners = True, .ShowAnalytics1 = True, .ShowAnalytics2 = False}.Execute
                For Each DpPAnalytic1RemRow As BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow In DpPAnalytic1RemTabel
                    ' Partner plus Analytic1: the row's partner and Analytic1 code are both passed
                    ' on, and rows without Analytic1 are skipped.
                    If DpPAnalytic1RemRow.Analytic1 Then
                        With DpPAnalytic1RemRow
                            CalculateRemainsAndAddEntryRowForAccountsNetting(MemOrder, SyntAcc1Type, SyntAccount1, SyntAccount2, .CurrCode, .PartID, .PartCode, .Analytic1Code, "", .RemDbCurr.GetValueOrDefault(), .RemDbNCC, .RemCrCurr.GetValueOrDefault(), .RemCrNCC, TotalRemNCC)
                        End With
                    End If
                Next
            Case Common.CommonConst.AccType.IdentAndAnalytic2
                Dim DpPAnalytic2RemTabel As New List(Of BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow)
                DpPAnalytic2RemTabel = New BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider(BOS) With {.Date = BeginDate, .ReportCurrTypes = "3", .SyntAccBalanceTypes = If(SyntAcc1Row.OffBalance, "2", "1"), .AccountCode = SyntAccount1, .ShowNullRows = False, .ShowPartners = True, .ShowAnalytics1 = False, .ShowAnalytics2 = True}.Execute
                For Each DpPAnalytic2RemRow As BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow In DpPAnalytic2RemTabel
                    ' Partner plus Analytic2: the row's partner and Analytic2 code are both passed
                    ' on, and rows without Analytic2 are skipped.
                    If DpPAnalytic2RemRow.Analytic2 Then
                        With DpPAnalytic2RemRow
                            CalculateRemainsAndAddEntryRowForAccountsNetting(MemOrder, SyntAcc1Type, SyntAccount1, SyntAccount2, .CurrCode, .PartID, .PartCode, "", .Analytic2Code, .RemDbCurr.GetValueOrDefault(), .RemDbNCC, .RemCrCurr.GetValueOrDefault(), .RemCrNCC, TotalRemNCC)
                        End With

                    End If
                Next
            Case Common.CommonConst.AccType.Analytic1AndAnalytic2
                Dim DpA1A2RemTabel As New List(Of BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow)
                DpA1A2RemTabel = New BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider(BOS) With {.Date = BeginDate, .ReportCurrTypes = "3", .SyntAccBalanceTypes = If(SyntAcc1Row.OffBalance, "2", "1"), .AccountCode = SyntAccount1, .ShowNullRows = False, .ShowPartners = False, .ShowAnalytics1 = True, .ShowAnalytics2 = True}.Execute
                For Each DpA1A2RemRow As BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow In DpA1A2RemTabel
                    ' Both analytic flags must be set on a row, because the lookup for the second
                    ' account needs both codes.
                    If DpA1A2RemRow.Analytic1 AndAlso DpA1A2RemRow.Analytic2 Then
                        With DpA1A2RemRow
                            CalculateRemainsAndAddEntryRowForAccountsNetting(MemOrder, SyntAcc1Type, SyntAccount1, SyntAccount2, .CurrCode, -1, "", .Analytic1Code, .Analytic2Code, .RemDbCurr.GetValueOrDefault(), .RemDbNCC, .RemCrCurr.GetValueOrDefault(), .RemCrNCC, TotalRemNCC)
                        End With

                    End If
                Next
            Case Common.CommonConst.AccType.IdentAnalytic1AndAnalytic2
                Dim DpPA1A2RemTabel As New List(Of BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow)
                DpPA1A2RemTabel = New BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider(BOS) With {.Date = BeginDate, .ReportCurrTypes = "3", .SyntAccBalanceTypes = If(SyntAcc1Row.OffBalance, "2", "1"), .AccountCode = SyntAccount1, .ShowNullRows = False, .ShowPartners = True, .ShowAnalytics1 = True, .ShowAnalytics2 = True}.Execute
                For Each DpPA1A2RemRow As BusinessObjects.Reports.SyntheticAccountsRemainsDataProvider.DataRow In DpPA1A2RemTabel
                    ' Only rows carrying both analytic codes are used; the row's partner is passed
                    ' as well.
                    If DpPA1A2RemRow.Analytic1 AndAlso DpPA1A2RemRow.Analytic2 Then
                        With DpPA1A2RemRow
                            CalculateRemainsAndAddEntryRowForAccountsNetting(MemOrder, SyntAcc1Type, SyntAccount1, SyntAccount2, .CurrCode, .PartID, .PartCode, .Analytic1Code, .Analytic2Code, .RemDbCurr.GetValueOrDefault(), .RemDbNCC, .RemCrCurr.GetValueOrDefault(), .RemCrNCC, TotalRemNCC)
                        End With
                    End If
                Next
        End Select
        ' A zero total means no entry was created, or the created entries' NCC sums added up to
        ' zero, so the netting is rejected and no window opens.
        If TotalRemNCC = 0 Then
            Throw New ASException(BusinessObjects.Resources.Resources.NotValidAccNetting)
        End If
        ' The document sum equals the total of the entries' NCC sums.
        MemOrder.Summ = TotalRemNCC
        ' The current-date option is switched off, and the document already carries BeginDate from
        ' the dialog.
        Dim ACWin As New MemOrderWindow() With {.IsSetCurrentDateWhenNewCreating = False, .Doc = MemOrder}
        ACWin.Show(False)

    End Sub

    ''' <summary>
    ''' Checks a dialog in which each editable field has a companion checkbox named after it with
    ''' the suffix "Chb". It returns at the first checked box. It throws when none are checked, and
    ''' also when the list is empty.
    ''' </summary>
    Friend Sub GroupEditDialogValidation(ByVal dialog As QuataVik.Core.UI.DialogWindow, ByVal controls As List(Of String))
        For Each control As String In controls
            If CBool(dialog.Value(control & "Chb")) Then Return
        Next
        Throw New ASException(QuataVik.Core.Resources.NoFieldEditDemand)
    End Sub

    ''' <summary>
    ''' Handles one remains row of the first account. It turns that row into a signed balance, reads
    ''' the second account's balance for the same currency, partner and analytics, and adds a
    ''' netting entry when the balances offset each other.
    ''' </summary>
    Private Sub CalculateRemainsAndAddEntryRowForAccountsNetting(ByVal mDocMemOrder As BusinessObjects.MemOrder, ByVal AccType As BusinessObjects.Common.CommonConst.AccType, ByVal SyntAccount1 As String, _
       ByVal SyntAccount2 As String, ByVal CurrCode As String, ByVal PartID As Integer, ByVal PartCode As String, ByVal Analytic1Code As String, ByVal Analytic2Code As String, _
       ByVal SyntAccount1RemDbCurr As Decimal, ByVal SyntAccount1RemDbNCC As Decimal, ByVal SyntAccount1RemCrCurr As Decimal, ByVal SyntAccount1RemCrNCC As Decimal, ByRef TotalRemNCC As Decimal)
        ' The second account's remain is read at the document date, which the caller set to
        ' BeginDate.
        Dim RemDate As DateTime = mDocMemOrder.DocDate
        Dim IsCreateEntryRow As Boolean = False
        Dim EntryRowSumNCC As Decimal = 0, SyntAcc1RemCurr As Decimal = 0, SyntAcc1RemNCC As Decimal = 0
        Dim SyntAcc2RemCurr As Decimal = 0, SyntAcc2RemNCC As Decimal = 0
        Dim EntryRowSyntAccDb As String = "", EntryRowSyntAccCr As String = ""
        ' Debit balances become positive and credit balances negative. The debit side is chosen
        ' only when its currency amount is above zero. For example, RemDbCurr 0, RemCrCurr 150 and
        ' RemCrNCC 150 give -150 and -150.
        If SyntAccount1RemDbCurr > 0 Then
            SyntAcc1RemCurr = SyntAccount1RemDbCurr
            SyntAcc1RemNCC = SyntAccount1RemDbNCC
        Else
            SyntAcc1RemCurr = -SyntAccount1RemCrCurr
            SyntAcc1RemNCC = -SyntAccount1RemCrNCC
        End If
        ' Dimensions that the account type does not use are passed as -1 for the partner and ""
        ' for analytics. If a call leaves both output values at 0, no entry is made.
        Select Case AccType
            Case BusinessObjects.Common.CommonConst.AccType.SyntAcc
                BOS.CS.GetRemByAccount(SyntAccount2, CurrCode, RemDate, SyntAcc2RemCurr, SyntAcc2RemNCC)
            Case BusinessObjects.Common.CommonConst.AccType.OnlyIdent
                BOS.CS.GetRemByPartner(SyntAccount2, PartID, CurrCode, RemDate, SyntAcc2RemCurr, SyntAcc2RemNCC)
            Case BusinessObjects.Common.CommonConst.AccType.OnlyAnalytic1
                BOS.CS.GetRemByPartAndAnalytics(SyntAccount2, -1, Analytic1Code, "", CurrCode, RemDate, SyntAcc2RemCurr, SyntAcc2RemNCC)
            Case BusinessObjects.Common.CommonConst.AccType.OnlyAnalytic2
                BOS.CS.GetRemByPartAndAnalytics(SyntAccount2, -1, "", Analytic2Code, CurrCode, RemDate, SyntAcc2RemCurr, SyntAcc2RemNCC)
            Case BusinessObjects.Common.CommonConst.AccType.IdentAndAnalytic1
                BOS.CS.GetRemByPartAndAnalytics(SyntAccount2, PartID, Analytic1Code, "", CurrCode, RemDate, SyntAcc2RemCurr, SyntAcc2RemNCC)
            Case BusinessObjects.Common.CommonConst.AccType.IdentAndAnalytic2
                BOS.CS.GetRemByPartAndAnalytics(SyntAccount2, PartID, "", Analytic2Code, CurrCode, RemDate, SyntAcc2RemCurr, SyntAcc2RemNCC)
            Case BusinessObjects.Common.CommonConst.AccType.Analytic1AndAnalytic2
                BOS.CS.GetRemByPartAndAnalytics(SyntAccount2, -1, Analytic1Code, Analytic2Code, CurrCode, RemDate, SyntAcc2RemCurr, SyntAcc2RemNCC)
            Case BusinessObjects.Common.CommonConst.AccType.IdentAnalytic1AndAnalytic2
                BOS.CS.GetRemByPartAndAnalytics(SyntAccount2, PartID, Analytic1Code, Analytic2Code, CurrCode, RemDate, SyntAcc2RemCurr, SyntAcc2RemNCC)

        End Select
        ' An entry is made only when the currency balances have opposite signs. The account
        ' holding the credit (negative) balance is debited and the other account is credited. For
        ' example, first account -300 and second +200 give debit first, credit second. Equal
        ' signs, or a zero first balance, add nothing.
        If SyntAcc2RemCurr <> 0 Then
            If SyntAcc2RemCurr > 0 AndAlso SyntAcc1RemCurr < 0 Then
                IsCreateEntryRow = True : EntryRowSyntAccDb = SyntAccount1 : EntryRowSyntAccCr = SyntAccount2
            ElseIf SyntAcc2RemCurr < 0 AndAlso SyntAcc1RemCurr > 0 Then
                IsCreateEntryRow = True : EntryRowSyntAccDb = SyntAccount2 : EntryRowSyntAccCr = SyntAccount1
            End If

            If IsCreateEntryRow Then
                ' The NCC sum is the smaller absolute balance, so neither account is driven past
                ' zero; -300 against 200 gives 200. The currency sum is taken the same way from
                ' the currency balances, so the two minimums may come from different accounts.
                EntryRowSumNCC = If(Math.Abs(SyntAcc1RemNCC) > Math.Abs(SyntAcc2RemNCC), Math.Abs(SyntAcc2RemNCC), Math.Abs(SyntAcc1RemNCC))
                ' Both sides share the same partner, analytics and currency, and only the account
                ' codes differ, so each entry moves the amount within one breakdown.
                mDocMemOrder.AddNewEntry(New BusinessObjects.EntriesEngine.EntriesRow(mDocMemOrder) With {.SyntAccountCodeDb = EntryRowSyntAccDb, .PartCodeDb = PartCode, .PartDbID = PartID, .Analytic1CodeDb = Analytic1Code, .Analytic2CodeDb = Analytic2Code, .CurrCodeDb = CurrCode,
                                                                                                      .SyntAccountCodeCr = EntryRowSyntAccCr, .PartCodeCr = PartCode, .PartCrID = PartID, .Analytic1CodeCr = Analytic1Code, .Analytic2CodeCr = Analytic2Code, .CurrCodeCr = CurrCode,
                                                                                                      .SummNCC = EntryRowSumNCC, .SummCurr = If(Math.Abs(SyntAcc1RemCurr) > Math.Abs(SyntAcc2RemCurr), Math.Abs(SyntAcc2RemCurr), Math.Abs(SyntAcc1RemCurr)), .Comment = mDocMemOrder.Comment})
                ' Accumulates into the caller's total through ByRef; the caller later requires
                ' this total to be non-zero.
                TotalRemNCC = TotalRemNCC + EntryRowSumNCC
            End If
        End If
    End Sub
End Module
