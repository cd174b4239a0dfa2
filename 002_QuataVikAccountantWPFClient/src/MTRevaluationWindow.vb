' Edits a material revaluation document: header fields, a grid of materials with their current and
' new costs, and a tab of ledger entries. ConstructUI builds every control once. OnNew, OnEdit and
' OnView then load Doc into the controls through LoadDataToControls and set which controls are
' read-only. The method dropdown chooses one of four ways to compute new costs, and the fill
' button writes NewCost into the rows of MTRvlList, the BindingList that the grid shows. On save,
' BeforeStore rejects rows whose cost did not change, FillDocument copies controls and rows back
' into Doc, and AfterStore advances the stored next number when it was used. DocParams is shared
' with the entries control and kept in step with the date and analytic group edits.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.LayoutControl
Imports DevExpress.Xpf.Controls
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports DevExpress.Xpf.Grid

Public Class MTRevaluationWindow
    Inherits POEntriesDocumentWindow(Of MTRevaluation)

#Region "UI Controls"
    ''' <summary>
    ''' Fields declared WithEvents are the ones whose events are handled further down through
    ''' Handles clauses. The others are only read or written.
    ''' </summary>
    Private WithEvents DC_Date As DateEditControl
    Private WithEvents BE_DocNum As ButtonEditExt
    Private WithEvents DD_PriceFormationOpType As DropDownControl
    Private CE_Coefficient As PopupCalcEditExt
    Private DC_PriceTypeDate As DateEditControl
    Private DD_PriceType As DropDownControl
    Private CE_DistrSum As PopupCalcEditExt
    Private DD_DistrSumBy As DropDownControl
    Private CEC_DistrOnVATSums As CheckEditExt
    Private CE_Price As PopupCalcEditExt
    Private DD_RvlAcc As DropDownControl
    Private WithEvents DD_AnalyticGroup1 As DropDownControl
    Private WithEvents DD_AnalyticGroup2 As DropDownControl
    Private CB_Comment As ComboBoxEditExt
    Private WithEvents BE_FillPrices As System.Windows.Controls.Button
    Private WithEvents MTRvlGrid As DocumentGridControl
    Private MTRvlTableView As TableView
    ''' <summary>
    ''' Working list of specification rows while the window is open. LoadDataToControls fills it
    ''' from Doc.MTList and binds it to the grid. The fill methods and row moves change it.
    ''' FillDocument writes it back to Doc.MTList in its current order.
    ''' </summary>
    Public MTRvlList As System.ComponentModel.BindingList(Of MTRevaluation.MTRevaluationSpecificationRow) = Nothing
    Private WithEvents GLE_Entries As EntriesControl
#End Region

    ''' <summary>
    ''' Created in ConstructUI and handed to GLE_Entries. The date and analytic group handlers then
    ''' update it, so the entries control always sees the current header values.
    ''' </summary>
    Private DocParams As PatternParams

    Private lgDateDocNum As DevExpress.Xpf.LayoutControl.LayoutGroup
    ''' <summary>
    ''' These four groups are toggled by DD_PriceFormationOpType_ValueChanged, so only the inputs
    ''' for the chosen price method are visible.
    ''' </summary>
    Private lgCoefficent As DevExpress.Xpf.LayoutControl.LayoutGroup
    Private lgPriceType As DevExpress.Xpf.LayoutControl.LayoutGroup
    Private lgDistrSum As DevExpress.Xpf.LayoutControl.LayoutGroup
    Private lgPrice As DevExpress.Xpf.LayoutControl.LayoutGroup

#Region "Printing"
    ''' <summary>
    ''' Created in AddItemsToRibbon. The journal and jump buttons start disabled for an unsaved
    ''' document and are enabled in AfterStore.
    ''' </summary>
    Private WithEvents BarSubItemJournals As DevExpress.Xpf.Bars.BarSubItem
    Private WithEvents BarButtonMTOperJournal As DevExpress.Xpf.Bars.BarButtonItem
    Private WithEvents BarButtonJumpTo As DevExpress.Xpf.Bars.BarButtonItem
#End Region

    Protected Overrides ReadOnly Property Caption As String
        Get
            Return QuataVik.Accountant.BusinessObjects.Resources.Resources.MaterialRevaluation
        End Get
    End Property

    Public Overrides ReadOnly Property HelpID As String
        Get
            Return "Warehouse_Documents_Revaluation"
        End Get
    End Property

    Protected Overrides Sub ConstructUI()
        ' AddItemsToRibbon must run before the IsEnabled lines below, because the buttons are
        ' created there.
        MyBase.ConstructUI()

        AddItemsToRibbon()
        ' Both actions look the document up by its stored identity, so they stay off until the
        ' document has been saved once.
        If Not Doc.StoredInDb Then
            BarButtonMTOperJournal.IsEnabled = False
            BarButtonJumpTo.IsEnabled = False
        End If

        lgDateDocNum = AddLayoutGroup(Nothing, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, Windows.Controls.Orientation.Horizontal, "")
        DC_Date = AddDateControl(lgDateDocNum, QuataVik.Core.Resources.DateWord, True, False, Windows.HorizontalAlignment.Left)
        BE_DocNum = AddButtonEditControl(lgDateDocNum, QuataVik.Core.Resources.DocNumber, False, CommonConst.gLenDocNum, 1, Windows.HorizontalAlignment.Left)
        ' The magic button raises MagicClick, which fills in the next number from the parameters.
        BE_DocNum.AllowMagicButton = True
        BE_DocNum.MagicToolTip = QuataVik.Core.Resources.DocNextNumbers

        Dim dtab As DevExpress.Xpf.Core.DXTabControl = AddTabControl(Nothing)
        Dim tg_General As DevExpress.Xpf.LayoutControl.LayoutGroup = AddTabedGroup(dtab, QuataVik.Core.Resources.General, "Tab_General")
        ' Changing this value drives the visibility of the method groups and the required flags of
        ' their inputs.
        DD_PriceFormationOpType = AddDropDownControl(tg_General, QuataVik.Accountant.BusinessObjects.Resources.Resources.NewPriceFormationMethod, True, New DirectoriesInner.MTRvlNewPriceFormationMethodsDataView(), False, Windows.HorizontalAlignment.Stretch)

        lgCoefficent = AddLayoutGroup(tg_General, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, Windows.Controls.Orientation.Horizontal, "")
        CE_Coefficient = AddNumericControl(lgCoefficent, QuataVik.Core.Resources.Coefficient, False, 8, 4, True, True, Windows.HorizontalAlignment.Left)

        lgPriceType = AddLayoutGroup(tg_General, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, Windows.Controls.Orientation.Vertical, "")
        DC_PriceTypeDate = AddDateControl(lgPriceType, QuataVik.Core.Resources.DateWord, True, False, Windows.HorizontalAlignment.Left)
        DD_PriceType = AddDropDownControl(lgPriceType, QuataVik.Core.Resources.PriceListType, False, New DirectoriesInner.PriceListTypesDataView(True), False, Windows.HorizontalAlignment.Stretch)

        lgDistrSum = AddLayoutGroup(tg_General, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, Windows.Controls.Orientation.Vertical, "")
        CE_DistrSum = AddNumericControl(lgDistrSum, QuataVik.Core.Resources.Summa, False, 16, 2, False, True, Windows.HorizontalAlignment.Left)
        DD_DistrSumBy = AddDropDownControl(lgDistrSum, QuataVik.Core.Resources.DistributionBase, False, New DirectoriesInner.MTRvlDistributionBasesDataView(False), False, Windows.HorizontalAlignment.Stretch)
        CEC_DistrOnVATSums = AddBooleanControl(tg_General, QuataVik.Accountant.BusinessObjects.Resources.Resources.DistributeOnVATSums, Windows.HorizontalAlignment.Left, False)

        lgPrice = AddLayoutGroup(tg_General, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, Windows.Controls.Orientation.Horizontal, "")
        CE_Price = AddNumericControl(lgPrice, QuataVik.Core.Resources.Price, False, 16, 2, False, True, Windows.HorizontalAlignment.Left)

        DD_RvlAcc = AddDropDownControl(tg_General, QuataVik.Accountant.BusinessObjects.Resources.Resources.RvlAcc, False, New Directories.ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.All, ChartOfAccountsPartnerIdentType.All, "", "", False, True), False, Windows.HorizontalAlignment.Stretch)
        ' ParamAnalyticsCount is tested as a truth value: any nonzero count creates group 1, and a
        ' count of 2 creates group 2 as well. Otherwise these fields stay Nothing, so every later
        ' access repeats the same guard.
        If Doc.ParamAnalyticsCount Then
            DD_AnalyticGroup1 = AddDropDownControl(tg_General, QuataVik.Accountant.BusinessObjects.Resources.Resources.AnalyticGroup1, False, New Directories.AnalyticGroup1ListDataView("", ChartOfAccountsNodeType.All, True), False, Windows.HorizontalAlignment.Left)
            If Doc.ParamAnalyticsCount = 2 Then DD_AnalyticGroup2 = AddDropDownControl(tg_General, QuataVik.Accountant.BusinessObjects.Resources.Resources.AnalyticGroup2, False, New Directories.AnalyticGroup2ListDataView("", ChartOfAccountsNodeType.All, True), False, Windows.HorizontalAlignment.Left)
        End If

        ' The captions of the standard comment list from the cache are offered as choices in the
        ' comment box.
        Dim comt_Comment As IEnumerable(Of String) = (From row In Main.BOS.Cache.CodeCaptionCache("STDCOMM").GetList Select row.Caption)
        CB_Comment = AddComboBoxControl(tg_General, QuataVik.Core.Resources.Comment, 255, False, comt_Comment, Windows.HorizontalAlignment.Stretch)

        'MT
        MTRvlGrid = MyBase.AddGrid(tg_General, QuataVik.Accountant.BusinessObjects.Resources.Resources.MTLIST, Windows.HorizontalAlignment.Stretch, Windows.VerticalAlignment.Stretch, False)
        ' Rows can be deleted and reordered but not added or duplicated, so the grid only ever
        ' holds rows that came from the document.
        With MTRvlGrid
            Me.MTRvlTableView = .View
            .IsRequired = True
            .ToolTip = QuataVik.Accountant.BusinessObjects.Resources.Resources.MTLIST
            .AllowDelete = True
            .AllowAdd = False
            .AllowDublicate = False
            .AllowMoveUp = True
            .AllowMoveDown = True

            ' Clicking this button runs BE_FillPrices_Click, which fills NewCost for every row
            ' using the current method.
            Me.BE_FillPrices = .AddButton("fill_down_16.png", QuataVik.Accountant.BusinessObjects.Resources.Resources.FillNewPrice, QuataVik.Core.Resources.ButtonLoad)
            Me.BE_FillPrices.IsTabStop = True

            ' Only the Quantity and NewCost columns leave AllowEditing at its default. Every other
            ' column is locked to display only.
            Dim sccStorage As DocumentGridColumn = .AddStringColumn("Storage", QuataVik.Core.Resources.Storage, 3, True)
            sccStorage.AllowEditing = DevExpress.Utils.DefaultBoolean.False
            sccStorage.Width = 60
            Dim sccMtCode As DocumentGridColumn = .AddStringColumn("MTCode", QuataVik.Core.Resources.Code, 20, True)
            sccMtCode.AllowEditing = DevExpress.Utils.DefaultBoolean.False
            sccMtCode.Width = 125
            Dim sccMtName As DocumentGridColumn = .AddStringColumn("MTName", QuataVik.Core.Resources.Name, 200, True)
            sccMtName.AllowEditing = DevExpress.Utils.DefaultBoolean.False
            sccMtName.Width = 225
            Dim sccMTQ As DocumentGridColumn = .AddStringColumn("UnitBrief", QuataVik.Core.Resources.Unit, 6, True)
            sccMTQ.AllowEditing = DevExpress.Utils.DefaultBoolean.False
            sccMTQ.Width = 60
            Dim sccMTQToSpecs As DocumentGridColumn = .AddNumberColumn("Quantity", QuataVik.Core.Resources.Quantity, 14, 4, False, False, True, False)
            sccMTQToSpecs.Width = 60
            ' ChangeColumnsVisibilityForAverageCost may later rename this column's header.
            Dim sccPrice As DocumentGridColumn = .AddNumberColumn("Cost", QuataVik.Core.Resources.MtCurCost, 18, 4, False, False, True, False)
            sccPrice.AllowEditing = DevExpress.Utils.DefaultBoolean.False
            sccPrice.Width = 80
            Dim sccNewPrice As DocumentGridColumn = .AddNumberColumn("NewCost", QuataVik.Core.Resources.NewPrice, 18, 4, False, False, True, False)
            sccNewPrice.Width = 80
            Dim sccMTSyntAcc As DocumentGridColumn = .AddStringColumn("SyntAcc", QuataVik.Core.Resources.Account, 12, True)
            sccMTSyntAcc.AllowEditing = DevExpress.Utils.DefaultBoolean.False
            sccMTSyntAcc.Width = 60
            Dim sccMTIncomeDate As DocumentGridColumn = .AddDateColumn("IncomeDate", QuataVik.Core.Resources.IncomeDate, False)
            sccMTIncomeDate.AllowEditing = DevExpress.Utils.DefaultBoolean.False
            sccMTIncomeDate.Width = 65
            Dim sccMTIncomeDoc As DocumentGridColumn = .AddStringColumn("IncomeDoc", QuataVik.Core.Resources.IncomeDoc, 50, True)
            sccMTIncomeDoc.AllowEditing = DevExpress.Utils.DefaultBoolean.False
            sccMTIncomeDoc.Width = 200
        End With
        ' Created empty after the grid so it exists before any load. LoadDataToControls fills it
        ' and sets it as the grid's ItemsSource.
        MTRvlList = New System.ComponentModel.BindingList(Of MTRevaluation.MTRevaluationSpecificationRow)()

        'Transactions
        Dim tg_Transactions As DevExpress.Xpf.LayoutControl.LayoutGroup = MyBase.AddTabedGroup(dtab, QuataVik.Accountant.BusinessObjects.Resources.Resources.Transactions, "Tab_Transactions")
        GLE_Entries = AddEntriesControl(tg_Transactions, Windows.HorizontalAlignment.Stretch, Windows.VerticalAlignment.Stretch)
        ' The entries control starts with today's date. DC_Date_EditValueChanged then moves it to
        ' the document date.
        DocParams = New PatternParams(QuataVik.Core.UI.Settings.HostingEnvironment().CurrentDate, Main.BOS.NCC())
        GLE_Entries.DocParams = DocParams

        Width = QuataVik.Core.UI.SizeCalculator.Width(890)
        ' The starting width is also the minimum, so the window can grow but never shrink below
        ' its designed width.
        MinWidth = Width
        Height = QuataVik.Core.UI.SizeCalculator.Height(480)
        MinHeight = QuataVik.Core.UI.SizeCalculator.Height(250)

        ' The key must be set before RestoreSettings so that saved sizes are found under this
        ' document type's name. 890 by 480 are the fallback sizes.
        RegistryKey = CType(QuataVik.Accountant.BusinessObjects.DocumentType.MTRevaluationDoc, DocumentType).ToString()
        RestoreSettings(890, 480)
    End Sub

    ''' <summary>
    ''' A new document must arrive with material rows already in Doc.MTList; without them the window
    ''' refuses to open. Defaults are applied after LoadDataToControls so they override what the
    ''' document carried.
    ''' </summary>
    Protected Overrides Sub OnNew()
        MyBase.OnNew()
        GLE_Entries.EntriesRows = New System.ComponentModel.BindingList(Of EntriesEngine.EntriesRow)()
        LoadDataToControls()

        If MTRvlList Is Nothing OrElse MTRvlList.Count = 0 Then
            Throw New QuataVik.Core.ASException(QuataVik.Accountant.BusinessObjects.Resources.Resources.RevMaterialFromRemains, 64)
        End If

        ' Needs the rows loaded first, because it inspects the first row of MTRvlList.
        ChangeColumnsVisibilityForAverageCost()
        ' AfterStore advances this parameter only when the saved number still equals it.
        BE_DocNum.EditValue = Main.BOS.Params().MTRevaluationNumber
        DC_Date.EditValue = QuataVik.Core.UI.Settings.HostingEnvironment.CurrentDate
        DD_RvlAcc.Code = Main.BOS.Params().RvlAcc
        ' Setting method 1 fires the method change handler, which shows the coefficient group and
        ' makes the coefficient required.
        DD_PriceFormationOpType.Code = CStr(1)
    End Sub

    ''' <summary>
    ''' A document that is neither draft nor deleted keeps its rows and pricing inputs locked. The
    ''' number, account, analytic groups and comment stay editable.
    ''' </summary>
    Protected Overrides Sub OnEdit()
        MyBase.OnEdit()
        LoadDataToControls()
        ChangeColumnsVisibilityForAverageCost()
        MTRvlGrid.IsReadOnly = Not Doc.IsDraftOrDeleted
        DD_PriceFormationOpType.IsReadOnly = Not Doc.IsDraftOrDeleted
        CE_Coefficient.IsReadOnly = Not Doc.IsDraftOrDeleted
        DC_PriceTypeDate.IsReadOnly = Not Doc.IsDraftOrDeleted
        DD_PriceType.IsReadOnly = Not Doc.IsDraftOrDeleted
        CE_Price.IsReadOnly = Not Doc.IsDraftOrDeleted
        CE_DistrSum.IsReadOnly = Not Doc.IsDraftOrDeleted
        DD_DistrSumBy.IsReadOnly = Not Doc.IsDraftOrDeleted
        CEC_DistrOnVATSums.IsReadOnly = Not Doc.IsDraftOrDeleted
        DC_Date.IsReadOnly = Not Doc.IsDraftOrDeleted
        SetFocusOnActivation = BE_DocNum
        WriteInHistory()
    End Sub

    ''' <summary>
    ''' Locks every input. The analytic group guards mirror ConstructUI, because those controls may
    ''' not exist.
    ''' </summary>
    Protected Overrides Sub OnView()
        MyBase.OnView()
        LoadDataToControls()
        ChangeColumnsVisibilityForAverageCost()
        BE_DocNum.IsReadOnly = True
        DD_PriceFormationOpType.IsReadOnly = True
        CE_Coefficient.IsReadOnly = True
        DC_PriceTypeDate.IsReadOnly = True
        DD_PriceType.IsReadOnly = True
        CE_Price.IsReadOnly = True
        CE_DistrSum.IsReadOnly = True
        DD_DistrSumBy.IsReadOnly = True
        CEC_DistrOnVATSums.IsReadOnly = True
        DD_RvlAcc.IsReadOnly = True
        If Doc.ParamAnalyticsCount Then
            DD_AnalyticGroup1.IsReadOnly = True
            If Doc.ParamAnalyticsCount = 2 Then
                DD_AnalyticGroup2.IsReadOnly = True
            End If
        End If
        CB_Comment.IsReadOnly = True
        DC_Date.IsReadOnly = True

        GLE_Entries.IsReadOnly = True
        MTRvlGrid.IsReadOnly = True
    End Sub

    Protected Overrides Function AllowNewAfterSave() As Boolean
        Return False
    End Function

    Private Sub MTRvlGrid_MovingRowUp(ByVal sender As Object, ByVal e As DocumentGridMovingRowUpOrDownEventArgs) Handles MTRvlGrid.MovingRowUp
        ' The row is moved at its own index in MTRvlList, because a sorted grid's row handle is
        ' not that index. The move is skipped while a filter or grouping hides rows, when the
        ' visible count differs from the list count.
        If Me.MTRvlTableView.Grid.VisibleRowCount = MTRvlList.Count Then
            Dim obj As MTRevaluation.MTRevaluationSpecificationRow = CType(MTRvlGrid.Grid.GetRow(e.rowHandle), MTRevaluation.MTRevaluationSpecificationRow)
            If obj IsNot Nothing Then
                Dim idx As Integer = MTRvlList.IndexOf(obj)
                If idx > 0 Then
                    MTRvlList.RemoveAt(idx)
                    MTRvlList.Insert(idx - 1, obj)
                End If
            End If
        End If
    End Sub

    Private Sub MTRvlGrid_MovingRowDown(ByVal sender As Object, ByVal e As DocumentGridMovingRowUpOrDownEventArgs) Handles MTRvlGrid.MovingRowDown
        ' Same guard as moving up. The move works on the row's index in MTRvlList rather than on
        ' the grid's row handle.
        If Me.MTRvlTableView.Grid.VisibleRowCount = MTRvlList.Count Then
            Dim obj As MTRevaluation.MTRevaluationSpecificationRow = CType(MTRvlGrid.Grid.GetRow(e.rowHandle), MTRevaluation.MTRevaluationSpecificationRow)
            If obj IsNot Nothing Then
                Dim idx As Integer = MTRvlList.IndexOf(obj)
                ' The bounds skip a row that is not found (-1) and the last row. For example, with
                ' 3 rows the row at index 1 moves to 2, and the row at 2 stays put.
                If idx >= 0 AndAlso idx < MTRvlList.Count - 1 Then
                    MTRvlList.RemoveAt(idx)
                    MTRvlList.Insert(idx + 1, obj)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Copies Doc into the controls. DC_Date is set before the method code because the method
    ''' handler may copy that date into DC_PriceTypeDate. The stored price type date is then written
    ''' next and takes precedence.
    ''' </summary>
    Private Sub LoadDataToControls()
        With Doc
            BE_DocNum.EditValue = .DocNum
            DC_Date.EditValue = .DocDate
            ' This assignment fires DD_PriceFormationOpType_ValueChanged, which applies the
            ' visibility and required flags for the stored method.
            DD_PriceFormationOpType.Code = .PriceFormationOpType
            CE_Coefficient.EditValue = .Coefficient
            DC_PriceTypeDate.EditValue = .PriceTypeDate
            DD_PriceType.Code = .PriceType
            CE_DistrSum.Value = .DistrSum
            DD_DistrSumBy.Code = .DistrSumBy
            CEC_DistrOnVATSums.IsChecked = .DistrOnVATSums
            CE_Price.Value = .Price
            DD_RvlAcc.Code = .RevaluationSyntAcc
            If .ParamAnalyticsCount Then
                DD_AnalyticGroup1.Code = .AnalyticGroup1
                If .ParamAnalyticsCount = 2 Then
                    DD_AnalyticGroup2.Code = .AnalyticGroup2
                End If
            End If
            CB_Comment.EditValue = .Comment
            ' Cleared first so that reloading the same window does not duplicate rows.
            MTRvlList.Clear()
            For Each row As MTRevaluation.MTRevaluationSpecificationRow In .MTList
                MTRvlList.Add(row)
            Next
            MTRvlGrid.ItemsSource = MTRvlList

            Dim entl As New System.Collections.Generic.List(Of EntriesEngine.EntriesRow)
            ' Each stored entry is passed through Clone(Doc) before the list is given to the
            ' entries control.
            For Each aentry As EntriesEngine.EntriesRow In .GetStoredEntriesList
                entl.Add(aentry.Clone(Doc))
            Next
            GLE_Entries.EntriesRows = entl

        End With
    End Sub

    ''' <summary>
    ''' Only a valid, non-empty date reaches DocParams. Clearing the date leaves the last good date
    ''' in place.
    ''' </summary>
    Private Sub DC_Date_EditValueChanged(ByVal sender As System.Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DC_Date.EditValueChanged
        If DC_Date.DoValidate Then
            If DC_Date.EditValue.HasValue Then
                DocParams.ParamDate = DC_Date.EditValue.Value
            End If
        End If
    End Sub

    Private Sub BE_DocNum_MagicClick() Handles BE_DocNum.MagicClick
        BE_DocNum.EditValue = Main.BOS.Params().MTRevaluationNumber
        BE_DocNum.SelectAll()
    End Sub


#Region "Analytic Groups"

    ''' <summary>
    ''' These handlers only fire when the dropdown was created in ConstructUI. Each keeps DocParams
    ''' in step with the chosen analytic code.
    ''' </summary>
    Private Sub DD_AnalyticGroup1_EditValueChanged(ByVal sender As System.Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_AnalyticGroup1.EditValueChanged
        DocParams.ParamAnalyticGroup1 = DD_AnalyticGroup1.Code
    End Sub

    Private Sub DD_AnalyticGroup2_EditValueChanged(ByVal sender As System.Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_AnalyticGroup2.EditValueChanged
        DocParams.ParamAnalyticGroup2 = DD_AnalyticGroup2.Code
    End Sub
#End Region

    ''' <summary>
    ''' Looks only at the first row's ExpenseMethod. When it is "5", Quantity becomes non-editable,
    ''' the income columns are hidden and removed from the column chooser, and the Cost header is
    ''' renamed. Nothing here restores those columns, and it runs after every load.
    ''' </summary>
    Private Sub ChangeColumnsVisibilityForAverageCost()
        If MTRvlList.Count <> 0 AndAlso MTRvlList.Item(0).ExpenseMethod = "5" Then
            MTRvlGrid.Grid.Columns("Quantity").AllowEditing = DevExpress.Utils.DefaultBoolean.False
            MTRvlGrid.Grid.Columns("IncomeDate").Visible = False
            MTRvlGrid.Grid.Columns("IncomeDate").ShowInColumnChooser = False
            MTRvlGrid.Grid.Columns("IncomeDoc").Visible = False
            MTRvlGrid.Grid.Columns("IncomeDoc").ShowInColumnChooser = False
            MTRvlGrid.Grid.Columns("Cost").Header = QuataVik.Accountant.BusinessObjects.Resources.Resources.Currentprice
        End If
    End Sub

    Private Sub DD_PriceFormationOpType_ValueChanged(ByVal sender As System.Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_PriceFormationOpType.EditValueChanged
        ' Ignores empty and invalid values. CShort needs a numeric code. A number outside 1 to 4
        ' leaves the visibility as it was but sets every required flag below to False.
        If DD_PriceFormationOpType.DoValidate AndAlso e.NewValue IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(e.NewValue.ToString) Then
            Select Case CShort(e.NewValue)
                Case 1
                    lgCoefficent.Visibility = Windows.Visibility.Visible
                    lgPriceType.Visibility = Windows.Visibility.Collapsed
                    lgDistrSum.Visibility = Windows.Visibility.Collapsed
                    lgPrice.Visibility = Windows.Visibility.Collapsed
                Case 2
                    lgCoefficent.Visibility = Windows.Visibility.Collapsed
                    lgPriceType.Visibility = Windows.Visibility.Visible
                    ' The price type method defaults its date to the document date and its type to
                    ' code "1" when they are empty.
                    If Not DC_PriceTypeDate.EditValue.HasValue Then DC_PriceTypeDate.EditValue = DC_Date.EditValue
                    If String.IsNullOrWhiteSpace(DD_PriceType.Code) Then DD_PriceType.Code = "1"
                    lgDistrSum.Visibility = Windows.Visibility.Collapsed
                    lgPrice.Visibility = Windows.Visibility.Collapsed
                Case 3
                    lgCoefficent.Visibility = Windows.Visibility.Collapsed
                    lgPriceType.Visibility = Windows.Visibility.Collapsed
                    lgDistrSum.Visibility = Windows.Visibility.Visible
                    lgPrice.Visibility = Windows.Visibility.Collapsed
                Case 4
                    lgCoefficent.Visibility = Windows.Visibility.Collapsed
                    lgPriceType.Visibility = Windows.Visibility.Collapsed
                    lgDistrSum.Visibility = Windows.Visibility.Collapsed
                    lgPrice.Visibility = Windows.Visibility.Visible
            End Select

            ' Each IsRequired change is followed by DoValidate so the validation marks refresh at
            ' once. For example, method 3 makes only CE_DistrSum and DD_DistrSumBy required.
            CE_Coefficient.IsRequired = (CShort(e.NewValue) = 1)
            CE_Coefficient.DoValidate()
            DC_PriceTypeDate.IsRequired = (CShort(e.NewValue) = 2)
            DC_PriceTypeDate.DoValidate()
            DD_PriceType.IsRequired = DC_PriceTypeDate.IsRequired
            DD_PriceType.DoValidate()
            CE_DistrSum.IsRequired = (CShort(e.NewValue) = 3)
            CE_DistrSum.DoValidate()
            DD_DistrSumBy.IsRequired = CE_DistrSum.IsRequired
            DD_DistrSumBy.DoValidate()
            CE_Price.IsRequired = (CShort(e.NewValue) = 4)
            CE_Price.DoValidate()
        End If
    End Sub

    Private Sub BE_FillPrices_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles BE_FillPrices.Click
        ' Needs at least one row and a valid method code. The code picks which fill method runs,
        ' and each fill method validates its own inputs.
        If MTRvlList.Count > 0 AndAlso DD_PriceFormationOpType.DoValidate AndAlso Not String.IsNullOrWhiteSpace(DD_PriceFormationOpType.Code) Then
            Select Case CShort(DD_PriceFormationOpType.Code)
                Case 1
                    FillPriceByCoefficent()
                Case 2
                    FillPriceByPriceType()
                Case 3
                    FillPriceByDistrSum()
                Case 4
                    FillPrice()
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Gives every row the same new cost, unrounded.
    ''' </summary>
    Private Sub FillPrice()
        If CE_Price.DoValidate Then
            Dim w_price As Decimal = CE_Price.Value
            For Each obj As MTRevaluation.MTRevaluationSpecificationRow In MTRvlList
                obj.NewCost = w_price
            Next
            MTRvlGrid.Grid.RefreshData()
        End If
    End Sub

    ''' <summary>
    ''' Scales each row's current cost and rounds to 2 decimals. For example, cost 12.345 times
    ''' coefficient 1.1 gives 13.5795, stored as 13.58.
    ''' </summary>
    Private Sub FillPriceByCoefficent()
        If CE_Coefficient.DoValidate Then
            Dim w_coefficient As Decimal = CE_Coefficient.Value
            For Each obj As MTRevaluation.MTRevaluationSpecificationRow In MTRvlList
                obj.NewCost = (obj.Cost * w_coefficient).RoundAs(2)
            Next
            MTRvlGrid.Grid.RefreshData()
        End If
    End Sub

    ''' <summary>
    ''' Looks up each material's price for the chosen date and price type, one call per row. The
    ''' result is stored without rounding.
    ''' </summary>
    Private Sub FillPriceByPriceType()
        If DC_PriceTypeDate.DoValidate AndAlso DD_PriceType.DoValidate Then
            Dim dt As Date = DC_PriceTypeDate.EditValue.Value
            Dim ptyp As String = DD_PriceType.Code
            For Each obj As MTRevaluation.MTRevaluationSpecificationRow In MTRvlList
                obj.NewCost = Main.BOS.CS.GetPriceByDate(obj.MTID, dt, ptyp, Nothing)
            Next
            MTRvlGrid.Grid.RefreshData()
        End If
    End Sub

    ''' <summary>
    ''' Spreads a total increase over the rows. Code "2" shares it by quantity, and code "1" shares
    ''' it by Cost times Quantity. Each row's unit cost rises by its share divided by its quantity,
    ''' rounded to 2 decimals. For example, a total of 100 over quantities 1 and 3 with costs 10 and
    ''' 20 gives shares 25 and 75, so the new costs are 35 and 45.
    ''' </summary>
    Private Sub FillPriceByDistrSum()
        If CE_DistrSum.DoValidate AndAlso DD_DistrSumBy.DoValidate Then
            Dim w_total As Decimal = CE_DistrSum.Value
            Dim w_sumFilled As Decimal = 0
            Dim w_currentValue As Decimal = 0
            If DD_DistrSumBy.Code = CStr(2) Then
                Dim w_QuantitySum As Decimal = MTRvlList.Sum(Function(row) row.Quantity)
                ' A zero total quantity would divide by zero, so no row is filled.
                If w_QuantitySum <> 0 Then
                    For Each obj As MTRevaluation.MTRevaluationSpecificationRow In MTRvlList
                        w_currentValue = (obj.Quantity / w_QuantitySum) * w_total
                        ' Rows with zero quantity keep their NewCost. Their share is 0 anyway,
                        ' because the share is proportional to quantity.
                        If obj.Quantity <> 0 Then obj.NewCost = (obj.Cost + (w_currentValue / obj.Quantity)).RoundAs(2)
                        w_sumFilled += w_currentValue
                    Next
                End If
            ElseIf DD_DistrSumBy.Code = CStr(1) Then
                ' The weight is each row's current value, Cost times Quantity. A zero sum skips
                ' the loop, just as in the quantity branch.
                Dim w_costSum As Decimal = MTRvlList.Sum(Function(row) row.Quantity * row.Cost)
                If w_costSum <> 0 Then
                    For Each obj As MTRevaluation.MTRevaluationSpecificationRow In MTRvlList
                        w_currentValue = ((obj.Cost * obj.Quantity) / w_costSum) * w_total
                        If obj.Quantity <> 0 Then obj.NewCost = (obj.Cost + (w_currentValue / obj.Quantity)).RoundAs(2)
                        w_sumFilled += w_currentValue
                    Next
                End If
            End If

            ' w_sumFilled totals the unrounded shares. With three rows of quantity 1 and a total
            ' of 100, each Decimal share is 33.33…3, and the small leftover goes to the last row.
            ' When no share was filled, because of zero sums or another base code, the whole total
            ' goes to the last row, provided its quantity is nonzero.
            If w_sumFilled <> w_total Then
                Dim w_lastRow As MTRevaluation.MTRevaluationSpecificationRow = MTRvlList(MTRvlList.Count - 1)
                If w_lastRow.Quantity <> 0 Then
                    ' The residue is added with its sign and spread over the last row's
                    ' quantity. The result is rounded to 2 decimals, like the other rows.
                    w_lastRow.NewCost = (((w_lastRow.NewCost * w_lastRow.Quantity) + (w_total - w_sumFilled)) / w_lastRow.Quantity).RoundAs(2)
                End If
            End If
            ' The row objects were changed directly, so the grid is refreshed to show the new
            ' values.
            MTRvlGrid.Grid.RefreshData()
        End If
    End Sub

    Protected Overrides Sub onPrintPreview(ByVal template As QuataVik.Core.Directories.PrintTemplate, ByVal mode As QuataVik.Core.UI.PrintMode)
        PrintPreview(Doc, template, mode)
    End Sub

    Protected Overrides Function AllowPrint() As Boolean
        Return True
    End Function

    Protected Overrides Function AllowPrintOnNew() As Boolean
        Return True
    End Function

    Protected Overrides Function PrintTemplates() As List(Of QuataVik.Core.Directories.PrintTemplate)
        ' Templates come from the "D" template cache, keyed by this document type's numeric value.
        Return Main.BOS.Cache.Templates("D").GetDocumentPrintTemplates(CType(DocumentType.MTRevaluationDoc, Byte), "")
    End Function

    Protected Overrides Function DefaultPrintTemplate() As QuataVik.Core.Directories.PrintTemplate
        Return Main.BOS.Cache.Templates("D").GetDocumentDefaultPrintTemplate(CType(DocumentType.MTRevaluationDoc, Byte), "")
    End Function

    Protected Overrides Function AllowExportToXml() As Boolean
        Return False
    End Function

#Region "Printing & Jumping"
    ''' <summary>
    ''' Both buttons are always created, so the IsEnabled lines elsewhere never meet Nothing. Each
    ''' is linked into the ribbon only when the user may open that journal. The journals sub item is
    ''' always added to the toolbar, even when it stays empty.
    ''' </summary>
    Private Sub AddItemsToRibbon()
        MyBase.AddRibbonPageGroupReportes()
        BarSubItemJournals = New DevExpress.Xpf.Bars.BarSubItem()
        With BarSubItemJournals
            .Content = ""
            .Glyph = QuataVik.Core.UI.Settings.GetImage("report_16.png", False, "")
            .LargeGlyph = QuataVik.Core.UI.Settings.GetImage("report_32.png", False, "")
        End With

        BarButtonMTOperJournal = New DevExpress.Xpf.Bars.BarButtonItem()
        If Main.BOS.CSBase.AllowOperationOrView(SubSystemTypes.MaterialsSS, NavigationBarCommands.MTOperationsJournal, True) Then
            With BarButtonMTOperJournal
                .Content = QuataVik.Accountant.BusinessObjects.Resources.Resources.MTOperations
                .Glyph = QuataVik.Core.UI.Settings.GetImage("report_16.png", False, "")
                .LargeGlyph = QuataVik.Core.UI.Settings.GetImage("report_32.png", False, "")
            End With
            RibbonPageGroupReportes.ItemLinks.Add(BarButtonMTOperJournal.CreateLink())
            ' A second link to the same button goes into the journals sub item, marked MergeItems,
            ' in addition to the reports group link above.
            Dim mtOperLink As DevExpress.Xpf.Bars.BarItemLink = BarButtonMTOperJournal.CreateLink()
            mtOperLink.MergeType = DevExpress.Xpf.Bars.BarItemMergeType.MergeItems
            BarSubItemJournals.ItemLinks.Add(mtOperLink)
        End If

        BarButtonJumpTo = New DevExpress.Xpf.Bars.BarButtonItem()
        If Main.BOS.CSBase.AllowOperationOrView(SubSystemTypes.AccountantSS, NavigationBarCommands.AllDocumentsJournal, True) Then
            ' The actions group is added only when the jump button will be placed in it.
            MyBase.AddRibbonPageGroupActions()
            With BarButtonJumpTo
                .Content = QuataVik.Core.Resources.JumpTo
                .Glyph = QuataVik.Core.UI.Settings.GetImage("doc_JumpTo_16.png", False, "")
                .LargeGlyph = QuataVik.Core.UI.Settings.GetImage("doc_JumpTo_32.png", False, "")
            End With
            RibbonPageGroupActions.ItemLinks.Add(BarButtonJumpTo.CreateLink())
            Me.Ribbon.ToolbarItemLinks.Add(BarButtonJumpTo.CreateLink())
        End If

        BarManager.Items.Add(BarSubItemJournals)
        Me.Ribbon.ToolbarItemLinks.Add(BarSubItemJournals.CreateLink())
    End Sub

    Private Sub BarButtonMTOperJournal_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonMTOperJournal.ItemClick
        ' Opens the materials operations journal for this document.
        ShowDocReportByISN(NavigationBarCommands.MTOperationsJournal, Doc, False)
    End Sub

    Private Sub BarButtonJumpTo_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonJumpTo.ItemClick
        ' The journal is opened on a range from the document date to the same date, filtered to
        ' this document.
        JumpToDocInJournal(Doc.ISN, DocumentType.MTRevaluationDoc, Doc.DocDate, Doc.DocDate, "ALLDOCUMENT")
    End Sub
#End Region


    ''' <summary>
    ''' Checks run only for non-draft saves. The first row whose NewCost equals Cost stops the save
    ''' with an exception, so failure is signalled by throwing, never by returning False. Rows with
    ''' ExpenseMethod "5" are named by material code alone; other rows also give their income date
    ''' and document.
    ''' </summary>
    Protected Overrides Function BeforeStore(ByVal sr As StoreRequest) As Boolean
        With Doc
            If Not sr.MakeDraft Then
                For Each mtobj As MTRevaluation.MTRevaluationSpecificationRow In MTRvlList

                    If mtobj.NewCost = mtobj.Cost Then

                        ' Any pending cell edit is committed before the exception is thrown.
                        MTRvlGrid.View.CommitEditing()
                        If mtobj.ExpenseMethod = "5" Then
                            Throw New QuataVik.Core.ASException(String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.MTNewAndOldCostsAreEqualForAvg, mtobj.MTCode))
                        Else
                            Throw New QuataVik.Core.ASException(String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.MTNewAndOldCostsAreEqual, mtobj.IncomeDate.FormatDDMMYY, mtobj.IncomeDoc, mtobj.MTCode))
                        End If
                    End If

                Next

                ' For a draft being finalised, the party data on the rows is refreshed and the
                ' grid redrawn to show it.
                If .IsDraft Then
                    .RefreshPartyData()
                    MTRvlGrid.Grid.RefreshData()
                End If

            End If
        End With
        Return True
    End Function

    ''' <summary>
    ''' Copies every control back into Doc, including the inputs of methods that were not chosen. An
    ''' empty date becomes Nothing.
    ''' </summary>
    Protected Overrides Sub FillDocument(ByVal sr As StoreRequest)
        With Doc
            .DocNum = BE_DocNum.Text
            If DC_Date.EditValue.HasValue Then
                .DocDate = DC_Date.EditValue.Value
            Else
                .DocDate = Nothing
            End If
            .PriceFormationOpType = DD_PriceFormationOpType.Code
            .Coefficient = CE_Coefficient.Value
            .PriceTypeDate = DC_PriceTypeDate.EditValue
            .PriceType = DD_PriceType.Code
            .DistrSum = CE_DistrSum.Value
            .DistrSumBy = DD_DistrSumBy.Code
            .DistrOnVATSums = CEC_DistrOnVATSums.IsChecked.Value
            .Price = CE_Price.Value
            .RevaluationSyntAcc = DD_RvlAcc.Code
            If .ParamAnalyticsCount Then
                .AnalyticGroup1 = DD_AnalyticGroup1.Code
                If .ParamAnalyticsCount = 2 Then
                    .AnalyticGroup2 = DD_AnalyticGroup2.Code
                End If
            End If
            .Comment = CB_Comment.Text

            ' Rebuilt from MTRvlList, so deletions and row moves in the grid are what get stored.
            .MTList.Clear()
            For Each row As MTRevaluation.MTRevaluationSpecificationRow In MTRvlList
                .MTList.Add(row)
            Next

            ' Entries the user edited by hand replace the document's entry list. Otherwise the
            ' store request is told to generate the entries again.
            If GLE_Entries.EntriesState = EntriesStates.ManualEdited Then
                .SetNewEntryList()
                'update new list
                For Each antry As EntriesEngine.EntriesRow In GLE_Entries.EntriesRows
                    .AddNewEntry(antry)
                Next
            Else
                sr.RegenerateEntries = True
            End If

        End With
    End Sub

    Protected Overrides Sub AfterStore(ByVal sr As StoreRequest, ByVal isNewDocument As Boolean)
        With Doc
            ' The counter moves on only when the saved number equals the current next number,
            ' ignoring surrounding spaces. A number typed by hand leaves the counter alone.
            If Main.BOS.Params().MTRevaluationNumber.Trim = .DocNum.Trim Then
                Main.BOS.Params().MTRevaluationNumber = .DocNum.NextDocNum(CommonConst.gLenDocNum)
            End If
            WriteInHistory()
            ' Refreshes this document's row in its data view panel, if that panel is open.
            QuataVik.Core.UI.Settings.HostingEnvironment.FindDataViewPanel(dvpID)?.Update(.ISN, True)
        End With
        ' The document now exists in storage, so the journal and jump actions can work.
        BarButtonMTOperJournal.IsEnabled = True
        BarButtonJumpTo.IsEnabled = True
    End Sub

    Private Sub GLE_Entries_WriteToStatusBarForCurrentRow(ByVal sender As Object, ByVal msg As String) Handles GLE_Entries.WriteToStatusBarForCurrentRow
        StatusBarCurrentRow.Content = msg
    End Sub

    ''' <summary>
    ''' Entries are generated again without saving the document. The control is reloaded only when
    ''' that succeeds.
    ''' </summary>
    Private Sub GLE_Entries_AutoGenerateEntries(ByVal sender As Object) Handles GLE_Entries.AutoGenerateEntries
        If RegenerateEntriesWithoutStore() Then
            RefreshEntriesControlFromDocument()
        End If
    End Sub

    Protected Overrides Sub RefreshEntriesControlFromDocument()
        ' Unlike LoadDataToControls, this gives the stored list to the control directly.
        GLE_Entries.EntriesRows = Doc.GetStoredEntriesList
    End Sub

    ''' <summary>
    ''' Maps field names to their controls. Unknown names, and analytic groups that were never
    ''' created, give Nothing. "Entries" and "EntriesEngine" both lead to the entries control.
    ''' </summary>
    Protected Overrides Function ControlByName(ByVal name As String) As System.Windows.Controls.Control
        Select Case name
            Case "Date" : Return DC_Date
            Case "DocNum" : Return BE_DocNum
            Case "Coefficient" : Return CE_Coefficient
            Case "RvlAcc" : Return DD_RvlAcc
            Case "AnalyticGroup1" : Return DD_AnalyticGroup1
            Case "AnalyticGroup2" : Return DD_AnalyticGroup2
            Case "MTList" : Return MTRvlGrid
            Case "EntriesEngine" : Return GLE_Entries
            Case "Entries" : Return GLE_Entries
        End Select
        Return Nothing
    End Function
End Class
