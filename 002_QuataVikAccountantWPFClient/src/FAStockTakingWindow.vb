' Window that edits a fixed-asset stock-taking document: a header (number, date, department,
' calculation, responsible person, comment), a grid of counted asset cards, a grid of surplus
' items and three commission members with positions. ConstructUI builds the controls once, then
' OnNew, OnEdit or OnView copy the document into them through LoadDataToControls, and FillDocument
' copies them back before the base class stores the document. The window keeps its own two binding
' lists, which are refilled from the document on load and copied into the document's lists on
' fill. Loading the counted list locks the department, calculation and responsible-person fields,
' so the rows stay consistent with the filter that produced them. AfterStore advances the shared
' next-number counter and enables the journal jump.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.FAStockTaking
Imports QuataVik.Accountant.BusinessObjects.Reports
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Accountant.WPFClient.DirectoriesInner
Imports QuataVik.Core.UI
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports DevExpress.Xpf.LayoutControl

''' <summary>
''' Built on the generic document window, which supplies Doc, the add-control helpers, the save
''' cycle and the print hooks that the overrides below plug into.
''' </summary>
Public Class FAStockTakingWindow
    Inherits PODocumentWindow(Of FAStockTaking)

#Region " Объявление полей "
    ''' <summary>
    ''' The number editor raises MagicClick, which refills it with the next suggested number.
    ''' </summary>
    Private WithEvents BE_DocNum As ButtonEditExt
    Private DC_Date As DateEditControl
    Private WithEvents DD_FADepartment As DropDownControl
    Private DD_FAAccounting As DropDownControl
    Private DD_ResponsePerson As DropDownControl
    Private CB_Comment As ComboBoxEditExt
    ''' <summary>
    ''' Button on the counted-assets grid that fills it from the asset-card report for the chosen
    ''' header filters.
    ''' </summary>
    Private WithEvents BE_LoadFAStockTakingList As Button

    Private WithEvents FAStockTakingGrid As DocumentGridControl
    Private WithEvents FAStockTakingTableView As DevExpress.Xpf.Grid.TableView
    ''' <summary>
    ''' Grid-side copy of the document's counted rows; LoadDataToControls fills it and FillDocument
    ''' copies it back into Doc.
    ''' </summary>
    Private FAStockTakingList As BindingList(Of FAStockTaking.FAStockTakingSpecificationRow)
    Private WithEvents BE_FAPUR_Purchase As Button

    Private WithEvents FASurplusGrid As DocumentGridControl
    Private WithEvents FASurplusTableView As DevExpress.Xpf.Grid.TableView
    ''' <summary>
    ''' Grid-side copy of the document's surplus rows, filled and copied back in the same way as the
    ''' counted list.
    ''' </summary>
    Private FASurplusList As BindingList(Of FAStockTaking.FASurplusSpecificationRow)

    ''' <summary>
    ''' Each name control that is declared WithEvents fills the matching position control when an
    ''' employee is picked.
    ''' </summary>
    Private WithEvents DDC_CommissionHeadName As DropDownCommentControl
    Private DDC_CommissionHeadPosition As DropDownCommentControl
    Private WithEvents DDC_CommissionMember1Name As DropDownCommentControl
    Private DDC_CommissionMember1Position As DropDownCommentControl
    Private WithEvents DDC_CommissionMember2Name As DropDownCommentControl
    Private DDC_CommissionMember2Position As DropDownCommentControl

    ''' <summary>
    ''' Always created in AddItemsToRibbon, even without permission, because ConstructUI,
    ''' OnNewAfterSave and AfterStore set its IsEnabled without checking for Nothing.
    ''' </summary>
    Private WithEvents BarButtonJumpTo As DevExpress.Xpf.Bars.BarButtonItem
    Private WithEvents BarButtonCreateBasedOnDoc As DevExpress.Xpf.Bars.BarButtonItem
#End Region

#Region " Основные свойства и Встроенные Методы"
    Protected Overrides ReadOnly Property Caption As String
        Get
            Return BusinessObjects.Resources.Resources.FAStockTaking
        End Get
    End Property
    Public Overrides ReadOnly Property HelpID() As String
        Get
            Return "FixedAssets_Documents_Inventorization"
        End Get
    End Property
#End Region

#Region " Встроенные Методы "
    ''' <summary>
    ''' The ribbon items are added first, because the IsEnabled check just below needs
    ''' BarButtonJumpTo to exist.
    ''' </summary>
    Protected Overrides Sub ConstructUI()
        MyBase.ConstructUI()
        Call AddItemsToRibbon()
        ' A document that has not been stored has no journal entry yet, so the jump button starts
        ' disabled until AfterStore enables it.
        If Not Doc.StoredInDb Then
            BarButtonJumpTo.IsEnabled = False
        End If
        ' Date and number share one horizontal row; the department drop-down goes below it,
        ' outside the tabs, so it stays visible on every tab.
        Dim RC As LayoutGroup = AddLayoutGroup(Nothing, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, Orientation.Horizontal, "")
        DC_Date = AddDateControl(RC, QuataVik.Core.Resources.DateWord, True, False, HorizontalAlignment.Left)
        DC_Date.Margin = New Thickness(0, 0, 10, 0)

        BE_DocNum = AddButtonEditControl(RC, QuataVik.Core.Resources.DocNumber, False, CommonConst.gLenDocNum, 1, HorizontalAlignment.Left)
        BE_DocNum.AllowMagicButton = True
        BE_DocNum.MagicToolTip = QuataVik.Core.Resources.DocNextNumbers

        DD_FADepartment = AddDropDownControl(Nothing, BusinessObjects.Resources.Resources.FAStructDepartment, True, New Directories.FADepartmentsListDataView(False), False, HorizontalAlignment.Stretch)

        Dim T As DevExpress.Xpf.Core.DXTabControl = AddTabControl(Nothing)
        Dim G As LayoutGroup = AddTabedGroup(T, QuataVik.Core.Resources.General, "")

        DD_ResponsePerson = AddDropDownControl(G, BusinessObjects.Resources.Resources.FAPersonInCharge, False, New Directories.EmployeesDataView(True, "", True), False, HorizontalAlignment.Left)

        DD_FAAccounting = AddDropDownControl(G, BusinessObjects.Resources.Resources.FACalculation, True, New FACalculationsDataView, False, HorizontalAlignment.Left)

        ' The comment box offers the captions of the STDCOMM code list as suggestions and is
        ' limited to 255 characters.
        CB_Comment = AddComboBoxControl(G, QuataVik.Core.Resources.Comment, 255, False,
                                        From row In Main.BOS.Cache.CodeCaptionCache("STDCOMM").GetList
                                        Select row.Caption, HorizontalAlignment.Stretch)

        FAStockTakingGrid = AddGrid(G, BusinessObjects.Resources.Resources.FAInvNumsUnion, HorizontalAlignment.Stretch, VerticalAlignment.Stretch, False)
        With FAStockTakingGrid
            ' Rows cannot be added or duplicated by hand; the load button is the only source of
            ' counted rows, and the grid must not be empty when the document is saved.
            .AllowAdd = False
            .AllowDublicate = False
            .IsRequired = True
            FAStockTakingTableView = .View
            .ToolTip = Caption

            BE_LoadFAStockTakingList = .AddButton("fill_down_16.png", QuataVik.Core.Resources.ButtonLoad, QuataVik.Core.Resources.ButtonLoad)
            BE_LoadFAStockTakingList.IsTabStop = True

            ' Code, name, book quantity and book value are read-only because they come from the
            ' asset cards; only the actual quantity and actual value are entered during the count.
            .AddDropDownColumn("InvNumCode", BusinessObjects.Resources.Resources.FAInvNumUnion, New FAInvNumsDataView(True), False, False).AllowEditing = DevExpress.Utils.DefaultBoolean.False
            Dim InvNumNameColumn As DocumentGridColumn = .AddStringColumn("InvNumName", QuataVik.Core.Resources.Name, 255, True)
            InvNumNameColumn.AllowEditing = DevExpress.Utils.DefaultBoolean.False
            InvNumNameColumn.Width = New DevExpress.Xpf.Grid.GridColumnWidth(255)
            .AddNumberColumn("AccQuantity", QuataVik.Core.Resources.AccQTY, 13, 3, False, False, True, False).AllowEditing = DevExpress.Utils.DefaultBoolean.False
            .AddNumberColumn("ActualQuantity", QuataVik.Core.Resources.ActualQTY, 13, 3, False, False, True, False)
            .AddNumberColumn("AccValue", QuataVik.Core.Resources.AccValue, 16, 2, False, True, True, False).AllowEditing = DevExpress.Utils.DefaultBoolean.False
            .AddNumberColumn("ActualValue", QuataVik.Core.Resources.ActualValue, 16, 2, False, True, True, False)

            ' The list is created empty here and bound to the grid later, in LoadDataToControls.
            FAStockTakingList = New BindingList(Of FAStockTaking.FAStockTakingSpecificationRow)
        End With

        Dim G2 As LayoutGroup = AddTabedGroup(T, BusinessObjects.Resources.Resources.TabSurPlus, "")
        ' The surplus grid holds items found but not on the books; its rows are created by the
        ' AddingRow and DublicatingRow handlers below.
        FASurplusGrid = AddGrid(G2, BusinessObjects.Resources.Resources.FAInvNumsUnion, HorizontalAlignment.Stretch, VerticalAlignment.Stretch, False)
        With FASurplusGrid
            FASurplusTableView = .View

            BE_FAPUR_Purchase = .AddButton("", BusinessObjects.Resources.Resources.FAPurchase, BusinessObjects.Resources.Resources.FAPurchase)
            BE_FAPUR_Purchase.IsTabStop = True

            .AddStringColumn("InvNumCode", BusinessObjects.Resources.Resources.FAInvNum, 12, True)
            .AddStringColumn("InvNumName", QuataVik.Core.Resources.Name, 255, True).Width = New DevExpress.Xpf.Grid.GridColumnWidth(255)
            .AddNumberColumn("ActualValue", QuataVik.Core.Resources.ActualValue, 16, 2, False, True, True, False)
            .AddNumberColumn("MakeYear", BusinessObjects.Resources.Resources.FAMakeYear, 4, 0, False, False, False, False).Width = New DevExpress.Xpf.Grid.GridColumnWidth(85)
            .AddStringColumn("SerialNum", BusinessObjects.Resources.Resources.FASerialNumber, 20, True)
            .AddStringColumn("Passport", BusinessObjects.Resources.Resources.FAPassport, 25, True)

            FASurplusList = New BindingList(Of FAStockTaking.FASurplusSpecificationRow)
        End With

        Dim G3 As LayoutGroup = AddTabedGroup(T, QuataVik.Core.Resources.CommissionMembers, "")

        ' One employee view and one positions view are shared by all three name controls and all
        ' three position controls.
        Dim Emp As New EmployeesDataView(True, "", True)
        Dim Positions As New CodeCaptionPairsDataView("POSITIONS")
        DDC_CommissionHeadName = AddDropDownCommentControl(G3, QuataVik.Core.Resources.CommissionHeadName, False, Emp, 50, HorizontalAlignment.Stretch)
        DDC_CommissionHeadPosition = AddDropDownCommentControl(G3, QuataVik.Core.Resources.CommissionHeadPosition, False, Positions, 50, HorizontalAlignment.Stretch)
        DDC_CommissionMember1Name = AddDropDownCommentControl(G3, QuataVik.Core.Resources.CommissionMemberName, False, Emp, 50, HorizontalAlignment.Stretch)
        DDC_CommissionMember1Position = AddDropDownCommentControl(G3, QuataVik.Core.Resources.CommissionMemberPosition, False, Positions, 50, HorizontalAlignment.Stretch)
        DDC_CommissionMember2Name = AddDropDownCommentControl(G3, QuataVik.Core.Resources.CommissionMemberName, False, Emp, 50, HorizontalAlignment.Stretch)
        DDC_CommissionMember2Position = AddDropDownCommentControl(G3, QuataVik.Core.Resources.CommissionMemberPosition, False, Positions, 50, HorizontalAlignment.Stretch)

        MinWidth = SizeCalculator.Width(800)
        MinHeight = SizeCalculator.Height(400)
        ' Window size and layout settings are kept under the document-type name, so every
        ' stock-taking window shares them.
        RegistryKey = DocumentType.FAStockTakingDoc.ToString

        RestoreSettings(980, 440)
    End Sub

    ''' <summary>
    ''' The base class prepares the new document first, then the loaded values are overridden with
    ''' today's date, calculation code "1" and the next suggested number.
    ''' </summary>
    Protected Overrides Sub OnNew()
        MyBase.OnNew()
        LoadDataToControls()
        DC_Date.EditValue = Settings.HostingEnvironment.CurrentDate
        DD_FAAccounting.Code = "1"
        SetNextDocumentNumber()
    End Sub

    ''' <summary>
    ''' A fresh document object replaces the saved one, so the next save creates a new record
    ''' instead of overwriting the last one.
    ''' </summary>
    Protected Overrides Sub OnNewAfterSave()
        Doc = New FAStockTaking(Main.BOS)
        MyBase.OnNewAfterSave()
        SetNextDocumentNumber()
        FAStockTakingList.Clear()
        FASurplusList.Clear()
        ' The header fields locked by the previous document's loaded list are unlocked and made
        ' required again, because both lists are now empty.
        DD_FADepartment.IsReadOnly = False
        DD_ResponsePerson.IsReadOnly = False
        DD_FAAccounting.IsReadOnly = False
        DD_FADepartment.IsRequired = True
        DD_FAAccounting.IsRequired = True
        ' The new document is not stored yet, so there is nothing in the journal to jump to.
        BarButtonJumpTo.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Department, responsible person and calculation stay locked while editing a stored document,
    ''' because its counted rows were produced from those values.
    ''' </summary>
    Protected Overrides Sub OnEdit()
        MyBase.OnEdit()
        LoadDataToControls()
        DD_FADepartment.IsReadOnly = True
        DD_ResponsePerson.IsReadOnly = True
        DD_FAAccounting.IsReadOnly = True
        ' Deleting is allowed only when the list already has rows; for example, a document saved
        ' with 5 rows gets AllowDelete = True.
        FAStockTakingGrid.AllowDelete = FAStockTakingList.Count > 0
        ' Focus goes to the number field on activation, and the opened document is recorded in the
        ' history list.
        SetFocusOnActivation = BE_DocNum
        WriteDocItemInHistory(Doc)
    End Sub

    ''' <summary>
    ''' View mode makes every editor and both grids read-only, but it does not hide or disable the
    ''' ribbon buttons.
    ''' </summary>
    Protected Overrides Sub OnView()
        MyBase.OnView()
        LoadDataToControls()
        BE_DocNum.IsReadOnly = True
        DC_Date.IsReadOnly = True
        DD_FADepartment.IsReadOnly = True
        DD_ResponsePerson.IsReadOnly = True
        DD_FAAccounting.IsReadOnly = True
        CB_Comment.IsReadOnly = True
        FAStockTakingGrid.IsReadOnly = True
        FASurplusGrid.IsReadOnly = True
        DDC_CommissionHeadName.IsReadOnly = True
        DDC_CommissionHeadPosition.IsReadOnly = True
        DDC_CommissionMember1Name.IsReadOnly = True
        DDC_CommissionMember1Position.IsReadOnly = True
        DDC_CommissionMember2Name.IsReadOnly = True
        DDC_CommissionMember2Position.IsReadOnly = True
    End Sub
    ''' <summary>
    ''' Copies the header, both row lists and the commission fields from Doc into the controls;
    ''' OnNew, OnEdit and OnView all call it right after the base call.
    ''' </summary>
    Private Sub LoadDataToControls()
        With Doc
            BE_DocNum.EditValue = .DocNum
            DC_Date.EditValue = .DocDate
            DD_FADepartment.Code = .FADepartment
            CB_Comment.EditValue = .Comment
            DD_FAAccounting.Code = .FAAccounting
            DD_ResponsePerson.Code = .ResponsePersonCode
            ' Each list is cleared before refilling, so calling this again never duplicates rows,
            ' and the grid is rebound to the same list object.
            FAStockTakingList.Clear()
            For Each row In .FAStockTakingList
                FAStockTakingList.Add(row)
            Next
            FAStockTakingGrid.ItemsSource = FAStockTakingList
            FASurplusList.Clear()
            For Each row In .FASurplusList
                FASurplusList.Add(row)
            Next
            FASurplusGrid.ItemsSource = FASurplusList
            DDC_CommissionHeadName.Text = .CommissionHeadName
            DDC_CommissionHeadPosition.Text = .CommissionHeadPosition
            DDC_CommissionMember1Name.Text = .CommissionMember1Name
            DDC_CommissionMember1Position.Text = .CommissionMember1Position
            DDC_CommissionMember2Name.Text = .CommissionMember2Name
            DDC_CommissionMember2Position.Text = .CommissionMember2Position
        End With
    End Sub
#End Region

#Region " Обработчики событий "
    ''' <summary>
    ''' After the number is replaced, the whole text is selected so the user can type over it at
    ''' once.
    ''' </summary>
    Private Sub BE_DocNum_MagicClick() Handles BE_DocNum.MagicClick
        SetNextDocumentNumber()
        BE_DocNum.SelectAll()
    End Sub
    ''' <summary>
    ''' Shows the counter held in the shared parameters without changing it; the counter only moves
    ''' forward in AfterStore.
    ''' </summary>
    Private Sub SetNextDocumentNumber()
        BE_DocNum.EditValue = Main.BOS.Params.FAStockTakingNumber
    End Sub
    ''' <summary>
    ''' Validates the filters, asks before replacing existing rows, runs the asset-card report and
    ''' turns each returned card into one counted row.
    ''' </summary>
    Private Sub BE_LoadFAStockTakingList_Click(sender As Object, e As RoutedEventArgs) Handles BE_LoadFAStockTakingList.Click
        Try
            ' Any failed check throws, which ends this handler in the Catch block and shows the
            ' message through the common error handler.
            ValidatebeforeLoadFAList()
            ' Answering No (also the default) keeps the current rows and leaves the header locking
            ' as it is.
            If FAStockTakingList.Count > 0 Then
                If QuataVik.Core.UI.MessageBox.Show(BusinessObjects.Resources.Resources.ReloadFAList, BusinessObjects.Common.CommonConst.ProgramName, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then
                    Exit Sub
                End If
                FAStockTakingList.Clear()
            End If
            ' The report provider is filtered by date, calculation and department from the header;
            ' the remaining filters are set below to their empty or -1 values.
            Dim FCRDP As New FACardReportDataProvider(Main.BOS)
            FCRDP.Date = DC_Date.EditValue.Value
            FCRDP.Calc = DD_FAAccounting.Code
            FCRDP.Department = DD_FADepartment.Code
            ' An empty responsible person, or a code not found in the employee cache, gives EmplID
            ' = -1, the same value that InvNumID gets below for no filter.
            If String.IsNullOrWhiteSpace(DD_ResponsePerson.Code) = False Then
                Dim Eng As BusinessObjects.Directories.EmployeesCacheRow = Main.BOS.Cache.Employees.GetEmployeeByCode(DD_ResponsePerson.Code, True)
                If Eng IsNot Nothing Then
                    FCRDP.EmplID = Eng.EmployeeID
                Else
                    FCRDP.EmplID = -1
                End If
            Else
                FCRDP.EmplID = -1
            End If
            FCRDP.FAType = ""
            FCRDP.InvNumID = -1
            FCRDP.Extended = False
            FCRDP.State = ""
            FCRDP.FAGroupBy = ""
            ' Passing Nothing runs the report with no extra argument; an empty result leaves the
            ' grid empty and the header unlocked.
            Dim FAList As List(Of FACardReportDataProvider.DataRow) = FCRDP.Execute(Nothing)
            If FAList.Count > 0 Then
                Dim FACRDPDR As New List(Of FACardReportDataProvider.DataRow)
                ' Rows are sorted by inventory code; for example, cards returned as 003, 001, 002
                ' become rows 001, 002, 003.
                FACRDPDR.AddRange(From item In FAList Order By item.InvNumCode)

                For Each item As FACardReportDataProvider.DataRow In FACRDPDR
                    ' Each card counts as one unit, and the actual quantity and value start equal
                    ' to the book values, so only the differences found in the count need to be
                    ' typed in.
                    Dim FASPSR As New FAStockTakingSpecificationRow With {
                    .InvNumCode = item.InvNumCode,
                    .InvNumName = item.Caption,
                    .AccQuantity = 1,
                    .ActualQuantity = 1,
                    .AccValue = item.TotalBalCost,
                    .ActualValue = item.TotalBalCost,
                    .IncomeDate = QuataVik.Core.DateExtension.FormatDDMMYYYY(item.DateIn).ToString
                    }
                    FAStockTakingList.Add(FASPSR)
                Next

            End If
            ' The grid is refreshed by hand because rows were added to the bound list after
            ' binding.
            FAStockTakingGrid.Grid.RefreshData()
            ' The header filters are locked while rows exist and made optional, so the rows cannot
            ' drift from the filter that produced them; DeletedRow runs the same rule.
            Dim FAListNotEmpty As Boolean = FAStockTakingList.Count > 0
            DD_FADepartment.IsReadOnly = FAListNotEmpty
            DD_ResponsePerson.IsReadOnly = FAListNotEmpty
            DD_FAAccounting.IsReadOnly = FAListNotEmpty
            DD_FADepartment.IsRequired = Not FAListNotEmpty
            DD_FAAccounting.IsRequired = Not FAListNotEmpty
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Opens a new fixed-asset card, filled in from the selected surplus row, so that the item
    ''' found can be registered.
    ''' </summary>
    Private Sub BE_FAPUR_Purchase_Click(sender As Object, e As RoutedEventArgs) Handles BE_FAPUR_Purchase.Click
        Dim SR As FASurplusSpecificationRow = FASurplusGrid.Grid.CurrentItem
        ' When no surplus row is selected, nothing happens.
        If SR IsNot Nothing Then
            Dim FA As New InvNum(Main.BOS)
            With FA
                .InvNumCode = SR.InvNumCode
                .Caption = SR.InvNumName
                .MakeYear = SR.MakeYear
                .SerialNum = SR.SerialNum
                .Passport = SR.Passport
                ' The entry date comes from the document date only when one is set; otherwise it
                ' keeps whatever the new InvNum has by default.
                If DC_Date.EditValue.HasValue Then
                    .DateIn = DC_Date.EditValue.Value
                End If
                ' The department and its responsible employee are copied only when a department is
                ' chosen and found in the cache.
                If String.IsNullOrWhiteSpace(DD_FADepartment.Code) = False Then
                    .Department = DD_FADepartment.Code
                    Dim FADept As BusinessObjects.Directories.FADepartmentsCacheRow = Main.BOS.Cache.FADepartments.GetFADepartmentByCode(DD_FADepartment.Code, False, True)
                    If FADept IsNot Nothing Then
                        .ResponsePersonCode = FADept.EmplCode
                    End If
                End If
                ' The counted actual value becomes both the financial and the tax balance sum of
                ' the new card.
                .FinBalSum = SR.ActualValue
                .TaxBalSum = SR.ActualValue
            End With
            ' The card window is shown with Show(False) and is marked as a purchase coming from a
            ' stock-taking.
            Dim W As New InvNumDocumentWindow() With {
            .PUR_InvNumDoc = FA,
            .Folder = InvNumDocumentWindow.CardFolder.FolderInvNum,
            .PurchaseFromStockTaking = True
            }
            W.Show(False)
        End If
    End Sub

    ''' <summary>
    ''' Picking an employee as commission head copies that employee's cached position into the
    ''' position field; an unknown code leaves the position unchanged.
    ''' </summary>
    Private Sub DDC_CommissionHeadName_EditKeyValueChanged(sender As Object, KeyValue As Object) Handles DDC_CommissionHeadName.EditKeyValueChanged
        If KeyValue IsNot Nothing Then
            Dim PersonCache As BusinessObjects.Directories.EmployeesCacheRow = Main.BOS.Cache.Employees.GetEmployeeByCode(KeyValue, True)
            If PersonCache IsNot Nothing Then
                DDC_CommissionHeadPosition.Text = PersonCache.Position
            End If
        End If
    End Sub
    Private Sub DDC_CommissionMember1Name_EditKeyValueChanged(sender As Object, KeyValue As Object) Handles DDC_CommissionMember1Name.EditKeyValueChanged
        If KeyValue IsNot Nothing Then
            Dim PersonCache As BusinessObjects.Directories.EmployeesCacheRow = Main.BOS.Cache.Employees.GetEmployeeByCode(KeyValue, True)
            If PersonCache IsNot Nothing Then
                DDC_CommissionMember1Position.Text = PersonCache.Position
            End If
        End If
    End Sub
    Private Sub DDC_CommissionMember2Name_EditKeyValueChanged(sender As Object, KeyValue As Object) Handles DDC_CommissionMember2Name.EditKeyValueChanged
        If KeyValue IsNot Nothing Then
            Dim PersonCache As BusinessObjects.Directories.EmployeesCacheRow = Main.BOS.Cache.Employees.GetEmployeeByCode(KeyValue, True)
            If PersonCache IsNot Nothing Then
                DDC_CommissionMember2Position.Text = PersonCache.Position
            End If
        End If
    End Sub

    ''' <summary>
    ''' When the department changes, the responsible person is reset to the employee recorded for
    ''' that department in the cache.
    ''' </summary>
    Private Sub DD_FADepartment_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_FADepartment.EditValueChanged
        ' Values are compared after trimming trailing spaces, so a change from "01 " to "01" does
        ' not count as a change and does not overwrite a responsible person the user picked.
        If Convert.ToString(e.NewValue).TrimEnd <> Convert.ToString(e.OldValue).TrimEnd Then
            Dim FADept As BusinessObjects.Directories.FADepartmentsCacheRow = Main.BOS.Cache.FADepartments.GetFADepartmentByCode(DD_FADepartment.Code, False, True)
            If FADept IsNot Nothing Then
                DD_ResponsePerson.Code = FADept.EmplCode
            End If
        End If
    End Sub

    ''' <summary>
    ''' The new empty row is added to the bound list and its index is reported back; for example,
    ''' with 2 rows already present, the new row gets rowNumber 2.
    ''' </summary>
    Private Sub FASurplusGrid_AddingRow(sender As Object, e As DocumentGridAddingRowEventArgs) Handles FASurplusGrid.AddingRow
        Dim SR As New FAStockTaking.FASurplusSpecificationRow
        FASurplusList.Add(SR)
        e.rowNumber = FASurplusList.Count - 1
    End Sub
    ''' <summary>
    ''' Clone copies the selected row's values into the new row, which is then appended and reported
    ''' by its index; if no row is found at the handle, nothing is added.
    ''' </summary>
    Private Sub FASurplusGrid_DublicatingRow(sender As Object, e As DocumentGridDublicatingRowEventArgs) Handles FASurplusGrid.DublicatingRow
        Dim SR As FAStockTaking.FASurplusSpecificationRow = CType(Me.FASurplusGrid.Grid.GetRow(e.rowHandle), FAStockTaking.FASurplusSpecificationRow)
        If SR IsNot Nothing Then
            Dim SN As New FAStockTaking.FASurplusSpecificationRow
            SR.Clone(SN)
            FASurplusList.Add(SN)
            e.newRowNumber = FASurplusList.Count - 1
        End If
    End Sub
    ''' <summary>
    ''' Checks in order date, department, then calculation; the first failure moves focus to that
    ''' control and throws, so later checks do not run.
    ''' </summary>
    Private Sub ValidatebeforeLoadFAList()
        If DC_Date.DoValidate = False Then
            SetFocus(DC_Date, True)
            Throw New QuataVik.Core.ASException(QuataVik.Core.Resources.ValidateEmptyDate)
        End If
        If String.IsNullOrWhiteSpace(DD_FADepartment.Code) Then
            SetFocus(DD_FADepartment, True)
            Throw New QuataVik.Core.ASException(String.Format(QuataVik.Core.Resources.FieldIsEmpty, BusinessObjects.Resources.Resources.FAStructDepartment))
        End If
        If String.IsNullOrWhiteSpace(DD_FAAccounting.Code) Then
            SetFocus(DD_FAAccounting, True)
            Throw New QuataVik.Core.ASException(String.Format(QuataVik.Core.Resources.FieldIsEmpty, BusinessObjects.Resources.Resources.FACalculation))
        End If
    End Sub

    ''' <summary>
    ''' Runs the same locking rule as the load button, so deleting the last row unlocks the header
    ''' filters and makes them required again.
    ''' </summary>
    Private Sub FAStockTakingGrid_DeletedRow(sender As Object) Handles FAStockTakingGrid.DeletedRow
        Dim FAListNotEmpty As Boolean = FAStockTakingList.Count > 0
        DD_FADepartment.IsReadOnly = FAListNotEmpty
        DD_ResponsePerson.IsReadOnly = FAListNotEmpty
        DD_FAAccounting.IsReadOnly = FAListNotEmpty
        DD_FADepartment.IsRequired = Not FAListNotEmpty
        DD_FAAccounting.IsRequired = Not FAListNotEmpty
    End Sub

    ''' <summary>
    ''' The create-based-on button exists only with stock-taking permission; its WithEvents handler
    ''' is attached only when it is assigned here.
    ''' </summary>
    Private Sub AddItemsToRibbon()
        If Main.BOS.CSBase.AllowOperationOrView(BusinessObjects.Common.SubSystemTypes.FixedAssetsSS, BusinessObjects.NavigationBarCommands.FAStockTaking, True) Then
            AddRibbonPageGroupActions()
            BarButtonCreateBasedOnDoc = New DevExpress.Xpf.Bars.BarButtonItem
            With BarButtonCreateBasedOnDoc
                .Content = QuataVik.Core.Resources.CreateBasedOnDoc
                ' Ctrl+Shift+Y triggers the create-based-on command from the keyboard.
                .KeyGesture = New System.Windows.Input.KeyGesture(System.Windows.Input.Key.Y, System.Windows.Input.ModifierKeys.Control Or System.Windows.Input.ModifierKeys.Shift)
                .Glyph = Settings.GetImage("doc_based_on_16.png", False, "")
                .LargeGlyph = Settings.GetImage("doc_based_on_32.png", False, "")
            End With
            BarManager.Items.Add(BarButtonCreateBasedOnDoc)
            RibbonPageGroupActions.ItemLinks.Add(BarButtonCreateBasedOnDoc.CreateLink)
            Ribbon.ToolbarItemLinks.Add(BarButtonCreateBasedOnDoc.CreateLink)
        End If

        ' Created before the permission check, so the button always exists; it is added to the
        ' ribbon only with access to the all-documents journal.
        BarButtonJumpTo = New DevExpress.Xpf.Bars.BarButtonItem
        If Main.BOS.CSBase.AllowOperationOrView(BusinessObjects.Common.SubSystemTypes.AccountantSS, BusinessObjects.NavigationBarCommands.AllDocumentsJournal, True) Then
            AddRibbonPageGroupActions()
            With BarButtonJumpTo
                .Content = QuataVik.Core.Resources.JumpTo
                .Glyph = Settings.GetImage("doc_JumpTo_16.png", False, "")
                .LargeGlyph = Settings.GetImage("doc_JumpTo_32.png", False, "")
            End With
            RibbonPageGroupActions.ItemLinks.Add(BarButtonJumpTo.CreateLink)
            Ribbon.ToolbarItemLinks.Add(BarButtonJumpTo.CreateLink)
        End If
    End Sub
    ''' <summary>
    ''' Opens the all-documents journal at this document, using its ISN and a date range of the
    ''' document date alone.
    ''' </summary>
    Private Sub BarButtonJumpTo_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonJumpTo.ItemClick
        JumpToDocInJournal(Doc.ISN, DocumentType.FAStockTakingDoc, Doc.DocDate, Doc.DocDate, "ALLDOCUMENT")
    End Sub
    ''' <summary>
    ''' Builds a new document from this one, which must first be stored with no pending changes.
    ''' </summary>
    Private Sub BarButtonCreateBasedOnDoc_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonCreateBasedOnDoc.ItemClick
        Try
            If Doc.StoredInDb = False OrElse IsChanged Then
                ' Stops if the user declines to save or if the save fails, so the new document is
                ' never built from unsaved data.
                If QuataVik.Core.UI.MessageBox.Show(QuataVik.Core.Resources.ForActionMustSaveDoc, BusinessObjects.Common.CommonConst.ProgramName, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) <> MessageBoxResult.Yes OrElse SaveDocument(False) = False Then
                    Exit Sub
                End If
            End If
            ' The saved Doc is handed to CreateNewFAOFFWriteOffDocCommon, which builds the new
            ' document.
            CreateNewFAOFFWriteOffDocCommon(Doc)
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub
#End Region

