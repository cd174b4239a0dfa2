' Shows a grid of fee/hold directory rows, and almost everything in the view branches on one
' directory type string given to the constructor: the columns, the caption, the name, the help ID,
' the permissions and which edit dialog opens. Add, Edit, View and CreateCopy all go through
' ShowEditDialog, which builds a DialogWindow for the current type and fills it from the focused
' grid row. The dialog's WindowValidation handler then writes through the WFeesHoldsDataProvider
' inside a BOS transaction and refreshes the affected grid rows. A context function renames a code
' in its own dialog. PrepareToExport maps a row to exchange objects. The drop-down overrides
' expose Code as the value and Caption as the comment.
Imports QuataVik.Core.UI
Imports QuataVik.Core
Imports DevExpress.Xpf.LayoutControl
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Common

Namespace Directories
Public Class WFeesHoldsDataView
    Inherits DataView(Of Accountant.BusinessObjects.Directories.WFeesHoldsRow, BusinessObjectsServer)
    ''' <summary>
    ''' The directory type code is fixed at construction, and every override below switches on it.
    ''' "0" and "3" share the combined FeesHolds caption and name, while "1", "2" and "9" each have
    ''' their own. Any other value makes Caption and Name throw.
    ''' </summary>
    Private sfeeHoldDirectoryType As String
    Public Sub New(ByVal feesHoldsDirectoryTypes As String, Optional ByVal bWithOutTabel As Boolean = False, Optional ByVal bShow948 As Boolean = False)
        sfeeHoldDirectoryType = feesHoldsDirectoryTypes
        ' The type and both flags pass straight to BOS.Data to choose the provider. Delete, the
        ' validators and the rename code later cast this provider to WFeesHoldsDataProvider, so it
        ' must be of that type.
        MyBase.DataProvider = BOS.Data.GetWFeesHoldsDataProvider(sfeeHoldDirectoryType, bWithOutTabel, bShow948)
        ' bTypeFee is False only for "9". Together with the "2" test below, this gives three
        ' layouts. "2" gets Code, Caption, Coeff and AccCode. "9" gets Code, Caption and AccCode
        ' only. "0", "1" and "3" get the full fee column set plus AccCode.
        Dim bTypeFee = sfeeHoldDirectoryType <> "9"
        With Columns
            .Add("Code", QuataVik.Core.Resources.Code)
            .Add("Caption", QuataVik.Core.Resources.Name)
            If sfeeHoldDirectoryType <> "2" Then
                If bTypeFee Then
                    .Add("TabCode", Accountant.BusinessObjects.Resources.Resources.FeesHoldsTabCode)
                    With .Add("Coeff", QuataVik.Core.Resources.Coefficient)
                        ' Uses the same 15 and 4 arguments that AddNumericControl receives for
                        ' Coeff in the edit dialogs, so the grid column and the dialog control are
                        ' configured alike.
                        .Format = GetCurrencyFormat(15, 4)
                    End With
                    .Add("IncomeType", Accountant.BusinessObjects.Resources.Resources.WgIncomeType)
                    .Add("VarRs", Accountant.BusinessObjects.Resources.Resources.FeesHoldsVarRs)
                    .Add("IncomeTax", Accountant.BusinessObjects.Resources.Resources.EmplIncomeTax)
                    .Add("EmployeeSocial", Accountant.BusinessObjects.Resources.Resources.EmployeeSocialTax)
                    .Add("EmployerSocial", Accountant.BusinessObjects.Resources.Resources.EmployerSocialTax)
                    .Add("CalcDue", Accountant.BusinessObjects.Resources.Resources.FeesHoldsOnlyForDue)
                End If
            Else
                With .Add("Coeff", QuataVik.Core.Resources.Coefficient)
                    .Format = GetCurrencyFormat(15, 4)
                End With
            End If
            ' AccCode is added for every type as the last column. Only type "1" labels it with the
            ' expense-account caption; all other types use the generic Account caption.
            If sfeeHoldDirectoryType = "1" Then .Add("AccCode", Accountant.BusinessObjects.Resources.Resources.ExpAcc) Else .Add("AccCode", QuataVik.Core.Resources.Account)
        End With
    End Sub

    ''' <summary>
    ''' Caption and Name use identical case groups. A new type code must be added to both, or the
    ''' view throws ASException with InvalidTableName as soon as either is read.
    ''' </summary>
    Public Overrides Function Caption() As String
        Select Case sfeeHoldDirectoryType
            Case "3", "0"
                Return Accountant.BusinessObjects.Resources.Resources.FeesHolds
            Case "1"
                Return Accountant.BusinessObjects.Resources.Resources.Fees
            Case "2"
                Return Accountant.BusinessObjects.Resources.Resources.Holds
            Case "9"
                Return Accountant.BusinessObjects.Resources.Resources.SysFeesHolds
            Case Else
                Throw New ASException(String.Format(QuataVik.Core.Resources.InvalidTableName, sfeeHoldDirectoryType))
        End Select
    End Function

    Public Overrides ReadOnly Property Name() As String
        Get
            Select Case sfeeHoldDirectoryType
                Case "3", "0"
                    Return "FeesHolds"
                Case "1"
                    Return "Fees"
                Case "2"
                    Return "Holds"
                Case "9"
                    Return "SysFeesHolds"
                Case Else
                    Throw New ASException(String.Format(QuataVik.Core.Resources.InvalidTableName, sfeeHoldDirectoryType))
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Unlike Caption and Name, this does not throw for unknown types: "0", "3" and anything else
    ''' return an empty ID. The edit dialogs copy this value into dialog.HelpID.
    ''' </summary>
    Public Overrides ReadOnly Property HelpID() As String
        Get
            Select Case sfeeHoldDirectoryType
                Case "1"
                    Return "Salary_Lists_Feeses"
                Case "2"
                    Return "Salary_Lists_Holds"
                Case "9"
                    Return "Salary_Lists_SystemFeesHolds"
                Case Else
                    Return String.Empty
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Adding needs allowOperation plus a type of "2" or "1". This matches AddStandardValidation,
    ''' which has branches only for those two types.
    ''' </summary>
    Public Overrides ReadOnly Property AllowAdd() As Boolean
        Get
            Return allowOperation AndAlso sfeeHoldDirectoryType.Inlist("2", "1")
        End Get
    End Property

    Public Overrides ReadOnly Property AllowEdit() As Boolean
        Get
            ' Editing also admits "9", the one type whose dialog registers only an edit validator,
            ' never an add validator.
            Return allowOperation AndAlso sfeeHoldDirectoryType.Inlist("2", "1", "9")
        End Get
    End Property

    Public Overrides ReadOnly Property AllowView() As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property AllowDelete() As Boolean
        Get
            Return allowOperation AndAlso sfeeHoldDirectoryType.Inlist("2", "1")
        End Get
    End Property
    ''' <summary>
    ''' Copying opens NewMode, so it is limited to the same types as Add.
    ''' </summary>
    Public Overrides ReadOnly Property AllowCreateCopy() As Boolean
        Get
            Return allowOperation AndAlso sfeeHoldDirectoryType.Inlist("2", "1")
        End Get
    End Property
    ''' <summary>
    ''' Export is limited to the two types that PrepareToExport can map. Any other type would reach
    ''' its throwing Else branch.
    ''' </summary>
    Public Overrides ReadOnly Property AllowExport() As Boolean
        Get
            Return allowOperation AndAlso sfeeHoldDirectoryType.Inlist("2", "1")
        End Get
    End Property
    Public Overrides ReadOnly Property LoadingIndication() As LoadIndication
        Get
            Return LoadIndication.Allways
        End Get
    End Property
    Protected Overrides Sub BeforeLoadData(ByVal dvp As DataViewPanel)
        With dvp
            ' Code ascending is applied only when the panel has no sort yet, so a sort order the
            ' user already chose is kept.
            If Not .IsSorted Then .ColumnSortOrder("Code") = DevExpress.Data.ColumnSortOrder.Ascending
        End With
    End Sub
