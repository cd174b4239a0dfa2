' Drives one editing window for several fixed-asset document types that share the FAMOV_Movement
' class, switching on mFAMOV_Movement.DocType to choose number counters, help topics, visible
' fields and how a document is reloaded or recreated. ConstructUI builds the ribbon, the header
' fields, an inventory-number grid and an entries control. OnNew, OnEdit and OnView then fill
' these through LoadDataToControls and decide what can be edited. The grid edits InvNumsList,
' whose rows FillDocument copies back into FAMoveList along with the header fields and any
' hand-edited entries. AfterStore advances the per-type number counter, refreshes the data-view
' panel found by dvpID and enables the buttons that need a stored document.
Imports System.ComponentModel
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.EntriesEngine
Imports QuataVik.Core
Imports QuataVik.Core.BusinessObjectsServerBase
Imports QuataVik.Core.UI
Imports DevExpress.Xpf
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid

''' <summary>
''' Every type-specific decision reads mFAMOV_Movement.DocType, and ConstructUI dereferences
''' FAMOV_MovementDoc at once, so the document must be assigned through FAMOV_MovementDoc before the
''' window is built.
''' </summary>
Public Class FAMOV_MovementDocumentWindow : Inherits EntriesDocumentWindow

    ''' <summary>
    ''' Only the value 0 (FolderDocuments) is tested in this class; any other value takes the
    ''' non-document branch in OnNew and AfterStore.
    ''' </summary>
    Public Enum CardFolder As Short
        FolderDocuments = 0
        FolderPIO = 1
    End Enum

    ''' <summary>
    ''' When Folder is 0, AfterStore updates the panel row by the document ISN. Otherwise it updates
    ''' by the single row's inventory-number ID, or refreshes the whole panel.
    ''' </summary>
    Public Folder As CardFolder
    Private mFAMOV_Movement As FAMOV_Movement
    ''' <summary>
    ''' The setter writes both the typed field and the base Doc, so the two always refer to the same
    ''' object. Assigning mFAMOV_Movement directly would leave base code working on the previous
    ''' document.
    ''' </summary>
    Public Property FAMOV_MovementDoc As FAMOV_Movement
        Get
            Return mFAMOV_Movement
        End Get
        Set(value As FAMOV_Movement)
            mFAMOV_Movement = value
            MyBase.Doc = value
        End Set
    End Property

    Protected Overrides Sub ReLoadDocument(ByVal ReLoadedDoc As PersistableObject)
        ' Each document type is cast to its own class, and a reloaded object of another class
        ' throws InvalidCastException. For FAPPP_PurchasePuttingDoc nothing is assigned, so the
        ' previous document stays in place.
        Select Case mFAMOV_Movement.DocType
            Case DocumentType.FAPIO_PuttingIntoOperationDoc
                'FAPuttingIntoOperation
                FAMOV_MovementDoc = DirectCast(ReLoadedDoc, FAPIO_PuttingIntoOperation)
            Case DocumentType.FAMOV_MovementDoc
                'FAMOV_Movement
                FAMOV_MovementDoc = DirectCast(ReLoadedDoc, FAMOV_Movement)
            Case DocumentType.FATMP_TemporaryDemountingDoc
                'FATemporaryDemounting
                FAMOV_MovementDoc = DirectCast(ReLoadedDoc, FATMP_TemporaryDemounting)
            Case DocumentType.FARIO_ReturnInOperationDoc
                'FAReturnInOperation
                FAMOV_MovementDoc = DirectCast(ReLoadedDoc, FARIO_ReturnInOperation)
            Case DocumentType.FAOFF_WriteOffDoc
                'FAWriteOff
                FAMOV_MovementDoc = DirectCast(ReLoadedDoc, FAOFF_WriteOff)
            Case DocumentType.FAPPP_PurchasePuttingDoc
                'FAPutIOForNewInvNum
        End Select
        ' The reloaded document's stored or draft state may differ from the one ConstructUI used
        ' to pick the inventory-number list, so OnEdit is told to rebind that column.
        IsRequiredBindInvNumCodeCol = True
    End Sub

    Protected Overrides ReadOnly Property Caption As String
        Get
            ' The window title is the document's own Decode(True) text, so it changes whenever
            ' FAMOV_MovementDoc is replaced.
            Return FAMOV_MovementDoc.Decode(True)
        End Get
    End Property

    Public Overrides ReadOnly Property HelpID As String
        Get
            Dim strHelpID As String
            ' Each of the five document types that have help gets a fixed topic key.
            Select Case mFAMOV_Movement.DocType
                Case DocumentType.FAPIO_PuttingIntoOperationDoc
                    'FAPuttingIntoOperation
                    strHelpID = "FixedAssets_Documents_PuttingIntoOperation"
                Case DocumentType.FAMOV_MovementDoc
                    'FAMOV_Movement
                    strHelpID = "FixedAssets_Documents_InternalMovement"
                Case DocumentType.FATMP_TemporaryDemountingDoc
                    'FATMP_TemporaryDemounting
                    strHelpID = "FixedAssets_Documents_TemporaryDemounting"
                Case DocumentType.FARIO_ReturnInOperationDoc
                    'FARIO_ReturnInOperation
                    strHelpID = "FixedAssets_Documents_ReturnInOperation"
                Case DocumentType.FAOFF_WriteOffDoc
                    'FAOFF_WriteOff
                    strHelpID = "FixedAssets_Documents_WriteOff"
                Case Else
                    ' FAPPP_PurchasePuttingDoc and any other type have no help topic.
                    strHelpID = String.Empty
            End Select
            Return strHelpID
        End Get
    End Property

    Protected Overrides Sub ConstructUI()
        ' The base layout and the ribbon groups are created first, because AddItemsToRibbon fills
        ' RibbonPageGroupReportes and RibbonPageGroupActions. The handlers further down assume
        ' that every control assigned here exists.
        MyBase.ConstructUI()
        'Добавляем верхние кнопки и меню
        AddItemsToRibbon()

        ' The report, jump and create-based-on buttons work on a stored document. They start
        ' disabled for an unsaved one, and AfterStore enables them.
        If Not FAMOV_MovementDoc.StoredInDb Then
            BarButtonFAOperReport.IsEnabled = False
            BarButtonJumpTo.IsEnabled = False
            BarButtonCreateBasedOnDoc.IsEnabled = False
        End If

        'ОГО_с
        Dim ChartOfAccountsDV As New Directories.ChartOfAccountsListDataView(True, BusinessObjects.Directories.ChartOfAccountsNodeType.All, If(BOS.Params.ShowPartIdentAccounts, BusinessObjects.Directories.ChartOfAccountsPartnerIdentType.All, BusinessObjects.Directories.ChartOfAccountsPartnerIdentType.AllExceptPartnerIdent), "", "", False, True)
        'Подразделения
        Dim FADepartmentList As New Directories.FADepartmentsListDataView(False)
        ' The chart-of-accounts view above includes partner-identified accounts only when
        ' BOS.Params.ShowPartIdentAccounts is set, and it feeds all three account columns.
        ' FADepartmentList and this employee view are each shared by the Out and In dropdowns.
        Dim EmployeeDV As New Directories.EmployeesDataView(True, "", True)
        ' Left column content
        ' Верхняя область документов

        'Row1 Дата,номер
        Dim gr As LayoutControl.LayoutGroup = AddLayoutGroup(Nothing, LayoutControl.LayoutGroupView.Group, Orientation.Horizontal, "")
        ' The date and the number sit side by side in one horizontal group. The right margin of 10
        ' separates the two editors.
        DC_Date = AddDateControl(gr, Core.Resources.DateWord, True, False, HorizontalAlignment.Left)
        DC_Date.Margin = New System.Windows.Thickness(0, 0, 10, 0)
        BE_DocNum = AddButtonEditControl(gr, Core.Resources.DocNumber, False, CommonConst.gLenDocNum, 1, HorizontalAlignment.Left)
        ' The magic button runs BE_DocNum_MagicClick, which proposes the next counter value for
        ' this document type.
        BE_DocNum.AllowMagicButton = True
        BE_DocNum.MagicToolTip = Core.Resources.DocNextNumbers
        '''Доп параметры 
        DD_FADepartmentOut = AddDropDownControl(Nothing, BusinessObjects.Resources.Resources.FADepartmentOut, True, FADepartmentList, False, HorizontalAlignment.Stretch)
        ' The source department and person start read-only.
        ' SetReadOnlyOnEditOnNewAfterSave(False), or LoadDataToControls for an unsaved document
        ' with no department, unlocks them later.
        DD_FADepartmentOut.IsReadOnly = True
        DD_ResponsePersonOut = AddDropDownControl(Nothing, BusinessObjects.Resources.Resources.FAEmployeeOut, True, EmployeeDV, False, HorizontalAlignment.Stretch)
        DD_ResponsePersonOut.IsReadOnly = True
        ' On a write-off the destination dropdowns are never created and stay Nothing. Every later
        ' use of DD_FADepartmentIn or DD_ResponsePersonIn repeats this same DocType test.
        If FAMOV_MovementDoc.DocType <> DocumentType.FAOFF_WriteOffDoc Then  'FAOFF_WriteOff
            'Новые: кому  или в какую
            DD_FADepartmentIn = AddDropDownControl(Nothing, BusinessObjects.Resources.Resources.FADepartmentIn, True, FADepartmentList, False, HorizontalAlignment.Stretch)
            DD_ResponsePersonIn = AddDropDownControl(Nothing, BusinessObjects.Resources.Resources.FAEmployeeIn, True, EmployeeDV, False, HorizontalAlignment.Stretch)
        End If
        Dim dv As IDataView
        ' ParamAnalyticsCount decides how many analytic dropdowns exist. With 0 there are none,
        ' with 1 only group 1 and with 2 both. OnView, LoadDataToControls and FillDocument repeat
        ' the same tests before touching them.
        If FAMOV_MovementDoc.ParamAnalyticsCount <> 0 Then
            dv = New Directories.AnalyticGroup1ListDataView("", BusinessObjects.Directories.ChartOfAccountsNodeType.All, True)
            DD_AnalyticGroup1 = AddDropDownControl(Nothing, BusinessObjects.Resources.Resources.AnalyticGroup1, False, dv, False, HorizontalAlignment.Stretch)
            If FAMOV_MovementDoc.ParamAnalyticsCount = 2 Then
                dv = New Directories.AnalyticGroup2ListDataView("", BusinessObjects.Directories.ChartOfAccountsNodeType.All, True)
                DD_AnalyticGroup2 = AddDropDownControl(Nothing, BusinessObjects.Resources.Resources.AnalyticGroup2, False, dv, False, HorizontalAlignment.Stretch)
            End If
        End If

        'Добавляем поле Комментарий
        Dim lst = BOS.Cache.CodeCaptionCache("STDCOMM").GetList
        ' The comment box offers the captions cached under STDCOMM as suggestions, but it accepts
        ' free text of up to 255 characters.
        CB_Comment = AddComboBoxControl(Nothing, Core.Resources.Comment, 255, False, lst.Select(Function(row) row.Caption), HorizontalAlignment.Stretch)

        'Добавляем закладки
        Dim tc As DXTabControl = AddTabControl(Nothing)

        'Таблица реквизитов инвентарного номера (ИЛИ - union)
        Dim tab As LayoutControl.LayoutGroup = AddTabedGroup(tc, BusinessObjects.Resources.Resources.FAInvNumsUnion, "")

        Dim grFillDownButtons As LayoutControl.LayoutGroup
        ' Depreciation fill-down buttons exist only for types other than write-off and internal
        ' movement. SetReadOnlyOnEditOnNewAfterSave uses the same test, so these buttons are never
        ' touched when they were not created.
        If Not CShort(Me.mFAMOV_Movement.DocType).Inlist(CShort(DocumentType.FAOFF_WriteOffDoc), CShort(DocumentType.FAMOV_MovementDoc)) Then ' Не показываем на внутр. перемещение и списание
            grFillDownButtons = AddLayoutGroup(tab, LayoutControl.LayoutGroupView.Group, Orientation.Horizontal, "")
            BE_FinIsDepreciateCurrentState = AddButton(grFillDownButtons, "fill_down_16.png", BusinessObjects.Resources.Resources.FASelectDepreciatedCurrentState, BusinessObjects.Resources.Resources.FAFinIsDepreciateSelectAll, "", True, HorizontalAlignment.Left)
            BE_FinIsDepreciated = AddButton(grFillDownButtons, "fill_down_16.png", BusinessObjects.Resources.Resources.FASelectDepreciated, "", "", True, HorizontalAlignment.Left)
            BE_FinIsNotDepreciated = AddButton(grFillDownButtons, "fill_down_16.png", BusinessObjects.Resources.Resources.FADeSelectDepreciated, "", "", True, HorizontalAlignment.Left)

            grFillDownButtons = AddLayoutGroup(tab, LayoutControl.LayoutGroupView.Group, Orientation.Horizontal, "")
            BE_TaxIsDepreciateCurrentState = AddButton(grFillDownButtons, "fill_down_16.png", BusinessObjects.Resources.Resources.FASelectDepreciatedCurrentState, BusinessObjects.Resources.Resources.FATaxIsDepreciateSelectAll, "", True, HorizontalAlignment.Left)
            BE_TaxIsDepreciated = AddButton(grFillDownButtons, "fill_down_16.png", BusinessObjects.Resources.Resources.FASelectDepreciated, "", "", True, HorizontalAlignment.Left)
            BE_TaxIsNotDepreciated = AddButton(grFillDownButtons, "fill_down_16.png", BusinessObjects.Resources.Resources.FADeSelectDepreciated, "", "", True, HorizontalAlignment.Left)
        End If


        ' Грид инв номеров
        InvNumGrid = AddGrid(tab, BusinessObjects.Resources.Resources.FAInvNumsUnion, HorizontalAlignment.Stretch, VerticalAlignment.Stretch, False)
        With InvNumGrid
            ' Rows cannot be added or deleted at first. SetReadOnlyOnEditOnNewAfterSave turns
            ' adding and deleting on for editable documents.
            .IsRequired = True
            .AllowAdd = False
            .AllowDelete = False
            .AllowDublicate = False
            InvNumTableView = .View

            ' A stored, non-draft document shows codes from the whole inventory-number directory.
            ' An unsaved or draft document picks only from a card-folder view chosen by document
            ' type: PIO uses "1", TMP uses "2" and RIO uses "3".
            Dim InvNumList As IDataView = New Directories.FAInvNumsDataView(True)
            If (Not FAMOV_MovementDoc.StoredInDb) OrElse FAMOV_MovementDoc.IsDraftOrDeleted Then
                Select Case mFAMOV_Movement.DocType
                    Case DocumentType.FAPIO_PuttingIntoOperationDoc 'Ввод в эксплуатацию
                        mFolderState = "1"
                    Case DocumentType.FARIO_ReturnInOperationDoc 'Приведение в исходное состояние из эксплуатации
                        mFolderState = "3"
                    Case DocumentType.FATMP_TemporaryDemountingDoc 'Временное демонтирование
                        mFolderState = "2"
                End Select
                ' Internal movement and write-off leave mFolderState empty, so their picker falls
                ' back to folder "9". BindInvNumCodeColDataView uses the same fallback.
                If String.IsNullOrWhiteSpace(mFolderState) Then
                    InvNumList = New Reports.FACardFoldersDataView("9", True)
                Else
                    InvNumList = New Reports.FACardFoldersDataView(mFolderState, True)
                End If
            End If
            ' The code column starts non-editable. SetReadOnlyOnEditOnNewAfterSave sets it to
            ' Default only when the grid itself is editable.
            InvNumCodeCol = .AddDropDownColumn("InvNumCode", BusinessObjects.Resources.Resources.FAInvNumUnion, InvNumList, False, False)
            InvNumCodeCol.AllowEditing = DevExpress.Utils.DefaultBoolean.False

            Dim InvNumCaptionCol As DocumentGridColumn = .AddStringColumn("InvNumCaption", Core.Resources.Name, 255, True)
            InvNumCaptionCol.AllowEditing = DevExpress.Utils.DefaultBoolean.False
            InvNumCaptionCol.Width = 255

            Dim BalSyntAccountCol As DocumentGridColumn
            BalSyntAccountCol = .AddDropDownColumn("BalSyntAccount", BusinessObjects.Resources.Resources.FAFirstCostAcc, ChartOfAccountsDV, False, False)
            BalSyntAccountCol.Width = 168
            ' On a write-off all three account columns are locked; for other types the grid's
            ' default editing applies.
            BalSyntAccountCol.AllowEditing = If(Me.mFAMOV_Movement.DocType = DocumentType.FAOFF_WriteOffDoc, DevExpress.Utils.DefaultBoolean.False, DevExpress.Utils.DefaultBoolean.Default)

            .AddDropDownColumn("DepSyntAccount", BusinessObjects.Resources.Resources.FAAmortAcc, ChartOfAccountsDV, False, False).AllowEditing = If(Me.mFAMOV_Movement.DocType = DocumentType.FAOFF_WriteOffDoc, DevExpress.Utils.DefaultBoolean.False, DevExpress.Utils.DefaultBoolean.Default)
            .AddDropDownColumn("ExpSyntAccount", BusinessObjects.Resources.Resources.ExpAcc, ChartOfAccountsDV, False, False).AllowEditing = If(Me.mFAMOV_Movement.DocType = DocumentType.FAOFF_WriteOffDoc, DevExpress.Utils.DefaultBoolean.False, DevExpress.Utils.DefaultBoolean.Default)
            ' The two depreciation checkboxes appear only for the types that also have the
            ' fill-down buttons. The cell-change handler fills them under the same test.
            If Not CShort(Me.mFAMOV_Movement.DocType).Inlist(CShort(DocumentType.FAOFF_WriteOffDoc), CShort(DocumentType.FAMOV_MovementDoc)) Then
                .AddBooleanColumn("FinIsDepreciate", BusinessObjects.Resources.Resources.FAFinIsDepreciate)
                .AddBooleanColumn("TaxIsDepreciate", BusinessObjects.Resources.Resources.FATaxIsDepreciate)
            End If
        End With
        ' The grid's rows live in InvNumsList, which starts empty here. LoadDataToControls fills
        ' it from FAMoveList, and FillDocument copies it back.
        InvNumsList = New BindingList(Of FAMOV_Movement.FAMoveSpecificationRow)

        '«Проводки»
        tab = AddTabedGroup(tc, BusinessObjects.Resources.Resources.Transactions, "")
        GLE_Entries = AddEntriesControl(tab, HorizontalAlignment.Stretch, VerticalAlignment.Stretch)
        ' Entry patterns are switched off here; PatternParams still drive generation.
        GLE_Entries.AllowPattern = False

        'Текущий контекст параметров шаблона проводки
        DocParams = New PatternParams(Settings.HostingEnvironment().CurrentDate, BOS.NCC())
        ' The pattern context starts at the host's current date. The date and analytics handlers
        ' then overwrite ParamDate and the analytic groups as the user edits.
        GLE_Entries.DocParams = DocParams

        MinWidth = SizeCalculator.Width(670)
        MinHeight = SizeCalculator.Height(450)
        ' The saved-settings key is the document type name, so each type keeps its own window
        ' size.
        RegistryKey = Doc.DocType.ToString

        'Настраиваем ширину и высоту окна
        RestoreSettings(1070, 520)
        ' ConstructUI has just bound a data view to the code column, so no rebind is pending yet.
        IsRequiredBindInvNumCodeCol = False
    End Sub

    Protected Overrides Sub OnNew()
        ' Loading follows the base OnNew, and the number is proposed after loading, so the
        ' proposed counter value replaces any number the new document carried.
        MyBase.OnNew()

        GLE_Entries.EntriesRows = New BindingList(Of EntriesRow)
        LoadDataToControls()
        SetNextDocumentNumber()
        ' The date is reset to today when the grid is empty or Folder is 0. A new document that
        ' arrives with rows while Folder is nonzero keeps the date it was loaded with.
        If (InvNumsList.Count = 0) OrElse (Folder = 0) Then
            DC_Date.EditValue = Settings.HostingEnvironment().CurrentDate
        End If
        ' A new document is fully editable.
        SetReadOnlyOnEditOnNewAfterSave(False)
    End Sub

    Protected Overrides Sub OnNewAfterSave()
        ' The replacement document has the same class as the one just saved and is assigned
        ' before the base call. For FAPPP_PurchasePuttingDoc no new object is created.
        Select Case mFAMOV_Movement.DocType
            Case DocumentType.FAPIO_PuttingIntoOperationDoc
                'FAPuttingIntoOperation
                FAMOV_MovementDoc = New FAPIO_PuttingIntoOperation(BOS)
            Case DocumentType.FAMOV_MovementDoc
                'FAMOV_Movement
                FAMOV_MovementDoc = New FAMOV_Movement(BOS)
            Case DocumentType.FATMP_TemporaryDemountingDoc
                'FATMP_TemporaryDemounting
                FAMOV_MovementDoc = New FATMP_TemporaryDemounting(BOS)
            Case DocumentType.FARIO_ReturnInOperationDoc
                'FARIO_ReturnInOperation
                FAMOV_MovementDoc = New FARIO_ReturnInOperation(BOS)
            Case DocumentType.FAOFF_WriteOffDoc
                'FAOFF_WriteOff
                FAMOV_MovementDoc = New FAOFF_WriteOff(BOS)
            Case DocumentType.FAPPP_PurchasePuttingDoc
                'FAPutIOForNewInvNum
        End Select

        ' The replacement document is assigned before the base call, so base code and later steps
        ' here already see the new object.
        MyBase.OnNewAfterSave()
        ' The steps after the base call reset the form for the next entry: a fresh number, an
        ' empty grid, the picker rebound to the current department and person filters, editable
        ' fields and an empty entries list.
        SetNextDocumentNumber()

        InvNumsList.Clear()
        BindInvNumCodeColDataView()
        SetReadOnlyOnEditOnNewAfterSave(False)
        GLE_Entries.EntriesRows = New BindingList(Of EntriesRow)
        ' The new document is unsaved again, so the stored-document buttons go back to disabled.
        BarButtonFAOperReport.IsEnabled = False
        BarButtonJumpTo.IsEnabled = False
        BarButtonCreateBasedOnDoc.IsEnabled = False
    End Sub

    Protected Overrides Sub OnEdit()
        ' Controls are filled before locking is applied, so the locking below overrides the
        ' department unlock done inside LoadDataToControls.
        MyBase.OnEdit()
        LoadDataToControls()
        ' Only draft or deleted documents stay editable; any other stored document opens locked.
        SetReadOnlyOnEditOnNewAfterSave(Not FAMOV_MovementDoc.IsDraftOrDeleted)
        SetFocusOnActivation = BE_DocNum
        ' A rebind is pending only after ReLoadDocument. Clearing the flag keeps a later OnEdit
        ' from rebuilding the picker again.
        If IsRequiredBindInvNumCodeCol Then
            BindInvNumCodeColDataView()
            IsRequiredBindInvNumCodeCol = False
        End If
        WriteInHistory()
    End Sub

    Protected Overrides Sub OnView()
        ' Beyond the shared locking, view mode also locks the number, the analytics, the comment
        ' and the entries. The analytics are locked under the same count tests that created them.
        MyBase.OnView()
        LoadDataToControls()
        SetReadOnlyOnEditOnNewAfterSave(True)
        BE_DocNum.IsReadOnly = True
        If FAMOV_MovementDoc.ParamAnalyticsCount <> 0 Then
            DD_AnalyticGroup1.IsReadOnly = True
            If FAMOV_MovementDoc.ParamAnalyticsCount = 2 Then
                DD_AnalyticGroup2.IsReadOnly = True
            End If
        End If
        CB_Comment.IsReadOnly = True
        GLE_Entries.IsReadOnly = True
    End Sub

    ''' <summary>
    ''' True locks everything, and False unlocks the header, grid rows and fill-down buttons. The
    ''' destination fields and fill-down buttons are touched only for the types that created them.
    ''' </summary>
    Private Sub SetReadOnlyOnEditOnNewAfterSave(ByVal OnEdit As Boolean)
        DC_Date.IsReadOnly = OnEdit
        DD_FADepartmentOut.IsReadOnly = OnEdit
        DD_ResponsePersonOut.IsReadOnly = OnEdit
        If mFAMOV_Movement.DocType <> DocumentType.FAOFF_WriteOffDoc Then  'FAOFF_WriteOff
            'Новые: кому  или в какую
            DD_FADepartmentIn.IsReadOnly = OnEdit
            DD_ResponsePersonIn.IsReadOnly = OnEdit
        End If

        InvNumGrid.IsReadOnly = OnEdit
        InvNumGrid.AllowAdd = Not OnEdit
        InvNumGrid.AllowDelete = Not OnEdit
        ' The code column is never relocked here: once unlocked, it stays editable until the
        ' column is rebuilt.
        If Not InvNumGrid.IsReadOnly Then
            InvNumCodeCol.AllowEditing = DevExpress.Utils.DefaultBoolean.Default
        End If

        If Not CShort(Me.mFAMOV_Movement.DocType).Inlist(CShort(DocumentType.FAOFF_WriteOffDoc), CShort(DocumentType.FAMOV_MovementDoc)) Then ' Не показываем на внутр. перемещение и списание
            BE_FinIsDepreciateCurrentState.IsEnabled = Not OnEdit
            BE_FinIsDepreciated.IsEnabled = Not OnEdit
            BE_FinIsNotDepreciated.IsEnabled = Not OnEdit

            BE_TaxIsDepreciateCurrentState.IsEnabled = Not OnEdit
            BE_TaxIsDepreciated.IsEnabled = Not OnEdit
            BE_TaxIsNotDepreciated.IsEnabled = Not OnEdit
        End If
    End Sub

    ''' <summary>
    ''' Copies the document into the controls. The grid keeps its own row list, and the entries
    ''' control gets a separate list, so nothing on screen is tied to the document's collections
    ''' until FillDocument copies them back.
    ''' </summary>
    Private Sub LoadDataToControls()
        With mFAMOV_Movement
            BE_DocNum.EditValue = .DocNum
            DC_Date.EditValue = .DocDate
            DD_FADepartmentOut.Code = .DepartmentOut
            DD_ResponsePersonOut.Code = .ResponsePersonOutCode
            ' An unsaved document with no source department gets its department and person
            ' unlocked, so the user can choose where the assets come from.
            If (Not .StoredInDb) AndAlso String.IsNullOrWhiteSpace(DD_FADepartmentOut.Code) Then
                DD_FADepartmentOut.IsReadOnly = False
                DD_ResponsePersonOut.IsReadOnly = False
            End If
            If mFAMOV_Movement.DocType <> DocumentType.FAOFF_WriteOffDoc Then  'FAOFF_WriteOff
                'Новые: кому  или в какую
                DD_FADepartmentIn.Code = .DepartmentIn
                DD_ResponsePersonIn.Code = .ResponsePersonInCode
            End If

            If .ParamAnalyticsCount <> 0 Then
                DD_AnalyticGroup1.Code = .AnalyticGroup1
                If .ParamAnalyticsCount = 2 Then
                    DD_AnalyticGroup2.Code = .AnalyticGroup2
                End If
            End If
            CB_Comment.EditValue = .Comment

            'форма Инвентарные номера проводок в справочнике и в документе с разным типом
            InvNumsList.Clear()
            Dim rowSpec As FAMOV_Movement.FAMoveSpecificationRow
            ' Rows are appended as they are into the list the grid edits, so the grid modifies
            ' these same row objects.
            For Each rowSpec In .FAMoveList
                InvNumsList.Add(rowSpec)
            Next
            ' ItemsSource is reassigned after refilling, which rebinds the grid to the current
            ' content of InvNumsList.
            InvNumGrid.ItemsSource = InvNumsList

            'проводки
            Dim EntryList As New List(Of EntriesRow)
            ' Each stored entry is passed through Clone(Doc) before display, so edits in the
            ' entries control act on the results rather than on the stored list.
            For Each row In .GetStoredEntriesList
                EntryList.Add(row.Clone(Doc))
            Next
            GLE_Entries.EntriesRows = EntryList
        End With
    End Sub

    ''' <summary>
    ''' Proposes the next number and selects the whole text, so typing replaces it.
    ''' </summary>
    Private Sub BE_DocNum_MagicClick() Handles BE_DocNum.MagicClick
        SetNextDocumentNumber()
        BE_DocNum.SelectAll()
    End Sub

    ''' <summary>
    ''' The proposed value is written only into BE_DocNum; the document gets it in FillDocument.
    ''' </summary>
    Private Sub SetNextDocumentNumber()
        ' Proposes the next number from the per-type counter in BOS.Params, which AfterStore
        ' advances. FAPPP_PurchasePuttingDoc leaves the field unchanged.
        Select Case mFAMOV_Movement.DocType
            Case DocumentType.FAPIO_PuttingIntoOperationDoc
                'FAPuttingIntoOperation
                BE_DocNum.EditValue = BOS.Params.FAPIONumber
            Case DocumentType.FAMOV_MovementDoc
                'FAMOV_Movement
                BE_DocNum.EditValue = BOS.Params.FAMOVNumber
            Case DocumentType.FATMP_TemporaryDemountingDoc
                'FATMP_TemporaryDemounting
                BE_DocNum.EditValue = BOS.Params.FATMPNumber
            Case DocumentType.FARIO_ReturnInOperationDoc
                'FARIO_ReturnInOperation
                BE_DocNum.EditValue = BOS.Params.FARIONumber
            Case DocumentType.FAOFF_WriteOffDoc
                'FAOFF_WriteOff
                BE_DocNum.EditValue = BOS.Params.FAOFFNumber
            Case DocumentType.FAPPP_PurchasePuttingDoc
                'FAPutIOForNewInvNum
        End Select
    End Sub

    ''' <summary>
    ''' Changing the source department refills the responsible person from the department cache and
    ''' narrows the inventory-number picker to the new department and person.
    ''' </summary>
    Private Sub DD_FADepartmentOut_EditValueChanged(ByVal sender As Object, ByVal e As EditValueChangedEventArgs) Handles DD_FADepartmentOut.EditValueChanged
        ' Trailing spaces are ignored, so a change from "D1 " to "D1" does nothing.
        If e.NewValue.ToString.TrimEnd <> e.OldValue.ToString.TrimEnd Then
            ' When the code is not found in the cache, the person is left unchanged, but the
            ' picker is still rebound.
            Dim FADepCache As BusinessObjects.Directories.FADepartmentsCacheRow = BOS.Cache.FADepartments.GetFADepartmentByCode(DD_FADepartmentOut.Code, False, True)
            If FADepCache IsNot Nothing Then
                DD_ResponsePersonOut.Code = FADepCache.EmplCode
                DD_ResponsePersonOut.DoValidate()
            End If
            BindInvNumCodeColDataView()
        End If
    End Sub

    ''' <summary>
    ''' Same lookup as for the source department, without rebinding the picker, because the picker
    ''' filters only on the source side.
    ''' </summary>
    Private Sub DD_FADepartmentIn_EditValueChanged(ByVal sender As Object, ByVal e As EditValueChangedEventArgs) Handles DD_FADepartmentIn.EditValueChanged
        If e.NewValue.ToString.TrimEnd <> e.OldValue.ToString.TrimEnd Then
            Dim FADepCache As BusinessObjects.Directories.FADepartmentsCacheRow = BOS.Cache.FADepartments.GetFADepartmentByCode(DD_FADepartmentIn.Code, False, True)
            If FADepCache IsNot Nothing Then
                DD_ResponsePersonIn.Code = FADepCache.EmplCode
                DD_ResponsePersonIn.DoValidate()
            End If
        End If
    End Sub

    Private Sub DD_ResponsePersonOut_EditValueChanged(ByVal sender As Object, ByVal e As EditValueChangedEventArgs) Handles DD_ResponsePersonOut.EditValueChanged
        ' Unlike the department handler, this compares without trimming, so a change that only
        ' adds trailing spaces also rebinds.
        If e.NewValue.ToString <> e.OldValue.ToString Then
            BindInvNumCodeColDataView()
        End If
    End Sub

    ''' <summary>
    ''' Folder-state code for the inventory-number picker. ConstructUI sets it only for an unsaved
    ''' or draft document of type PIO, RIO or TMP, and it stays empty otherwise.
    ''' </summary>
    Private mFolderState As String = ""
    ''' <summary>
    ''' Set by ReLoadDocument, cleared by ConstructUI and by OnEdit after rebinding.
    ''' </summary>
    Private IsRequiredBindInvNumCodeCol As Boolean

    ''' <summary>
    ''' Rebuilds the code column's data view. For an unsaved or draft document, the card-folder view
    ''' is filtered by the current source department and person; a stored, non-draft document gets
    ''' the unfiltered directory.
    ''' </summary>
    Private Sub BindInvNumCodeColDataView()
        If (Not FAMOV_MovementDoc.StoredInDb) OrElse FAMOV_MovementDoc.IsDraftOrDeleted Then
            Dim FACards As Reports.FACardFoldersDataView
            'Папки 0 ЭКСП, 1 К ЭКСП, 2 Врем.демонтирование, 3 Приведение в исходное х.эксплуатации
            If String.IsNullOrWhiteSpace(mFolderState) Then
                FACards = New Reports.FACardFoldersDataView("9", True)
            Else
                FACards = New Reports.FACardFoldersDataView(mFolderState, True)
            End If
            ' Department and employee filters come straight from the dropdowns, so calling this
            ' before they are loaded filters on their current values.
            FACards.Department = DD_FADepartmentOut.Code
            FACards.EmplCode = DD_ResponsePersonOut.Code
            InvNumCodeCol.DataView = FACards
        Else
            Dim FAInvNumsDV As New Directories.FAInvNumsDataView(True)

            InvNumCodeCol.DataView = FAInvNumsDV
        End If

    End Sub

    ''' <summary>
    ''' Copies each row's financial depreciation flag from the asset's last recorded state. Rows
    ''' without a code are skipped.
    ''' </summary>
    Private Sub BE_FinIsDepreciateCurrentState_Click(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs) Handles BE_FinIsDepreciateCurrentState.Click
        Try
            For Each row As FAMOV_Movement.FAMoveSpecificationRow In InvNumsList
                If Not String.IsNullOrWhiteSpace(row.InvNumCode) Then
                    ' A row whose ID is below 1 has its ID resolved from the code first, and the
                    ' resolved ID stays on the row.
                    If row.InvNumID < 1 Then
                        Dim invNun As New InvNum(BOS, row.InvNumCode)
                        row.InvNumID = invNun.InvNumID
                    End If
                    ' One server lookup is made per row. If a lookup fails, earlier rows keep
                    ' their new values, the remaining rows are untouched and the error handler
                    ' reports it.
                    Dim FAInvNumLastState = BOS.CS.GetFAInvNumLastState(row.InvNumID)
                    row.FinIsDepreciate = FAInvNumLastState.FinIsDepreciate
                End If
            Next
            ' The rows were changed directly rather than through the grid, so the grid is
            ' refreshed to show the new flags.
            Me.InvNumGrid.Grid.RefreshData()
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Sets the financial flag on every row, including rows that have no inventory number yet.
    ''' </summary>
    Private Sub BE_FinIsDepreciated_Click(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs) Handles BE_FinIsDepreciated.Click
        Try
            For Each row As FAMOV_Movement.FAMoveSpecificationRow In InvNumsList
                row.FinIsDepreciate = True
            Next
            Me.InvNumGrid.Grid.RefreshData()
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the financial flag on every row.
    ''' </summary>
    Private Sub BE_FinIsNotDepreciated_Click(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs) Handles BE_FinIsNotDepreciated.Click
        Try
            For Each row As FAMOV_Movement.FAMoveSpecificationRow In InvNumsList
                row.FinIsDepreciate = False
            Next
            Me.InvNumGrid.Grid.RefreshData()
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Tax counterpart of the financial current-state button: same ID resolution and per-row
    ''' lookup, copying TaxIsDepreciate instead.
    ''' </summary>
    Private Sub BE_TaxIsDepreciateCurrentState_Click(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs) Handles BE_TaxIsDepreciateCurrentState.Click
        Try
            For Each row As FAMOV_Movement.FAMoveSpecificationRow In InvNumsList
                If Not String.IsNullOrWhiteSpace(row.InvNumCode) Then
                    If row.InvNumID < 1 Then
                        Dim invNun As New InvNum(BOS, row.InvNumCode)
                        row.InvNumID = invNun.InvNumID
                    End If
                    Dim FAInvNumLastState As FAInvNumState = BOS.CS.GetFAInvNumLastState(row.InvNumID)
                    row.TaxIsDepreciate = FAInvNumLastState.TaxIsDepreciate
                End If
            Next
            Me.InvNumGrid.Grid.RefreshData()
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the tax flag on every row.
    ''' </summary>
    Private Sub BE_TaxIsDepreciated_Click(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs) Handles BE_TaxIsDepreciated.Click
        Try
            For Each row As FAMOV_Movement.FAMoveSpecificationRow In InvNumsList
                row.TaxIsDepreciate = True
            Next
            Me.InvNumGrid.Grid.RefreshData()
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the tax flag on every row.
    ''' </summary>
    Private Sub BE_TaxIsNotDepreciated_Click(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs) Handles BE_TaxIsNotDepreciated.Click
        Try
            For Each row As FAMOV_Movement.FAMoveSpecificationRow In InvNumsList
                row.TaxIsDepreciate = False
            Next
            Me.InvNumGrid.Grid.RefreshData()
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the pattern context in step with the first analytic group, so generated entries use
    ''' the chosen value.
    ''' </summary>
    Private Sub DD_AnalyticGroup1_EditValueChanged(ByVal sender As Object, ByVal e As EditValueChangedEventArgs) Handles DD_AnalyticGroup1.EditValueChanged
        DocParams.ParamAnalyticGroup1 = DD_AnalyticGroup1.Code
    End Sub

    Private Sub DD_AnalyticGroup2_EditValueChanged(ByVal sender As Object, ByVal e As EditValueChangedEventArgs) Handles DD_AnalyticGroup2.EditValueChanged
        DocParams.ParamAnalyticGroup2 = DD_AnalyticGroup2.Code
    End Sub

    ''' <summary>
    ''' The new row is created for Doc and appended to InvNumsList. The grid receives its position
    ''' through e.rowNumber.
    ''' </summary>
    Private Sub InvNumGrid_AddingRow(sender As Object, e As DocumentGridAddingRowEventArgs) Handles InvNumGrid.AddingRow
        'Реквизиты инвентарного номера на форме перемещение и выбытие
        Dim InvNumDoc = New FAMOV_Movement.FAMoveSpecificationRow(Doc)
        InvNumsList.Add(InvNumDoc)
        ' With 3 rows already in the list, the new row is at index 3, which is Count 4 minus 1.
        e.rowNumber = InvNumsList.Count - 1
    End Sub

    ''' <summary>
    ''' When an inventory-number code is chosen, fills the row from the asset's last state. The ID,
    ''' caption and the three accounts are always copied; the depreciation flags are set only for
    ''' the types that show them.
    ''' </summary>
    Private Sub InvNumTableView_CellValueChanged(sender As Object, e As CellValueChangedEventArgs) Handles InvNumTableView.CellValueChanged
        'проверка изменения условий - выбора инв. номера
        Dim SpecRow = DirectCast(InvNumGrid.Grid.GetRow(e.RowHandle), FAMOV_Movement.FAMoveSpecificationRow)
        ' Only edits of the code column trigger the fill; edits of other cells leave the row as
        ' typed.
        If SpecRow IsNot Nothing AndAlso e.Column Is InvNumCodeCol Then
            Try
                If e.Value IsNot Nothing Then
                    ' Loads the inventory number by code and then its last state. A failure in
                    ' either lookup or in filling is swallowed, leaving the row partly filled
                    ' without a message.
                    Dim InvNum = New InvNum(BOS, e.Value.ToString)
                    Dim FAInvNumLastState = BOS.CS.GetFAInvNumLastState(InvNum.InvNumID)
                    With SpecRow
                        .InvNumID = FAInvNumLastState.InvNumID
                        .InvNumCaption = FAInvNumLastState.InvNumCaption
                        .BalSyntAccount = FAInvNumLastState.BalSyntAccount
                        .DepSyntAccount = FAInvNumLastState.DepSyntAccount
                        .ExpSyntAccount = FAInvNumLastState.ExpSyntAccount
                        If Not CShort(Me.mFAMOV_Movement.DocType).Inlist(CShort(DocumentType.FAOFF_WriteOffDoc), CShort(DocumentType.FAMOV_MovementDoc)) Then
                            Dim FinIsDepreciate As Boolean = True
                            Dim TaxIsDepreciate As Boolean = True
                            ' The flags default to both True. On temporary demounting the tax flag
                            ' becomes False, so a chosen code there gives FinIsDepreciate True and
                            ' TaxIsDepreciate False.
                            If Me.mFAMOV_Movement.DocType = DocumentType.FATMP_TemporaryDemountingDoc Then 'Временное демонтирование
                                FinIsDepreciate = True
                                TaxIsDepreciate = False
                            End If
                            .FinIsDepreciate = FinIsDepreciate
                            .TaxIsDepreciate = TaxIsDepreciate
                        End If
                    End With
                    ' A refresh is needed because the row's properties were set directly.
                    InvNumGrid.Grid.RefreshData()
                End If
            Catch ex As Exception
                'Не вызываем сообщение об ошибке т.к. приходит здесь при отладке клавиатурный ввод
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Only a date that passes validation and is not empty reaches the pattern context; an invalid
    ''' entry leaves the previous ParamDate in place.
    ''' </summary>
    Private Sub DC_Date_EditValueChanged(ByVal sender As Object, ByVal e As EditValueChangedEventArgs) Handles DC_Date.EditValueChanged
        If DC_Date.DoValidate Then
            If DC_Date.EditValue IsNot Nothing Then
                DocParams.ParamDate = DC_Date.EditValue.Value
            End If
        End If
    End Sub

    ''' <summary>
    ''' Creates the ribbon items, adding each one only when the user's rights allow it. The button
    ''' objects themselves are always created, so ConstructUI, OnNewAfterSave and AfterStore can set
    ''' IsEnabled without null checks.
    ''' </summary>
    Private Sub AddItemsToRibbon()
        AddRibbonPageGroupReportes()
        BarSubItemReports = New BarSubItem With {.Content = "", .Glyph = Settings.GetImage("report_16.png", False, ""), .LargeGlyph = Settings.GetImage("report_32.png", False, "")}
        ' The reports submenu is added to the toolbar even when the report button is not
        ' permitted, in which case it has no items.
        BarButtonFAOperReport = New BarButtonItem

        Dim NewBarItemLink As BarItemLink

        ' The report button goes into the reports page group and, as a second link marked Replace,
        ' into the toolbar submenu.
        If BOS.CSBase.AllowOperationOrView(SubSystemTypes.FixedAssetsSS, NavigationBarCommands.FAByOperReport, True) Then
            With BarButtonFAOperReport
                .Content = BusinessObjects.Resources.Resources.FAReportByOper
                .Glyph = Settings.GetImage("report_16.png", False, "")
                .LargeGlyph = Settings.GetImage("report_32.png", False, "")
            End With
            Me.RibbonPageGroupReportes.ItemLinks.Add(BarButtonFAOperReport.CreateLink)

            NewBarItemLink = BarButtonFAOperReport.CreateLink
            NewBarItemLink.MergeType = BarItemMergeType.Replace
            BarSubItemReports.ItemLinks.Add(NewBarItemLink)
        End If

        AddRibbonPageGroupActions()

        ' The jump button is shown in the actions group and on the toolbar, but only with access
        ' to the all-documents journal.
        BarButtonJumpTo = New BarButtonItem
        If BOS.CSBase.AllowOperationOrView(SubSystemTypes.AccountantSS, NavigationBarCommands.AllDocumentsJournal, True) Then
            With BarButtonJumpTo
                .Content = Core.Resources.JumpTo
                .Glyph = Settings.GetImage("doc_JumpTo_16.png", False, "")
                .LargeGlyph = Settings.GetImage("doc_JumpTo_32.png", False, "")
            End With
            Me.RibbonPageGroupActions.ItemLinks.Add(BarButtonJumpTo.CreateLink)
            Me.Ribbon.ToolbarItemLinks.Add(BarButtonJumpTo.CreateLink)
        End If

        BarButtonCreateBasedOnDoc = New BarButtonItem
        ' Creating a document based on this one is offered only on write-off documents, with
        ' Ctrl+Shift+Y as its shortcut. On other types the button exists but is never shown.
        If BOS.CSBase.AllowOperationOrView(SubSystemTypes.FixedAssetsSS, NavigationBarCommands.FAOFF_WriteOff, False) AndAlso Me.Doc.DocType = DocumentType.FAOFF_WriteOffDoc Then
            With BarButtonCreateBasedOnDoc
                .Content = Core.Resources.CreateBasedOnDoc
                .KeyGesture = New System.Windows.Input.KeyGesture(System.Windows.Input.Key.Y, System.Windows.Input.ModifierKeys.Control Or System.Windows.Input.ModifierKeys.Shift)
                .Glyph = Settings.GetImage("doc_based_on_16.png", False, "")
                .LargeGlyph = Settings.GetImage("doc_based_on_32.png", False, "")
            End With

            Me.BarManager.Items.Add(BarButtonCreateBasedOnDoc)

            Me.RibbonPageGroupActions.ItemLinks.Add(Me.BarButtonCreateBasedOnDoc.CreateLink)
            Me.Ribbon.ToolbarItemLinks.Add(Me.BarButtonCreateBasedOnDoc.CreateLink)
        End If

        ' The submenu is registered with the bar manager before its link is placed on the toolbar.
        Me.BarManager.Items.Add(BarSubItemReports)
        Me.Ribbon.ToolbarItemLinks.Add(BarSubItemReports.CreateLink)
    End Sub

    ''' <summary>
    ''' Opens the fixed-asset operations report for this document; the button is enabled only after
    ''' a save.
    ''' </summary>
    Private Sub BarButtonFAOperReport_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BarButtonFAOperReport.ItemClick
        ShowDocReportByISN(NavigationBarCommands.FAByOperReport, FAMOV_MovementDoc, False)
    End Sub
    ''' <summary>
    ''' Opens the all-documents journal at this document, using its date for both ends of the range.
    ''' </summary>
    Private Sub BarButtonJumpTo_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BarButtonJumpTo.ItemClick
        JumpToDocInJournal(FAMOV_MovementDoc.ISN, FAMOV_MovementDoc.DocType, FAMOV_MovementDoc.DocDate, FAMOV_MovementDoc.DocDate, "ALLDOCUMENT")
    End Sub
    ''' <summary>
    ''' The new document is built from a stored, unchanged document. An unsaved or modified one is
    ''' saved first, and the action stops if the user declines or the save fails.
    ''' </summary>
    Private Sub BarButtonCreateBasedOnDoc_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BarButtonCreateBasedOnDoc.ItemClick
        Try
            If Not Me.Doc.StoredInDb OrElse Me.IsChanged Then
                ' No is the default answer, so pressing Enter cancels without saving.
                If MessageBox.Show(Core.Resources.ForActionMustSaveDoc, Common.CommonConst.ProgramName(), System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question, System.Windows.MessageBoxResult.No) <> System.Windows.MessageBoxResult.Yes OrElse Not Me.SaveDocument(False) Then
                    Exit Sub
                End If
            End If

            CreateNewMTInvoiceDocCommon(Me.Doc)
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    ' Save
    Protected Overrides Sub FillDocument(sr As StoreRequest)

        ' Copies the controls back into the document before storing. Fields of controls the type
        ' did not create are left as they were on the document.
        With mFAMOV_Movement
            .DocNum = BE_DocNum.Text
            ' An empty date editor stores Nothing as the document date.
            If DC_Date.EditValue IsNot Nothing Then
                .DocDate = DC_Date.EditValue.Value
            Else
                .DocDate = Nothing
            End If
            '1.Подразделение, где сейчас находится ОС
            .DepartmentOut = DD_FADepartmentOut.Code
            .ResponsePersonOutCode = DD_ResponsePersonOut.Code
            ' On a write-off the destination department and person are not written, since those
            ' controls do not exist.
            If mFAMOV_Movement.DocType <> DocumentType.FAOFF_WriteOffDoc Then  'FAOFF_WriteOff
                'Новые: кому  или в какую
                .DepartmentIn = DD_FADepartmentIn.Code
                .ResponsePersonInCode = DD_ResponsePersonIn.Code
            End If

            If .ParamAnalyticsCount <> 0 Then
                .AnalyticGroup1 = DD_AnalyticGroup1.Code
                If mFAMOV_Movement.ParamAnalyticsCount = 2 Then
                    .AnalyticGroup2 = DD_AnalyticGroup2.Code
                End If
            End If
            .Comment = CB_Comment.Text

            ' FAMoveList is rebuilt from the grid's list, so rows deleted in the grid disappear
            ' and the stored order follows the grid.
            .FAMoveList.Clear()
            For Each InvNumRow In InvNumsList
                .FAMoveList.Add(InvNumRow)
            Next

            ' Hand-edited entries replace the document's entry list. Otherwise the store request
            ' is asked to regenerate the entries from the saved data.
            If GLE_Entries.EntriesState = EntriesStates.ManualEdited Then
                'Проводки ручное изменение
                .SetNewEntryList()
                For Each row In GLE_Entries.EntriesRows
                    .AddNewEntry(row)
                Next
            Else
                'Существующие проводки
                sr.RegenerateEntries = True
            End If
        End With
    End Sub

    Protected Overrides Sub AfterStore(sr As StoreRequest, ByVal isNewDocument As Boolean)
        With mFAMOV_Movement
            ' If the saved number equals the current counter for its type after trimming, the
            ' counter moves on to the next number. A number the user typed differently, or a
            ' purchase-putting document, leaves the counter unchanged.
            Select Case mFAMOV_Movement.DocType
                Case DocumentType.FAPIO_PuttingIntoOperationDoc
                    'FAPuttingIntoOperation
                    If BOS.Params.FAPIONumber.Trim = .DocNum.Trim Then
                        BOS.Params.FAPIONumber = StringExtension.NextDocNum(.DocNum, CommonConst.gLenDocNum)
                    End If
                Case DocumentType.FAMOV_MovementDoc
                    'FAMOV_Movement
                    If BOS.Params.FAMOVNumber.Trim = .DocNum.Trim Then
                        BOS.Params.FAMOVNumber = StringExtension.NextDocNum(.DocNum, CommonConst.gLenDocNum)
                    End If
                Case DocumentType.FATMP_TemporaryDemountingDoc
                    'FATMP_TemporaryDemounting
                    If BOS.Params.FATMPNumber.Trim = .DocNum.Trim Then
                        BOS.Params.FATMPNumber = StringExtension.NextDocNum(.DocNum, CommonConst.gLenDocNum)
                    End If
                Case DocumentType.FARIO_ReturnInOperationDoc
                    'FARIO_ReturnInOperation
                    If BOS.Params.FARIONumber.Trim = .DocNum.Trim Then
                        BOS.Params.FARIONumber = StringExtension.NextDocNum(.DocNum, CommonConst.gLenDocNum)
                    End If
                Case DocumentType.FAOFF_WriteOffDoc
                    'FAOFF_WriteOff
                    If BOS.Params.FAOFFNumber.Trim = .DocNum.Trim Then
                        BOS.Params.FAOFFNumber = StringExtension.NextDocNum(.DocNum, CommonConst.gLenDocNum)
                    End If
                Case DocumentType.FAPPP_PurchasePuttingDoc
                    'FAPutIOForNewInvNum
            End Select
            ' A history record is written after every store, as OnEdit does on opening.
            WriteInHistory()

            ' The originating panel is looked up by dvpID. When it is closed, nothing is
            ' refreshed.
            Dim panel As DataViewPanel = Settings.HostingEnvironment().FindDataViewPanel(dvpID)
            If panel IsNot Nothing Then
                ' Example: with Folder nonzero and one row whose InvNumID is 42, the panel updates
                ' row 42. With none or two or more rows, it reloads the whole panel.
                If Folder = 0 Then
                    panel.Update(.ISN, True)
                Else
                    If .FAMoveList.Count = 1 Then
                        panel.Update(.FAMoveList(0).InvNumID, True)
                    Else
                        panel.Refresh(False)
                    End If
                End If
            End If
        End With

        ' Once stored, the document can be reported, jumped to and used as a base, so the three
        ' buttons are enabled.
        BarButtonFAOperReport.IsEnabled = True
        BarButtonJumpTo.IsEnabled = True
        BarButtonCreateBasedOnDoc.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Mirrors the entries control's current-row message in the status bar.
    ''' </summary>
    Private Sub GLE_Entries_WriteToStatusBarForCurrentRow(sender As Object, msg As String) Handles GLE_Entries.WriteToStatusBarForCurrentRow
        StatusBarCurrentRow.Content = msg
    End Sub

    ''' <summary>
    ''' The entries are regenerated without saving; the control reloads from the document only when
    ''' regeneration reports success.
    ''' </summary>
    Private Sub GLE_Entries_AutoGenerateEntries(sender As Object) Handles GLE_Entries.AutoGenerateEntries
        If RegenerateEntriesWithoutStore() Then
            RefreshEntriesControlFromDocument()
        End If
    End Sub

    ''' <summary>
    ''' The control gets the document's stored entries list directly, without the Clone step used in
    ''' LoadDataToControls.
    ''' </summary>
    Protected Overrides Sub RefreshEntriesControlFromDocument()
        GLE_Entries.EntriesRows = FAMOV_MovementDoc.GetStoredEntriesList
    End Sub

    ''' <summary>
    ''' Translates a document field name to the control that edits it; unknown names give Nothing.
    ''' On a write-off the destination names also give Nothing, because those controls were never
    ''' created.
    ''' </summary>
    Protected Overrides Function ControlByName(Name As String) As System.Windows.Controls.Control
        Select Case Name
            Case "Date"
                Return DC_Date
            Case "FAMoveList"
                Return InvNumGrid
            Case "FADepartmentOut"
                Return DD_FADepartmentOut
            Case "ResponsePersonOutCode"
                Return DD_ResponsePersonOut
            Case "FADepartmentIn"
                Return DD_FADepartmentIn
            Case "ResponsePersonInCode"
                Return DD_ResponsePersonIn
            Case "EntriesEngine"
                Return GLE_Entries
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Printing always uses the typed document and is always allowed.
    ''' </summary>
    Protected Overrides Sub onPrintPreview(template As QuataVik.Core.Directories.PrintTemplate, mode As PrintMode)
        PrintPreview(mFAMOV_Movement, template, mode)
    End Sub
    Protected Overrides Function AllowPrint() As Boolean
        Return True
    End Function

    Protected Overrides Function PrintTemplates() As List(Of QuataVik.Core.Directories.PrintTemplate)

        ' Print templates come from the "D" template cache, keyed by the document type, so each
        ' document type has its own template list and default.
        Return BOS.Cache.Templates("D").GetDocumentPrintTemplates(Doc.DocType, "")
    End Function

    Protected Overrides Function DefaultPrintTemplate() As QuataVik.Core.Directories.PrintTemplate
        Return BOS.Cache.Templates("D").GetDocumentDefaultPrintTemplate(Doc.DocType, "")
    End Function