#Region "Функции реализуемые в рамках используемых шаблонов"
    ''' <summary>
    ''' Copies the controls back into Doc before it is stored; the opposite of LoadDataToControls.
    ''' </summary>
    Protected Overrides Sub FillDocument(sr As QuataVik.Core.StoreRequest)
        With Doc
            .DocNum = BE_DocNum.Text
            If DC_Date.EditValue.HasValue Then
                .DocDate = DC_Date.EditValue.Value
            Else
                ' An empty date is stored as DateTime.MinValue rather than left unchanged.
                .DocDate = DateTime.MinValue
            End If
            .FADepartment = DD_FADepartment.Code
            .ResponsePersonCode = DD_ResponsePerson.Code
            .FAAccounting = DD_FAAccounting.Code
            .Comment = CB_Comment.Text
            ' The document's lists are cleared and refilled from the grid lists, so rows deleted
            ' in the grid are removed from the document too.
            .FAStockTakingList.Clear()
            For Each SpecRow In FAStockTakingList
                .FAStockTakingList.Add(SpecRow)
            Next
            .FASurplusList.Clear()
            For Each SurplusRow In FASurplusList
                .FASurplusList.Add(SurplusRow)
            Next
            .CommissionHeadName = DDC_CommissionHeadName.Text
            .CommissionHeadPosition = DDC_CommissionHeadPosition.Text
            .CommissionMember1Name = DDC_CommissionMember1Name.Text
            .CommissionMember1Position = DDC_CommissionMember1Position.Text
            .CommissionMember2Name = DDC_CommissionMember2Name.Text
            .CommissionMember2Position = DDC_CommissionMember2Position.Text
        End With
    End Sub
    ''' <summary>
    ''' Runs after a successful store to advance the number counter, record the history entry and
    ''' refresh any open list that shows the document.
    ''' </summary>
    Protected Overrides Sub AfterStore(sr As QuataVik.Core.StoreRequest, isNewDocument As Boolean)
        With Doc
            ' The counter advances only when the saved number equals it after trimming; a number
            ' typed by hand leaves the counter where it is.
            If Main.BOS.Params.FAStockTakingNumber.Trim = .DocNum.Trim Then
                Main.BOS.Params.FAStockTakingNumber = QuataVik.Core.StringExtension.NextDocNum(.DocNum, CommonConst.gLenDocNum)
            End If
            WriteDocItemInHistory(Doc)
            ' The data view panel found by dvpID, if it is open, is told to update this document's
            ' row by its ISN.
            Dim DVP As DataViewPanel = Settings.HostingEnvironment.FindDataViewPanel(dvpID)
            If (DVP IsNot Nothing) Then
                DVP.Update(.ISN, True)
            End If
        End With
        ' The document is now stored, so the journal jump becomes available.
        BarButtonJumpTo.IsEnabled = True
    End Sub
    ''' <summary>
    ''' Maps a field name to the control that edits it; any name not listed, including a different
    ''' spelling such as "CommissionHeadPosition", returns Nothing.
    ''' </summary>
    Protected Overrides Function ControlByName(name As String) As Control
        Select Case name
            Case "Date"
                Return DC_Date
            Case "DocNum"
                Return BE_DocNum
            Case "FADepartment"
                Return DD_FADepartment
            Case "FAAccounting"
                Return DD_FAAccounting
            Case "ResponsePerson"
                Return DD_ResponsePerson
            Case "Comment"
                Return CB_Comment
            Case "FAStockTakingList"
                Return FAStockTakingGrid
            Case "FASurPlusList"
                Return FASurplusGrid
            Case "CommissionHeadName"
                Return DDC_CommissionHeadName
            Case "HeadPosition"
                Return DDC_CommissionHeadPosition
            Case "CommissionMember1Name"
                Return DDC_CommissionMember1Name
            Case "CommissionMember1Position"
                Return DDC_CommissionMember1Position
            Case "CommissionMember2Name"
                Return DDC_CommissionMember2Name
            Case "CommissionMember2Position"
                Return DDC_CommissionMember2Position
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' Print preview, template list and default template all use the document templates for the
    ''' stock-taking document type from the "D" template cache.
    ''' </summary>
    Protected Overrides Sub onPrintPreview(template As QuataVik.Core.Directories.PrintTemplate, mode As QuataVik.Core.UI.PrintMode)
        PrintPreview(Doc, template, mode)
    End Sub
    Protected Overrides Function AllowPrint() As Boolean
        Return True
    End Function
    Protected Overrides Function PrintTemplates() As List(Of QuataVik.Core.Directories.PrintTemplate)
        Return Main.BOS.Cache.Templates("D").GetDocumentPrintTemplates(DocumentType.FAStockTakingDoc, "")
    End Function
    Protected Overrides Function DefaultPrintTemplate() As QuataVik.Core.Directories.PrintTemplate
        Return Main.BOS.Cache.Templates("D").GetDocumentDefaultPrintTemplate(DocumentType.FAStockTakingDoc, "")
    End Function
#End Region

End Class