#Region " Edit "
    ''' <summary>
    ''' Each of the four entry points passes a mode to ShowEditDialog. Only the type-specific dialog
    ''' decides which controls appear.
    ''' </summary>
    Public Overrides Sub Add()
        ShowEditDialog(DialogWindowMode.NewMode)
    End Sub

    Public Overrides Sub CreateCopy()
        ' CreateCopy opens NewMode with forCreateCopy set. The focused row then prefills every
        ' control except Code, and saving goes through AddValidation as a new record.
        ShowEditDialog(DialogWindowMode.NewMode, True)
    End Sub


    Public Overrides Sub Edit()
        ShowEditDialog(DialogWindowMode.EditMode)
    End Sub

    Public Overrides Sub View()
        ShowEditDialog(DialogWindowMode.ViewMode)
    End Sub


#End Region

    ''' <summary>
    ''' Nothing happens unless a panel exists and a row is focused. ValidateDelete runs before the
    ''' confirmation box, so a row the provider refuses to delete raises before the user is asked
    ''' anything.
    ''' </summary>
    Public Overrides Sub Delete()
        If Not CurrentViewPanel Is Nothing Then
            Dim row As WFeesHoldsRow = CType(CurrentViewPanel.FocusedRow, WFeesHoldsRow)
            If Not row Is Nothing Then
                Dim prov As WFeesHoldsDataProvider = CType(MyBase.DataProvider, WFeesHoldsDataProvider)
                prov.ValidateDelete(row.Code, row.FeeHoldType)
                ' The last argument makes No the default button, so only an explicit Yes deletes
                ' the record.
                If MessageBox.Show(String.Format(QuataVik.Core.Resources.ConfRecordDel, row.Code), CommonConst.ProgramName, System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question, System.Windows.MessageBoxResult.No) = System.Windows.MessageBoxResult.Yes Then
                    BOS.BeginTrans()
                    prov.Delete(row.Code, row.FeeHoldType, row.TS)
                    BOS.CommitTrans()
                    ' Update with the code refreshes only that row in the grid once the
                    ' transaction has committed.
                    CurrentViewPanel.Update(row.Code, True)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' At most one of these tests can match. For "0", "3" or any other type, no dialog opens at
    ''' all.
    ''' </summary>
    Private Sub ShowEditDialog(ByVal mode As DialogWindowMode, Optional ByVal forCreateCopy As Boolean = False)
        If sfeeHoldDirectoryType = "1" Then ShowStandardEditDialogFees(mode, forCreateCopy)
        If sfeeHoldDirectoryType = "2" Then ShowStandardEditDialogHolds(mode, forCreateCopy)
        If sfeeHoldDirectoryType = "9" Then ShowStandardEditDialogSysFeesHolds(mode, forCreateCopy)

    End Sub

    ''' <summary>
    ''' Builds the fee dialog. Each control key ("Code", "Tabel", "Coeff", "IncomeType", "VarRs",
    ''' "IncomeTax", "CalcDue", "EmployeeSocial", "EmployerSocial", "AccCode") is read back by key
    ''' in EditStandardValidation and AddStandardValidation through DirectCast. Renaming a key here
    ''' therefore needs the same change there.
    ''' </summary>
    Private Sub ShowStandardEditDialogFees(ByVal mode As DialogWindowMode, Optional ByVal forCreateCopy As Boolean = False)
        Dim row As WFeesHoldsRow = Nothing
        ' The account drop-down lists only leaf accounts. BOS.Params.ShowPartIdentAccounts decides
        ' whether partner-ident accounts are included or excluded.
        Dim accountList = New ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.Leaf, If(BOS.Params.ShowPartIdentAccounts, ChartOfAccountsPartnerIdentType.All, ChartOfAccountsPartnerIdentType.AllExceptPartnerIdent), "", "", False, True)
        Dim dialog As New DialogWindow(Nothing)
        Dim sPos As String
        dialog.Caption = Accountant.BusinessObjects.Resources.Resources.Fee
        dialog.Mode = mode
        dialog.HelpID = HelpID

        With dialog.AddStringControl("Code", QuataVik.Core.Resources.Code, 3, True, False)
            ' Code is editable only in NewMode, which includes copies, because in edit mode it
            ' identifies the record passed to prov.Edit. TrimEditValueChanged is attached to the
            ' control's EditValueChanged event.
            .IsReadOnly = (mode = DialogWindowMode.EditMode OrElse mode = DialogWindowMode.ViewMode)
            AddHandler .EditValueChanged, AddressOf CommonEventHandlers.TrimEditValueChanged
        End With

        Dim captionControl = dialog.AddStringControl("Caption", QuataVik.Core.Resources.Name, 50, True, False)
        captionControl.IsReadOnly = (mode = DialogWindowMode.ViewMode)


        ' The dialog key "Tabel" corresponds to the row's TabCode. The validators read "Tabel" and
        ' pass it in the TabCode position.
        With dialog.AddDropDownControl("Tabel", Accountant.BusinessObjects.Resources.Resources.FeesHoldsTabCode, New WTabelsDataView(True), False, False, False, True, -1)
            .IsReadOnly = (mode = DialogWindowMode.ViewMode)
        End With

        With dialog.AddNumericControl("Coeff", QuataVik.Core.Resources.Coefficient, 15, 4, False, False, True, False)
            .IsReadOnly = (mode = DialogWindowMode.ViewMode)
        End With
        With dialog.AddDropDownControl("IncomeType", Accountant.BusinessObjects.Resources.Resources.WgIncomeType, New DirectoriesInner.IncomeTypesDataView, True, False, False, True, -1)
            .IsReadOnly = (mode = DialogWindowMode.ViewMode)
        End With

        sPos = Accountant.BusinessObjects.Resources.Resources.NetSumm
        With dialog.AddBooleanControl("VarRs", sPos, False)
            .IsReadOnly = (mode = DialogWindowMode.ViewMode)
        End With

        With dialog.AddBooleanControl("IncomeTax", Accountant.BusinessObjects.Resources.Resources.EmplIncomeTax, False)
            .IsReadOnly = (mode = DialogWindowMode.ViewMode)
        End With

        With dialog.AddBooleanControl("CalcDue", Accountant.BusinessObjects.Resources.Resources.FeesHoldsOnlyForDue, False)
            .IsReadOnly = (mode = DialogWindowMode.ViewMode)
        End With
        With dialog.AddBooleanControl("EmployeeSocial", Accountant.BusinessObjects.Resources.Resources.EmployeeSocialTax, False)
            .IsReadOnly = (mode = DialogWindowMode.ViewMode)
        End With
        With dialog.AddBooleanControl("EmployerSocial", Accountant.BusinessObjects.Resources.Resources.EmployerSocialTax, False)
            .IsReadOnly = (mode = DialogWindowMode.ViewMode)
        End With

        dialog.AddLine()
        With dialog.AddDropDownControl("AccCode", Accountant.BusinessObjects.Resources.Resources.ExpAcc, accountList, False, False, False, True, -1)
            .IsReadOnly = (mode = DialogWindowMode.ViewMode)
        End With


        ' Edit, View and Copy prefill the controls from the focused row. A copy leaves Code empty
        ' so the user must enter a new one. If no row is focused, the dialog opens with default
        ' values.
        If mode = DialogWindowMode.EditMode OrElse mode = DialogWindowMode.ViewMode OrElse forCreateCopy Then
            If CurrentViewPanel IsNot Nothing Then row = CType(CurrentViewPanel.FocusedRow, WFeesHoldsRow)
            If row IsNot Nothing Then
                If Not forCreateCopy Then dialog.Value("Code") = row.Code
                dialog.Value("Caption") = row.Caption
                dialog.Value("Tabel") = row.TabCode
                dialog.Value("Coeff") = row.Coeff
                dialog.Value("VarRs") = row.VarRs
                dialog.Value("IncomeTax") = row.IncomeTax
                dialog.Value("IncomeType") = row.IncomeTypeCode
                dialog.Value("EmployeeSocial") = row.EmployeeSocial
                dialog.Value("EmployerSocial") = row.EmployerSocial


                dialog.Value("CalcDue") = row.CalcDue
                dialog.Value("AccCode") = row.AccCode
            End If
        End If

        ' NewMode, including copies, saves through AddValidation. EditMode stores the row's TS
        ' bytes, which EditStandardValidation hands to prov.Edit. ViewMode registers no handler,
        ' so the dialog only displays.
        If mode = DialogWindowMode.NewMode Then
            AddHandler dialog.WindowValidation, AddressOf AddValidation
        ElseIf mode = DialogWindowMode.EditMode Then
            If row IsNot Nothing Then
                ' TS is stored only when a row was found. EditStandardValidation reads
                ' Properties("TS") only after confirming that a row is focused.
                dialog.Properties.Add("TS", row.TS)
            End If
            AddHandler dialog.WindowValidation, AddressOf EditValidation
            ' In edit mode Code is read-only, so focus starts on Caption, the first editable
            ' control.
            dialog.SetFocusOnActivation = captionControl
        End If
        dialog.ShowDialog()
    End Sub

    ''' <summary>
    ''' The hold dialog offers only Code, Caption, Coeff and AccCode. The validators supply fixed
    ''' values for everything else: an empty Tabel, income type "1" and False flags.
    ''' </summary>
    Private Sub ShowStandardEditDialogHolds(ByVal mode As DialogWindowMode, Optional ByVal forCreateCopy As Boolean = False)

        Dim row As WFeesHoldsRow = Nothing
        Dim dialog As New DialogWindow(Nothing)
        dialog.Caption = Accountant.BusinessObjects.Resources.Resources.Hold
        dialog.Mode = mode
        dialog.HelpID = HelpID

        With dialog.AddStringControl("Code", QuataVik.Core.Resources.Code, 3, True, False)
            .IsReadOnly = (mode = DialogWindowMode.EditMode OrElse mode = DialogWindowMode.ViewMode)
            AddHandler .EditValueChanged, AddressOf CommonEventHandlers.TrimEditValueChanged
        End With

        Dim captionControl = dialog.AddStringControl("Caption", QuataVik.Core.Resources.Name, 50, True, False)
        captionControl.IsReadOnly = (mode = DialogWindowMode.ViewMode)

        With dialog.AddNumericControl("Coeff", QuataVik.Core.Resources.Coefficient, 15, 4, False, False, True, False)
            .IsReadOnly = (mode = DialogWindowMode.ViewMode)
        End With

        ' Uses the same leaf-account list and partner-ident switch as the fee dialog.
        With dialog.AddDropDownControl("AccCode", QuataVik.Core.Resources.Account, New ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.Leaf, If(BOS.Params.ShowPartIdentAccounts, ChartOfAccountsPartnerIdentType.All, ChartOfAccountsPartnerIdentType.AllExceptPartnerIdent), "", "", False, True), False, False, False, True, -1)
            .IsReadOnly = (mode = DialogWindowMode.ViewMode)
        End With

        If mode = DialogWindowMode.EditMode OrElse mode = DialogWindowMode.ViewMode OrElse forCreateCopy Then
            If CurrentViewPanel IsNot Nothing Then row = CType(CurrentViewPanel.FocusedRow, WFeesHoldsRow)
            If row IsNot Nothing Then
                If Not forCreateCopy Then dialog.Value("Code") = row.Code
                dialog.Value("Caption") = row.Caption

                dialog.Value("Coeff") = row.Coeff


                dialog.Value("AccCode") = row.AccCode

            End If
        End If

        If mode = DialogWindowMode.NewMode Then
            AddHandler dialog.WindowValidation, AddressOf AddValidation
        ElseIf mode = DialogWindowMode.EditMode Then
            If row IsNot Nothing Then
                dialog.Properties.Add("TS", row.TS)
            End If
            AddHandler dialog.WindowValidation, AddressOf EditValidation
            dialog.SetFocusOnActivation = captionControl
        End If
        dialog.ShowDialog()

    End Sub

    ''' <summary>
    ''' The focused row is required before anything is built, because the set of controls depends on
    ''' row.Code. With no focused row, nothing is shown. Only EditMode registers a validator.
    ''' </summary>
    Private Sub ShowStandardEditDialogSysFeesHolds(ByVal mode As DialogWindowMode, Optional ByVal forCreateCopy As Boolean = False)
        Dim row As WFeesHoldsRow = Nothing
        If CurrentViewPanel IsNot Nothing Then row = CType(CurrentViewPanel.FocusedRow, WFeesHoldsRow)

        If row Is Nothing Then Exit Sub
        Dim dialog As New DialogWindow(Nothing)
        dialog.Caption = Accountant.BusinessObjects.Resources.Resources.SysFeesHold
        dialog.Mode = mode
        dialog.HelpID = HelpID

        With dialog.AddStringControl("Code", QuataVik.Core.Resources.Code, 3, True, False)
            .IsReadOnly = (mode = DialogWindowMode.EditMode OrElse mode = DialogWindowMode.ViewMode)
            AddHandler .EditValueChanged, AddressOf CommonEventHandlers.TrimEditValueChanged
        End With

        Dim captionControl = dialog.AddStringControl("Caption", QuataVik.Core.Resources.Name, 50, True, False)
        ' Caption is always read-only for these entries. EditStandardValidation writes back the
        ' stored caption from GetFeeHoldProperties, not the dialog value.
        captionControl.IsReadOnly = True


        ' The IncomeTax checkbox appears only for codes that BOS.CS.SysFeeIsBenefit accepts. The
        ' validator applies the same test before reading "IncomeTax", so the control exists
        ' whenever it is read.
        If BOS.CS.SysFeeIsBenefit(row.Code) Then
            With dialog.AddBooleanControl("IncomeTax", Accountant.BusinessObjects.Resources.Resources.EmplIncomeTax, False)
                .IsReadOnly = (mode = DialogWindowMode.ViewMode)
                If mode = DialogWindowMode.EditMode OrElse mode = DialogWindowMode.ViewMode OrElse forCreateCopy Then
                    .IsChecked = row.IncomeTax
                End If
            End With
        End If

        ' The pension flags exist only for the pension codes. EditStandardValidation reads them
        ' under the same code tests, so the checks must stay in step.
        If row.Code.Inlist("941", "942", "943", "945") Then
            With dialog.AddBooleanControl("EmployerPension", Accountant.BusinessObjects.Resources.Resources.EmployerPension, False)
                .IsReadOnly = (mode = DialogWindowMode.ViewMode)
                .IsChecked = row.EmployerPension
            End With
            If row.Code = "941" OrElse row.Code = "945" Then
                With dialog.AddBooleanControl("MandatoryPension", Accountant.BusinessObjects.Resources.Resources.MandatoryPension, False)
                    .IsReadOnly = (mode = DialogWindowMode.ViewMode)
                    .IsChecked = row.MandatoryPension
                End With
            End If
        End If

        ' Codes "990", "991", "942" and "943" get no account control. EditStandardValidation
        ' excludes the same four codes, so their stored AccCode is kept.
        If row.Code <> "990" AndAlso row.Code <> "991" AndAlso row.Code <> "942" AndAlso row.Code <> "943" Then
            Dim accCaption As String
            ' Picks the account label by code. Codes not listed, other than the four excluded
            ' above, fall back to the generic Account caption.
            Select Case row.Code
                Case "902"
                    accCaption = Accountant.BusinessObjects.Resources.Resources.ExpAccount902
                Case "904"
                    accCaption = Accountant.BusinessObjects.Resources.Resources.ExpAccount902
                Case "911"
                    accCaption = Accountant.BusinessObjects.Resources.Resources.IncomeTaxAcc
                Case "971"
                    accCaption = Accountant.BusinessObjects.Resources.Resources.ExpAccount971
                Case "983"
                    accCaption = Accountant.BusinessObjects.Resources.Resources.ExpAccount983
                Case "941", "945"
                    accCaption = Accountant.BusinessObjects.Resources.Resources.ExpAcc
                Case Else
                    accCaption = QuataVik.Core.Resources.Account
            End Select
            With dialog.AddDropDownControl("AccCode", accCaption, New ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.Leaf, If(BOS.Params.ShowPartIdentAccounts, ChartOfAccountsPartnerIdentType.All, ChartOfAccountsPartnerIdentType.AllExceptPartnerIdent), "", "", False, True), False, False, False, True, -1)
                .IsReadOnly = (mode = DialogWindowMode.ViewMode)
                If mode = DialogWindowMode.EditMode OrElse mode = DialogWindowMode.ViewMode OrElse forCreateCopy Then
                    ' The account is set through the control's Code property rather than
                    ' dialog.Value, unlike the other two dialogs.
                    .Code = row.AccCode
                End If
            End With
        End If

        ' Code and Caption are filled after the conditional controls. Those controls were already
        ' initialised from row inside their own With blocks.
        If mode = DialogWindowMode.EditMode OrElse mode = DialogWindowMode.ViewMode OrElse forCreateCopy Then
            If Not forCreateCopy Then dialog.Value("Code") = row.Code
            dialog.Value("Caption") = row.Caption
        End If

        If mode = DialogWindowMode.EditMode Then
            dialog.Properties.Add("TS", row.TS)
            AddHandler dialog.WindowValidation, AddressOf EditValidation
            dialog.SetFocusOnActivation = captionControl
        End If

        dialog.ShowDialog()
    End Sub


    ''' <summary>
    ''' This is the handler registered for edit mode in all three dialogs. It forwards to
    ''' EditStandardValidation.
    ''' </summary>
    Private Sub EditValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)

        EditStandardValidation(dialog, args)

    End Sub

    ''' <summary>
    ''' Re-reads the focused row, opens a transaction, writes according to the type, commits and
    ''' refreshes the grid. Any exception goes to Settings.ErrorHandler and sets isValid to False,
    ''' which keeps the dialog open. CommitTrans is reached only when every write succeeds.
    ''' </summary>
    Private Sub EditStandardValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)

        Dim row As WFeesHoldsRow = Nothing
        If CurrentViewPanel IsNot Nothing Then row = CType(CurrentViewPanel.FocusedRow, WFeesHoldsRow)
        Dim bUpdateWentries As Boolean = False
        If row IsNot Nothing Then
            Try
                Dim prov As WFeesHoldsDataProvider = CType(MyBase.DataProvider, WFeesHoldsDataProvider)
                With dialog
                    Dim code As String = DirectCast(.Value("Code"), String)
                    BOS.BeginTrans()
                    ' "0" is passed in the average-wages position for fees and holds.
                    ' bUpdateWentries is never set to True in this method.
                    Dim agetWages As String = "0"
                    If sfeeHoldDirectoryType = "1" Then
                        ' ValidateTabCodeAddition runs only when a fee that had no TabCode
                        ' receives one, for example from "" to "12". Changing an existing TabCode
                        ' or clearing it skips this check.
                        If String.IsNullOrWhiteSpace(row.TabCode) AndAlso Not String.IsNullOrWhiteSpace(DirectCast(.Value("Tabel"), String)) Then prov.ValidateTabCodeAddition(code)

                        ' The arguments are positional. Matching them against the type "9" call
                        ' below shows that editing a fee writes False for trade-union dues,
                        ' mandatory pension and employer pension, and "0" for the average-wages
                        ' code, whatever the row held before.
                        prov.Edit(code, DirectCast(.Value("Caption"), String), "1", DirectCast(.Value("Tabel"), String), DirectCast(.Value("Coeff"), Decimal), DirectCast(.Value("IncomeType"), String), DirectCast(.Value("VarRs"), Boolean), DirectCast(.Value("IncomeTax"), Boolean), False, DirectCast(.Value("CalcDue"), Boolean), False, False, False, DirectCast(.Value("EmployeeSocial"), Boolean), DirectCast(.Value("EmployerSocial"), Boolean), agetWages, DirectCast(.Value("AccCode"), String), False, CType(.Properties("TS"), Byte()))

                    ElseIf sfeeHoldDirectoryType = "2" Then
                        ' Only Code, Caption, Coeff and AccCode come from the hold dialog. Tabel
                        ' is empty, the income type is "1", every flag is False and the
                        ' average-wages code is "0".
                        prov.Edit(code, DirectCast(.Value("Caption"), String), "2", "", DirectCast(.Value("Coeff"), Decimal), "1", False, False, False, False, False, False, False, False, False, agetWages, DirectCast(.Value("AccCode"), String), False, CType(.Properties("TS"), Byte()))
                    ElseIf sfeeHoldDirectoryType = "9" Then

                        Dim bIncomeTax As Boolean
                        ' Starts from the stored properties, so every field the dialog does not
                        ' show is written back unchanged. Only the controls that were actually
                        ' added override a value.
                        Dim wholeRow = BOS.CS.GetFeeHoldProperties(code, False)

                        Dim bTradeUnionDues As Boolean = wholeRow.TradeUnionDues
                        bIncomeTax = wholeRow.IncomeTax
                        Dim bEmployerPension As Boolean = wholeRow.EmployerPension
                        Dim bEmployeeSocial As Boolean = wholeRow.EmployeeSocial
                        Dim bEmployerSocial As Boolean = wholeRow.EmployerSocial
                        Dim sAverageWagesCode = wholeRow.AverageWagesCode
                        Dim sAccount As String = wholeRow.AccCode
                        Dim bMandatoryPension = wholeRow.MandatoryPension
                        ' Uses the same code tests as ShowStandardEditDialogSysFeesHolds. For
                        ' these four codes, trade-union dues are also forced to False.
                        If code.Inlist("941", "942", "943", "945") Then
                            bEmployerPension = CType(.Value("EmployerPension"), Boolean)
                            bTradeUnionDues = False
                            If row.Code = "941" OrElse row.Code = "945" Then
                                bMandatoryPension = CType(.Value("MandatoryPension"), Boolean)
                            End If
                        End If

                        ' IncomeTax is read from the dialog only under the same SysFeeIsBenefit
                        ' test that decided whether the checkbox exists.
                        If BOS.CS.SysFeeIsBenefit(code) Then
                            bIncomeTax = CType(.Value("IncomeTax"), Boolean)
                        End If

                        If code <> "990" AndAlso code <> "991" AndAlso code <> "942" AndAlso code <> "943" Then
                            sAccount = CType(.Value("AccCode"), String)
                        End If

                        ' Caption, Coeff, income type, VarRs and CalcDue always come from
                        ' wholeRow, because the system dialog never offers them for editing. The
                        ' TS comes from the dialog properties.
                        prov.Edit(code, wholeRow.Caption, "9", "", wholeRow.Coeff, wholeRow.IncomeTypeCode, wholeRow.VarRs, bIncomeTax, False, wholeRow.CalcDue, bTradeUnionDues, bMandatoryPension, bEmployerPension, bEmployeeSocial, bEmployerSocial, sAverageWagesCode, sAccount, False, CType(.Properties("TS"), Byte()))
                        ' Saving "941" also rewrites "942" and "943" with the same income-tax
                        ' flag, mandatory-pension flag and account, inside the same transaction.
                        ' Their other fields and TS come from their own stored properties. For
                        ' example, unchecking MandatoryPension on 941 writes False to all three
                        ' codes.
                        If row.Code = "941" Then
                            Dim mio1 = BOS.CS.GetFeeHoldProperties("942", False)
                            Dim mio2 = BOS.CS.GetFeeHoldProperties("943", False)
                            prov.Edit("942", mio1.Caption, "9", "", mio1.Coeff, mio1.IncomeTypeCode, mio1.VarRs, bIncomeTax, False, mio1.CalcDue, mio1.TradeUnionDues, bMandatoryPension, mio1.EmployerPension, mio1.EmployeeSocial, mio1.EmployerSocial, mio1.AverageWagesCode, sAccount, False, mio1.TS)
                            prov.Edit("943", mio2.Caption, "9", "", mio2.Coeff, mio2.IncomeTypeCode, mio2.VarRs, bIncomeTax, False, mio2.CalcDue, mio2.TradeUnionDues, bMandatoryPension, mio2.EmployerPension, mio2.EmployeeSocial, mio2.EmployerSocial, mio2.AverageWagesCode, sAccount, False, mio2.TS)
                        End If
                    End If
                    If bUpdateWentries Then
                        prov.UpdateWENTRIESforVacation(code, agetWages)
                    End If
                    BOS.CommitTrans()
                    If CurrentViewPanel IsNot Nothing Then
                        ' The grid rows for "942" and "943" changed in the same transaction, so
                        ' they are refreshed along with the edited code.
                        If code.Trim = "941" Then
                            CurrentViewPanel.Update("942", True)
                            CurrentViewPanel.Update("943", True)
                        End If


                        CurrentViewPanel.Update(code, True)
                    End If
                End With
            Catch ex As Exception
                Settings.ErrorHandler(ex)
                args.isValid = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' This is the handler registered for NewMode, covering both Add and CreateCopy. It forwards to
    ''' AddStandardValidation.
    ''' </summary>
    Private Sub AddValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)

        AddStandardValidation(dialog, args)

    End Sub

    ''' <summary>
    ''' Handles types "1" and "2" only. For any other type, the transaction is begun and committed
    ''' with no write. On failure the error is shown, the dialog stays open and focus moves to the
    ''' Code control.
    ''' </summary>
    Private Sub AddStandardValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
        Try

            Dim prov As WFeesHoldsDataProvider = CType(MyBase.DataProvider, WFeesHoldsDataProvider)
            With dialog
                Dim code As String = DirectCast(.Value("Code"), String)
                BOS.BeginTrans()
                Dim bpayinautostarting As Boolean = False
                Dim bWarnLicDate As Boolean = False
                Dim bPersChange As Boolean = False
                Dim bAddInLawValid As Boolean = False
                Dim agetWages As String = "0"
                If sfeeHoldDirectoryType = "1" Then
                    ' Every flag that the fee dialog does not show is passed as a local False, and
                    ' the average-wages code is passed as "0". The values from the dialog fill the
                    ' remaining positions.
                    prov.Add(code, DirectCast(.Value("Caption"), String), "1", DirectCast(.Value("Tabel"), String), DirectCast(.Value("Coeff"), Decimal), DirectCast(.Value("IncomeType"), String), DirectCast(.Value("VarRs"), Boolean), DirectCast(.Value("IncomeTax"), Boolean), bAddInLawValid, DirectCast(.Value("CalcDue"), Boolean), bpayinautostarting, bWarnLicDate, bPersChange, DirectCast(.Value("EmployeeSocial"), Boolean), DirectCast(.Value("EmployerSocial"), Boolean), agetWages, DirectCast(.Value("AccCode"), String), False)
                ElseIf sfeeHoldDirectoryType = "2" Then

                    ' The fixed values are the same as in the hold edit: an empty Tabel, income
                    ' type "1", all flags False and "0" for average wages.
                    prov.Add(code, DirectCast(.Value("Caption"), String), "2", "", DirectCast(.Value("Coeff"), Decimal), "1", False, False, False, False, False, False, False, False, False, agetWages, DirectCast(.Value("AccCode"), String), False)
                End If

                BOS.CommitTrans()
                ' The grid is refreshed by the new code only after the commit.
                If Not CurrentViewPanel Is Nothing Then CurrentViewPanel.Update(code, True)
            End With
        Catch ex As Exception
            Settings.ErrorHandler(ex)
            args.isValid = False
            args.SetFocusWhenInvalidSave = dialog.GetUIElement("Code")
        End Try
    End Sub


    ''' <summary>
    ''' The code-rename function is offered only for types other than "9", and only when a row is
    ''' focused and AllowEdit holds. That means it is effectively available for "1" and "2" with
    ''' allowOperation set.
    ''' </summary>
    Protected Overrides Sub InitContextFunctions()
        If CurrentViewPanel IsNot Nothing Then
            Dim v = CurrentViewPanel

            If sfeeHoldDirectoryType <> "9" Then
                If Not IsNothing(v.FocusedRow) AndAlso AllowEdit Then v.AddContextFunction("ContextFunctions", "EditOnlyCode", QuataVik.Core.Resources.EditCodeOfDirectories, New ButtonClickFunction(AddressOf myFuncEditOnlyCode), "", "", True, True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs ValidateDelete first, so whatever blocks deleting a record also blocks renaming it. The
    ''' TS and the FeeHoldType travel in dialog.Properties to EditOnlyCodeValidation.
    ''' </summary>
    Private Sub myFuncEditOnlyCode()
        If Not CurrentViewPanel Is Nothing Then
            Dim row As WFeesHoldsRow = CType(CurrentViewPanel.FocusedRow, WFeesHoldsRow)
            If Not row Is Nothing Then
                Dim prov As WFeesHoldsDataProvider = CType(MyBase.DataProvider, WFeesHoldsDataProvider)
                prov.ValidateDelete(row.Code, row.FeeHoldType)
                ' The caption names the Fee resource only for type "1". Every other type gets
                ' Hold.
                Dim dialog As New DialogWindow(Nothing) With {.Caption = String.Concat(QuataVik.Core.Resources.EditCodeOfDirectories, " - ", If(sfeeHoldDirectoryType = "1", Accountant.BusinessObjects.Resources.Resources.Fee, Accountant.BusinessObjects.Resources.Resources.Hold))}

                ' The read-only OldCode drop-down uses a fresh view of the same type as its list
                ' source, so the old code is shown with its caption.
                dialog.AddDropDownControl("OldCode", QuataVik.Core.Resources.OldCode, New WFeesHoldsDataView(sfeeHoldDirectoryType, False, False), True, False, False, True, -1).IsReadOnly = True
                Dim newCodeControl = dialog.AddStringControl("NewCode", QuataVik.Core.Resources.NewCode, 3, True, False)
                dialog.Value("OldCode") = row.Code
                dialog.SetFocusOnActivation = newCodeControl
                dialog.Properties.Add("TS", row.TS)
                dialog.Properties.Add("Type", row.FeeHoldType)
                AddHandler dialog.WindowValidation, AddressOf EditOnlyCodeValidation
                dialog.ShowDialog()

            End If
        End If
    End Sub

    ''' <summary>
    ''' Both codes are trimmed before comparing, so " A1" and "A1 " count as equal and are rejected.
    ''' The new code is then checked by ValidateNonSystemWFeesHoldCode before the transaction
    ''' starts. Failure keeps the dialog open with focus on NewCode.
    ''' </summary>
    Private Sub EditOnlyCodeValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
        Try
            Dim prov As WFeesHoldsDataProvider = CType(MyBase.DataProvider, WFeesHoldsDataProvider)
            Dim newWTypeCode As String = DirectCast(dialog.Value("NewCode"), String).Trim
            Dim oldWTypeCode As String = DirectCast(dialog.Value("OldCode"), String).Trim

            If newWTypeCode = oldWTypeCode Then
                Throw New ASException(QuataVik.Core.Resources.NewCodeEqualToOldCode)
            End If

            BOS.CS.ValidateNonSystemWFeesHoldCode(newWTypeCode)

            BOS.BeginTrans()

            ' The rename passes the type and the original row's TS to the provider in a single
            ' transaction.
            prov.EditOnlyWFeeHoldCode(oldWTypeCode, newWTypeCode, DirectCast(dialog.Properties("Type"), String), CType(dialog.Properties("TS"), Byte()))

            BOS.CommitTrans()

            If CurrentViewPanel IsNot Nothing Then
                ' The whole view is reloaded rather than updated by code, because the old code no
                ' longer exists as a row key.
                CurrentViewPanel.Refresh(False)
            End If
        Catch ex As Exception
            Settings.ErrorHandler(ex)
            args.isValid = False
            args.SetFocusWhenInvalidSave = dialog.GetUIElement("NewCode")
        End Try
    End Sub
#Region " Export "

    ''' <summary>
    ''' Returns a one-element array for types "1" and "2". Type "1" maps to WFee and type "2" maps
    ''' to WHold; any other type throws. String fields are trimmed before they are copied.
    ''' </summary>
    Public Overrides Function PrepareToExport(ByVal row As WFeesHoldsRow) As Core.Exchange.ExchangeBase()
        If sfeeHoldDirectoryType = "1" Then
            ' d(0) declares an array with upper bound 0, which holds exactly one element, and
            ' SetValue fills index 0.
            Dim d(0) As Core.Exchange.ExchangeBase
            With d
                Dim mpi As New Accountant.BusinessObjects.Exchange.WFee()
                mpi.Code = row.Code.Trim
                mpi.Name = row.Caption.Trim
                mpi.TabelCode = row.TabCode.Trim
                mpi.Coefficient = row.Coeff
                mpi.ReverseCalc = row.VarRs
                mpi.CalcIncomeTax = row.IncomeTax
                mpi.IncomeType = row.IncomeTypeCode
                mpi.ReducedIncome = row.ReducedIncome
                mpi.CalcTradeUnionDue = row.TradeUnionDues
                mpi.OnlyForTaxCalc = row.CalcDue
                mpi.IncludeInAvarageWages = row.AverageWagesCode.Trim
                mpi.ExpAccount = row.AccCode.Trim
                mpi.MandatoryPension = row.MandatoryPension
                mpi.EmployerPension = row.EmployerPension
                mpi.IncludeInActualHoursCalc = row.IncludeInActualHoursCalc
                mpi.EmployeeSocial = row.EmployeeSocial
                mpi.EmployerSocial = row.EmployerSocial
                .SetValue(mpi, 0)
            End With
            Return d
        ElseIf sfeeHoldDirectoryType = "2" Then
            Dim d(0) As Core.Exchange.ExchangeBase
            With d
                Dim wrk As New Accountant.BusinessObjects.Exchange.WHold()
                wrk.Code = row.Code.Trim
                wrk.Name = row.Caption.Trim
                wrk.Coefficient = row.Coeff
                ' The hold's ReduceFromGrossIncome export field is taken from the row's IncomeTax
                ' flag.
                wrk.ReduceFromGrossIncome = row.IncomeTax
                wrk.MandatoryPension = row.MandatoryPension
                wrk.IncludeInAvarageWages = row.AverageWagesCode.Trim
                wrk.Account = row.AccCode.Trim
                .SetValue(wrk, 0)
            End With
            Return d
        Else
            Throw New ASException("Export is not supported")
        End If

    End Function

#End Region
    Protected Overrides ReadOnly Property DropDownSupported() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Returns 3, the same maximum length used by the Code controls in every dialog.
    ''' </summary>
    Protected Overrides Function ValueMemberLength() As Short
        Return 3
    End Function

    ''' <summary>
    ''' In drop-down use, each list entry shows data(Index).Code as its value and
    ''' data(Index).Caption as its comment.
    ''' </summary>
    Protected Overrides Function ValueMember(ByVal Index As Integer) As String
        Return data(Index).Code
    End Function

    Protected Overrides Function CommentMember(ByVal Index As Integer) As String
        Return data(Index).Caption
    End Function
End Class
End Namespace