#Region "Объявления переменных и элементов форм"

    ''' <summary>
    ''' Controls declared WithEvents are the ones whose events are handled above; the rest are only
    ''' read and written.
    ''' </summary>
    Private WithEvents BE_DocNum As ButtonEditExt
    Private WithEvents DC_Date As DateEditControl
    'Подразделение выбытия
    Private WithEvents DD_FADepartmentOut As DropDownControl
    'МОЛ выбытия
    Private WithEvents DD_ResponsePersonOut As DropDownControl
    'Подразделение получения
    Private WithEvents DD_FADepartmentIn As DropDownControl
    'МОЛ получения
    Private DD_ResponsePersonIn As DropDownControl
    'Аналитика
    Private WithEvents DD_AnalyticGroup1 As DropDownControl
    Private WithEvents DD_AnalyticGroup2 As DropDownControl
    'Комментарий
    Private CB_Comment As ComboBoxEditExt

    Private WithEvents BE_FinIsDepreciateCurrentState As System.Windows.Controls.Button
    Private WithEvents BE_FinIsDepreciated As System.Windows.Controls.Button
    Private WithEvents BE_FinIsNotDepreciated As System.Windows.Controls.Button

    Private WithEvents BE_TaxIsDepreciateCurrentState As System.Windows.Controls.Button
    Private WithEvents BE_TaxIsDepreciated As System.Windows.Controls.Button
    Private WithEvents BE_TaxIsNotDepreciated As System.Windows.Controls.Button

    'Форма Список «Таблица реквизитов инвентарного номера» (ИЛИ)
    Private WithEvents InvNumGrid As DocumentGridControl
    Private WithEvents InvNumTableView As TableView
    ''' <summary>
    ''' The same row objects are shared by the grid and, after FillDocument, the document's
    ''' FAMoveList.
    ''' </summary>
    Private InvNumsList As BindingList(Of FAMOV_Movement.FAMoveSpecificationRow)
    ''' <summary>
    ''' Kept so that its data view can be swapped by BindInvNumCodeColDataView and so that the
    ''' cell-change handler can recognise edits of this column.
    ''' </summary>
    Private InvNumCodeCol As DocumentGridColumn

    'Форма Таблица расчета проводок
    Private WithEvents GLE_Entries As EntriesControl

    'Параметры шаблона проводки
    Private DocParams As PatternParams

    'Лента
    'Отчеты
    Private WithEvents BarSubItemReports As BarSubItem
    Private WithEvents BarButtonFAOperReport As BarButtonItem

    Private WithEvents BarButtonJumpTo As BarButtonItem
    Private WithEvents BarButtonCreateBasedOnDoc As BarButtonItem
#End Region 'Объявления переменных и элементов форм

End Class
