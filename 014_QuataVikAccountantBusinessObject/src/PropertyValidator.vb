' Checks codes typed into editors against directory caches and server lookups, and reports a
' failure by setting the caller's DevExpress ErrorInfo to Critical with a formatted resource
' message. Each shared method writes to info only when a check fails, so a valid value leaves info
' as the caller passed it. Where a method has several checks, they are chained with ElseIf, so
' only the first failure is reported. The optional checkRelevance flag is passed unchanged to the
' cache lookup. ValidateEntriesCell picks its check from which entries column is being edited, and
' skips the check when that column's pattern makes the cell read-only.
Imports System.Collections.ObjectModel
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports DevExpress.XtraEditors.DXErrorProvider
Imports QuataVik.Core

Public Class PropertyValidator
    ''' <summary>
    ''' A Nothing result from the services cache means the code is unknown, or is filtered out when
    ''' checkRelevance is True; the other single-lookup validators below follow the same shape.
    ''' </summary>
    Public Shared Sub ValidateService(ByVal bos As BusinessObjectsServer, ByVal value As String, ByVal info As ErrorInfo, Optional ByVal checkRelevance As Boolean = True)
        If bos.Cache.Services.GetServiceByCode(value, checkRelevance) Is Nothing Then
            info.ErrorType = ErrorType.Critical
            info.ErrorText = String.Format(Resources.Resources.ServiceNotExist, value)
        End If
    End Sub

    Public Shared Sub ValidateMaterial(ByVal bos As BusinessObjectsServer, ByVal value As String, ByVal info As ErrorInfo, Optional ByVal checkRelevance As Boolean = True)
        If bos.Cache.Materials.GetMaterialByCode(value, checkRelevance) Is Nothing Then
            info.ErrorType = ErrorType.Critical
            info.ErrorText = String.Format(Resources.Resources.MaterialNotExist, value)
        End If
    End Sub

    ''' <summary>
    ''' Asks the server service whether the inventory number exists; this check has no relevance
    ''' flag.
    ''' </summary>
    Public Shared Sub ValidateInvNumCode(ByVal bos As BusinessObjectsServer, ByVal value As String, ByVal info As ErrorInfo)
        If Not bos.CS.FAInvNumExists(value) Then
            info.ErrorType = ErrorType.Critical
            info.ErrorText = String.Format(Resources.Resources.FAInvNumNotExist, value)
        End If
    End Sub
    ''' <summary>
    ''' Runs two stages. InvNum is built only after the number is known to exist, so its ID is never
    ''' resolved for an unknown code; an existing number then also needs its latest state to be "4".
    ''' </summary>
    Public Shared Sub ValidateFoldOffInvNumCode(ByVal bos As BusinessObjectsServer, ByVal value As String, ByVal info As ErrorInfo)
        If Not bos.CS.FAInvNumExists(value) Then
            info.ErrorType = ErrorType.Critical
            info.ErrorText = String.Format(Resources.Resources.FAInvNumNotExist, value)
        Else
            Dim invNum = New InvNum(bos, value)
            ' The state is compared as the text "4", so a value that differs only by padding would
            ' not match.
            If bos.CS.GetFAInvNumLastState(invNum.InvNumID).State <> "4" Then
                info.ErrorType = ErrorType.Critical
                info.ErrorText = String.Format(Resources.Resources.FAFoldOffInvNumNotExist, value)
            End If
        End If
    End Sub

    Public Shared Sub ValidateEmployeeCode(ByVal bos As BusinessObjectsServer, ByVal value As String, ByVal info As ErrorInfo, Optional ByVal checkRelevance As Boolean = True)
        If bos.Cache.Employees.GetEmployeeByCode(value, checkRelevance) Is Nothing Then
            info.ErrorType = ErrorType.Critical
            info.ErrorText = String.Format(Resources.Resources.EmployeeNotExist, value)
        End If
    End Sub

    ''' <summary>
    ''' The returned row is used without a Nothing check, and an unknown code is recognised by a
    ''' blank Code field instead.
    ''' </summary>
    Public Shared Sub ValidateNonSystemFHCode(ByVal bos As BusinessObjectsServer, ByVal value As String, ByVal info As ErrorInfo)
        Dim fh As WFeesHoldsRow = bos.CS.GetFeeHoldProperties(value, False)
        If String.IsNullOrWhiteSpace(fh.Code) Then
            info.ErrorType = ErrorType.Critical
            info.ErrorText = String.Format(Resources.Resources.WgNoSuchFeeHoldCode, value)
        ElseIf fh.FeeHoldType = CStr(FeeHoldType.sSystemFeesHolds) Then
            info.ErrorType = ErrorType.Critical
            info.ErrorText = Resources.Resources.FeeHoldValidate
        End If
    End Sub

    Public Shared Sub ValidateStorage(ByVal bos As BusinessObjectsServer, ByVal value As String, ByVal info As ErrorInfo, Optional ByVal checkRelevance As Boolean = True)
        If bos.Cache.Storages.GetStorageByCode(value, checkRelevance) Is Nothing Then
            info.ErrorType = ErrorType.Critical
            info.ErrorText = String.Format(Resources.Resources.StorageNotExist, value)
        End If
    End Sub

    ''' <summary>
    ''' Departments are looked up in the generic code/caption cache under the key "DEPARTMENTS", not
    ''' in a dedicated cache.
    ''' </summary>
    Public Shared Sub ValidateDepartment(ByVal bos As BusinessObjectsServer, ByVal value As String, ByVal info As ErrorInfo, Optional ByVal checkRelevance As Boolean = True)
        If bos.Cache.CodeCaptionCache("DEPARTMENTS").GetRowByCode(value, checkRelevance) Is Nothing Then
            info.ErrorType = ErrorType.Critical
            info.ErrorText = String.Format(Resources.Resources.WGDepIsMissing, value)
        End If
    End Sub

    ''' <summary>
    ''' Separates a missing account from an existing non-leaf account and gives each its own
    ''' message; only leaf accounts pass.
    ''' </summary>
    Public Shared Sub ValidateLeafAccount(ByVal bos As BusinessObjectsServer, ByVal value As String, ByVal info As ErrorInfo, Optional ByVal checkRelevance As Boolean = True)
        Dim account As AccountsCacheRow = bos.Cache.Accounts.GetAccountByCode(value, checkRelevance)
        If account Is Nothing Then
            info.ErrorType = ErrorType.Critical
            info.ErrorText = String.Format(Resources.Resources.ValueDoesNotExistInTheListWithName, Core.Resources.Account, value, Resources.Resources.ChartOfAccount)
        ElseIf Not account.Leaf Then
            info.ErrorType = ErrorType.Critical
            ' ErrEntEnAccIsAccumulate takes the value first and the "Account" label second, which
            ' is the reverse of the other two messages here; keep this order if the resource text
            ' is edited.
            info.ErrorText = String.Format(Resources.Resources.ErrEntEnAccIsAccumulate, value, Core.Resources.Account, Resources.Resources.ChartOfAccount)
        End If
    End Sub

    Public Shared Sub ValidateAccount(ByVal bos As BusinessObjectsServer, ByVal value As String, ByVal info As ErrorInfo, Optional ByVal checkRelevance As Boolean = True)
        If bos.Cache.Accounts.GetAccountByCode(value, checkRelevance) Is Nothing Then
            info.ErrorType = ErrorType.Critical
            info.ErrorText = String.Format(Resources.Resources.ValueDoesNotExistInTheListWithName, Core.Resources.Account, value, Resources.Resources.ChartOfAccount)
        End If
    End Sub

    ''' <summary>
    ''' Requires, in this order, that the account exists, is a leaf, and has Ident set. A leaf
    ''' account without Ident fails on the third branch.
    ''' </summary>
    Public Shared Sub ValidateByPartAccount(ByVal bos As BusinessObjectsServer, ByVal value As String, ByVal info As ErrorInfo, Optional ByVal checkRelevance As Boolean = True)
        Dim accountRow As AccountsCacheRow = bos.Cache.Accounts.GetAccountByCode(value, checkRelevance)
        If accountRow Is Nothing Then
            info.ErrorType = ErrorType.Critical
            info.ErrorText = String.Format(Resources.Resources.ValueDoesNotExistInTheListWithName, Core.Resources.Account, value, Resources.Resources.ChartOfAccount)
        ElseIf Not accountRow.Leaf Then
            info.ErrorType = ErrorType.Critical
            info.ErrorText = String.Format(Resources.Resources.ErrEntEnAccIsAccumulate, value, Core.Resources.Account, Resources.Resources.ChartOfAccount)
        ElseIf Not accountRow.Ident Then
            info.ErrorType = ErrorType.Critical
            info.ErrorText = String.Format(Resources.Resources.ErrEntEnAccHavntPartIdent, Core.Resources.Account, value, Resources.Resources.ChartOfAccount)

        End If
    End Sub
    Public Shared Sub ValidatePartner(ByVal bos As BusinessObjectsServer, ByVal value As String, ByVal info As ErrorInfo, Optional ByVal checkRelevance As Boolean = True)
        If bos.Cache.Partners.GetPartnerByCode(value, checkRelevance) Is Nothing Then
            info.ErrorType = ErrorType.Critical
            info.ErrorText = String.Format(Resources.Resources.PartnerCodeIsNotExist, value)
        End If
    End Sub

    ''' <summary>
    ''' Analytic group 1 and group 2 have separate cache accessors, so each has its own validator
    ''' and message.
    ''' </summary>
    Public Shared Sub ValidateAnalytic1(ByVal bos As BusinessObjectsServer, ByVal value As String, ByVal info As ErrorInfo, Optional ByVal checkRelevance As Boolean = True)
        If bos.Cache.AnalyticGroup1().GetAnalyticGroup1ByCode(value, checkRelevance) Is Nothing Then
            info.ErrorType = ErrorType.Critical
            info.ErrorText = String.Format(Resources.Resources.Analytic1CodeIsNotExist, value)
        End If
    End Sub
    Public Shared Sub ValidateAnalytic2(ByVal bos As BusinessObjectsServer, ByVal value As String, ByVal info As ErrorInfo, Optional ByVal checkRelevance As Boolean = True)
        If bos.Cache.AnalyticGroup2().GetAnalyticGroup2ByCode(value, checkRelevance) Is Nothing Then
            info.ErrorType = ErrorType.Critical
            info.ErrorText = String.Format(Resources.Resources.Analytic2CodeIsNotExist, value)
        End If
    End Sub
    ''' <summary>
    ''' Content selects the column under validation. The remaining optional arguments carry the
    ''' row's other field values and their patterns, and each case reads only the ones it needs. A
    ''' Content value with no matching case leaves info untouched.
    ''' </summary>
    Public Shared Sub ValidateEntriesCell(ByVal bos As BusinessObjectsServer, ByVal Content As EntriesDropDownContent, ByVal info As ErrorInfo, Optional ByVal Account As String = "",
                                          Optional ByVal AccountPat As String = "", Optional ByVal PartnerCode As String = "", Optional ByVal PartnerPat As String = "",
                                          Optional ByVal CurrencyCode As String = "", Optional ByVal CurrencyPat As String = "", Optional ByVal Analytic1Code As String = "",
                                          Optional ByVal Analytic1Pat As String = "", Optional ByVal Analytic2Code As String = "", Optional ByVal Analytic2Pat As String = "",
                                          Optional ByVal checkRelevance As Boolean = True)


        Select Case Content
            Case EntriesDropDownContent.Acc
                Dim parseResult = New AccountPatternParseResult
                ' The -1 argument is passed straight to the parser. The subaccount check runs only
                ' for the Account_Question pattern type, and AndAlso keeps IsSubAccount from being
                ' called for any other type.
                If PatternFormulaCalculator.ParseAccountExpression(AccountPat, -1, parseResult) = AccountPatternType.Account_Question _
                    AndAlso Not bos.CS.IsSubAccount(Account, parseResult.RootAccount) Then
                    info.ErrorType = ErrorType.Critical
                    info.ErrorText = Resources.Resources.SyntheticSubAccountAndParentAccountCodesInconsistency
                End If
                ' This guard runs the list check only when the pattern check above did not fail.
                ' It also skips the list check when the caller passes info with text already set.
                ' VB treats a Nothing ErrorText as equal to "".
                If info.ErrorText = "" Then

                    ' With FilterOnAccPart off, the candidate list comes from cached leaf accounts
                    ' filtered by currency. A blank PartnerCode limits it to accounts without
                    ' partner identification, and a PartnerCode such as "P01" limits it to
                    ' accounts with partner identification.
                    If Not bos.Params.FilterOnAccPart Then
                        Dim accounts As ReadOnlyCollection(Of AccountsCacheRow) = bos.Cache.Accounts.GetList(ChartOfAccountsNodeType.Leaf, If(String.IsNullOrWhiteSpace(PartnerCode), ChartOfAccountsPartnerIdentType.AllExceptPartnerIdent, ChartOfAccountsPartnerIdentType.PartnerIdent), "", CurrencyCode, checkRelevance, True)
                        ' An empty candidate list and an account missing from the list give the
                        ' same message.
                        If accounts.Count = 0 Then
                            info.ErrorType = ErrorType.Critical
                            info.ErrorText = "Invalid Account!"
                        ElseIf Not ((From t In accounts Select t.Acc).Count(Function(Acc) Acc = Account.TrimEnd) > 0) Then
                            info.ErrorType = ErrorType.Critical
                            info.ErrorText = "Invalid Account!"
                        End If
                    Else
                        ' With FilterOnAccPart on, the provider lists leaf accounts compatible
                        ' with both the row's partner and its currency. The account argument is
                        ' blank because accounts are what is being listed.
                        Dim Accs As List(Of AccountsPartnersCurrenciesRow) = New AccountsPartnersCurrenciesDataProvider(bos, Content, ChartOfAccountsNodeType.Leaf, ChartOfAccountsPartnerIdentType.All, "", PartnerCode, CurrencyCode, False).Execute(Nothing)
                        If Accs.Count = 0 Then
                            info.ErrorType = ErrorType.Critical
                            info.ErrorText = "Invalid Account!"
                        ElseIf Not ((From t In Accs Select t.Acc).Count(Function(Acc) Acc = Account.TrimEnd) > 0) Then
                            info.ErrorType = ErrorType.Critical
                            info.ErrorText = "Invalid Account!"
                        End If
                    End If
                End If

            ' The currency pattern is parsed only for its IsReadOnly flag; a read-only cell is not
            ' checked at all.
            Case EntriesDropDownContent.Currency
                Dim accParseResult As CurPatternParseResult = New CurPatternParseResult
                PatternFormulaCalculator.ParseCurExpression(CurrencyPat, -1, accParseResult)
                If Not accParseResult.IsReadOnly Then
                    ' With no account on the row, the only requirement is that the currency exists
                    ' in the currencies cache.
                    If String.IsNullOrWhiteSpace(Account) Then
                        If bos.Cache.Currencies().GetCurrencyByCode(CurrencyCode, checkRelevance) Is Nothing Then
                            info.ErrorType = ErrorType.Critical
                            info.ErrorText = "Invalid currency code!"
                        End If
                    Else
                        ' With an account present, the provider lists the currencies allowed for
                        ' that account and partner, with the currency slot left blank.
                        Dim curs As List(Of AccountsPartnersCurrenciesRow) = New AccountsPartnersCurrenciesDataProvider(bos, Content, ChartOfAccountsNodeType.Leaf, ChartOfAccountsPartnerIdentType.All, Account, PartnerCode, "", False).Execute(Nothing)
                        If curs.Count = 0 Then
                            info.ErrorType = ErrorType.Critical
                            info.ErrorText = "Invalid currency code!"
                        ElseIf Not ((From t In curs Select t.Curr).Count(Function(Curr) Curr = CurrencyCode.LeftAlign(3)) > 0) Then
                            info.ErrorType = ErrorType.Critical
                            info.ErrorText = "Invalid currency code!"
                        End If
                    End If
                End If

            Case EntriesDropDownContent.Partner
                Dim accParseResult As PartnerPatternParseResult = New PartnerPatternParseResult
                PatternFormulaCalculator.ParsePartnerExpression(PartnerPat, -1, accParseResult)
                ' Unlike the analytic cases, a blank partner code is still looked up here and will
                ' fail unless the cache accepts it.
                If Not accParseResult.IsReadOnly Then
                    If Not bos.Params.FilterOnAccPart Then
                        If bos.Cache.Partners().GetPartnerByCode(PartnerCode.TrimEnd, checkRelevance) Is Nothing Then
                            info.ErrorType = ErrorType.Critical
                            info.ErrorText = "Invalid partner code!"
                        End If
                    Else
                        ' With FilterOnAccPart on, the provider lists the partners allowed for the
                        ' row's account and currency. A partner code is valid only when it matches
                        ' one of them after trailing spaces are removed.
                        Dim partners As List(Of AccountsPartnersCurrenciesRow) = New AccountsPartnersCurrenciesDataProvider(bos, Content, ChartOfAccountsNodeType.Leaf, ChartOfAccountsPartnerIdentType.All, Account, "", CurrencyCode, False).Execute(Nothing)
                        If partners.Count = 0 Then
                            info.ErrorType = ErrorType.Critical
                            info.ErrorText = "Invalid partner code!"
                        ElseIf Not ((From t In partners Select t.Partner).Count(Function(Partner) Partner = PartnerCode.TrimEnd) > 0) Then
                            info.ErrorType = ErrorType.Critical
                            info.ErrorText = "Invalid partner code!"
                        End If
                    End If
                End If

            Case EntriesDropDownContent.AnalyticGroup1
                Dim parseResult = New AnalyticPatternParseResult
                PatternFormulaCalculator.ParseAnalyticExpression(Analytic1Pat, -1, parseResult)
                ' A blank analytic code passes without a lookup. Only a non-blank code in an
                ' editable cell must exist in the group 1 cache.
                If Not parseResult.IsReadOnly AndAlso Not String.IsNullOrWhiteSpace(Analytic1Code) Then
                    If bos.Cache.AnalyticGroup1().GetAnalyticGroup1ByCode(Analytic1Code.TrimEnd, checkRelevance) Is Nothing Then
                        info.ErrorType = ErrorType.Critical
                        info.ErrorText = "Invalid analytic1 code!"
                    End If
                End If

            Case EntriesDropDownContent.AnalyticGroup2
                Dim parseResult = New AnalyticPatternParseResult
                PatternFormulaCalculator.ParseAnalyticExpression(Analytic2Pat, -1, parseResult)
                ' Mirrors the group 1 case, using the Analytic2 pattern, the Analytic2 code and
                ' the group 2 cache.
                If Not parseResult.IsReadOnly AndAlso Not String.IsNullOrWhiteSpace(Analytic2Code) Then
                    If bos.Cache.AnalyticGroup2().GetAnalyticGroup2ByCode(Analytic2Code.TrimEnd, checkRelevance) Is Nothing Then
                        info.ErrorType = ErrorType.Critical
                        info.ErrorText = "Invalid analytic2 code!"
                    End If
                End If
        End Select
    End Sub

End Class
