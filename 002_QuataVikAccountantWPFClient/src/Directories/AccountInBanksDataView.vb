' Lets the user edit one user's work period and per-user document defaults, and lets the user
' list, edit, delete and export bank settlement accounts. DocDefaultValuesWindow builds its form
' in Invoke, loading each control from BOS.Params() for the chosen user id, and writes the values
' back in one transaction when its WindowValidation event fires. AccountInBanksDataView supplies
' the grid columns, default sort, permissions and drop-down members for the settlement-account
' directory, and sends Add, CreateCopy, Edit and View to its private AccountInBanksEditDialog.
' That dialog fills its controls from the focused grid row, then on validation calls the
' provider's Add or Edit inside a transaction and refreshes the grid rows keyed by settlement
' account and currency.
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core.UI
Imports QuataVik.Core.UI.Directories
Imports QuataVik.Accountant.BusinessObjects.Common
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.LayoutControl
Imports QuataVik.Accountant.WPFClient.DirectoriesInner
Imports CoreResources = QuataVik.Core.Resources
Imports AccountantResources = QuataVik.Accountant.BusinessObjects.Resources.Resources

Namespace Directories

''' <summary>
''' Per-user options dialog; every setting it shows or saves is read from or written to BOS.Params()
''' under mUserId, not under the logged-in user.
''' </summary>
Public Class DocDefaultValuesWindow
    Inherits DialogWindow
    ''' <summary>
    ''' Editor fields are only assigned in Invoke, so the validation handler relies on Invoke having
    ''' built the form first.
    ''' </summary>
    Dim DD_Storage As DropDownControl
    Dim DD_Cash As DropDownControl
    Dim CK_ForETLExport As CheckEditExt
    Dim DD_Buyer As DropDownControl
    Dim DE_DateBegin As DateEditControl
    Dim DE_DateEnd As DateEditControl
    Dim CK_SaveDocBeforePrintCheck As CheckEditExt
    Dim DD_ASECRCheckItemCode As DropDownControl
    Dim DD_ASECRCheckItemName As DropDownControl
    Dim CK_AllowEditDirectoriesCodes As CheckEditExt
    Dim CK_AllowGroupDelete As CheckEditExt
    Dim mUserName As String
    ''' <summary>
    ''' Index passed to every BOS.Params() per-user property, both when loading the controls and
    ''' when saving them.
    ''' </summary>
    Dim mUserId As Short

    ''' <summary>
    ''' Only stores the target user and sets the caption from the user name and the database name;
    ''' no controls exist until Invoke runs.
    ''' </summary>
    Public Sub New(UserName As String, UserId As Short)
        MyBase.New(Nothing)
        mUserName = UserName
        mUserId = UserId
        Caption = String.Format(CoreResources.UserDocOptions, UserName, BOS.DatabaseName)
    End Sub

    ''' <summary>
    ''' Builds the layout, preloads every control with the stored value for mUserId, then returns
    ''' the modal result from ShowDialog.
    ''' </summary>
    Friend Function Invoke() As Boolean?
        Name = "UsersOptions"
        HelpId = "AdminTools_Users"
        ' The outer group holds the work-period row and the default-values box; the ECR and
        ' settings boxes below are added with a Nothing parent instead.
        Dim mainGroup = AddVerticalLayoutGroup(Nothing, LayoutGroupView.Group, "")
        Dim WorkPeriodGroup = AddHorizontalLayoutGroup(mainGroup, LayoutGroupView.Group, "")
        ' Only the begin editor carries the work-period label; the end editor gets an empty label
        ' so both read as one range on a single horizontal row.
        DE_DateBegin = AddDateControl(WorkPeriodGroup, "DateBegin", CoreResources.OptionWorkPeriod, False, False, False)
        DE_DateBegin.EditValue = BOS.Params().DateBegin(mUserId)
        DE_DateEnd = AddDateControl(WorkPeriodGroup, "DateEnd", "", False, False, False)
        DE_DateEnd.EditValue = BOS.Params().DateEnd(mUserId)
        ' The special-date button is given both editors so it can set the begin and end of the
        ' period together.
        AddSpecialDateButton(WorkPeriodGroup, DE_DateBegin, DE_DateEnd)

        Dim defaultValuesGroup = AddVerticalLayoutGroup(mainGroup, LayoutGroupView.GroupBox, CoreResources.DefaultValues)
        With defaultValuesGroup
            .Orientation = System.Windows.Controls.Orientation.Vertical
            .HorizontalAlignment = System.Windows.HorizontalAlignment.Stretch
            .IsCollapsible = False
        End With
        DD_Storage = AddDropDownControl(defaultValuesGroup, "Storage", CoreResources.Storage, New StoragesDataView(), False, False, False, True, -1)
        ' Setting Code after the drop-down is created selects the stored default for this user;
        ' the same pattern repeats for cash, buyer and the ECR item fields.
        DD_Storage.Code = BOS.Params().DefaultStorage(mUserId)
        ' Cash choices come from a data view built with BOS.NCC.
        DD_Cash = AddDropDownControl(defaultValuesGroup, "Cash", AccountantResources.MTInvoiceRetailCash, New CashesDataView(BOS.NCC), False, False, False, True, -1)
        DD_Cash.Code = BOS.Params().DefaultCash(mUserId)
        DD_Buyer = AddDropDownControl(defaultValuesGroup, "Buyer", AccountantResources.MTInvoiceRetailBuyer, New PartnersDataView(ShowPartnersModeType.CodeCaption, True), False, False, False, True, -1)
        DD_Buyer.Code = BOS.Params().DefaultBuyer(mUserId)
        CK_ForETLExport = AddBooleanControl(defaultValuesGroup, "ForETLExport", CoreResources.ETLExportDefaultValue, False, False)
        CK_ForETLExport.IsChecked = BOS.Params().ForETLExportDefaultValue(mUserId)

        ' Unlike the default-values box, this box and the settings box can be collapsed by the
        ' user.
        Dim ECRCheckPropertyGroup = AddVerticalLayoutGroup(Nothing, LayoutGroupView.GroupBox, CoreResources.ECRCheckOptions)
        With ECRCheckPropertyGroup
            .Orientation = System.Windows.Controls.Orientation.Vertical
            .HorizontalAlignment = System.Windows.HorizontalAlignment.Stretch
            .IsCollapsible = True
        End With
        CK_SaveDocBeforePrintCheck = AddBooleanControl(ECRCheckPropertyGroup, "ECRCheck", AccountantResources.SaveDocBeforePrintECRCheck, False, False)
        CK_SaveDocBeforePrintCheck.IsChecked = BOS.Params().SaveDocBeforePrintECRCheck(mUserId)
        DD_ASECRCheckItemCode = AddDropDownControl(ECRCheckPropertyGroup, "ASECRCheckItemCode", CoreResources.ASECRCheckItemCode, New ASECRCheckItemCodesDataView(), True, False, False, True, -1)
        DD_ASECRCheckItemCode.Code = BOS.Params().ASECRCheckItemCode(mUserId)
        DD_ASECRCheckItemName = AddDropDownControl(ECRCheckPropertyGroup, "ASECRCheckItemName", CoreResources.ASECRCheckItemName, New ASECRCheckItemNamesDataView(), True, False, False, True, -1)
        DD_ASECRCheckItemName.Code = BOS.Params().ASECRCheckItemName(mUserId)

        Dim settingsGroup = AddVerticalLayoutGroup(Nothing, LayoutGroupView.GroupBox, CoreResources.Settings)
        With settingsGroup
            .Orientation = System.Windows.Controls.Orientation.Vertical
            .HorizontalAlignment = System.Windows.HorizontalAlignment.Stretch
            .IsCollapsible = True
            .IsCollapsed = False
        End With
        CK_AllowEditDirectoriesCodes = AddBooleanControl(settingsGroup, "AllowEditDirectoriesCodes", CoreResources.AllowEditCodeOfDirectories, False, False)
        CK_AllowEditDirectoriesCodes.IsChecked = BOS.Params().AllowEditCodeOfDirectories(mUserId)
        CK_AllowGroupDelete = AddBooleanControl(settingsGroup, "AllowDocsGroupDelete", AccountantResources.AllowGroupDelete, False, False)
        CK_AllowGroupDelete.IsChecked = BOS.Params().AllowGroupDelete(mUserId)

        Return MyBase.ShowDialog()
    End Function

    ''' <summary>
    ''' Runs when the dialog is confirmed; any exception is shown through Settings.ErrorHandler and
    ''' isValid is set to False, which keeps the dialog open.
    ''' </summary>
    Private Sub DocDefaultValuesWindow_WindowValidation(window As DialogWindow, args As DialogWindowValidationArgs) Handles Me.WindowValidation
        Try
            ' Period rule: both dates set means ValidateWrongPeriod checks the range; neither set
            ' means no period is stored. For example, a begin date with an empty end date falls
            ' into the ElseIf branch and raises ValidUserPeriod.
            If DE_DateBegin.EditValue.HasValue AndAlso DE_DateEnd.EditValue.HasValue Then
                Settings.ValidateWrongPeriod(DE_DateBegin.EditValue.Value, DE_DateEnd.EditValue.Value, True)
            ElseIf DE_DateBegin.EditValue.HasValue OrElse DE_DateEnd.EditValue.HasValue Then
                Throw New ASException(AccountantResources.ValidUserPeriod)
            End If

            ' All per-user values are written between BeginTrans and CommitTrans, and the order
            ' matches the form, period first and settings last.
            BOS.BeginTrans()
            With BOS.Params()
                .DateBegin(mUserId) = DE_DateBegin.EditValue
                .DateEnd(mUserId) = DE_DateEnd.EditValue

                .DefaultStorage(mUserId) = DD_Storage.Code
                .DefaultCash(mUserId) = DD_Cash.Code
                .DefaultBuyer(mUserId) = DD_Buyer.Code
                ' The checkbox states are read with .Value, so each one must hold True or False at
                ' save time.
                .ForETLExportDefaultValue(mUserId) = CK_ForETLExport.IsChecked.Value
                .SaveDocBeforePrintECRCheck(mUserId) = CK_SaveDocBeforePrintCheck.IsChecked.Value
                .ASECRCheckItemName(mUserId) = DD_ASECRCheckItemName.Code
                .ASECRCheckItemCode(mUserId) = DD_ASECRCheckItemCode.Code
                .AllowEditCodeOfDirectories(mUserId) = CK_AllowEditDirectoriesCodes.IsChecked.Value
                .AllowGroupDelete(mUserId) = CK_AllowGroupDelete.IsChecked.Value
            End With
            BOS.CommitTrans()

            ' The status bar shows the session's own work period, so it is refreshed only when the
            ' edited user is the one who is logged in.
            If mUserId = BOS.UserId Then
                Settings.HostingEnvironment.RefreshWorkPeriodStatusBar()
            End If
        Catch ex As Exception
            Settings.ErrorHandler(ex)
            args.isValid = False
        End Try
    End Sub
