' A document window for a FASTR_StartDate document. It holds header fields (date, number, optional
' analytic groups and comment), a grid of specification rows per inventory number with financial
' and tax useful life, liquidation sum and depreciate flags, and a tab of ledger entries.
' ConstructUI builds the controls once. OnNew, OnEdit and OnView then copy the document into the
' controls through LoadDataToControls and set what may be edited. FillDocument copies the controls
' back before a store, and AfterStore advances numbering and updates the data view panel.
' InvNumsList is the grid's source and holds the same row objects as the document's FASTRList;
' changing the date or choosing an inventory number recomputes remaining useful life from the
' asset's last state.
Imports System.ComponentModel
Imports System.Windows
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Accountant.WPFClient.Reports
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports DevExpress.Xpf
Imports DevExpress.Xpf.Grid

Public Class FASTR_StartDateDocumentWindow
    Inherits EntriesDocumentWindow

#Region "Window Elements"
    Dim WithEvents BE_DocNum As ButtonEditExt
    Dim WithEvents DC_Date As DateEditControl
    Dim WithEvents DD_AnalyticGroup1 As DropDownControl
    Dim WithEvents DD_AnalyticGroup2 As DropDownControl
    Dim CB_Comment As ComboBoxEditExt

    ''' <summary>
    ''' Bulk buttons for the financial basis, one set per basis: copy each row's flag from the
    ''' asset's last state, set it on all rows, or clear it on all rows.
    ''' </summary>
    Private WithEvents BE_FinIsDepreciateCurrentState As Windows.Controls.Button
    Private WithEvents BE_FinIsDepreciated As Windows.Controls.Button
    Private WithEvents BE_FinIsNotDepreciated As Windows.Controls.Button

    ''' <summary>
    ''' The same three bulk actions applied to TaxIsDepreciate instead of FinIsDepreciate.
    ''' </summary>
    Private WithEvents BE_TaxIsDepreciateCurrentState As Windows.Controls.Button
    Private WithEvents BE_TaxIsDepreciated As Windows.Controls.Button
    Private WithEvents BE_TaxIsNotDepreciated As Windows.Controls.Button

    Private WithEvents InvNumGrid As DocumentGridControl
    Private WithEvents InvNumTableView As TableView
    ''' <summary>
    ''' Grid ItemsSource and the working copy of the specification rows. It is created in
    ''' ConstructUI, so it exists before any load, and FillDocument copies its rows back into
    ''' FASTRList.
    ''' </summary>
    Dim InvNumsList As BindingList(Of FASTR_StartDate.FASTRSpecificationRow)
    Dim InvNumCodeCol As DocumentGridColumn
    Private WithEvents GLE_Entries As EntriesControl

#End Region
    ''' <summary>
    ''' Date and analytic context passed to GLE_Entries. It starts at the current hosting date and
    ''' is then updated by the date and analytic group change handlers.
    ''' </summary>
    Dim DocParams As PatternParams
    ''' <summary>
    ''' FolderDocuments has the value 0, so the comparisons "Folder = 0" in OnNew and AfterStore
    ''' test for it.
    ''' </summary>
    Enum CardFolder As Short
        FolderDocuments
        FolderPIO
    End Enum
    ''' <summary>
    ''' Set by the caller before the window is shown. It decides whether OnNew resets the date and
    ''' how AfterStore updates the data view panel.
    ''' </summary>
    Public Folder As CardFolder

