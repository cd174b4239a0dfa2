Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.EntriesEngine
Imports QuataVik.Core
Imports QuataVik.Core.UI

''' <summary>
''' Where the entries grid shows rows set by the program (SystemGenerated) or rows the user typed
''' or took from a pattern (ManualEdited). A document stores ManualEdited rows as shown and
''' regenerates the others.
''' </summary>
Public Enum EntriesStates
    SystemGenerated
    ManualEdited
End Enum

''' <summary>
''' The entries (transactions) part of a document window or dialog: a pattern selector above the
''' grid of debit/credit rows. Choosing a pattern fills the rows from it with DocParams; the
''' magic button asks the window to regenerate the system entries.
''' </summary>
Public Class EntriesControl
    Inherits UserControl

    Public Event AutoGenerateEntries(ByVal sender As Object)
    Public Event WriteToStatusBarForCurrentRow(ByVal sender As Object, ByVal msg As String)

    Private ReadOnly mDoc As Document
    Private mEntriesRows As IList(Of EntriesRow) = New BindingList(Of EntriesRow)
    Private mSettingRows As Boolean
    Private WithEvents mDocParams As PatternParams
    Private mCalculator As PatternFormulaCalculator
    Private ReadOnly PatternGroup As DockPanel
    Private ReadOnly MagicButton As Button

    Public ReadOnly Property GridControlTransactions As DocumentGridControl
    Public WithEvents cmbPatterns As DropDownControl

    ''' <summary>
    ''' The parameters a pattern's formulas read (sums, currency, rate, comment, analytics).
    ''' </summary>
    Public Property DocParams As PatternParams
        Get
            Return mDocParams
        End Get
        Set(ByVal value As PatternParams)
            mDocParams = value
            If mCalculator IsNot Nothing AndAlso value IsNot Nothing Then mCalculator.Params = value
        End Set
    End Property
    Public Property EntriesState As EntriesStates = EntriesStates.SystemGenerated
    Public Property Owner As Object

    Public Sub New()
        Me.New(Nothing)
    End Sub

    Public Sub New(ByVal Doc As Document)
        mDoc = Doc
        Dim root As New DockPanel With {.LastChildFill = True}

        PatternGroup = New DockPanel With {.Margin = New Thickness(0, 0, 0, 4)}
        cmbPatterns = New DropDownControl With {.Name = "Pattern"}
        cmbPatterns.DataView = New Directories.PatternsDataView()
        cmbPatterns.Width = cmbPatterns.RecommendedWidth
        MagicButton = New Button With {.Content = "*", .Margin = New Thickness(4, 0, 0, 0), .ToolTip = QuataVik.Accountant.BusinessObjects.Resources.Resources.ConfDocGenerateSystemEntries}
        DockPanel.SetDock(MagicButton, Dock.Right)
        PatternGroup.Children.Add(MagicButton)
        PatternGroup.Children.Add(New Label With {.Content = QuataVik.Accountant.BusinessObjects.Resources.Resources.Pattern})
        PatternGroup.Children.Add(cmbPatterns)
        DockPanel.SetDock(PatternGroup, Dock.Top)
        root.Children.Add(PatternGroup)

        GridControlTransactions = New DocumentGridControl
        With GridControlTransactions
            .Caption = QuataVik.Accountant.BusinessObjects.Resources.Resources.Transactions
            .ShowButtons = True
            .AddDropDownColumn("SyntAccountCodeDb", QuataVik.Core.Resources.Debit, New Directories.ChartOfAccountsDataView(True))
            .AddDropDownColumn("PartCodeDb", QuataVik.Core.Resources.Partner, New Directories.PartnersDataView())
            .AddDropDownColumn("CurrCodeDb", QuataVik.Core.Resources.Curr, New QuataVik.Core.UI.Directories.CurrencyDataView(True))
            .AddDropDownColumn("SyntAccountCodeCr", QuataVik.Core.Resources.Credit, New Directories.ChartOfAccountsDataView(True))
            .AddDropDownColumn("PartCodeCr", QuataVik.Core.Resources.Partner, New Directories.PartnersDataView())
            .AddDropDownColumn("CurrCodeCr", QuataVik.Core.Resources.Curr, New QuataVik.Core.UI.Directories.CurrencyDataView(True))
            .AddNumberColumn("SummCurr", QuataVik.Core.Resources.SumCur, 18)
            .AddNumberColumn("SummNCC", QuataVik.Core.Resources.Summa, 18)
            .AddStringColumn("Comment", QuataVik.Core.Resources.Comment, 255, True)
            .ItemsSource = mEntriesRows
        End With
        AddHandler GridControlTransactions.WriteToStatusBarForCurrentRow, AddressOf OnWriteToStatusBarForCurrentRow
        AddHandler GridControlTransactions.View.CellValueChanged, AddressOf OnRowsEdited
        AddHandler GridControlTransactions.AddingRow, AddressOf OnAddingRow
        AddHandler GridControlTransactions.DublicatingRow, AddressOf OnDublicatingRow
        AddHandler GridControlTransactions.DeletedRow, Sub() MarkManualEdited()
        AddHandler MagicButton.Click, Sub() RaiseEvent AutoGenerateEntries(Me)
        root.Children.Add(GridControlTransactions)
        Content = root
    End Sub

    ''' <summary>
    ''' Same grid as GridControlTransactions; document windows hook its events through this name.
    ''' </summary>
    Public ReadOnly Property Grid As DocumentGridControl
        Get
            Return GridControlTransactions
        End Get
    End Property

    ''' <summary>
    ''' Rows set here take their state from the first row, as the document does when it stores
    ''' them: SystemGenerated when there is none or it is system-generated, else ManualEdited.
    ''' They are no longer the rows of a chosen pattern.
    ''' </summary>
    Public Property EntriesRows As IList(Of EntriesRow)
        Get
            Return mEntriesRows
        End Get
        Set(ByVal value As IList(Of EntriesRow))
            mEntriesRows = If(value, New BindingList(Of EntriesRow))
            mSettingRows = True
            GridControlTransactions.ItemsSource = mEntriesRows
            mSettingRows = False
            mCalculator = Nothing
            EntriesState = If(mEntriesRows.Count > 0 AndAlso Not mEntriesRows(0).IsSystemGenerated, EntriesStates.ManualEdited, EntriesStates.SystemGenerated)
        End Set
    End Property

    Public Property IsReadOnly As Boolean
        Get
            Return GridControlTransactions.IsReadOnly
        End Get
        Set(ByVal value As Boolean)
            GridControlTransactions.IsReadOnly = value
            GridControlTransactions.ShowButtons = Not value
            cmbPatterns.IsEnabled = Not value
            MagicButton.IsEnabled = Not value
        End Set
    End Property

    ''' <summary>
    ''' Shows or hides the pattern selector.
    ''' </summary>
    Public Property AllowPattern As Boolean
        Get
            Return cmbPatterns.Visibility = Visibility.Visible
        End Get
        Set(ByVal value As Boolean)
            cmbPatterns.Visibility = If(value, Visibility.Visible, Visibility.Collapsed)
            UpdatePatternGroup()
        End Set
    End Property

    ''' <summary>
    ''' Shows or hides the button that regenerates the system entries.
    ''' </summary>
    Public Property AllowMagic As Boolean
        Get
            Return MagicButton.Visibility = Visibility.Visible
        End Get
        Set(ByVal value As Boolean)
            MagicButton.Visibility = If(value, Visibility.Visible, Visibility.Collapsed)
            UpdatePatternGroup()
        End Set
    End Property

    Private Sub UpdatePatternGroup()
        PatternGroup.Visibility = If(AllowPattern OrElse AllowMagic, Visibility.Visible, Visibility.Collapsed)
    End Sub

    ''' <summary>
    ''' Ctrl+G: focuses the grid and appends an empty row for the user to fill.
    ''' </summary>
    Public Sub SetFocusAndAddRow()
        If IsReadOnly Then Exit Sub
        GridControlTransactions.Focus()
        GridControlTransactions.InnerAddRow(New DocumentGridAddingRowEventArgs(GridControlTransactions))
    End Sub

    ''' <summary>
    ''' Ins / "+": appends an empty row numbered after the others.
    ''' </summary>
    Private Sub OnAddingRow(ByVal sender As Object, ByVal e As DocumentGridAddingRowEventArgs)
        Dim row As New EntriesRow(mDoc)
        row.Trans = CShort(mEntriesRows.Count + 1)
        mEntriesRows.Add(row)
        e.rowNumber = mEntriesRows.Count - 1
        MarkManualEdited()
    End Sub

    ''' <summary>
    ''' F9: appends a copy of the focused row, numbered after the others.
    ''' </summary>
    Private Sub OnDublicatingRow(ByVal sender As Object, ByVal e As DocumentGridDublicatingRowEventArgs)
        Dim row = TryCast(GridControlTransactions.Grid.GetRow(e.rowHandle), EntriesRow)
        If row Is Nothing Then Exit Sub
        Dim newRow = row.Clone(mDoc)
        newRow.Trans = CShort(mEntriesRows.Count + 1)
        mEntriesRows.Add(newRow)
        e.newRowNumber = mEntriesRows.Count - 1
        MarkManualEdited()
    End Sub

    ''' <summary>
    ''' The rows are the user's now: none counts as system-generated any more, so the document
    ''' stores them as they are and loads them back as ManualEdited.
    ''' </summary>
    Private Sub MarkManualEdited()
        For Each row In mEntriesRows
            row.IsSystemGenerated = False
        Next
        EntriesState = EntriesStates.ManualEdited
    End Sub

    ''' <summary>
    ''' A chosen pattern replaces the rows with the ones its formulas give for DocParams; they are
    ''' kept as the user's rows, and the calculator is kept to recalculate them. Formulas such as
    ''' TurnDb(...) run over the host's period. An empty code leaves the rows alone.
    ''' </summary>
    Private Sub cmbPatterns_EditValueChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles cmbPatterns.EditValueChanged
        Try
            If mSettingRows OrElse String.IsNullOrWhiteSpace(cmbPatterns.Code) Then Exit Sub
            Dim calculator As New PatternFormulaCalculator(Main.BOS)
            If DocParams IsNot Nothing Then calculator.Params = DocParams
            If Settings.HostingEnvironment IsNot Nothing Then
                calculator.CurrentDate = Settings.HostingEnvironment.CurrentDate
                calculator.DateBegin = Settings.HostingEnvironment.DateBegin
                calculator.DateEnd = Settings.HostingEnvironment.DateEnd
            End If
            EntriesRows = calculator.GenerateTransactions(mDoc, cmbPatterns.Code)
            mCalculator = calculator
            EntriesState = EntriesStates.ManualEdited
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A cell edit makes the rows the user's; pattern rows from the edited one on are
    ''' recalculated, so rows that refer to it follow.
    ''' </summary>
    Private Sub OnRowsEdited(ByVal sender As Object, ByVal e As DevExpress.Xpf.Grid.CellValueChangedEventArgs)
        If mSettingRows Then Exit Sub
        MarkManualEdited()
        RecalculatePatternRows(mEntriesRows.IndexOf(TryCast(e.Row, EntriesRow)), e.Column.FieldName, e.OldValue)
    End Sub

    ''' <summary>
    ''' A change of the order's sum, currency, rate or date changes the amounts as an edit of the
    ''' currency sum does; the other parameters change only the formulas that read them.
    ''' </summary>
    Private Sub mDocParams_PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Handles mDocParams.PropertyChanged
        RecalculatePatternRows(0, If(e.PropertyName.Inlist("SummaChanged", "CurCodeChanged", "CourseChanged", "DateChanged"), "SummCurr", e.PropertyName), Nothing)
    End Sub

    ''' <summary>
    ''' Recalculates the rows of the chosen pattern from startIndex on. The calculator names the
    ''' grid's SummCurr, CurrCodeDb and CurrCodeCr as SummaCurr, CurrDb and CurrCr.
    ''' </summary>
    Private Sub RecalculatePatternRows(ByVal startIndex As Integer, ByVal fieldName As String, ByVal oldValue As Object)
        If mCalculator Is Nothing OrElse startIndex < 0 Then Exit Sub
        Try
            Select Case fieldName
                Case "SummCurr" : fieldName = "SummaCurr"
                Case "CurrCodeDb" : fieldName = "CurrDb"
                Case "CurrCodeCr" : fieldName = "CurrCr"
            End Select
            Dim rows = TryCast(mEntriesRows, BindingList(Of EntriesRow))
            mCalculator.RecalculateRows(startIndex, If(rows, New BindingList(Of EntriesRow)(mEntriesRows)), fieldName, oldValue)
            GridControlTransactions.Grid.RefreshData()
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    Private Sub OnWriteToStatusBarForCurrentRow(ByVal sender As Object, ByVal msg As String)
        RaiseEvent WriteToStatusBarForCurrentRow(Me, msg)
    End Sub

End Class
