' Dialog for creating, copying, editing or viewing one tabel record: code, name, hours, year and a
' fixed twelve-row grid of day values per month. The constructor stores the mode, the provider,
' the copy flag and the row focused in Main.CurrentViewPanel. Invoke must then be called to build
' the controls and fill them from that row when editing, viewing or copying. Invoke also applies
' the read-only settings for the mode and shows the dialog modally. On confirmation, the
' WindowValidation handler validates through the provider, saves with Add or Edit inside a BOS
' transaction, and updates the panel row by code.
Imports QuataVik.Core
Imports DevExpress.Xpf.Grid
Public Class TabelWindow
    Inherits UI.DialogWindow

    Private TE_Code As UI.TextEditExt
    Private TE_Name As UI.TextEditExt
    Private CE_Hours As UI.PopupCalcEditExt
    Private CE_Year As UI.PopupCalcEditExt
    Private WithEvents CE_CheckTabelFromB2B As UI.CheckEditExt
    Private WithEvents BE_RefreshTabel As System.Windows.Controls.Button

    Private MonthCol As UI.DocumentGridColumn
    Private DaysCol As UI.DocumentGridColumn
    ''' <summary>
    ''' Copied from the current row and passed back to Edit, whereas new records are saved with 1 in
    ''' the same argument position.
    ''' </summary>
    Private Version As Integer
    ''' <summary>
    ''' Index 0 is January through index 11 for December. The whole list is handed to Validate, Add
    ''' and Edit.
    ''' </summary>
    Private MonthsRows As ComponentModel.BindingList(Of BusinessObjects.Directories.WMonthsRow)
    Private MonthsRow As BusinessObjects.Directories.WMonthsRow
    Private MonthsGrid As UI.DocumentGridControl
    Private provider As BusinessObjects.Directories.WTabelsDataProvider
    Private CreateCopy As Boolean
    ''' <summary>
    ''' Captured once, in the constructor, and used both for prefilling and for the TS that Edit
    ''' receives.
    ''' </summary>
    Private CurrentRow As BusinessObjects.Directories.WTabelsRow = Nothing

    Public Sub New(ByVal mode As UI.DialogWindowMode, ByVal provider As BusinessObjects.Directories.WTabelsDataProvider, Optional ByVal bCreateCopy As Boolean = False)
        MyBase.New(Nothing)

        Me.Mode = mode
        Me.provider = provider
        Me.Caption = BusinessObjects.Resources.Resources.Tabel
        CreateCopy = bCreateCopy
        Me.HelpId = "Salary_Lists_Tabels"
        If Not Main.CurrentViewPanel Is Nothing Then
            CurrentRow = CType(Main.CurrentViewPanel.FocusedRow, BusinessObjects.Directories.WTabelsRow)
        End If
    End Sub
    Friend Function Invoke() As Nullable(Of Boolean)
        ' The code field allows 2 characters, the same length the list view uses as its value
        ' length.
        TE_Code = Me.AddStringControl("Code", Core.Resources.Code, 2, True, False)
        TE_Name = Me.AddStringControl("Caption", Core.Resources.Name, 50, True, False)
        CE_Hours = Me.AddNumericControl("Hours", BusinessObjects.Resources.Resources.HourCount, 5, 2, True, False, True, False)
        CE_Year = Me.AddNumericControl("Year", Core.Resources.Year, 4, 0, True, False, False, False)

        ' One row is created per month; the Month labels are set next, and the Days values depend
        ' on the mode.
        MonthsRows = New ComponentModel.BindingList(Of BusinessObjects.Directories.WMonthsRow)
        For i As Integer = 1 To 12 Step 1
            MonthsRow = New BusinessObjects.Directories.WMonthsRow
            MonthsRows.Add(MonthsRow)
        Next
        MonthsRows.Item(0).Month = Core.Resources.January
        MonthsRows.Item(1).Month = Core.Resources.February
        MonthsRows.Item(2).Month = Core.Resources.March
        MonthsRows.Item(3).Month = Core.Resources.April
        MonthsRows.Item(4).Month = Core.Resources.May
        MonthsRows.Item(5).Month = Core.Resources.June
        MonthsRows.Item(6).Month = Core.Resources.July
        MonthsRows.Item(7).Month = Core.Resources.August
        MonthsRows.Item(8).Month = Core.Resources.September
        MonthsRows.Item(9).Month = Core.Resources.October
        MonthsRows.Item(10).Month = Core.Resources.November
        MonthsRows.Item(11).Month = Core.Resources.December
        ' New records start with zero days in every month. A copy then overwrites these values in
        ' the following block.
        If Mode = Core.UI.DialogWindowMode.NewMode Then
            MonthsRows.Item(0).Days = 0
            MonthsRows.Item(1).Days = 0
            MonthsRows.Item(2).Days = 0
            MonthsRows.Item(3).Days = 0
            MonthsRows.Item(4).Days = 0
            MonthsRows.Item(5).Days = 0
            MonthsRows.Item(6).Days = 0
            MonthsRows.Item(7).Days = 0
            MonthsRows.Item(8).Days = 0
            MonthsRows.Item(9).Days = 0
            MonthsRows.Item(10).Days = 0
            MonthsRows.Item(11).Days = 0
        End If
        ' Runs for edit and view, and for NewMode only when copying. A copy takes every value
        ' except the code, so the user must enter a new one.
        If Mode <> Core.UI.DialogWindowMode.NewMode OrElse CreateCopy Then
            If Not CurrentRow Is Nothing Then
                With CurrentRow
                    MonthsRows(0).Days = .Month1
                    MonthsRows(1).Days = .Month2
                    MonthsRows(2).Days = .Month3
                    MonthsRows(3).Days = .Month4
                    MonthsRows(4).Days = .Month5
                    MonthsRows(5).Days = .Month6
                    MonthsRows(6).Days = .Month7
                    MonthsRows(7).Days = .Month8
                    MonthsRows(8).Days = .Month9
                    MonthsRows(9).Days = .Month10
                    MonthsRows(10).Days = .Month11
                    MonthsRows(11).Days = .Month12
                    If Not CreateCopy Then TE_Code.Text = .Code
                    TE_Name.Text = .Caption
                    CE_Hours.EditValue = .Hours
                    CE_Year.EditValue = .Year
                    Version = .Version
                End With
            End If
        End If

        MonthsGrid = Me.AddGridControl("Months")
        With MonthsGrid
            .Width = Core.UI.SizeCalculator.Width(400)
            .Height = Core.UI.SizeCalculator.Height(280)
            .AllowAdd = False
            .AllowDelete = False
            ' Adding, deleting and duplicating are disabled, so the grid always keeps exactly
            ' twelve rows.
            .AllowDublicate = False
            .ShowButtons = False
            .ItemsSource = MonthsRows

            MonthCol = .AddStringColumn("Month", Core.Resources.Month, 15, True)
            ' Month names are labels only; just the Days column takes input.
            MonthCol.AllowEditing = DevExpress.Utils.DefaultBoolean.False
            MonthCol.AllowFocus = False
            DaysCol = .AddNumberColumn("Days", Core.Resources.Days, 13, 0, False, False, True, False)

        End With
        ' Editing locks the code and starts on the name. Viewing locks the name, hours, year and
        ' grid.
        If Mode = Core.UI.DialogWindowMode.EditMode Then
            TE_Code.IsReadOnly = True
            Me.SetFocusOnActivation = TE_Name
        ElseIf Mode = Core.UI.DialogWindowMode.ViewMode Then
            TE_Name.IsReadOnly = True
            CE_Hours.IsReadOnly = True
            CE_Year.IsReadOnly = True
            MonthsGrid.IsReadOnly = True

        End If
        Return ShowDialog()

    End Function

    Private Sub TabelWindow_WindowValidation(ByVal window As Core.UI.DialogWindow, ByVal args As Core.UI.DialogWindowValidationArgs) Handles Me.WindowValidation
        Try
            ' Pending grid edits are committed first, so a Days value still being typed reaches
            ' MonthsRows before validation and saving.
            MonthsGrid.View.CommitEditing()
            ' Validate runs before the transaction starts, so its exceptions skip BeginTrans and
            ' go straight to the handler.
            Me.provider.Validate(TE_Code.Text, TE_Name.Text, CInt(CE_Year.EditValue), CDec(CE_Hours.EditValue), MonthsRows)
            Main.BOS.BeginTrans()
            If Mode = Core.UI.DialogWindowMode.NewMode Then
                Me.provider.Add(TE_Code.Text, TE_Name.Text, CInt(CE_Year.EditValue), CDec(CE_Hours.EditValue), False, 1, MonthsRows)
            Else
                If Not CurrentRow Is Nothing Then
                    ' Edit passes the current row's TS and the Version read when the dialog was
                    ' filled.
                    Me.provider.Edit(TE_Code.Text, TE_Name.Text, CInt(CE_Year.EditValue), CDec(CE_Hours.EditValue), False, Version, MonthsRows, CurrentRow.TS)

                End If
            End If

            Main.BOS.CommitTrans()
            ' The panel row is updated by the code in the text box.
            If Not Main.CurrentViewPanel Is Nothing Then Main.CurrentViewPanel.Update(TE_Code.Text, True)
        Catch e As Exception
            UI.Settings.ErrorHandler(e)
            args.isValid = False
            ' On failure, focus returns to the code field only in NewMode, where the code is
            ' editable.
            If Mode = Core.UI.DialogWindowMode.NewMode Then args.SetFocusWhenInvalidSave = TE_Code

        End Try
    End Sub

End Class