#Region "Own properties"
    Private mFASTR_StartDate As FASTR_StartDate
    ''' <summary>
    ''' The setter points both mFASTR_StartDate and the base Doc at the same object. Base class
    ''' logic working on Doc and this class working on mFASTR_StartDate would otherwise act on
    ''' different documents.
    ''' </summary>
    Public Property FASTR_StartDateDoc As FASTR_StartDate
        Get
            Return mFASTR_StartDate
        End Get
        Set(ByVal Value As FASTR_StartDate)
            mFASTR_StartDate = Value
            MyBase.Doc = Value

        End Set
    End Property
#End Region

#Region "OverriddenMethods"
    ''' <summary>
    ''' Swaps in the reloaded document and raises the flag so the next OnEdit rebinds the code
    ''' column's data view. The choice of view depends on StoredInDb and IsDraftOrDeleted, which may
    ''' differ on the new document.
    ''' </summary>
    Protected Overrides Sub ReLoadDocument(ReLoadedDoc As PersistableObject)
        FASTR_StartDateDoc = CType(ReLoadedDoc, FASTR_StartDate)
        IsRequiredBindInvNumCodeCol = True
    End Sub

    ''' <summary>
    ''' True when the code column's data view may no longer match the current document. It is
    ''' cleared by ConstructUI and by OnEdit after rebinding.
    ''' </summary>
    Dim IsRequiredBindInvNumCodeCol As Boolean
    Protected Overrides ReadOnly Property Caption As String
        Get
            Return FASTR_StartDateDoc.Decode(True)
        End Get
    End Property

    Public Overrides ReadOnly Property HelpID() As String
        Get
            Return "FixedAssets_Documents_RevisionOfTheInitialValues"
        End Get
    End Property

    ''' <summary>
    ''' Builds the whole UI once. AddItemsToRibbon must run before the report and jump buttons are
    ''' disabled, because it creates them. Both buttons act on the stored ISN, so they stay off
    ''' until the document is in the database.
    ''' </summary>
    Protected Overrides Sub ConstructUI()
        MyBase.ConstructUI()

        AddItemsToRibbon()
        If Not FASTR_StartDateDoc.StoredInDb Then
            BarButtonFAOperReport.IsEnabled = False
            BarButtonJumpTo.IsEnabled = False
        End If


        Dim DescriptiveGroup As layoutcontrol.LayoutGroup = AddLayoutGroup(Nothing, layoutcontrol.LayoutGroupView.Group, Windows.Controls.Orientation.Horizontal, "")

        DC_Date = AddDateControl(DescriptiveGroup, QuataVik.Core.Resources.DateWord, True, False, HorizontalAlignment.Left)
        DC_Date.Margin = New Windows.Thickness(0, 0, 10, 0)
        BE_DocNum = AddButtonEditControl(DescriptiveGroup, QuataVik.Core.Resources.DocNumber, False, CommonConst.gLenDocNum, 1, HorizontalAlignment.Left)
        BE_DocNum.AllowMagicButton = True
        BE_DocNum.MagicToolTip = QuataVik.Core.Resources.DocNextNumbers

        ' The analytic dropdowns exist only when ParamAnalyticsCount is nonzero, and the second
        ' only when it equals 2. Every later access repeats this guard, because the fields stay
        ' Nothing otherwise.
        If FASTR_StartDateDoc.ParamAnalyticsCount <> 0 Then
            DD_AnalyticGroup1 = AddDropDownControl(Nothing, BusinessObjects.Resources.Resources.AnalyticGroup1, False,
                New AnalyticGroup1ListDataView("", ChartOfAccountsNodeType.All, True), False, HorizontalAlignment.Left)
            If FASTR_StartDateDoc.ParamAnalyticsCount = 2 Then
                DD_AnalyticGroup2 = AddDropDownControl(Nothing, BusinessObjects.Resources.Resources.AnalyticGroup2, False,
                   New AnalyticGroup2ListDataView("", ChartOfAccountsNodeType.All, True), False, HorizontalAlignment.Left)
            End If
        End If

        ' The comment combo offers the captions of the STDCOMM code-caption cache as choices, with
        ' a length limit of 255.
        Dim CodeCaptionList As List(Of CodeCaptionPairsRow) = Main.BOS.Cache.CodeCaptionCache("STDCOMM").GetList
        CB_Comment = AddComboBoxControl(Nothing, QuataVik.Core.Resources.Comment, 255, False, CodeCaptionList.Select(Function(row) row.Caption), HorizontalAlignment.Stretch)

        Dim DocTabControl As DevExpress.Xpf.Core.DXTabControl = AddTabControl(Nothing)
        Dim InvNumTab As layoutcontrol.LayoutGroup = AddTabedGroup(DocTabControl, BusinessObjects.Resources.Resources.FAInvNumsUnion, "")
        Dim InvNumTabDescriptiveGroupTop As layoutcontrol.LayoutGroup = AddLayoutGroup(InvNumTab, layoutcontrol.LayoutGroupView.Group, Windows.Controls.Orientation.Horizontal, "")
        BE_FinIsDepreciateCurrentState = AddButton(InvNumTabDescriptiveGroupTop, "fill_down_16.png", BusinessObjects.Resources.Resources.FASelectDepreciatedCurrentState, BusinessObjects.Resources.Resources.FAFinIsDepreciateSelectAll, "", True, HorizontalAlignment.Left)
        BE_FinIsDepreciated = AddButton(InvNumTabDescriptiveGroupTop, "fill_down_16.png", BusinessObjects.Resources.Resources.FASelectDepreciated, "", "", True, HorizontalAlignment.Left)
        BE_FinIsNotDepreciated = AddButton(InvNumTabDescriptiveGroupTop, "fill_down_16.png", BusinessObjects.Resources.Resources.FADeSelectDepreciated, "", "", True, HorizontalAlignment.Left)

        Dim InvNumTabDescriptiveGroupTopTax As layoutcontrol.LayoutGroup = AddLayoutGroup(InvNumTab, layoutcontrol.LayoutGroupView.Group, Windows.Controls.Orientation.Horizontal, "")
        BE_TaxIsDepreciateCurrentState = AddButton(InvNumTabDescriptiveGroupTopTax, "fill_down_16.png", BusinessObjects.Resources.Resources.FASelectDepreciatedCurrentState, BusinessObjects.Resources.Resources.FATaxIsDepreciateSelectAll, "", True, HorizontalAlignment.Left)
        BE_TaxIsDepreciated = AddButton(InvNumTabDescriptiveGroupTopTax, "fill_down_16.png", BusinessObjects.Resources.Resources.FASelectDepreciated, "", "", True, HorizontalAlignment.Left)
        BE_TaxIsNotDepreciated = AddButton(InvNumTabDescriptiveGroupTopTax, "fill_down_16.png", BusinessObjects.Resources.Resources.FADeSelectDepreciated, "", "", True, HorizontalAlignment.Left)

        InvNumGrid = AddGrid(InvNumTab, BusinessObjects.Resources.Resources.FAInvNumsUnion, HorizontalAlignment.Stretch, VerticalAlignment.Stretch, False)

        ' The grid is built with add, delete and duplicate turned off.
        ' SetReadOnlyOnEditOnNewAfterSave later turns add and delete on when the document may be
        ' edited.
        With InvNumGrid
            .IsRequired = True
            .AllowAdd = False
            .AllowDelete = False
            .AllowDublicate = False
            InvNumTableView = CType(.View, TableView)
            Dim FillingDataView As IDataView = New FAInvNumsDataView(True)
            ' A document that is not yet stored, or is a draft or deleted, picks inventory numbers
            ' from FACardFoldersDataView. A posted document uses FAInvNumsDataView.
            ' BindInvNumCodeColDataView applies the same rule on later rebinds.
            If Not FASTR_StartDateDoc.StoredInDb OrElse FASTR_StartDateDoc.IsDraftOrDeleted Then
                FillingDataView = New FACardFoldersDataView("9", True)
            End If
            InvNumCodeCol = .AddDropDownColumn("InvNumCode", BusinessObjects.Resources.Resources.FAInvNumUnion, FillingDataView, False, False)
            ' Locked at build time. SetReadOnlyOnEditOnNewAfterSave switches it to Default
            ' whenever the grid is editable.
            InvNumCodeCol.AllowEditing = DevExpress.Utils.DefaultBoolean.False
            Dim InvNumCaptionCol As DocumentGridColumn = .AddStringColumn("InvNumCaption", QuataVik.Core.Resources.Name, 255, True)
            InvNumCaptionCol.AllowEditing = DevExpress.Utils.DefaultBoolean.False
            InvNumCaptionCol.Width = 255

            ' Useful life columns take up to 4 digits with no decimals. Liquidation sums take up
            ' to 16 digits with 2 decimals.
            .AddNumberColumn("FinUslLife", BusinessObjects.Resources.Resources.FAFinUsefulLife, 4, 0, False, False, True, False)
            .AddNumberColumn("FinLiqSum", BusinessObjects.Resources.Resources.FAFinLiquidationValue, 16, 2, False, False, True, False)
            .AddBooleanColumn("FinIsDepreciate", BusinessObjects.Resources.Resources.FAFinIsDepreciate)
            .AddNumberColumn("TaxUslLife", BusinessObjects.Resources.Resources.FATaxUsefulLife, 4, 0, False, False, True, False)
            .AddNumberColumn("TaxLiqSum", BusinessObjects.Resources.Resources.FATaxLiquidationValue, 16, 2, False, False, True, False)
            .AddBooleanColumn("TaxIsDepreciate", BusinessObjects.Resources.Resources.FATaxIsDepreciate)

            ' Starts empty and is filled by LoadDataToControls.
            InvNumsList = New BindingList(Of FASTR_StartDate.FASTRSpecificationRow)
        End With

        Dim entriesTab As layoutcontrol.LayoutGroup = AddTabedGroup(DocTabControl, BusinessObjects.Resources.Resources.Transactions, "")
        GLE_Entries = AddEntriesControl(entriesTab, HorizontalAlignment.Stretch, VerticalAlignment.Stretch)
        GLE_Entries.AllowPattern = False
        ' The initial ParamDate is the current hosting date. DC_Date_EditValueChanged overwrites
        ' it once a valid date is entered.
        DocParams = New PatternParams(Settings.HostingEnvironment.CurrentDate, Main.BOS.NCC)
        GLE_Entries.DocParams = DocParams

        MinWidth = SizeCalculator.Width(650)
        MinHeight = SizeCalculator.Height(450)
        RegistryKey = BusinessObjects.DocumentType.FASTR_StartDateDoc.ToString
        ' RegistryKey is assigned before RestoreSettings is called, so the restore uses the key
        ' for this document type.
        RestoreSettings(1070, 520)
        ' ConstructUI has just bound the data view that matches the current document, so no rebind
        ' is pending.
        IsRequiredBindInvNumCodeCol = False
    End Sub

    ''' <summary>
    ''' Loads the document first and then overwrites its number with the next number from Params.
    ''' The date loaded from the document is replaced by today's date when there are no rows or the
    ''' folder is FolderDocuments. A new document opened from another folder with preset rows keeps
    ''' its preset date.
    ''' </summary>
    Protected Overrides Sub OnNew()
        MyBase.OnNew()
        GLE_Entries.EntriesRows = New BindingList(Of EntriesEngine.EntriesRow)
        LoadDataToControls()
        SetNextDocumentNumber()
        If InvNumsList.Count = 0 OrElse Folder = 0 Then
            DC_Date.EditValue = Settings.HostingEnvironment.CurrentDate
        End If
        SetReadOnlyOnEditOnNewAfterSave(False)
    End Sub

    ''' <summary>
    ''' The fresh document is assigned before the base call, so the base works on it. The old rows
    ''' and entries belonged to the stored document and are discarded. The rebind switches the code
    ''' column to the card-folder view, because the new document is not stored.
    ''' </summary>
    Protected Overrides Sub OnNewAfterSave()
        FASTR_StartDateDoc = New FASTR_StartDate(Main.BOS)
        MyBase.OnNewAfterSave()
        SetNextDocumentNumber()
        InvNumsList.Clear()
        BindInvNumCodeColDataView()
        SetReadOnlyOnEditOnNewAfterSave(False)
        GLE_Entries.EntriesRows = New BindingList(Of EntriesEngine.EntriesRow)
        BarButtonFAOperReport.IsEnabled = False
        BarButtonJumpTo.IsEnabled = False
    End Sub

    ''' <summary>
    ''' A posted document (not draft or deleted) is opened with the date, rows and bulk buttons
    ''' locked. Only the header fields stay editable. The rebind runs only after a ReLoadDocument.
    ''' </summary>
    Protected Overrides Sub OnEdit()
        MyBase.OnEdit()
        LoadDataToControls()
        SetReadOnlyOnEditOnNewAfterSave(Not mFASTR_StartDate.IsDraftOrDeleted)
        SetFocusOnActivation = BE_DocNum
        If IsRequiredBindInvNumCodeCol Then
            BindInvNumCodeColDataView()
            IsRequiredBindInvNumCodeCol = False
        End If

        WriteInHistory()
    End Sub

    ''' <summary>
    ''' Locks every control. The analytic dropdowns follow the same existence guard as in
    ''' ConstructUI.
    ''' </summary>
    Protected Overrides Sub OnView()
        MyBase.OnView()
        LoadDataToControls()
        SetReadOnlyOnEditOnNewAfterSave(True)
        BE_DocNum.IsReadOnly = True
        If FASTR_StartDateDoc.ParamAnalyticsCount <> 0 Then
            DD_AnalyticGroup1.IsReadOnly = True
            If FASTR_StartDateDoc.ParamAnalyticsCount = 2 Then DD_AnalyticGroup2.IsReadOnly = True
        End If
        CB_Comment.IsReadOnly = True
        GLE_Entries.IsReadOnly = True
    End Sub

    ''' <summary>
    ''' Despite its name, the parameter means "lock": True makes the date and grid read-only and
    ''' disables adding, deleting and all six bulk buttons. Example: OnEdit of a posted document
    ''' passes True, and a new document passes False.
    ''' </summary>
    Private Sub SetReadOnlyOnEditOnNewAfterSave(OnEdit As Boolean)
        DC_Date.IsReadOnly = OnEdit
        InvNumGrid.IsReadOnly = OnEdit
        InvNumGrid.AllowAdd = Not OnEdit
        InvNumGrid.AllowDelete = Not OnEdit
        If Not InvNumGrid.IsReadOnly Then
            InvNumCodeCol.AllowEditing = DevExpress.Utils.DefaultBoolean.Default
        End If

        BE_FinIsDepreciateCurrentState.IsEnabled = Not OnEdit
        BE_FinIsDepreciated.IsEnabled = Not OnEdit
        BE_FinIsNotDepreciated.IsEnabled = Not OnEdit

        BE_TaxIsDepreciateCurrentState.IsEnabled = Not OnEdit
        BE_TaxIsDepreciated.IsEnabled = Not OnEdit
        BE_TaxIsNotDepreciated.IsEnabled = Not OnEdit
    End Sub

    ''' <summary>
    ''' Copies the document into the controls. Rows are added to InvNumsList by reference, so grid
    ''' edits change the document's row objects directly. Entries are cloned against the base Doc,
    ''' so the entries control edits copies until FillDocument decides whether to use them.
    ''' </summary>
    Private Sub LoadDataToControls()
        With mFASTR_StartDate
            BE_DocNum.EditValue = .DocNum
            If .ParamAnalyticsCount <> 0 Then
                DD_AnalyticGroup1.Code = .AnalyticGroup1
                If .ParamAnalyticsCount = 2 Then
                    DD_AnalyticGroup2.Code = .AnalyticGroup2
                End If
            End If

            InvNumsList.Clear()
            For Each fastRow As FASTR_StartDate.FASTRSpecificationRow In .FASTRList
                InvNumsList.Add(fastRow)
            Next
            ' ItemsSource is reassigned on every load, so the grid binds to the refilled list.
            InvNumGrid.ItemsSource = InvNumsList

            DC_Date.EditValue = .DocDate
            CB_Comment.EditValue = .Comment

            Dim newEntriesRow As New List(Of EntriesEngine.EntriesRow)
            For Each row As EntriesEngine.EntriesRow In .GetStoredEntriesList
                newEntriesRow.Add(row.Clone(MyBase.Doc))
            Next
            GLE_Entries.EntriesRows = newEntriesRow
        End With
    End Sub

    ''' <summary>
    ''' Chooses the code column's data view with the same rule ConstructUI uses when it first builds
    ''' the column.
    ''' </summary>
    Private Sub BindInvNumCodeColDataView()
        If Not FASTR_StartDateDoc.StoredInDb OrElse FASTR_StartDateDoc.IsDraftOrDeleted Then
            InvNumCodeCol.DataView = New FACardFoldersDataView("9", True)
        Else
            InvNumCodeCol.DataView = New FAInvNumsDataView(True)
        End If
    End Sub

    ''' <summary>
    ''' The magic button refills the next number and selects it, so typing replaces it.
    ''' </summary>
    Private Sub BE_DocNum_MagicClick() Handles BE_DocNum.MagicClick
        SetNextDocumentNumber()
        BE_DocNum.SelectAll()
    End Sub

    ''' <summary>
    ''' Reads the next number from Params without advancing it. AfterStore advances it only when the
    ''' saved number equals it.
    ''' </summary>
    Private Sub SetNextDocumentNumber()
        BE_DocNum.EditValue = Main.BOS.Params.FASTRNumber
    End Sub

    ''' <summary>
    ''' After a valid date, this updates DocParams. When the document is new or the grid is
    ''' editable, it recomputes each resolved row's remaining useful life as of the new date,
    ''' starting from the asset's last stored state rather than from the row's current value.
    ''' DateDiff "m" counts calendar month boundaries: four months after the last calculation gives
    ''' 4, so a remaining life of 10 becomes 6 and a life of 3 becomes 0. Zero or negative counts
    ''' leave the state's value unchanged.
    ''' </summary>
    Private Sub DC_Date_EditValueChanged(sender As Object, e As Editors.EditValueChangedEventArgs) Handles DC_Date.EditValueChanged
        If DC_Date.DoValidate() Then
            If DC_Date.EditValue.HasValue Then
                DocParams.ParamDate = DC_Date.EditValue.Value
                If Not FASTR_StartDateDoc.StoredInDb OrElse InvNumGrid.AllowAdd Then
                    Try
                        Dim LastDate As Date = DC_Date.EditValue.Value
                        ' Short holds the month count. A count outside its range raises an
                        ' overflow, which the Catch passes to Settings.ErrorHandler.
                        Dim FinMonthQuantity, TaxMonthQuantity As Short
                        For Each invNumRow As FASTR_StartDate.FASTRSpecificationRow In InvNumsList
                            FinMonthQuantity = 0
                            TaxMonthQuantity = 0
                            ' Rows whose inventory number has not been resolved to an ID (0 or
                            ' less) are skipped.
                            If invNumRow.InvNumID > 0 Then
                                Dim FAInvNumState As FAInvNumState = Main.BOS.CS.GetFAInvNumLastState(invNumRow.InvNumID)

                                If FAInvNumState.FinIsDepreciate Then
                                    FinMonthQuantity = DateDiff("m", FAInvNumState.FinCalcLastDate, LastDate)
                                    If FinMonthQuantity > 0 Then
                                        If (FAInvNumState.FinUslLifeRem - FinMonthQuantity) >= 0 Then
                                            FAInvNumState.FinUslLifeRem -= FinMonthQuantity
                                        Else
                                            FAInvNumState.FinUslLifeRem = 0
                                        End If
                                    End If
                                End If

                                If FAInvNumState.TaxIsDepreciate Then
                                    TaxMonthQuantity = DateDiff("m", FAInvNumState.TaxCalcLastDate, LastDate)
                                    If TaxMonthQuantity > 0 Then
                                        If (FAInvNumState.TaxUslLifeRem - TaxMonthQuantity) >= 0 Then
                                            FAInvNumState.TaxUslLifeRem -= TaxMonthQuantity
                                        Else
                                            FAInvNumState.TaxUslLifeRem = 0
                                        End If
                                    End If
                                End If
                                invNumRow.FinUslLife = FAInvNumState.FinUslLifeRem
                                invNumRow.TaxUslLife = FAInvNumState.TaxUslLifeRem
                                ' Both lives are overwritten from the state, even for a basis that
                                ' is not depreciating, and DefIncUslLife is reset to 0 on every
                                ' recomputed row.
                                invNumRow.DefIncUslLife = 0
                            End If
                        Next invNumRow
                        ' Redraws the grid so the rewritten row values are shown.
                        InvNumGrid.Grid.RefreshData()
                    Catch ex As Exception
                        Settings.ErrorHandler(ex)
                    End Try
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Keeps the entries control's analytic context in step with the dropdown.
    ''' </summary>
    Private Sub DD_AnalyticGroup1_EditValueChanged(sender As Object, e As Editors.EditValueChangedEventArgs) Handles DD_AnalyticGroup1.EditValueChanged
        DocParams.ParamAnalyticGroup1 = DD_AnalyticGroup1.Code
    End Sub

    Private Sub DD_AnalyticGroup2_EditValueChanged(sender As Object, e As Editors.EditValueChangedEventArgs) Handles DD_AnalyticGroup2.EditValueChanged
        DocParams.ParamAnalyticGroup2 = DD_AnalyticGroup2.Code
    End Sub

    ''' <summary>
    ''' Rows with a blank code are skipped. A row without an ID resolves it from its code through
    ''' InvNum and keeps it, so later lookups skip that step. Only FinIsDepreciate is copied from
    ''' the last state.
    ''' </summary>
    Private Sub BE_FinIsDepreciateCurrentState_Click(sender As Object, e As RoutedEventArgs) Handles BE_FinIsDepreciateCurrentState.Click
        Try
            For Each InvNumRow As FASTR_StartDate.FASTRSpecificationRow In InvNumsList
                If Not String.IsNullOrWhiteSpace(InvNumRow.InvNumCode) Then
                    If InvNumRow.InvNumID <= 0 Then Dim invNumber As New InvNum(Main.BOS, InvNumRow.InvNumCode) : InvNumRow.InvNumID = invNumber.InvNumID
                    Dim FAInvNumState As FAInvNumState = Main.BOS.CS.GetFAInvNumLastState(InvNumRow.InvNumID)
                    InvNumRow.FinIsDepreciate = FAInvNumState.FinIsDepreciate
                End If
            Next InvNumRow
            InvNumGrid.Grid.RefreshData()
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Marks every row for financial depreciation, whatever the asset's state.
    ''' </summary>
    Private Sub BE_FinIsDepreciated_Click(sender As Object, e As RoutedEventArgs) Handles BE_FinIsDepreciated.Click
        Try
            For Each InvNumRow As FASTR_StartDate.FASTRSpecificationRow In InvNumsList
                InvNumRow.FinIsDepreciate = True
            Next InvNumRow
            InvNumGrid.Grid.RefreshData()
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clears financial depreciation on every row.
    ''' </summary>
    Private Sub BE_FinIsNotDepreciated_Click(sender As Object, e As RoutedEventArgs) Handles BE_FinIsNotDepreciated.Click
        Try
            For Each InvNumRow As FASTR_StartDate.FASTRSpecificationRow In InvNumsList
                InvNumRow.FinIsDepreciate = False
            Next InvNumRow
            InvNumGrid.Grid.RefreshData()
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same as the financial variant, but copies TaxIsDepreciate.
    ''' </summary>
    Private Sub BE_TaxIsDepreciateCurrentState_Click(sender As Object, e As RoutedEventArgs) Handles BE_TaxIsDepreciateCurrentState.Click
        Try
            For Each InvNumRow As FASTR_StartDate.FASTRSpecificationRow In InvNumsList
                If Not String.IsNullOrWhiteSpace(InvNumRow.InvNumCode) Then
                    If InvNumRow.InvNumID <= 0 Then Dim invNumber As New InvNum(Main.BOS, InvNumRow.InvNumCode) : InvNumRow.InvNumID = invNumber.InvNumID
                    Dim FAInvNumState As FAInvNumState = Main.BOS.CS.GetFAInvNumLastState(InvNumRow.InvNumID)
                    InvNumRow.TaxIsDepreciate = FAInvNumState.TaxIsDepreciate
                End If
            Next InvNumRow
            InvNumGrid.Grid.RefreshData()
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    Private Sub BE_TaxIsDepreciated_Click(sender As Object, e As RoutedEventArgs) Handles BE_TaxIsDepreciated.Click
        Try
            For Each InvNumRow As FASTR_StartDate.FASTRSpecificationRow In InvNumsList
                InvNumRow.TaxIsDepreciate = True
            Next InvNumRow
            InvNumGrid.Grid.RefreshData()
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    Private Sub BE_TaxIsNotDepreciated_Click(sender As Object, e As RoutedEventArgs) Handles BE_TaxIsNotDepreciated.Click
        Try
            For Each InvNumRow As FASTR_StartDate.FASTRSpecificationRow In InvNumsList
                InvNumRow.TaxIsDepreciate = False
            Next InvNumRow
            InvNumGrid.Grid.RefreshData()
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The new row is created with the current Doc and appended last. e.rowNumber tells the grid
    ''' which list index to show, here Count - 1.
    ''' </summary>
    Private Sub InvNumGrid_AddingRow(sender As Object, e As DocumentGridAddingRowEventArgs) Handles InvNumGrid.AddingRow
        Dim NewRow As New FASTR_StartDate.FASTRSpecificationRow(Doc)
        InvNumsList.Add(NewRow)
        e.rowNumber = InvNumsList.Count - 1
    End Sub

    ''' <summary>
    ''' Only a change of the inventory code column is handled. The code is resolved to an InvNum,
    ''' its last state fills the caption, remaining lives, liquidation remainders and flags, and
    ''' with a valid date the lives are reduced by elapsed months as in the date handler. Any
    ''' exception is discarded without a message, leaving the row as far as it had been filled.
    ''' </summary>
    Private Sub InvNumTableView_CellValueChanged(sender As Object, e As CellValueChangedEventArgs) Handles InvNumTableView.CellValueChanged
        Dim row As FASTR_StartDate.FASTRSpecificationRow = CType(InvNumGrid.Grid.GetRow(e.RowHandle), FASTR_StartDate.FASTRSpecificationRow)
        If row IsNot Nothing Then
            If e.Column Is InvNumCodeCol Then
                Try
                    If e.Value IsNot Nothing Then
                        ' GetValueOrDefault keeps this line from failing on an empty date. The
                        ' value is used only after the HasValue check below.
                        Dim LastDate As Date = DC_Date.EditValue.GetValueOrDefault
                        Dim FinMonthQuantity, TaxMonthQuantity As Short
                        FinMonthQuantity = 0
                        TaxMonthQuantity = 0

                        Dim invNumber As New InvNum(Main.BOS, e.Value.ToString)
                        Dim invNumState As FAInvNumState = Main.BOS.CS.GetFAInvNumLastState(invNumber.InvNumID)
                        With row

                            .InvNumID = invNumState.InvNumID
                            .InvNumCaption = invNumState.InvNumCaption

                            .FinUslLife = invNumState.FinUslLifeRem
                            .FinLiqSum = invNumState.FinLiqRem
                            .FinIsDepreciate = invNumState.FinIsDepreciate

                            .TaxUslLife = invNumState.TaxUslLifeRem
                            .TaxLiqSum = invNumState.TaxLiqRem
                            .TaxIsDepreciate = invNumState.TaxIsDepreciate

                            If DC_Date.DoValidate() Then
                                If DC_Date.EditValue.HasValue Then
                                    If .FinIsDepreciate Then
                                        FinMonthQuantity = DateDiff("m", invNumState.FinCalcLastDate, LastDate)
                                        If FinMonthQuantity > 0 Then
                                            If (invNumState.FinUslLifeRem - FinMonthQuantity) >= 0 Then
                                                invNumState.FinUslLifeRem -= FinMonthQuantity
                                            Else
                                                invNumState.FinUslLifeRem = 0
                                            End If
                                            ' The life is reassigned only when months elapsed.
                                            ' Otherwise it already holds FinUslLifeRem from above.
                                            .FinUslLife = invNumState.FinUslLifeRem
                                        End If
                                    End If

                                    If .TaxIsDepreciate Then
                                        TaxMonthQuantity = DateDiff("m", invNumState.TaxCalcLastDate, LastDate)
                                        If TaxMonthQuantity > 0 Then
                                            If (invNumState.TaxUslLifeRem - TaxMonthQuantity) >= 0 Then
                                                invNumState.TaxUslLifeRem -= TaxMonthQuantity
                                            Else
                                                invNumState.TaxUslLifeRem = 0
                                            End If
                                            .TaxUslLife = invNumState.TaxUslLifeRem
                                        End If
                                    End If
                                End If
                            End If
                        End With
                        InvNumGrid.Grid.RefreshData()
                    End If
                Catch
                End Try
            End If
        End If
    End Sub

    Private WithEvents BarSubItemReports As Bars.BarSubItem
    Private WithEvents BarButtonFAOperReport As Bars.BarButtonItem
    Private WithEvents BarButtonJumpTo As Bars.BarButtonItem
    ''' <summary>
    ''' Both bar buttons are always created, so later IsEnabled assignments never hit Nothing. Their
    ''' links are added only when the user has the matching permission. The reports sub-item is
    ''' registered with BarManager and put on the toolbar in every case, even when nothing was
    ''' linked into it.
    ''' </summary>
    Private Sub AddItemsToRibbon()

        AddRibbonPageGroupReportes()

        BarSubItemReports = New Bars.BarSubItem
        With BarSubItemReports
            .Content = ""
            .Glyph = Settings.GetImage("report_16.png", False, "")
            .LargeGlyph = Settings.GetImage("report_32.png", False, "")
        End With

        BarButtonFAOperReport = New Bars.BarButtonItem
        With BarButtonFAOperReport
            If Main.BOS.CSBase.AllowOperationOrView(SubSystemTypes.FixedAssetsSS, NavigationBarCommands.FAByOperReport, True) Then
                .Content = BusinessObjects.Resources.Resources.FAReportByOper
                .Glyph = Settings.GetImage("report_16.png", False, "")
                .LargeGlyph = Settings.GetImage("report_32.png", False, "")
                RibbonPageGroupReportes.ItemLinks.Add(.CreateLink)
                Dim SubLink As Bars.BarItemLink = .CreateLink
                ' Replace merge type for the report link placed in the reports sub-item.
                SubLink.MergeType = Bars.BarItemMergeType.Replace
                BarSubItemReports.ItemLinks.Add(SubLink)
            End If
        End With

        BarButtonJumpTo = New Bars.BarButtonItem
        With BarButtonJumpTo
            If Main.BOS.CSBase.AllowOperationOrView(SubSystemTypes.AccountantSS, NavigationBarCommands.AllDocumentsJournal, True) Then
                ' The actions page group is added only when the jump-to permission holds, so it is
                ' not created empty.
                AddRibbonPageGroupActions()
                .Content = QuataVik.Core.Resources.JumpTo
                .Glyph = Settings.GetImage("doc_JumpTo_16.png", False, "")
                .LargeGlyph = Settings.GetImage("doc_JumpTo_32.png", False, "")
                RibbonPageGroupActions.ItemLinks.Add(.CreateLink)
                Ribbon.ToolbarItemLinks.Add(.CreateLink)
            End If
        End With

        BarManager.Items.Add(BarSubItemReports)

        Ribbon.ToolbarItemLinks.Add(BarSubItemReports.CreateLink)
    End Sub

    Private Sub BarButtonFAOperReport_ItemClick(sender As Object, e As Bars.ItemClickEventArgs) Handles BarButtonFAOperReport.ItemClick
        ' Opens the operation report for this document. It is enabled only once the document is
        ' stored.
        ShowDocReportByISN(NavigationBarCommands.FAByOperReport, FASTR_StartDateDoc, False)
    End Sub

    Private Sub BarButtonJumpTo_ItemClick(sender As Object, e As Bars.ItemClickEventArgs) Handles BarButtonJumpTo.ItemClick
        ' Opens the journal keyed "ALLDOCUMENT" at this document's ISN, with the date range set to
        ' its DocDate at both ends.
        JumpToDocInJournal(FASTR_StartDateDoc.ISN, DocumentType.FASTR_StartDateDoc, FASTR_StartDateDoc.DocDate, FASTR_StartDateDoc.DocDate, "ALLDOCUMENT")
    End Sub

    ''' <summary>
    ''' Copies the controls back into the document before storing. An empty date stores Nothing.
    ''' FASTRList is rebuilt in grid order from InvNumsList. Entries edited by hand replace the
    ''' document's entry list; otherwise the store request asks for them to be regenerated.
    ''' </summary>
    Protected Overrides Sub FillDocument(sr As StoreRequest)
        With mFASTR_StartDate
            .DocNum = BE_DocNum.Text
            If DC_Date.EditValue.HasValue Then
                .DocDate = CDate(DC_Date.EditValue)
            Else
                .DocDate = Nothing
            End If
            If .ParamAnalyticsCount <> 0 Then
                .AnalyticGroup1 = DD_AnalyticGroup1.Code
                If .ParamAnalyticsCount = 2 Then
                    .AnalyticGroup2 = DD_AnalyticGroup2.Code
                End If
            End If

            .Comment = CB_Comment.Text
            .FASTRList.Clear()
            For Each InvNumRow As FASTR_StartDate.FASTRSpecificationRow In InvNumsList
                .FASTRList.Add(InvNumRow)
            Next InvNumRow

            If GLE_Entries.EntriesState = EntriesStates.ManualEdited Then
                .SetNewEntryList()
                For Each row As EntriesEngine.EntriesRow In GLE_Entries.EntriesRows
                    .AddNewEntry(row)
                Next
            Else
                sr.RegenerateEntries = True
            End If
        End With
    End Sub

    ''' <summary>
    ''' The shared next number advances only when the saved number, trimmed, equals it. If the user
    ''' typed another number, Params is left untouched. Example: a next number of "0007" saved as
    ''' "0007" becomes "0007".NextDocNum.
    ''' </summary>
    Protected Overrides Sub AfterStore(sr As StoreRequest, isNewDocument As Boolean)
        With mFASTR_StartDate
            If Main.BOS.Params.FASTRNumber.Trim = .DocNum.Trim Then
                Main.BOS.Params.FASTRNumber = .DocNum.NextDocNum(CommonConst.gLenDocNum)
            End If
            WriteInHistory()

            ' The panel that opened the window may be closed, in which case the lookup gives
            ' Nothing and no update happens.
            Dim DVP As DataViewPanel = Settings.HostingEnvironment.FindDataViewPanel(dvpID)
            If DVP IsNot Nothing Then
                ' From the documents folder, the panel row is updated by the document ISN. From
                ' another folder, a single row updates that asset's row by InvNumID, and more rows
                ' or none cause a full refresh.
                If Folder = 0 Then
                    DVP.Update(.ISN, True)
                Else
                    If .FASTRList.Count = 1 Then
                        DVP.Update(.FASTRList(0).InvNumID, True)
                    Else
                        DVP.Refresh(False)
                    End If
                End If
            End If
        End With
        ' The document now has an ISN, so the report and jump buttons can work.
        BarButtonFAOperReport.IsEnabled = True
        BarButtonJumpTo.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Shows the entries control's current-row message in the window's status bar.
    ''' </summary>
    Private Sub GLE_Entries_WriteToStatusBarForCurrentRow(sender As Object, msg As String) Handles GLE_Entries.WriteToStatusBarForCurrentRow
        StatusBarCurrentRow.Content = msg
    End Sub

    ''' <summary>
    ''' Regenerates entries without storing the document, then shows the regenerated list only if
    ''' that succeeded.
    ''' </summary>
    Private Sub GLE_Entries_AutoGenerateEntries(sender As Object) Handles GLE_Entries.AutoGenerateEntries
        If RegenerateEntriesWithoutStore() Then RefreshEntriesControlFromDocument()
    End Sub

    ''' <summary>
    ''' Assigns the document's stored list directly, without the cloning that LoadDataToControls
    ''' does.
    ''' </summary>
    Protected Overrides Sub RefreshEntriesControlFromDocument()
        GLE_Entries.EntriesRows = FASTR_StartDateDoc.GetStoredEntriesList
    End Sub

    ''' <summary>
    ''' Maps a document member name to the control that edits it. Unknown names return Nothing, and
    ''' so do the analytic names when their dropdowns were never created.
    ''' </summary>
    Protected Overrides Function ControlByName(Name As String) As Windows.Controls.Control
        Select Case Name
            Case "Date" : Return DC_Date
            Case "AnalyticGroup1" : Return DD_AnalyticGroup1
            Case "AnalyticGroup2" : Return DD_AnalyticGroup2
            Case "FASTRList" : Return InvNumGrid

            Case "EntriesEngine" : Return GLE_Entries

            Case Else : Return Nothing
        End Select
    End Function

#End Region
End Class