End Class

''' <summary>
''' Grid and drop-down source for bank settlement accounts. Rows are identified by settlement
''' account plus currency, not by the account alone.
''' </summary>
Public Class AccountInBanksDataView
    Inherits DataView(Of AccountInBanksRow, BusinessObjectsServer)

    ''' <summary>
    ''' The optional currency and banking-mode filters go straight to the data provider, and empty
    ''' strings are the defaults. The banking-mode column is shown only under the Georgian
    ''' localization.
    ''' </summary>
    Public Sub New(Optional CurrCode As String = "", Optional BankingMode As String = "")
        DataProvider = BOS.Data.GetAccountInBanksDataProvider(CurrCode, BankingMode)
        With Columns
            .Add("SettlAccount", CoreResources.SettlementAccount)
            .Add("Caption", CoreResources.Name)
            .Add("Curr", CoreResources.Curr)
            .Add("SyntAcc", CoreResources.Account)
            .Add("IsDefault", CoreResources.Fixed)
            .Add("NextNum", CoreResources.DocNextNumbers)
            If SettingsHelper.Localization = Localizations.Georgia Then
                .Add("BankingModeCaption", CoreResources.ElSupportSystem)
            End If
        End With
    End Sub

    Public Overrides Function Caption() As String
        Return CoreResources.AccountInBank
    End Function

    Public Overrides ReadOnly Property Name As String
        Get
            Return "AccountInBanks"
        End Get
    End Property

    Public Overrides ReadOnly Property HelpID As String
        Get
            Return "Accounting_Lists_AccountsInBank"
        End Get
    End Property

    ''' <summary>
    ''' Add, edit, delete, copy and export all depend on the inherited AllowOperation flag, while
    ''' viewing is always allowed.
    ''' </summary>
    Public Overrides ReadOnly Property AllowAdd As Boolean
        Get
            Return AllowOperation
        End Get
    End Property

    Public Overrides ReadOnly Property AllowEdit() As Boolean
        Get
            Return AllowOperation
        End Get
    End Property

    Public Overrides ReadOnly Property AllowView() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property AllowDelete() As Boolean
        Get
            Return AllowOperation
        End Get
    End Property

    Public Overrides ReadOnly Property AllowCreateCopy() As Boolean
        Get
            Return AllowOperation
        End Get
    End Property

    Public Overrides ReadOnly Property AllowExport() As Boolean
        Get
            Return AllowOperation
        End Get
    End Property

    ''' <summary>
    ''' Applies the default sort only when the panel has no sort yet, so a sort the user chose is
    ''' kept. Descending on IsDefault puts default accounts first, and ties are ordered by
    ''' settlement account.
    ''' </summary>
    Protected Overrides Sub BeforeLoadData(dvp As DataViewPanel)

        With dvp
            If Not .IsSorted Then
                .ColumnSortOrder("IsDefault") = DevExpress.Data.ColumnSortOrder.Descending
                .ColumnSortOrder("SettlAccount") = DevExpress.Data.ColumnSortOrder.Ascending
            End If
        End With

    End Sub

    ''' <summary>
    ''' Add, CreateCopy, Edit and View each build a fresh dialog; only the mode and the copy flag
    ''' differ.
    ''' </summary>
    Public Overrides Sub Add()
        Dim dlg As New AccountInBanksEditDialog(DialogWindowMode.NewMode, Me)
        dlg.Invoke()
    End Sub

    ''' <summary>
    ''' A copy opens in NewMode with forCreateCopy set, so every field except the settlement account
    ''' is filled from the focused row.
    ''' </summary>
    Public Overrides Sub CreateCopy()
        Dim dlg As New AccountInBanksEditDialog(DialogWindowMode.NewMode, Me)
        dlg.Invoke(True)
    End Sub

    Public Overrides Sub Edit()
        Dim dlg As New AccountInBanksEditDialog(DialogWindowMode.EditMode, Me)
        dlg.Invoke()
    End Sub

    Public Overrides Sub View()
        Dim dlg As New AccountInBanksEditDialog(DialogWindowMode.ViewMode, Me)
        dlg.Invoke()
    End Sub

    ''' <summary>
    ''' Does nothing when there is no panel or no focused row. The confirmation defaults to No, so
    ''' the row is deleted only on an explicit Yes.
    ''' </summary>
    Public Overrides Sub Delete()
        If CurrentViewPanel Is Nothing Then Exit Sub
        Dim row As AccountInBanksRow = CurrentViewPanel.FocusedRow
        If row Is Nothing Then Exit Sub
        Dim mDataProvider As AccountInBanksDataProvider = CType(DataProvider, AccountInBanksDataProvider)
        If MessageBox.Show(String.Format(CoreResources.ConfRecordDel, row.SettlAccount), CommonConst.ProgramName, System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question, System.Windows.MessageBoxResult.No) = System.Windows.MessageBoxResult.Yes Then
            BOS.BeginTrans()
            ' The row's TS value is passed with the key pair to the provider's Delete.
            mDataProvider.Delete(row.SettlAccount, row.Curr, row.TS)
            BOS.CommitTrans()
            ' After the commit the grid is updated for the deleted row's key pair rather than
            ' fully reloaded.
            CurrentViewPanel.Update(New AccountInBanksRow.AccountInBanksRowKey() With {
             .SettlAccount = row.SettlAccount,
             .Curr = row.Curr
            }, True)
        End If
    End Sub

    ''' <summary>
    ''' Exports each grid row as a one-element array holding a single exchange AccountInBank record.
    ''' Every string field is trimmed, and IsDefault is copied as is.
    ''' </summary>
    Public Overrides Function PrepareToExport(row As AccountInBanksRow) As Core.Exchange.ExchangeBase()
        Dim result(0) As Core.Exchange.ExchangeBase
        With result(0)
            Dim res As New BusinessObjects.Exchange.AccountInBank
            res.SettlAccount = row.SettlAccount.Trim()
            res.Name = row.Caption.Trim()
            res.CurrencyCode = row.Curr.Trim()
            res.SyntAcc = row.SyntAcc.Trim()
            res.IsDefault = row.IsDefault
            res.NextNum = row.NextNum.Trim()
            res.BankingModeCode = row.BankingModeCode.Trim()
            result(0) = res
            Return result
        End With
    End Function

    Protected Overrides ReadOnly Property DropDownSupported As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' 22 matches the maximum length of the settlement-account editor in the edit dialog.
    ''' </summary>
    Protected Overrides Function ValueMemberLength() As Short
        Return 22
    End Function

    ''' <summary>
    ''' In drop-down use the settlement account is the value and the caption is the comment text
    ''' shown beside it.
    ''' </summary>
    Protected Overrides Function ValueMember(Index As Integer) As String
        Return Data(Index).SettlAccount
    End Function

    Protected Overrides Function CommentMember(Index As Integer) As String
        Return Data(Index).Caption
    End Function

    Protected Overrides ReadOnly Property KeyMemberSupported As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' The key pairs settlement account with currency, matching the key used by Delete and by the
    ''' edit dialog's grid updates.
    ''' </summary>
    Protected Overrides Function KeyMember(Index As Integer) As Object
        Return New AccountInBanksRow.AccountInBanksRowKey With {
             .SettlAccount = Data(Index).SettlAccount,
             .Curr = Data(Index).Curr
        }
    End Function

    ''' <summary>
    ''' Modal editor for one settlement account, used for New (including copy), Edit and View.
    ''' Saving happens in its WindowValidation handler.
    ''' </summary>
    Private Class AccountInBanksEditDialog
        Inherits DialogWindow
        Dim provider As AccountInBanksDataProvider

        Private WithEvents TE_SettlAccount As TextEditExt
        Dim TE_Caption As TextEditExt
        Private WithEvents DD_CurrCode As DropDownControl
        Dim DD_SyntAcc As DropDownControl

        ''' <summary>
        ''' Takes the mode, the help id and the typed data provider from the owning view; the
        ''' controls are built later in Invoke.
        ''' </summary>
        Public Sub New(ByVal mode As DialogWindowMode, ByVal idv As AccountInBanksDataView)
            MyBase.New(Nothing)
            MyBase.Mode = mode
            Caption = CoreResources.SettlementAccount
            HelpId = idv.HelpID
            provider = CType(idv.DataProvider, AccountInBanksDataProvider)
        End Sub

        Friend Sub Invoke(Optional forCreateCopy As Boolean = False)
            Dim ss As AccountInBanksRow = Nothing

            TE_SettlAccount = AddStringControl("SettlAccount", CoreResources.SettlementAccount, 22, True, False)
            ' The settlement account is part of the row key, so it can only be typed in NewMode;
            ' the other fields are locked only in ViewMode.
            TE_SettlAccount.IsReadOnly = Mode = DialogWindowMode.EditMode OrElse Mode = DialogWindowMode.ViewMode
            ' Trims the settlement account as it is edited, so the stored key and the bank lookup
            ' below see the trimmed text.
            AddHandler TE_SettlAccount.EditValueChanged, AddressOf CommonEventHandlers.TrimEditValueChanged

            TE_Caption = AddStringControl("Caption", CoreResources.Name, 50, True, False)
            TE_Caption.IsReadOnly = Mode = DialogWindowMode.ViewMode

            DD_CurrCode = AddDropDownControl("CurrCode", CoreResources.Curr, New CurrencyDataView(True, False, ""), True, False, False, True, -1)
            DD_CurrCode.IsReadOnly = Mode = DialogWindowMode.ViewMode

            ' At first the account list is not filtered by currency; changing the currency
            ' rebuilds it with a filter. ShowPartIdentAccounts decides whether partner-identified
            ' accounts are offered.
            DD_SyntAcc = AddDropDownControl("SyntAcc", CoreResources.Account, New ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.All, If(BOS.Params().ShowPartIdentAccounts, ChartOfAccountsPartnerIdentType.All, ChartOfAccountsPartnerIdentType.AllExceptPartnerIdent), "", "", False, True), False, False, False, True, -1)
            DD_SyntAcc.IsReadOnly = Mode = DialogWindowMode.ViewMode

            AddBooleanControl("IsDefault", CoreResources.Fixed, False).IsReadOnly = Mode = DialogWindowMode.ViewMode
            AddStringControl("NextNum", CoreResources.DocNextNumbers, 13, False, False).IsReadOnly = Mode = DialogWindowMode.ViewMode

            If SettingsHelper.Localization = Localizations.Georgia Then
                AddDropDownControl("BankingModeCode", CoreResources.ElSupportSystem, New BankingModesDataView(), False, False, False, True, -1).IsReadOnly = Mode = DialogWindowMode.ViewMode
            End If

            ' Edit, View and copy prefill from the focused row; with no panel or no focused row
            ' the form stays empty. A copy leaves the settlement account blank so the user must
            ' enter a new key.
            If Mode = DialogWindowMode.EditMode OrElse Mode = DialogWindowMode.ViewMode OrElse forCreateCopy Then
                If Not CurrentViewPanel Is Nothing Then ss = CurrentViewPanel.FocusedRow
                If Not ss Is Nothing Then
                    If Not forCreateCopy Then TE_SettlAccount.Text = ss.SettlAccount
                    TE_Caption.Text = ss.Caption
                    DD_CurrCode.Code = ss.Curr
                    DD_SyntAcc.Code = ss.SyntAcc
                    Value("IsDefault") = ss.IsDefault
                    Value("NextNum") = ss.NextNum
                    If SettingsHelper.Localization = Localizations.Georgia Then
                        Value("BankingModeCode") = ss.BankingModeCode
                    End If
                End If
            End If

            ' The row's TS value and its original currency are stored for EditValidation, because
            ' the currency can change and the old pair is needed to find the stored row. Focus
            ' goes to the caption since the account is read-only here.
            If Mode = DialogWindowMode.EditMode Then
                If Not ss Is Nothing Then
                    Properties.Add("TS", ss.TS)
                    Properties.Add("OldCurr", ss.Curr)
                End If
                SetFocusOnActivation = TE_Caption
            End If

            MyBase.ShowDialog()
        End Sub

        ''' <summary>
        ''' In NewMode a non-blank settlement account is looked up for a bank name, and a non-blank
        ''' result overwrites the caption and revalidates it. Lookup errors are reported and not
        ''' rethrown.
        ''' </summary>
        Private Sub TE_SettlAccount_EditValueChanged(sender As Object, e As Windows.RoutedEventArgs) Handles TE_SettlAccount.EditValueChanged
            Try
                If Mode = DialogWindowMode.NewMode AndAlso Not String.IsNullOrWhiteSpace(TE_SettlAccount.Text) Then
                    Dim bankCaption As String = BOS.CS().GetBankCaptionBySettlementAccount(TE_SettlAccount.Text)
                    If Not String.IsNullOrWhiteSpace(bankCaption) Then
                        TE_Caption.EditValue = bankCaption
                        TE_Caption.DoValidate()
                    End If
                End If
            Catch ex As Exception
                Settings.ErrorHandler(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Outside ViewMode a currency change rebuilds the account list filtered by the new
        ''' currency, then revalidates the chosen account against that narrower list.
        ''' </summary>
        Private Sub DD_CurrCode_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_CurrCode.EditValueChanged
            Try
                If Mode <> DialogWindowMode.ViewMode Then
                    DD_SyntAcc.DataView = New ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.All, If(BOS.Params().ShowPartIdentAccounts, ChartOfAccountsPartnerIdentType.All, ChartOfAccountsPartnerIdentType.AllExceptPartnerIdent), "", DD_CurrCode.Code, False, True)
                    DD_SyntAcc.DoValidate()
                End If
            Catch ex As Exception
                Settings.ErrorHandler(ex)
            End Try
        End Sub

        ''' <summary>
        ''' View mode saves nothing. On failure the dialog stays open, and in NewMode focus goes
        ''' back to the settlement account, the usual cause of a rejected insert.
        ''' </summary>
        Private Sub AccountInBanksEditDialog_WindowValidation(window As DialogWindow, args As DialogWindowValidationArgs) Handles Me.WindowValidation
            Try
                If Mode = DialogWindowMode.NewMode Then
                    AddValidation()

                ElseIf Mode = DialogWindowMode.EditMode Then
                    EditValidation()
                End If
            Catch ex As Exception
                Settings.ErrorHandler(ex)
                args.isValid = False
                If Mode = DialogWindowMode.NewMode Then
                    args.SetFocusWhenInvalidSave = TE_SettlAccount
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Inserts the new account in a transaction. Curr starts as BOS.NCC but is then replaced by
        ''' the chosen currency, so the drop-down value is what gets saved.
        ''' </summary>
        Private Sub AddValidation()
            Dim SettlAccount As String = TE_SettlAccount.Text
            Dim Caption As String = TE_Caption.Text
            Dim Curr As String = BOS.NCC
            Dim SyntAcc As String = DD_SyntAcc.Code
            Dim IsDefault As Boolean = Value("IsDefault")
            Dim NextNum As String = Value("NextNum")
            Dim BankingModeCode As String = ""
            Curr = DD_CurrCode.Code
            ' The banking mode is read only under the Georgian localization, since the control
            ' exists only there; otherwise an empty string is saved.
            If SettingsHelper.Localization = Localizations.Georgia Then
                BankingModeCode = Value("BankingModeCode")
            End If

            BOS.BeginTrans()
            provider.Add(SettlAccount, Caption, Curr, SyntAcc, IsDefault, NextNum, BankingModeCode)
            BOS.CommitTrans()
            If CurrentViewPanel IsNot Nothing Then
                ' When the saved row is marked default, the whole panel is reloaded so every row's
                ' IsDefault value and the default-first sort are reread. Otherwise only the new
                ' key pair is updated.
                If IsDefault Then
                    CurrentViewPanel.Refresh(False)
                Else
                    CurrentViewPanel.Update(New AccountInBanksRow.AccountInBanksRowKey With {
             .SettlAccount = SettlAccount,
             .Curr = Curr
            }, True)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Saves changes to an existing account. The provider gets both the new and the original
        ''' currency together with the stored TS value.
        ''' </summary>
        Private Sub EditValidation()
            Dim SettlAccount As String = TE_SettlAccount.Text
            Dim Caption As String = TE_Caption.Text
            Dim Curr As String = DD_CurrCode.Code
            Dim SyntAcc As String = DD_SyntAcc.Code
            Dim OldCurr As String = Properties.Item("OldCurr")
            Dim IsDefault As Boolean = Value("IsDefault")
            Dim NextNum As String = Value("NextNum")
            Dim BankingModeCode As String = ""
            If SettingsHelper.Localization = Localizations.Georgia Then
                BankingModeCode = Value("BankingModeCode")
            End If

            BOS.BeginTrans()
            provider.Edit(SettlAccount, Caption, Curr, OldCurr, SyntAcc, IsDefault, NextNum, BankingModeCode, Properties.Item("TS"))
            BOS.CommitTrans()
            If CurrentViewPanel IsNot Nothing Then
                ' Same refresh rule as AddValidation: a default row reloads the panel, and any
                ' other edit updates single rows.
                If IsDefault Then
                    CurrentViewPanel.Refresh(False)
                Else
                    ' Both key pairs are updated because the currency may have changed. For
                    ' example, account X moved from one currency to another is updated under the
                    ' old pair and then under the new pair, so neither grid entry goes stale.
                    Dim key As New AccountInBanksRow.AccountInBanksRowKey With {
                         .SettlAccount = SettlAccount,
                         .Curr = OldCurr}
                    CurrentViewPanel.Update(key, True)
                    key.Curr = Curr
                    CurrentViewPanel.Update(key, True)
                End If
            End If
        End Sub

    End Class

End Class

End Namespace
