' Runs a modal dialog that edits one cell of a posting-pattern grid: an account, currency,
' partner, first or second analytic, or an amount in currency or in national currency. The
' constructor parses the cell's current text into a radio-list choice and a few dependency
' properties, then builds that column type's layout in PanelEditPatternCell, with editors whose
' visibility follows the list's SelectedIndex. OK or Ctrl+Enter runs ValidateOnClose, which calls
' the per-type validator and either sets DialogResult or keeps the window open and focuses the
' faulty editor. After the dialog closes, the caller reads NewValue, which rebuilds the cell text
' from the same SelectedIndex and properties. The Fill, get and Validate methods of a type must
' therefore agree on the meaning of every list index.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports System.ComponentModel
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Editors.Settings
Imports DevExpress.Xpf.Layout.Core
Imports DevExpress.Xpf.LayoutControl
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Text.RegularExpressions

''' <summary>
''' Dialog window for one pattern cell. Every editor binds to its dependency properties with Me as
''' source, so those properties hold the edited value and NewValue only has to format them.
''' </summary>
Public Class PatternAccountCellEdit
    Inherits DXWindow
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' One-based number of the row being edited. Row references may only point at rows 1 to
    ''' ActiveRowNum - 1, that is, rows above this one.
    ''' </summary>
    Private Property ActiveRowNum As Integer
    ''' <summary>
    ''' Column type given to the constructor. It selects the Fill method once, and later selects the
    ''' focus target, the validator and the NewValue formatter, so all four must handle the same set
    ''' of types.
    ''' </summary>
    Private Property MyColType As PatternCellType
    ''' <summary>
    ''' Cell text at open. Each Fill method replaces Nothing with an empty string before parsing it.
    ''' </summary>
    Private Property CurrentValue As String = ""

    ''' <summary>
    ''' Caption for the row-number part of the analytic options. It is the same resource the other
    ''' option lists read directly.
    ''' </summary>
    Private sRowNum As String = BusinessObjects.Resources.Resources.EntPatternEditCRowNum


    ' Using a DependencyProperty as the backing store for SummaNCC.  This enables animation, styling, binding, etc...
    Public Shared ReadOnly SummaNCCProperty As DependencyProperty = DependencyProperty.Register("SummaNCC", GetType(String), GetType(PatternAccountCellEdit))
    ''' <summary>
    ''' Holds the editable formula text for both amount column types. ParseSummaExpression writes it
    ''' and the formula editor binds to it two-way.
    ''' </summary>
    Public Shared ReadOnly SummaCurrProperty As DependencyProperty = DependencyProperty.Register("SummaCurr", GetType(String), GetType(PatternAccountCellEdit))

    ''' <summary>
    ''' The registered names must match the binding paths the Fill methods use on Me ("Account",
    ''' "CurrCode", "PartCode", "RowNum", "Analytic1Code", "Analytic2Code", "SummaCurr"), or those
    ''' bindings find no property.
    ''' </summary>
    Public Shared ReadOnly AccountProperty As DependencyProperty = DependencyProperty.Register("Account", GetType(String), GetType(PatternAccountCellEdit))
    ''' <summary>
    ''' Registered as "CurrCode", not "Currency", because FillCurrOptions binds the currency
    ''' drop-down by the path "CurrCode".
    ''' </summary>
    Public Shared ReadOnly CurrencyProperty As DependencyProperty = DependencyProperty.Register("CurrCode", GetType(String), GetType(PatternAccountCellEdit))
    Public Shared ReadOnly PartnerProperty As DependencyProperty = DependencyProperty.Register("PartCode", GetType(String), GetType(PatternAccountCellEdit))

    ''' <summary>
    ''' One row number is shared by every row-reference option (DB/CR, CURDB/CURCR, PRDB/PRCR,
    ''' AN1/AN2, SUMMA/SUMMANC). Only one column type is built per window, so they never compete for
    ''' it.
    ''' </summary>
    Public Shared ReadOnly RowNumProperty As DependencyProperty = DependencyProperty.Register("RowNum", GetType(Integer), GetType(PatternAccountCellEdit))

    Public Shared ReadOnly Analytic1Property As DependencyProperty = DependencyProperty.Register("Analytic1Code", GetType(String), GetType(PatternAccountCellEdit))
    Public Shared ReadOnly Analytic2Property As DependencyProperty = DependencyProperty.Register("Analytic2Code", GetType(String), GetType(PatternAccountCellEdit))

    
    Public Property SummaNCC As String
        Get
            Return CType(GetValue(SummaNCCProperty), String)
        End Get
        Set(value As String)
            SetValue(SummaNCCProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Formula text, used by both amount column types.
    ''' </summary>
    Public Property SummaCurr As String
        Get
            Return CType(GetValue(SummaCurrProperty), String)
        End Get
        Set(value As String)
            SetValue(SummaCurrProperty, value)
        End Set
    End Property


    Public Property Account As String
        Get
            Return CType(GetValue(AccountProperty), String)
        End Get
        Set(value As String)
            SetValue(AccountProperty, value)
        End Set
    End Property

    Public Property CurrCode As String
        Get
            Return CType(GetValue(CurrencyProperty), String)
        End Get
        Set(value As String)
            SetValue(CurrencyProperty, value)
        End Set
    End Property

    Public Property PartCode As String
        Get
            Return CType(GetValue(PartnerProperty), String)
        End Get
        Set(value As String)
            SetValue(PartnerProperty, value)
        End Set
    End Property

    

    ''' <summary>
    ''' Two-way bound to the SpinEdit named SpRowNum. The formatters read it when building row
    ''' references such as "DB(2)".
    ''' </summary>
    Public Property RowNum As Integer
        Get
            Return CType(GetValue(RowNumProperty), Integer)
        End Get
        Set(value As Integer)
            SetValue(RowNumProperty, value)
        End Set
    End Property

    Public Property Analytic1Code As String
        Get
            Return CType(GetValue(Analytic1Property), String)
        End Get
        Set(value As String)
            SetValue(Analytic1Property, value)
        End Set
    End Property

    Public Property Analytic2Code As String
        Get
            Return CType(GetValue(Analytic2Property), String)
        End Get
        Set(value As String)
            SetValue(Analytic2Property, value)
        End Set
    End Property

    ''' <summary>
    ''' GridActiveRow is zero-based, CellValue is the current pattern text, and ColType picks which
    ''' editor is built. Any column type without a Fill method makes construction throw.
    ''' </summary>
    Sub New(GridActiveRow As Integer, CellValue As String, ColType As PatternCellType, FormCaption As String)

        ' Вызов, обязательный для конструктора.
        InitializeComponent()
        ' Converts to a one-based number. For example, grid row 3 gives ActiveRowNum 4, so rows 1
        ' to 3 can be referenced; grid row 0 gives 1, which suppresses all row-reference options.
        ActiveRowNum = GridActiveRow + 1
        CurrentValue = CellValue
        MyColType = ColType
        Title = FormCaption
        ' Default row for the spin editor. A Fill method overrides it when the parsed text is a
        ' row reference, and ParseSummaExpression resets it to 1 itself.
        RowNum = 1

        ' Button captions come from shared resources instead of the XAML.
        Me.OkButton.Content = Core.Resources.Ok
        Me.CancelButton.Content = Core.Resources.Cancel

        ' Добавьте все инициализирующие действия после вызова InitializeComponent().
        Select Case MyColType
            ' Exactly one Fill method runs. Each clears PanelEditPatternCell and rebuilds it, and
            ' each replaces the matching list property with a new ListBoxEdit.
            Case PatternCellType.Account
                FillAccOptions()
            Case PatternCellType.Currency
                FillCurrOptions()
            Case PatternCellType.Partner
                FillPartOptions()
            Case PatternCellType.Summa
                FillSummaOptions(MyColType, False)
            Case PatternCellType.SummaNC
                FillSummaOptions(MyColType, True)
            Case PatternCellType.Analytic1
                FillAnalytic1Options()
            Case PatternCellType.Analytic2
                FillAnalytic2Options()
            ' Column types with no editor layout are rejected at construction, before the window
            ' is shown.
            Case Else
                Throw New NotImplementedException
        End Select
    End Sub

    ''' <summary>
    ''' Read by the Closing handler. It starts True so the window can close normally, and
    ''' ValidateOnClose sets it False after a failed validation so that closing is blocked until OK
    ''' succeeds or Cancel is pressed.
    ''' </summary>
    Private Property AllowClose As Boolean = True

    ''' <summary>
    ''' OK button handler. It uses the same validation path as Ctrl+Enter.
    ''' </summary>
    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs)
        ValidateOnClose()
    End Sub

    ''' <summary>
    ''' Runs on every activation, not only the first. Fonts are applied again each time and focus
    ''' goes back to the option list of the column being edited.
    ''' </summary>
    Private Sub PatternAccountCellEdit_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        Core.UI.Settings.SetFonts(Me)
        Select Case MyColType
            Case PatternCellType.Account
                lstAcc.Focus()
            Case PatternCellType.Currency
                lstCurr.Focus()
            Case PatternCellType.Partner
                lstPartner.Focus()
            Case PatternCellType.Summa, PatternCellType.SummaNC
                lstSumma.Focus()
            Case PatternCellType.Analytic1
                lstAnalytic1.Focus()
            Case PatternCellType.Analytic2
                lstAnalytic2.Focus()
        End Select
    End Sub

    ''' <summary>
    ''' Placeholder instance. FillAccOptions replaces it with the list actually shown, so reads of
    ''' SelectedIndex made before that see the placeholder.
    ''' </summary>
    Private Property lstAcc As New ListBoxEdit

    ''' <summary>
    ''' Editor to focus after a failed validation. The validators set it just before throwing, and
    ''' ValidateOnClose reads it in its Catch block.
    ''' </summary>
    Private ActiveControl As Control

    ''' <summary>
    ''' Builds the pattern text the caller stores back into the grid. Each getter maps the selected
    ''' radio index plus the bound properties to text, for example index 2 with Account "41" gives
    ''' "41?".
    ''' </summary>
    Public ReadOnly Property NewValue As String
        Get
            Select Case MyColType
                Case PatternCellType.Account
                    Return getAccountCellValue()
                Case PatternCellType.Currency
                    Return getCurrencyCellValue()
                Case PatternCellType.Partner
                    Return getPartnerCellValue()
                Case PatternCellType.Summa, PatternCellType.SummaNC
                    Return getSummaCellValue()
                Case PatternCellType.Analytic1
                    Return getAnalytic1CellValue()
                Case PatternCellType.Analytic2
                    Return getAnalytic2CellValue()
                Case Else
                    Return ""
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Dispatches to the validator for the column type. A validator signals failure by throwing,
    ''' and ValidateOnClose catches that to keep the dialog open.
    ''' </summary>
    Private Sub ValidateNewValue()
        Select Case MyColType
            Case PatternCellType.Account
                ValidateAccountCellValue()
            Case PatternCellType.Currency
                ValidateCurrencyCellValue()
            Case PatternCellType.Partner
                ValidatePartnerCellValue()
            Case PatternCellType.Analytic1
                ValidateAnalytic1CellValue()
            Case PatternCellType.Analytic2
                ValidateAnalytic2CellValue()
            ' Only the row reference is checked for amounts. "?", the parameter and free formula
            ' text are not validated here.
            Case PatternCellType.Summa, PatternCellType.SummaNC
                ' Index 3 is the row reference.
                If lstSumma.SelectedIndex = 3 Then ValidateRowNumberCellValue()
        End Select
    End Sub

    ''' <summary>
    ''' Row reference. The spin editor's text is read because the editor may be left with a value
    ''' outside its range. Non-numeric text makes CType throw, and ValidateOnClose reports that like
    ''' any other failure. Only numbers from 1 to ActiveRowNum - 1 are accepted.
    ''' </summary>
    Private Sub ValidateRowNumberCellValue()
        ' Found by name in the current layout. Each Fill method creates exactly one SpinEdit named
        ' SpRowNum after clearing the panel, so the lookup cannot hit a stale editor.
        Dim SpRowNum As SpinEdit = TryCast(LogicalTreeHelper.FindLogicalNode(PanelEditPatternCell, "SpRowNum"), SpinEdit)
        If Not IsNothing(SpRowNum) Then
            Dim vRowNum As Integer = CType(SpRowNum.DisplayText, Integer)
            ' With ActiveRowNum 4, the values 1, 2 and 3 pass, while 0 or 4 raise
            ' ErrInvalidRowNumber with the typed number inserted.
            If vRowNum < 1 OrElse vRowNum >= ActiveRowNum Then
                ' Set before throwing so ValidateOnClose can focus the spin editor.
                ActiveControl = SpRowNum
                Throw New ASException(String.Format(BusinessObjects.Resources.Resources.ErrInvalidRowNumber, vRowNum))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Account validation by selected form. Indices 0 and 2 are the question-mark forms, 1 is a
    ''' fixed leaf account, and 3 and 4 are debit and credit row references.
    ''' </summary>
    Private Sub ValidateAccountCellValue()
        Select Case lstAcc.SelectedIndex
            Case 0, 2
                ' A blank account is only accepted for index 0, so "?" with no account is a valid
                ' cell. Index 2 ("account?") needs a root account.
                If String.IsNullOrWhiteSpace(Account) AndAlso lstAcc.SelectedIndex <> 0 Then
                    Throw New ASException(String.Format(Core.Resources.CodeEmpty, Account))
                End If
                ' A non-blank code is checked with PropertyValidator.ValidateAccount against
                ' Main.BOS. Only a Critical error type blocks closing.
                If Not String.IsNullOrWhiteSpace(Account) Then
                    Dim errorInfo As New DevExpress.XtraEditors.DXErrorProvider.ErrorInfo
                    PropertyValidator.ValidateAccount(Main.BOS, Account, errorInfo, True)
                    If errorInfo.ErrorType = DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical Then
                        ' The question-mark forms edit the account in Edit_QACC, so that drop-down
                        ' receives focus on error.
                        ActiveControl = TryCast(LogicalTreeHelper.FindLogicalNode(PanelEditPatternCell, "Edit_QACC"), DropDownControl)
                        Throw New ASException(errorInfo.ErrorText)
                    End If
                End If
            ' Fixed account form. Here the index is 1, so any blank code is rejected.
            Case 1
                If String.IsNullOrWhiteSpace(Account) AndAlso lstAcc.SelectedIndex <> 0 Then
                    Throw New ASException(String.Format(Core.Resources.CodeEmpty, Account))
                End If

                Dim errorInfo As New DevExpress.XtraEditors.DXErrorProvider.ErrorInfo
                ' The leaf check matches the Edit_ACC drop-down, whose data view lists only leaf
                ' accounts.
                PropertyValidator.ValidateLeafAccount(Main.BOS, Account, errorInfo, True)
                If errorInfo.ErrorType = DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical Then
                    ActiveControl = TryCast(LogicalTreeHelper.FindLogicalNode(PanelEditPatternCell, "Edit_ACC"), DropDownControl)
                    Throw New ASException(errorInfo.ErrorText)
                End If

            ' Row reference.
            Case 3, 4 'Текущая проводка
                ' DB and CR row references only need a valid earlier row number.
                ValidateRowNumberCellValue()
            ' Any other index, including -1 for no selection, passes without checks.
            Case Else
                Return
        End Select
    End Sub

    ''' <summary>
    ''' Inverse of the parse in FillAccOptions. For example, index 0 with "41" gives "?41", index 1
    ''' gives "41", index 2 gives "41?", and index 4 with RowNum 2 gives "CR(2)".
    ''' </summary>
    Private Function getAccountCellValue() As String
        Select Case lstAcc.SelectedIndex
            Case 0
                Return "?" & Account
            Case 1
                Return Account
            Case 2
                Return Account & "?"
            Case 3
                Return "DB(" & RowNum & ")"
            Case 4
                Return "CR(" & RowNum & ")"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Builds the account editor: a radio list of forms in the left group and, in the right group,
    ''' two account drop-downs and a row-number spin editor. Only the ones matching the selected
    ''' form are visible.
    ''' </summary>
    Sub FillAccOptions()
        Dim AccGroup As LayoutGroup = OptionsWindow.CreateGroup(Orientation.Horizontal, "", LayoutGroupView.Group, HorizontalAlignment.Left)
        Dim PFormGroup As LayoutGroup = OptionsWindow.CreateGroup(Orientation.Vertical, BusinessObjects.Resources.Resources.EntPatternEditCForm, LayoutGroupView.GroupBox, HorizontalAlignment.Left)
        Dim PValueGroup As LayoutGroup = OptionsWindow.CreateGroup(Orientation.Vertical, BusinessObjects.Resources.Resources.EntPatternEditCValue, LayoutGroupView.GroupBox, HorizontalAlignment.Left)

        PFormGroup.VerticalAlignment = VerticalAlignment.Stretch
        PValueGroup.VerticalAlignment = VerticalAlignment.Stretch

        ' Clears the panel so that the SpRowNum and Edit_* name lookups only find controls from
        ' this layout.
        Me.PanelEditPatternCell.Children.Clear()

        ' The list's item order defines the indices used by getAccountCellValue and
        ' ValidateAccountCellValue: 0 "?account", 1 account, 2 "account?", 3 DB(row), 4 CR(row).
        lstAcc = New ListBoxEdit()
        lstAcc.StyleSettings = New DevExpress.Xpf.Editors.RadioListBoxEditStyleSettings
        lstAcc.ShowCustomItems = False
        lstAcc.Name = "List"
        lstAcc.Items.Add("?" & Core.Resources.Account)
        lstAcc.Items.Add(Core.Resources.Account)
        lstAcc.Items.Add(Core.Resources.Account & "?")
        ' Row references are offered only when at least one earlier row exists, that is, when the
        ' edited row is not the first.
        If ActiveRowNum > 1 Then
            lstAcc.Items.Add("DB(" & BusinessObjects.Resources.Resources.EntPatternEditCRowNum & ")")
            lstAcc.Items.Add("CR(" & BusinessObjects.Resources.Resources.EntPatternEditCRowNum & ")")
        End If
        Dim ParseResult As New AccountPatternParseResult
        If IsNothing(CurrentValue) Then CurrentValue = ""
        ' The shared pattern parser classifies the text and fills ParseResult. An empty ErrorText
        ' means the text parsed, and the pattern type chooses the radio index.
        Dim vPatternType As AccountPatternType = PatternFormulaCalculator.ParseAccountExpression(CurrentValue, -1, ParseResult)
        If ParseResult.ErrorText = "" Then
            Select Case vPatternType
                Case AccountPatternType.Question_Account
                    lstAcc.SelectedIndex = 0
                    Account = ParseResult.Account
                Case AccountPatternType.Account
                    lstAcc.SelectedIndex = 1
                    Account = ParseResult.Account
                Case AccountPatternType.Account_Question
                    lstAcc.SelectedIndex = 2
                    ' For the "account?" form the root account, not Account, is shown in the
                    ' editor.
                    Account = ParseResult.RootAccount
                Case AccountPatternType.DBRownum
                    lstAcc.SelectedIndex = 3
                    RowNum = ParseResult.Rownum
                Case AccountPatternType.CrRowNum
                    lstAcc.SelectedIndex = 4
                    RowNum = ParseResult.Rownum
                ' A parsed type with no matching form falls back to the fixed-account option with
                ' an empty code.
                Case Else
                    lstAcc.SelectedIndex = 1
                    Account = ""
            End Select
        Else
            ' Text that fails to parse opens on the "?account" option with an empty code, which
            ' validates as a plain "?".
            lstAcc.SelectedIndex = 0
            Account = ""
        End If

        PFormGroup.HorizontalAlignment = HorizontalAlignment.Left

        lstAcc.Padding = New Thickness(5, 2, 5, 2)
        lstAcc.Margin = New Thickness(-5)
        PFormGroup.Children.Add(lstAcc)

        'Поле счета, если ? счет
        Dim lit0 As LayoutItemWithRequired = OptionsWindow.AddDropDown(BusinessObjects.Resources.Resources.EntPatternEditCGetAcc, Account, True, "Edit_QACC",
                  New Directories.ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.All, ChartOfAccountsPartnerIdentType.All, "", "", False, True), False, LayoutItemLabelPosition.Top, Me)
        ' The question-mark drop-down, created just above as Edit_QACC, lists all chart nodes, so
        ' a group account can be chosen. Its inner DropDownControl is looked up by that name to
        ' size it.
        Dim QACCCtrl As DropDownControl = TryCast(LogicalTreeHelper.FindLogicalNode(lit0, "Edit_QACC"), DropDownControl)
        QACCCtrl.Width = QACCCtrl.RecommendedWidth
        ' Edit_QACC's visibility is bound to the list's SelectedIndex through the converter with
        ' parameter {0, 2}, the indices of the two question-mark forms.
        Dim aBinding As New Binding("SelectedIndex")
        aBinding.Source = lstAcc
        aBinding.Converter = New Converters.SelectedIndexToVisibilityConverter
        aBinding.ConverterParameter = New Integer() {0, 2}
        lit0.SetBinding(LayoutItem.VisibilityProperty, aBinding)
        lit0.VerticalAlignment = VerticalAlignment.Top
        PValueGroup.Children.Add(lit0)


        'Поле счета, если не ? счет
        Dim lit As LayoutItem = OptionsWindow.AddDropDown(BusinessObjects.Resources.Resources.EntPatternEditCGetAcc, Account, True, "Edit_ACC",
                  New Directories.ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.Leaf, ChartOfAccountsPartnerIdentType.All, "", "", False, True), False, LayoutItemLabelPosition.Top, Me)
        ' The fixed-account drop-down, Edit_ACC, is built from a data view limited to leaf
        ' accounts.
        Dim ACCCtrl As DropDownControl = TryCast(LogicalTreeHelper.FindLogicalNode(lit, "Edit_ACC"), DropDownControl)
        ACCCtrl.Width = ACCCtrl.RecommendedWidth
        ' Both drop-downs bind two-way to the same Account property, so switching between the
        ' question-mark and fixed forms keeps the code already entered.
        Dim cbind As New Binding("Account")
        cbind.Source = Me
        cbind.Mode = BindingMode.TwoWay
        ACCCtrl.SetBinding(DropDownControl.CodeProperty, cbind)
        QACCCtrl.SetBinding(DropDownControl.CodeProperty, cbind)

        Dim aBinding1 As New Binding("SelectedIndex")
        aBinding1.Source = lstAcc
        aBinding1.Converter = New Converters.SelectedIndexToVisibilityConverter
        ' Edit_ACC is tied only to index 1, the fixed-account form.
        aBinding1.ConverterParameter = New Integer() {1}
        lit.SetBinding(LayoutItem.VisibilityProperty, aBinding1)
        lit.VerticalAlignment = VerticalAlignment.Top
        PValueGroup.Children.Add(lit)

        'Поле номера строки
        Dim sp As New SpinEdit
        sp.IsFloatValue = False
        ' Lets the editor keep a value outside MinValue to MaxValue. ValidateRowNumberCellValue
        ' then reports the bad number on OK instead of the editor silently refusing it.
        sp.InvalidValueBehavior = DevExpress.Xpf.Editors.Validation.InvalidValueBehavior.AllowLeaveEditor
        sp.MinValue = 1
        ' The upper bound is the row just above the edited one. For example, with ActiveRowNum 5
        ' the spin range is 1 to 4.
        sp.MaxValue = ActiveRowNum - 1
        ' ValidateRowNumberCellValue looks the editor up by this name.
        sp.Name = "SpRowNum"
        Dim spbind As New Binding("RowNum")
        spbind.Source = Me
        spbind.Mode = BindingMode.TwoWay
        ' RowNum is the single source for the row number that the formatters read.
        sp.SetBinding(SpinEdit.ValueProperty, spbind)

        Dim litRow As New LayoutItem()

        Dim aBinding2 As New Binding("SelectedIndex")
        aBinding2.Source = lstAcc
        aBinding2.Converter = New Converters.SelectedIndexToVisibilityConverter
        aBinding2.ConverterParameter = New Integer() {3, 4}
        ' The row editor is tied to indices 3 and 4, the DB and CR references.
        litRow.SetBinding(LayoutItem.VisibilityProperty, aBinding2)
        litRow.HorizontalAlignment = HorizontalAlignment.Left
        litRow.VerticalAlignment = VerticalAlignment.Top
        litRow.Content = sp
        sp.MinWidth = 100
        sp.HorizontalAlignment = HorizontalAlignment.Left

        ' Uses the drop-down's width so that the value column lines up.
        litRow.Width = QACCCtrl.Width
        litRow.Label = BusinessObjects.Resources.Resources.EntPatternEditRowNum
        litRow.LabelPosition = DevExpress.Xpf.LayoutControl.LayoutItemLabelPosition.Top

        PValueGroup.Children.Add(litRow)

        PValueGroup.Visibility = Windows.Visibility.Visible
        'Поля формы
        AccGroup.Children.Add(PFormGroup)
        PFormGroup.Visibility = Windows.Visibility.Visible
        'Поля значения
        AccGroup.Children.Add(PValueGroup)
        AccGroup.Visibility = Windows.Visibility.Visible

        ' The finished layout becomes the panel's only child, since the panel was cleared above.
        Me.PanelEditPatternCell.Children.Add(AccGroup)
    End Sub

    ''' <summary>
    ''' Placeholder replaced by FillCurrOptions.
    ''' </summary>
    Private Property lstCurr As New ListBoxEdit

    Private Property PatternKind As CurrPatternKind

    Private Enum CurrPatternKind
        Curr
        Param
        RowNum
    End Enum

    ''' <summary>
    ''' Currency validation. Index 0 may be blank ("?" alone), index 1 must have a code, and any
    ''' code entered must carry no validation error from the Edit_Curr editor.
    ''' </summary>
    Private Sub ValidateCurrencyCellValue()
        Select Case lstCurr.SelectedIndex
            Case 0, 1
                If String.IsNullOrWhiteSpace(CurrCode) AndAlso lstCurr.SelectedIndex <> 0 Then
                    Throw New ASException(String.Format(Core.Resources.CodeEmpty, CurrCode))
                End If
                ' If the drop-down cannot be found, the check on its inner editor is skipped.
                Dim vDropDownControl = TryCast(LogicalTreeHelper.FindLogicalNode(PanelEditPatternCell, "Edit_Curr"), DropDownControl)
                If Not IsNothing(vDropDownControl) Then
                    ' Relies on the inner code editor's own validation result instead of querying
                    ' the currency directory again.
                    If Not IsNothing(vDropDownControl.InnerCodeEdit.ValidationError) Then
                        ActiveControl = vDropDownControl
                        Throw New ASException(vDropDownControl.InnerCodeEdit.ValidationError.ErrorContent.ToString)
                    End If
                End If
            ' CURDB and CURCR row references need a valid earlier row.
            Case 3, 4
                ValidateRowNumberCellValue()
            ' Index 2, P(CUR), has no value to check and ends up here.
            Case Else
                Return
        End Select
    End Sub

    ''' <summary>
    ''' Index meanings: 0 "?code", 1 code, 2 the fixed "P(CUR)" parameter, 3 "CURDB(n)", 4
    ''' "CURCR(n)". For example, index 3 with RowNum 1 gives "CURDB(1)".
    ''' </summary>
    Private Function getCurrencyCellValue() As String
        Select Case lstCurr.SelectedIndex
            Case 0
                Return "?" & CurrCode
            Case 1
                Return CurrCode
            Case 2
                Return "P(CUR)"
            Case 3
                Return "CURDB(" & RowNum & ")"
            Case 4
                Return "CURCR(" & RowNum & ")"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Builds the currency editor: a form list, a currency drop-down shared by the "?" and fixed
    ''' forms, a note for P(CUR), and the row-number spin editor.
    ''' </summary>
    Sub FillCurrOptions()
        Dim CurrGroup As LayoutGroup = OptionsWindow.CreateGroup(Orientation.Horizontal, "", LayoutGroupView.Group, HorizontalAlignment.Left)
        Dim CFormGroup As LayoutGroup = OptionsWindow.CreateGroup(Orientation.Vertical, BusinessObjects.Resources.Resources.EntPatternEditCForm, LayoutGroupView.GroupBox, HorizontalAlignment.Left)
        Dim CValueGroup As LayoutGroup = OptionsWindow.CreateGroup(Orientation.Vertical, BusinessObjects.Resources.Resources.EntPatternEditCValue, LayoutGroupView.GroupBox, HorizontalAlignment.Left)

        CFormGroup.VerticalAlignment = VerticalAlignment.Stretch
        CValueGroup.VerticalAlignment = VerticalAlignment.Stretch

        Me.PanelEditPatternCell.Children.Clear()

        lstCurr = New ListBoxEdit()
        lstCurr.StyleSettings = New DevExpress.Xpf.Editors.RadioListBoxEditStyleSettings
        lstCurr.ShowCustomItems = False
        lstCurr.Name = "List"
        lstCurr.Items.Add("?" & Core.Resources.CurrencyCode)
        lstCurr.Items.Add(Core.Resources.CurrencyCode)
        ' Index 2 is always present. Only indices 3 and 4 depend on earlier rows.
        lstCurr.Items.Add("P(CUR)")

        If ActiveRowNum > 1 Then
            lstCurr.Items.Add("CURDB(" & BusinessObjects.Resources.Resources.EntPatternEditCRowNum & ")")
            lstCurr.Items.Add("CURCR(" & BusinessObjects.Resources.Resources.EntPatternEditCRowNum & ")")
        End If

        Dim ParseResult As New CurPatternParseResult
        If IsNothing(CurrentValue) Then CurrentValue = ""
        ' Same parse-and-select scheme as the account editor, using the currency parser and its
        ' pattern types.
        Dim vPatternType As CurPatternType = PatternFormulaCalculator.ParseCurExpression(CurrentValue, -1, ParseResult)
        If ParseResult.ErrorText = "" Then
            Select Case vPatternType
                Case CurPatternType.Question_Cur
                    lstCurr.SelectedIndex = 0
                    CurrCode = ParseResult.CurCode
                Case CurPatternType.CurCode
                    lstCurr.SelectedIndex = 1
                    CurrCode = ParseResult.CurCode
                ' P(CUR) carries no code, so CurrCode keeps its default.
                Case CurPatternType.ParamCur
                    lstCurr.SelectedIndex = 2
                Case CurPatternType.CURDBRownum
                    lstCurr.SelectedIndex = 3
                    RowNum = ParseResult.Rownum
                Case CurPatternType.CURCRRowNum
                    lstCurr.SelectedIndex = 4
                    RowNum = ParseResult.Rownum
                ' Unknown types and parse errors both open on "?currency" with an empty code.
                Case Else
                    lstCurr.SelectedIndex = 0
                    CurrCode = ""
            End Select
        Else
            lstCurr.SelectedIndex = 0
            CurrCode = ""
        End If


        CFormGroup.HorizontalAlignment = HorizontalAlignment.Left

        lstCurr.Padding = New Thickness(5, 2, 5, 2)
        lstCurr.Margin = New Thickness(-5)
        CFormGroup.Children.Add(lstCurr)


        'Поле Валюты 
        Dim lit1 As LayoutItemWithRequired = OptionsWindow.AddDropDown(Core.Resources.CurrencyCode, CurrCode, True, "Edit_Curr",
                  New Core.UI.Directories.CurrencyDataView(True, False, ""), False, LayoutItemLabelPosition.Top, Me)
        ' One Edit_Curr drop-down serves both index 0 and index 1, so changing the form keeps the
        ' code.
        Dim CURCtrl As DropDownControl = TryCast(LogicalTreeHelper.FindLogicalNode(lit1, "Edit_Curr"), DropDownControl)
        CURCtrl.Width = CURCtrl.RecommendedWidth
        Dim aBinding As New Binding("SelectedIndex")
        aBinding.Source = lstCurr
        aBinding.Converter = New Converters.SelectedIndexToVisibilityConverter
        aBinding.ConverterParameter = New Integer() {0, 1}
        lit1.SetBinding(LayoutItem.VisibilityProperty, aBinding)
        lit1.VerticalAlignment = VerticalAlignment.Top
        CValueGroup.Children.Add(lit1)
        'Поле параметров P(CUR)
        Dim litParamPCur As New TextBlock
        ' P(CUR) has no value to enter, so only an explanatory text is shown for index 2.
        litParamPCur.Text = BusinessObjects.Resources.Resources.EntPatternEditCGetParam
        Dim aBinding2 As New Binding("SelectedIndex")
        aBinding2.Source = lstCurr
        aBinding2.Converter = New Converters.SelectedIndexToVisibilityConverter
        aBinding2.ConverterParameter = New Integer() {2}
        litParamPCur.SetBinding(TextBlock.VisibilityProperty, aBinding2)
        litParamPCur.VerticalAlignment = VerticalAlignment.Top
        CValueGroup.Children.Add(litParamPCur)


        ' Two-way binding of the currency code to CurrCode, which the formatter reads.
        Dim cbind As New Binding("CurrCode")
        cbind.Source = Me
        cbind.Mode = BindingMode.TwoWay
        CURCtrl.SetBinding(DropDownControl.CodeProperty, cbind)


        Dim sp As New SpinEdit
        sp.IsFloatValue = False
        sp.MinValue = 1
        sp.MaxValue = ActiveRowNum - 1
        ' Same spin setup as in the account editor: range 1 to ActiveRowNum - 1, out-of-range
        ' values allowed until validation.
        sp.InvalidValueBehavior = DevExpress.Xpf.Editors.Validation.InvalidValueBehavior.AllowLeaveEditor
        sp.Name = "SpRowNum"

        Dim spbind As New Binding("RowNum")
        spbind.Source = Me
        spbind.Mode = BindingMode.TwoWay
        sp.SetBinding(SpinEdit.ValueProperty, spbind)
        Dim litRow As New LayoutItem()

        Dim aBinding3 As New Binding("SelectedIndex")
        aBinding3.Source = lstCurr
        aBinding3.Converter = New Converters.SelectedIndexToVisibilityConverter
        aBinding3.ConverterParameter = New Integer() {3, 4}
        litRow.SetBinding(LayoutItem.VisibilityProperty, aBinding3)
        litRow.HorizontalAlignment = HorizontalAlignment.Left
        litRow.VerticalAlignment = VerticalAlignment.Top
        litRow.Content = sp
        sp.MinWidth = 100
        sp.HorizontalAlignment = HorizontalAlignment.Left

        ' Matches the currency drop-down's width so the two editors align.
        litRow.Width = CURCtrl.Width
        litRow.Label = BusinessObjects.Resources.Resources.EntPatternEditRowNum
        litRow.LabelPosition = DevExpress.Xpf.LayoutControl.LayoutItemLabelPosition.Top

        CValueGroup.Children.Add(litRow)

        CValueGroup.Visibility = Windows.Visibility.Visible
        'Поля формы
        CurrGroup.Children.Add(CFormGroup)
        CFormGroup.Visibility = Windows.Visibility.Visible
        'Поля значения
        CurrGroup.Children.Add(CValueGroup)
        CurrGroup.Visibility = Windows.Visibility.Visible

        Me.PanelEditPatternCell.Children.Add(CurrGroup)
    End Sub


    ''' <summary>
    ''' Placeholder replaced by FillPartOptions.
    ''' </summary>
    Private Property lstPartner As New ListBoxEdit

    Private Property PPatternKind As PartPatternKind

    Private Enum PartPatternKind
        Question
        Partner
        RowNum
    End Enum

    ''' <summary>
    ''' Partner forms have no parameter option, so the row references sit at indices 2 and 3. For
    ''' example, index 2 with RowNum 3 gives "PRDB(3)".
    ''' </summary>
    Private Function getPartnerCellValue() As String
        Select Case lstPartner.SelectedIndex
            Case 0
                Return "?" & PartCode
            Case 1
                Return PartCode
            Case 2
                Return "PRDB(" & RowNum & ")"
            Case 3
                Return "PRCR(" & RowNum & ")"
            Case Else
                Return ""
        End Select
    End Function


    ''' <summary>
    ''' Same rule as currency: blank is allowed only for "?" (index 0), and the Edit_Partner inner
    ''' editor must report no validation error.
    ''' </summary>
    Private Sub ValidatePartnerCellValue()
        Select Case lstPartner.SelectedIndex
            Case 0, 1
                If String.IsNullOrWhiteSpace(PartCode) AndAlso lstPartner.SelectedIndex <> 0 Then
                    Throw New ASException(String.Format(Core.Resources.CodeEmpty, PartCode))
                End If
                ' Looked up by the name given to AddDropDown in FillPartOptions.
                Dim vDropDownControl = TryCast(LogicalTreeHelper.FindLogicalNode(PanelEditPatternCell, "Edit_Partner"), DropDownControl)
                If Not IsNothing(vDropDownControl) Then
                    If Not IsNothing(vDropDownControl.InnerCodeEdit.ValidationError) Then
                        ActiveControl = vDropDownControl
                        Throw New ASException(vDropDownControl.InnerCodeEdit.ValidationError.ErrorContent.ToString)
                    End If
                End If
            ' PRDB and PRCR references are limited to earlier rows.
            Case 2, 3 'Текущий контрагент
                ValidateRowNumberCellValue()
            Case Else
                Return
        End Select
    End Sub

    ''' <summary>
    ''' Builds the partner editor: a form list, the Edit_Partner drop-down for indices 0 and 1, and
    ''' the row-number spin editor for indices 2 and 3.
    ''' </summary>
    Sub FillPartOptions()
        Dim PartGroup As LayoutGroup = OptionsWindow.CreateGroup(Orientation.Horizontal, "", LayoutGroupView.Group, HorizontalAlignment.Left)
        Dim PFormGroup As LayoutGroup = OptionsWindow.CreateGroup(Orientation.Vertical, BusinessObjects.Resources.Resources.EntPatternEditCForm, LayoutGroupView.GroupBox, HorizontalAlignment.Left)
        Dim PValueGroup As LayoutGroup = OptionsWindow.CreateGroup(Orientation.Vertical, BusinessObjects.Resources.Resources.EntPatternEditCValue, LayoutGroupView.GroupBox, HorizontalAlignment.Left)

        PFormGroup.VerticalAlignment = VerticalAlignment.Stretch
        PValueGroup.VerticalAlignment = VerticalAlignment.Stretch

        Me.PanelEditPatternCell.Children.Clear()

        lstPartner = New ListBoxEdit()
        lstPartner.StyleSettings = New DevExpress.Xpf.Editors.RadioListBoxEditStyleSettings
        lstPartner.ShowCustomItems = False
        lstPartner.Name = "List"
        lstPartner.Items.Add("?" & Core.Resources.Partner)
        lstPartner.Items.Add(Core.Resources.Partner)
        ' Without earlier rows the list has only the two code forms.
        If ActiveRowNum > 1 Then
            lstPartner.Items.Add("PRDB(" & BusinessObjects.Resources.Resources.EntPatternEditCRowNum & ")")
            lstPartner.Items.Add("PRCR(" & BusinessObjects.Resources.Resources.EntPatternEditCRowNum & ")")
        End If
        Dim ParseResult As New PartnerPatternParseResult
        If IsNothing(CurrentValue) Then CurrentValue = ""
        ' The partner parser decides the index. Unlike the account editor, unmatched or failed
        ' text still copies ParseResult.Partner into PartCode.
        Dim vPatternType As PartnerPatternType = PatternFormulaCalculator.ParsePartnerExpression(CurrentValue, -1, ParseResult)
        If ParseResult.ErrorText = "" Then
            Select Case vPatternType
                Case PartnerPatternType.Question_Partner
                    lstPartner.SelectedIndex = 0
                    PartCode = ParseResult.Partner
                Case PartnerPatternType.Partner
                    lstPartner.SelectedIndex = 1
                    PartCode = ParseResult.Partner
                Case PartnerPatternType.PRDBRownum
                    lstPartner.SelectedIndex = 2
                    RowNum = ParseResult.Rownum
                Case PartnerPatternType.PRCrRowNum
                    lstPartner.SelectedIndex = 3
                    RowNum = ParseResult.Rownum
                ' Unrecognised types fall back to the "?partner" form.
                Case Else
                    lstPartner.SelectedIndex = 0
                    PartCode = ParseResult.Partner
            End Select
        Else
            lstPartner.SelectedIndex = 0
            PartCode = ParseResult.Partner
        End If

        PFormGroup.HorizontalAlignment = HorizontalAlignment.Left

        lstPartner.Padding = New Thickness(5, 2, 5, 2)
        lstPartner.Margin = New Thickness(-5)
        PFormGroup.Children.Add(lstPartner)
        '
        '          Форма ввода Контрагента
        '
        'Поле Контрагента
        Dim lit2 As LayoutItemWithRequired = OptionsWindow.AddDropDown(Core.Resources.Partner, PartCode, True, "Edit_Partner",
                  New Directories.PartnersDataView(Directories.ShowPartnersModeType.CodeCaption, True), False, LayoutItemLabelPosition.Top, Me)
        ' The drop-down's recommended width also sets the row editor's width below.
        Dim PartCtrl As DropDownControl = TryCast(LogicalTreeHelper.FindLogicalNode(lit2, "Edit_Partner"), DropDownControl)
        PartCtrl.Width = PartCtrl.RecommendedWidth
        Dim aBinding As New Binding("SelectedIndex")
        aBinding.Source = lstPartner
        aBinding.Converter = New Converters.SelectedIndexToVisibilityConverter
        aBinding.ConverterParameter = New Integer() {0, 1}
        lit2.SetBinding(LayoutItem.VisibilityProperty, aBinding)
        lit2.VerticalAlignment = VerticalAlignment.Top
        PValueGroup.Children.Add(lit2)

        '
        'Поле номера строки
        '

        Dim pbind As New Binding("PartCode")
        ' Two-way binding of the partner code to PartCode, read by getPartnerCellValue.
        pbind.Source = Me
        pbind.Mode = BindingMode.TwoWay
        PartCtrl.SetBinding(DropDownControl.CodeProperty, pbind)

        Dim sp As New SpinEdit
        sp.IsFloatValue = False
        sp.InvalidValueBehavior = DevExpress.Xpf.Editors.Validation.InvalidValueBehavior.AllowLeaveEditor
        sp.MinValue = 1
        ' Row range 1 to ActiveRowNum - 1, as in the other editors.
        sp.MaxValue = ActiveRowNum - 1
        sp.Name = "SpRowNum"

        Dim spbind As New Binding("RowNum")
        spbind.Source = Me
        spbind.Mode = BindingMode.TwoWay
        sp.SetBinding(SpinEdit.ValueProperty, spbind)
        Dim litRow As New LayoutItem()

        Dim aBinding2 As New Binding("SelectedIndex")
        aBinding2.Source = lstPartner
        aBinding2.Converter = New Converters.SelectedIndexToVisibilityConverter
        ' The row editor is tied to indices 2 and 3, the PRDB and PRCR forms.
        aBinding2.ConverterParameter = New Integer() {2, 3}
        litRow.SetBinding(LayoutItem.VisibilityProperty, aBinding2)
        litRow.HorizontalAlignment = HorizontalAlignment.Left
        litRow.VerticalAlignment = VerticalAlignment.Top
        litRow.Content = sp
        sp.MinWidth = 100
        sp.HorizontalAlignment = HorizontalAlignment.Left

        litRow.Width = PartCtrl.Width
        litRow.Label = BusinessObjects.Resources.Resources.EntPatternEditRowNum
        litRow.LabelPosition = DevExpress.Xpf.LayoutControl.LayoutItemLabelPosition.Top

        PValueGroup.Children.Add(litRow)

        PValueGroup.Visibility = Windows.Visibility.Visible
        'Поля формы
        PartGroup.Children.Add(PFormGroup)
        PFormGroup.Visibility = Windows.Visibility.Visible
        'Поля значения
        PartGroup.Children.Add(PValueGroup)
        PartGroup.Visibility = Windows.Visibility.Visible

        Me.PanelEditPatternCell.Children.Add(PartGroup)
    End Sub

    ''' <summary>
    ''' Placeholder replaced by FillAnalytic1Options.
    ''' </summary>
    Private Property lstAnalytic1 As New ListBoxEdit

    Private Property A1PatternKind As Analytic1PatternKind

    Private Enum Analytic1PatternKind
        Question
        Analytic1
        RowNum
    End Enum

    ''' <summary>
    ''' Index meanings: 0 "?code", 1 code, 2 "AN1DB(n)", 3 "AN1CR(n)". For example, index 3 with
    ''' RowNum 2 gives "AN1CR(2)".
    ''' </summary>
    Private Function getAnalytic1CellValue() As String
        Select Case lstAnalytic1.SelectedIndex
            Case 0
                Return "?" & Analytic1Code
            Case 1
                Return Analytic1Code
            Case 2
                Return "AN1DB(" & RowNum & ")"
            Case 3
                Return "AN1CR(" & RowNum & ")"
            Case Else
                Return ""
        End Select

    End Function

    ''' <summary>
    ''' A blank code is accepted only for the "?" form. Otherwise the Edit_Analytic1 inner editor
    ''' must carry no validation error.
    ''' </summary>
    Private Sub ValidateAnalytic1CellValue()
        Select Case lstAnalytic1.SelectedIndex
            Case 0, 1
                If String.IsNullOrWhiteSpace(Analytic1Code) AndAlso lstAnalytic1.SelectedIndex <> 0 Then
                    Throw New ASException(String.Format(Core.Resources.CodeEmpty, Analytic1Code))
                End If
                Dim vDropDownControl = TryCast(LogicalTreeHelper.FindLogicalNode(PanelEditPatternCell, "Edit_Analytic1"), DropDownControl)
                If Not IsNothing(vDropDownControl) Then
                    If Not IsNothing(vDropDownControl.InnerCodeEdit.ValidationError) Then
                        ActiveControl = vDropDownControl
                        Throw New ASException(vDropDownControl.InnerCodeEdit.ValidationError.ErrorContent.ToString)
                    End If
                End If
            ' AN1DB and AN1CR must point at an earlier row.
            Case 2, 3 'Текущий Аналитик1
                ValidateRowNumberCellValue()
            Case Else
                Return
        End Select
    End Sub

    ''' <summary>
    ''' Builds the first-analytic editor. The layout matches the partner editor, with the
    ''' analytic-group directory in place of partners.
    ''' </summary>
    Sub FillAnalytic1Options()
        Dim PartGroup As LayoutGroup = OptionsWindow.CreateGroup(Orientation.Horizontal, "", LayoutGroupView.Group, HorizontalAlignment.Left)
        Dim PFormGroup As LayoutGroup = OptionsWindow.CreateGroup(Orientation.Vertical, BusinessObjects.Resources.Resources.EntPatternEditCForm, LayoutGroupView.GroupBox, HorizontalAlignment.Left)
        Dim PValueGroup As LayoutGroup = OptionsWindow.CreateGroup(Orientation.Vertical, BusinessObjects.Resources.Resources.EntPatternEditCValue, LayoutGroupView.GroupBox, HorizontalAlignment.Left)

        PFormGroup.VerticalAlignment = VerticalAlignment.Stretch
        PValueGroup.VerticalAlignment = VerticalAlignment.Stretch

        Me.PanelEditPatternCell.Children.Clear()

        lstAnalytic1 = New ListBoxEdit()
        lstAnalytic1.StyleSettings = New DevExpress.Xpf.Editors.RadioListBoxEditStyleSettings
        lstAnalytic1.ShowCustomItems = False

        lstAnalytic1.Name = "List"
        lstAnalytic1.Items.Add("?" & BusinessObjects.Resources.Resources.AnalyticGroup1)
        lstAnalytic1.Items.Add(BusinessObjects.Resources.Resources.AnalyticGroup1)

        If ActiveRowNum > 1 Then
            ' sRowNum holds the same caption that the other editors read from resources.
            lstAnalytic1.Items.Add("AN1DB(" & sRowNum & ")")
            lstAnalytic1.Items.Add("AN1CR(" & sRowNum & ")")
        End If

        Dim ParseResult As New AnalyticPatternParseResult
        If IsNothing(CurrentValue) Then CurrentValue = ""
        ' Both analytic editors share one parser. Only the AN1 row types select the row options
        ' here.
        Dim vPatternType As AnalyticPatternType = PatternFormulaCalculator.ParseAnalyticExpression(CurrentValue, -1, ParseResult)
        If ParseResult.ErrorText = "" Then
            Select Case vPatternType
                Case AnalyticPatternType.Question_Analitc
                    lstAnalytic1.SelectedIndex = 0
                    Analytic1Code = ParseResult.Analytic
                Case AnalyticPatternType.Analytic
                    lstAnalytic1.SelectedIndex = 1
                    Analytic1Code = ParseResult.Analytic
                ' An AN2 row reference has no case here, so in this column it falls to the "?"
                ' form.
                Case AnalyticPatternType.AN1DBRownum
                    lstAnalytic1.SelectedIndex = 2
                    RowNum = ParseResult.Rownum
                Case AnalyticPatternType.AN1CRRownum
                    lstAnalytic1.SelectedIndex = 3
                    RowNum = ParseResult.Rownum
                ' Unmatched types keep the parsed analytic code under the "?" form.
                Case Else
                    lstAnalytic1.SelectedIndex = 0
                    Analytic1Code = ParseResult.Analytic
            End Select
        Else
            lstAnalytic1.SelectedIndex = 0
            Analytic1Code = ParseResult.Analytic
        End If

        PFormGroup.HorizontalAlignment = HorizontalAlignment.Left

        lstAnalytic1.Padding = New Thickness(5, 2, 5, 2)
        lstAnalytic1.Margin = New Thickness(-5)
        PFormGroup.Children.Add(lstAnalytic1)
        '
        '          Форма ввода Аналитик 1
        '
        Dim lit2 As LayoutItemWithRequired = OptionsWindow.AddDropDown(BusinessObjects.Resources.Resources.AnalyticGroup1, Analytic1Code, True, "Edit_Analytic1",
                  New Directories.AnalyticGroup1ListDataView("", ChartOfAccountsNodeType.Leaf, True),
                  False, LayoutItemLabelPosition.Top, Me)
        ' The data view lists leaf nodes only. The local name PartCtrl is reused from the partner
        ' editor.
        Dim PartCtrl As DropDownControl = TryCast(LogicalTreeHelper.FindLogicalNode(lit2, "Edit_Analytic1"), DropDownControl)
        PartCtrl.Width = PartCtrl.RecommendedWidth
        Dim aBinding As New Binding("SelectedIndex")
        aBinding.Source = lstAnalytic1
        aBinding.Converter = New Converters.SelectedIndexToVisibilityConverter
        aBinding.ConverterParameter = New Integer() {0, 1}
        lit2.SetBinding(LayoutItem.VisibilityProperty, aBinding)
        lit2.VerticalAlignment = VerticalAlignment.Top
        PValueGroup.Children.Add(lit2)

        '
        'Поле номера строки
        '
        Dim pbind As New Binding("Analytic1Code")
        ' Two-way binding of the code to Analytic1Code.
        pbind.Source = Me
        pbind.Mode = BindingMode.TwoWay
        PartCtrl.SetBinding(DropDownControl.CodeProperty, pbind)

        Dim sp As New SpinEdit
        sp.IsFloatValue = False
        sp.InvalidValueBehavior = DevExpress.Xpf.Editors.Validation.InvalidValueBehavior.AllowLeaveEditor
        sp.MinValue = 1
        ' Row range 1 to ActiveRowNum - 1.
        sp.MaxValue = ActiveRowNum - 1
        sp.Name = "SpRowNum"

        Dim spbind As New Binding("RowNum")
        spbind.Source = Me
        spbind.Mode = BindingMode.TwoWay
        sp.SetBinding(SpinEdit.ValueProperty, spbind)
        Dim litRow As New LayoutItem()

        Dim aBinding2 As New Binding("SelectedIndex")
        aBinding2.Source = lstAnalytic1
        aBinding2.Converter = New Converters.SelectedIndexToVisibilityConverter
        aBinding2.ConverterParameter = New Integer() {2, 3}
        litRow.SetBinding(LayoutItem.VisibilityProperty, aBinding2)
        litRow.HorizontalAlignment = HorizontalAlignment.Left
        litRow.VerticalAlignment = VerticalAlignment.Top
        litRow.Content = sp
        sp.MinWidth = 100
        sp.HorizontalAlignment = HorizontalAlignment.Left

        litRow.Width = PartCtrl.Width
        litRow.Label = BusinessObjects.Resources.Resources.EntPatternEditRowNum
        litRow.LabelPosition = DevExpress.Xpf.LayoutControl.LayoutItemLabelPosition.Top

        PValueGroup.Children.Add(litRow)

        PValueGroup.Visibility = Windows.Visibility.Visible
        'Поля формы
        PartGroup.Children.Add(PFormGroup)
        PFormGroup.Visibility = Windows.Visibility.Visible
        'Поля значения
        PartGroup.Children.Add(PValueGroup)
        PartGroup.Visibility = Windows.Visibility.Visible

        Me.PanelEditPatternCell.Children.Add(PartGroup)
    End Sub

    ''' <summary>
    ''' Placeholder replaced by FillAnalytic2Options.
    ''' </summary>
    Private Property lstAnalytic2 As New ListBoxEdit

    Private Property A2PatternKind As Analytic2PatternKind

    Private Enum Analytic2PatternKind
        Question
        Analytic2
        RowNum
    End Enum

    ''' <summary>
    ''' Mirrors the first-analytic formatter with AN2 prefixes. For example, index 2 with RowNum 1
    ''' gives "AN2DB(1)".
    ''' </summary>
    Private Function getAnalytic2CellValue() As String
        Select Case lstAnalytic2.SelectedIndex
            Case 0
                Return "?" & Analytic2Code
            Case 1
                Return Analytic2Code
            Case 2
                Return "AN2DB(" & RowNum & ")"
            Case 3
                Return "AN2CR(" & RowNum & ")"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Same checks as for the first analytic, on Analytic2Code and the Edit_Analytic2 editor.
    ''' </summary>
    Private Sub ValidateAnalytic2CellValue()
        Select Case lstAnalytic2.SelectedIndex
            Case 0, 1
                If String.IsNullOrWhiteSpace(Analytic2Code) AndAlso lstAnalytic2.SelectedIndex <> 0 Then
                    Throw New ASException(String.Format(Core.Resources.CodeEmpty, Analytic2Code))
                End If
                Dim vDropDownControl = TryCast(LogicalTreeHelper.FindLogicalNode(PanelEditPatternCell, "Edit_Analytic2"), DropDownControl)
                If Not IsNothing(vDropDownControl) Then
                    If Not IsNothing(vDropDownControl.InnerCodeEdit.ValidationError) Then
                        ActiveControl = vDropDownControl
                        Throw New ASException(vDropDownControl.InnerCodeEdit.ValidationError.ErrorContent.ToString)
                    End If
                End If
            Case 2, 3 'Текущий Аналитик2
                ValidateRowNumberCellValue()
            Case Else
                Return
        End Select
    End Sub

    ''' <summary>
    ''' Builds the second-analytic editor, the same as FillAnalytic1Options but with the second
    ''' analytic group's directory and AN2 row forms.
    ''' </summary>
    Sub FillAnalytic2Options()
        Dim PartGroup As LayoutGroup = OptionsWindow.CreateGroup(Orientation.Horizontal, "", LayoutGroupView.Group, HorizontalAlignment.Left)
        Dim PFormGroup As LayoutGroup = OptionsWindow.CreateGroup(Orientation.Vertical, BusinessObjects.Resources.Resources.EntPatternEditCForm, LayoutGroupView.GroupBox, HorizontalAlignment.Left)
        Dim PValueGroup As LayoutGroup = OptionsWindow.CreateGroup(Orientation.Vertical, BusinessObjects.Resources.Resources.EntPatternEditCValue, LayoutGroupView.GroupBox, HorizontalAlignment.Left)

        PFormGroup.VerticalAlignment = VerticalAlignment.Stretch
        PValueGroup.VerticalAlignment = VerticalAlignment.Stretch

        Me.PanelEditPatternCell.Children.Clear()

        lstAnalytic2 = New ListBoxEdit()
        lstAnalytic2.StyleSettings = New DevExpress.Xpf.Editors.RadioListBoxEditStyleSettings
        lstAnalytic2.ShowCustomItems = False

        lstAnalytic2.Name = "List"
        lstAnalytic2.Items.Add("?" & BusinessObjects.Resources.Resources.AnalyticGroup2)
        lstAnalytic2.Items.Add(BusinessObjects.Resources.Resources.AnalyticGroup2)
        If ActiveRowNum > 1 Then
            lstAnalytic2.Items.Add("AN2DB(" & sRowNum & ")")
            lstAnalytic2.Items.Add("AN2CR(" & sRowNum & ")")
        End If
        Dim ParseResult As New AnalyticPatternParseResult
        If IsNothing(CurrentValue) Then CurrentValue = ""
        ' Only the AN2 row types select the row options. AN1 references fall to the "?" form.
        Dim vPatternType As AnalyticPatternType = PatternFormulaCalculator.ParseAnalyticExpression(CurrentValue, -1, ParseResult)
        If ParseResult.ErrorText = "" Then
            Select Case vPatternType
                Case AnalyticPatternType.Question_Analitc
                    lstAnalytic2.SelectedIndex = 0
                    Analytic2Code = ParseResult.Analytic
                Case AnalyticPatternType.Analytic
                    lstAnalytic2.SelectedIndex = 1
                    Analytic2Code = ParseResult.Analytic
                ' RowNum takes the parsed row for the AN2DB form.
                Case AnalyticPatternType.AN2DBRownum
                    lstAnalytic2.SelectedIndex = 2
                    RowNum = ParseResult.Rownum
                Case AnalyticPatternType.AN2CRRownum
                    lstAnalytic2.SelectedIndex = 3
                    RowNum = ParseResult.Rownum
                Case Else
                    lstAnalytic2.SelectedIndex = 0
                    Analytic2Code = ParseResult.Analytic
            End Select
        Else
            lstAnalytic2.SelectedIndex = 0
            Analytic2Code = ParseResult.Analytic
        End If

        PFormGroup.HorizontalAlignment = HorizontalAlignment.Left

        lstAnalytic2.Padding = New Thickness(5, 2, 5, 2)
        lstAnalytic2.Margin = New Thickness(-5)
        PFormGroup.Children.Add(lstAnalytic2)
        '
        '          Форма ввода Аналитик 2
        '
        Dim lit2 As LayoutItemWithRequired = OptionsWindow.AddDropDown(BusinessObjects.Resources.Resources.AnalyticGroup2, Analytic2Code, True, "Edit_Analytic2",
                  New Directories.AnalyticGroup2ListDataView("", ChartOfAccountsNodeType.Leaf, True), False, LayoutItemLabelPosition.Top, Me)
        ' The Edit_Analytic2 drop-down lists leaf nodes only.
        Dim PartCtrl As DropDownControl = TryCast(LogicalTreeHelper.FindLogicalNode(lit2, "Edit_Analytic2"), DropDownControl)
        PartCtrl.Width = PartCtrl.RecommendedWidth
        Dim aBinding As New Binding("SelectedIndex")
        aBinding.Source = lstAnalytic2
        aBinding.Converter = New Converters.SelectedIndexToVisibilityConverter
        aBinding.ConverterParameter = New Integer() {0, 1}
        lit2.SetBinding(LayoutItem.VisibilityProperty, aBinding)
        lit2.VerticalAlignment = VerticalAlignment.Top
        PValueGroup.Children.Add(lit2)
        '
        'Поле номера строки
        '
        Dim pbind As New Binding("Analytic2Code")
        pbind.Source = Me
        pbind.Mode = BindingMode.TwoWay
        PartCtrl.SetBinding(DropDownControl.CodeProperty, pbind)

        Dim sp As New SpinEdit
        sp.IsFloatValue = False
        sp.InvalidValueBehavior = DevExpress.Xpf.Editors.Validation.InvalidValueBehavior.AllowLeaveEditor
        sp.MinValue = 1
        ' Row range 1 to ActiveRowNum - 1.
        sp.MaxValue = ActiveRowNum - 1
        sp.Name = "SpRowNum"

        Dim spbind As New Binding("RowNum")
        spbind.Source = Me
        spbind.Mode = BindingMode.TwoWay
        sp.SetBinding(SpinEdit.ValueProperty, spbind)
        Dim litRow As New LayoutItem()

        Dim aBinding2 As New Binding("SelectedIndex")
        aBinding2.Source = lstAnalytic2
        aBinding2.Converter = New Converters.SelectedIndexToVisibilityConverter
        aBinding2.ConverterParameter = New Integer() {2, 3}
        litRow.SetBinding(LayoutItem.VisibilityProperty, aBinding2)
        litRow.HorizontalAlignment = HorizontalAlignment.Left
        litRow.VerticalAlignment = VerticalAlignment.Top
        litRow.Content = sp
        sp.MinWidth = 100
        sp.HorizontalAlignment = HorizontalAlignment.Left

        litRow.Width = PartCtrl.Width
        litRow.Label = BusinessObjects.Resources.Resources.EntPatternEditRowNum
        litRow.LabelPosition = DevExpress.Xpf.LayoutControl.LayoutItemLabelPosition.Top

        PValueGroup.Children.Add(litRow)

        PValueGroup.Visibility = Windows.Visibility.Visible
        'Поля формы
        PartGroup.Children.Add(PFormGroup)
        PFormGroup.Visibility = Windows.Visibility.Visible

        'Поля значения
        PartGroup.Children.Add(PValueGroup)
        PartGroup.Visibility = Windows.Visibility.Visible

        Me.PanelEditPatternCell.Children.Add(PartGroup)
    End Sub

    ''' <summary>
    ''' Placeholder replaced by FillSummaOptions.
    ''' </summary>
    Private Property lstSumma As New ListBoxEdit

    ''' <summary>
    ''' Set by ParseSummaExpression alongside its return value.
    ''' </summary>
    Private Property SPatternKind As SummaPatternKind

    ''' <summary>
    ''' The ordinals equal the indices ParseSummaExpression returns and lstSumma uses: Question 0,
    ''' Formula 1, Param 2, RowNum 3.
    ''' </summary>
    Private Enum SummaPatternKind
        Question
        Formula
        Param
        RowNum
    End Enum

    ''' <summary>
    ''' Classifies amount text and returns the radio index. It also sets SummaCurr and RowNum as
    ''' side effects, so it must run before the editors that bind to them are read.
    ''' </summary>
    Private Function ParseSummaExpression(CurrentValue As String, IsSumNCC As Boolean) As Integer
        CurrentValue = CurrentValue.Trim()
        ' Removes every space, not only the ends. A formula typed with spaces therefore opens
        ' without them.
        CurrentValue = CurrentValue.Replace(" ", "")
        ' Cleared so that only the formula form leaves text in the formula editor.
        SummaCurr = ""
        Try
            ' Reset for every non-row-reference result, so the spin editor starts at row 1.
            RowNum = 1
            ' An empty cell opens as "?".
            If CurrentValue = "?" OrElse CurrentValue = "" Then
                SPatternKind = SummaPatternKind.Question
                Return 0
            End If
            ' AndAlso binds tighter than OrElse, so each parameter name is matched only for its
            ' own column type. For example, "p(summanc)" in a currency-amount column is not a
            ' parameter and falls through to the formula case.
            If Not IsSumNCC AndAlso CurrentValue.ToUpper = "P(SUMMACUR)" OrElse IsSumNCC AndAlso CurrentValue.ToUpper = "P(SUMMANC)" Then
                SPatternKind = SummaPatternKind.Param
                Return 2
            End If
            ' In the currency-amount column, "SUMMA(12)" matches. "SUMMANC(12)" does not, because
            ' "(" must follow "SUMMA" directly, so it becomes a formula.
            If Not IsSumNCC AndAlso Regex.IsMatch(CurrentValue.ToUpper(), "^SUMMA\([0-9]+\)$") Then
                ' Takes the digits between the parentheses. For "SUMMA(12)", length 9,
                ' Substring(6, 2) is "12".
                RowNum = CType(CurrentValue.Substring(6, CurrentValue.Length - 7), Integer)
                SPatternKind = SummaPatternKind.RowNum
                Return 3
            End If

            If IsSumNCC AndAlso Regex.IsMatch(CurrentValue.ToUpper(), "^SUMMANC\([0-9]+\)$") Then
                ' For "SUMMANC(12)", length 11, Substring(8, 2) is "12".
                RowNum = CType(CurrentValue.Substring(8, CurrentValue.Length - 9), Integer)
                SPatternKind = SummaPatternKind.RowNum
                Return 3
            End If

            ' Anything else is treated as a free formula and shown in the editor without its
            ' spaces.
            SummaCurr = CurrentValue
            SPatternKind = SummaPatternKind.Formula
            Return 1
        Catch ex As Exception
            Throw New ASException(CurrentValue + " - Invalid Expression")
        End Try

    End Function

    ''' <summary>
    ''' Index 0 is "?", 1 the formula, 2 the parameter name and 3 the row reference. The names
    ''' depend on the column type, so "SUMMA(3)" and "SUMMANC(3)" come from the same index.
    ''' </summary>
    Private Function getSummaCellValue() As String
        Select Case lstSumma.SelectedIndex
            Case 0
                Return "?"
            Case 1
                ' The formula editor accepts Enter, so line breaks are turned into spaces to keep
                ' the cell text on one line.
                Return Replace(SummaCurr, vbCrLf, " ")
            Case 2
                If MyColType = PatternCellType.Summa Then Return "P(SUMMACUR)" Else Return "P(SUMMANC)"
            Case 3
                ' For example, RowNum 4 gives "SUMMA(4)" in the Summa column and "SUMMANC(4)" in
                ' the SummaNC column.
                If MyColType = PatternCellType.Summa Then Return "SUMMA(" & RowNum & ")" Else Return "SUMMANC(" & RowNum & ")"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Builds the amount editor: a form list, explanatory texts for "?" and the parameter, a
    ''' wrapping formula editor, and the row-number spin editor. The coltype and IsSumNCC arguments
    ''' choose the parameter and row prefixes.
    ''' </summary>
    Sub FillSummaOptions(coltype As PatternCellType, IsSumNCC As Boolean)
        Dim PartGroup As LayoutGroup = OptionsWindow.CreateGroup(Orientation.Horizontal, "", LayoutGroupView.Group, HorizontalAlignment.Left)
        Dim PFormGroup As LayoutGroup = OptionsWindow.CreateGroup(Orientation.Vertical, BusinessObjects.Resources.Resources.EntPatternEditCForm, LayoutGroupView.GroupBox, HorizontalAlignment.Left)
        Dim PValueGroup As LayoutGroup = OptionsWindow.CreateGroup(Orientation.Vertical, BusinessObjects.Resources.Resources.EntPatternEditCValue, LayoutGroupView.GroupBox, HorizontalAlignment.Left)

        PFormGroup.VerticalAlignment = VerticalAlignment.Stretch
        PValueGroup.VerticalAlignment = VerticalAlignment.Stretch

        Me.PanelEditPatternCell.Children.Clear()

        lstSumma = New ListBoxEdit()
        lstSumma.StyleSettings = New DevExpress.Xpf.Editors.RadioListBoxEditStyleSettings
        lstSumma.ShowCustomItems = False
        lstSumma.Name = "List"
        lstSumma.Items.Add("?")
        lstSumma.Items.Add(Core.Resources.Formula)
        ' Item order must match the indices returned by ParseSummaExpression: "?", formula,
        ' parameter, then the row reference only when earlier rows exist.
        If coltype = PatternCellType.Summa Then
            lstSumma.Items.Add("P(SUMMACUR)")
            If ActiveRowNum > 1 Then lstSumma.Items.Add("SUMMA(" & BusinessObjects.Resources.Resources.EntPatternEditCRowNum & ")")
        Else
            lstSumma.Items.Add("P(SUMMANC)")
            If ActiveRowNum > 1 Then
                lstSumma.Items.Add("SUMMANC(" & BusinessObjects.Resources.Resources.EntPatternEditCRowNum & ")")
            End If
        End If
        If IsNothing(CurrentValue) Then CurrentValue = ""

        ' The parser's return value becomes the selected index directly.
        lstSumma.SelectedIndex = ParseSummaExpression(CurrentValue, IsSumNCC)


        PFormGroup.HorizontalAlignment = HorizontalAlignment.Left

        lstSumma.Padding = New Thickness(5, 2, 5, 2)
        lstSumma.Margin = New Thickness(-5)
        PFormGroup.Children.Add(lstSumma)

        Dim litParamPCur As New TextBlock
        litParamPCur.Text = BusinessObjects.Resources.Resources.EntPatternEditCGetParam

        ' One width, derived from the length of the parameter note, is applied to all four value
        ' items so that they line up.
        Dim curwidth = Core.UI.SizeCalculator.WidthForString(litParamPCur.Text.Length)
        Dim aBinding2 As New Binding("SelectedIndex")
        aBinding2.Source = lstSumma
        aBinding2.Converter = New Converters.SelectedIndexToVisibilityConverter
        aBinding2.ConverterParameter = New Integer() {2}
        litParamPCur.SetBinding(TextBlock.VisibilityProperty, aBinding2)
        litParamPCur.VerticalAlignment = VerticalAlignment.Top
        litParamPCur.Width = curwidth
        PValueGroup.Children.Add(litParamPCur)

        ' Note for the "?" form, visible only at index 0.
        Dim litSumma As New TextBlock
        litSumma.Text = BusinessObjects.Resources.Resources.EntPatternEditCGetSumma
        Dim aBindingS As New Binding("SelectedIndex")
        aBindingS.Source = lstSumma
        aBindingS.Converter = New Converters.SelectedIndexToVisibilityConverter
        aBindingS.ConverterParameter = New Integer() {0}
        litSumma.SetBinding(TextBlock.VisibilityProperty, aBindingS)
        litSumma.VerticalAlignment = VerticalAlignment.Top
        litSumma.Width = litParamPCur.Width

        PValueGroup.Children.Add(litSumma)

        ' The formula editor wraps and binds two-way to SummaCurr.
        Dim ed As New Core.UI.TextEditExt
        ed.TextWrapping = TextWrapping.Wrap
        Dim edbind As New Binding("SummaCurr")
        edbind.Source = Me
        edbind.Mode = BindingMode.TwoWay
        ed.SetBinding(TextEdit.EditValueProperty, edbind)
        ' Text is limited to 500 characters. Returns and tabs are accepted, and returns are
        ' flattened by getSummaCellValue.
        ed.MaxLength = 500
        ed.AcceptsReturn = True
        ed.AcceptsTab = True
        Dim lit2 As New DevExpress.Xpf.LayoutControl.LayoutItem
        lit2.HorizontalAlignment = HorizontalAlignment.Left
        lit2.Content = ed
        lit2.IsEnabled = True


        lit2.Label = Core.Resources.Formula
        lit2.LabelPosition = DevExpress.Xpf.LayoutControl.LayoutItemLabelPosition.Top

        ' The formula item is tied to index 1.
        Dim aBinding1 As New Binding("SelectedIndex")
        aBinding1.Source = lstSumma
        aBinding1.Converter = New Converters.SelectedIndexToVisibilityConverter
        aBinding1.ConverterParameter = New Integer() {1}
        lit2.SetBinding(LayoutItem.VisibilityProperty, aBinding1)
        lit2.VerticalAlignment = VerticalAlignment.Top
        lit2.Width = curwidth

        PValueGroup.Children.Add(lit2)

        '
        'Поле номера строки
        '
        Dim sp As New SpinEdit
        ' Row range 1 to ActiveRowNum - 1, with out-of-range values left for
        ' ValidateRowNumberCellValue.
        sp.IsFloatValue = False
        sp.InvalidValueBehavior = DevExpress.Xpf.Editors.Validation.InvalidValueBehavior.AllowLeaveEditor
        sp.MinValue = 1
        sp.MaxValue = ActiveRowNum - 1
        sp.Name = "SpRowNum"

        Dim spbind As New Binding("RowNum")
        spbind.Source = Me
        spbind.Mode = BindingMode.TwoWay
        sp.SetBinding(SpinEdit.ValueProperty, spbind)
        Dim litRow As New LayoutItem()

        Dim aBinding3 As New Binding("SelectedIndex")
        aBinding3.Source = lstSumma
        aBinding3.Converter = New Converters.SelectedIndexToVisibilityConverter
        ' The amount forms have a single row reference, at index 3, matching ValidateNewValue.
        aBinding3.ConverterParameter = New Integer() {3}
        litRow.SetBinding(LayoutItem.VisibilityProperty, aBinding3)
        litRow.HorizontalAlignment = HorizontalAlignment.Left
        litRow.VerticalAlignment = VerticalAlignment.Top
        litRow.Content = sp
        sp.MinWidth = 100
        sp.HorizontalAlignment = HorizontalAlignment.Left

        litRow.Width = curwidth
        litRow.Label = BusinessObjects.Resources.Resources.EntPatternEditRowNum
        litRow.LabelPosition = DevExpress.Xpf.LayoutControl.LayoutItemLabelPosition.Top

        PValueGroup.Children.Add(litRow)

        PValueGroup.Visibility = Windows.Visibility.Visible
        'Поля формы
        PartGroup.Children.Add(PFormGroup)
        PFormGroup.Visibility = Windows.Visibility.Visible

        'Поля значения
        PartGroup.Children.Add(PValueGroup)
        PartGroup.Visibility = Windows.Visibility.Visible

        Me.PanelEditPatternCell.Children.Add(PartGroup)
    End Sub

    ''' <summary>
    ''' Blocks every close attempt while AllowClose is False, which is the state after a failed
    ''' validation. Cancel sets it back to True before closing.
    ''' </summary>
    Private Sub PatternAccountCellEdit_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        If Not AllowClose Then
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' Ctrl+Enter acts like OK. The modifier test requires Ctrl alone, so Ctrl+Shift+Enter does
    ''' nothing.
    ''' </summary>
    Private Sub PatternAccountCellEdit_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.Key = Key.Enter AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
            ValidateOnClose()
        End If
    End Sub

    ''' <summary>
    ''' Shared by OK and Ctrl+Enter. Success closes the dialog with a True result. Failure keeps it
    ''' open, focuses the editor named in ActiveControl, and reports the error.
    ''' </summary>
    Private Sub ValidateOnClose()
        Try
            ' Reset first so a passing retry can close after an earlier failure.
            AllowClose = True
            ValidateNewValue()
            ' Setting DialogResult closes a window shown with ShowDialog. The Closing handler then
            ' sees AllowClose True.
            DialogResult = True
        Catch ex As Exception
            ' Any exception counts as a validation failure, including a failed conversion of the
            ' row-number text.
            AllowClose = False
            If Not IsNothing(ActiveControl) Then
                Dim vDropDown As DropDownControl = TryCast(ActiveControl, DropDownControl)
                If Not IsNothing(vDropDown) Then
                    ' For a drop-down, keyboard focus goes to its inner code editor with the caret
                    ' at the start, so typing edits the code directly.
                    Keyboard.Focus(vDropDown.InnerCodeEdit)
                    vDropDown.InnerCodeEdit.CaretIndex = 0
                Else
                    ActiveControl.Focus()
                End If
            End If
            ' Reporting is left to the shared Core.UI error handler.
            Core.UI.Settings.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Cancel always closes, even after a failed OK, because it sets AllowClose back to True before
    ''' setting a False DialogResult.
    ''' </summary>
    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        AllowClose = True
        DialogResult = False
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
