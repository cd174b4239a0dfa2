' Provides one editing window for three kinds of fixed-asset document: reconstruction, revaluation
' and partial liquidation. Assigning REC_RVL_PRTDoc fixes an edit mode from the document's
' DocType. ConstructUI uses that mode to decide which depreciation and liquidation fields exist,
' and every later method checks the same mode before touching them. Values travel from the
' document into the controls through LoadDataToControls and InnerLoadFromDocument, and back
' through FillDocument before storing. DC_DateValueChanged rebuilds the asset's "old" values from
' its last recorded state whenever the date or inventory number changes, then seeds the "new"
' values from them. AfterStore advances the per-type number counter and refreshes the open list
' panel.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Core.Directories
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.WPFClient.Reports
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.EntriesEngine
Imports QuataVik.Accountant.BusinessObjects.Resources

''' <summary>
''' The document must be assigned through one of the document properties before ConstructUI runs,
''' because construction reads StoredInDb, ParamAnalyticsCount and the edit mode from it.
''' </summary>
Public Class FAREC_RVL_PRTDocumentWindow
    Inherits EntriesDocumentWindow

    ''' <summary>
    ''' Records which list the window was opened from. In OnNew, FolderPIO skips defaulting the date
    ''' to today. In AfterStore, the folder decides whether the list panel is updated by the
    ''' document ISN or by the asset's InvNumID.
    ''' </summary>
    Public Enum CardFolder As Short
        FolderDocuments
        FolderPIO
    End Enum
    Public Folder As CardFolder
    ''' <summary>
    ''' RECMode shows only useful life and balance. PRTMode adds the depreciation fields. RVLMode
    ''' adds both depreciation and liquidation fields. Controls for fields a mode lacks are never
    ''' created and stay Nothing.
    ''' </summary>
    Private Enum EditMode As Short
        RECMode
        RVLMode
        PRTMode
    End Enum
    ''' <summary>
    ''' Starts as RECMode, the enum's zero value, until a document is assigned. A DocType outside
    ''' the three handled cases leaves whatever mode was set before.
    ''' </summary>
    Private DocEditMode As EditMode

#Region "Private Variables"
    ''' <summary>
    ''' Backing field for REC_RVL_PRTDoc. Printing reads it directly.
    ''' </summary>
    Private mFAREC_RVL_PRTInner As FAREC_RVL_PRTInner
    Private WithEvents BE_DocNum As ButtonEditExt
    Private WithEvents DC_Date As DateEditControl
    Private WithEvents DD_FAInvNum As DropDownControl
    Private WithEvents DD_FADepartment As DropDownControl
    Private DD_ResponsePerson As DropDownControl
    Private WithEvents DD_AnalyticGroup1 As DropDownControl
    Private WithEvents DD_AnalyticGroup2 As DropDownControl
    Private CB_Comment As ComboBoxEditExt

    ''' <summary>
    ''' The "Old" editors are read-only displays of the asset's state on the document date. The
    ''' "New" editors hold the values the document sets. The DepSum and LiqSum editors exist only in
    ''' the modes described for EditMode.
    ''' </summary>
    Private CE_FinOldUslLife As PopupCalcEditExt
    Private CE_FinOldBalSum As PopupCalcEditExt
    Private CE_FinOldDepSum As PopupCalcEditExt
    Private CE_FinOldLiqSum As PopupCalcEditExt
    Private CE_FinNewUslLife As PopupCalcEditExt
    Private WithEvents CE_FinNewBalSum As PopupCalcEditExt
    Private CE_FinNewDepSum As PopupCalcEditExt
    Private CE_FinNewLiqSum As PopupCalcEditExt
    Private CE_TaxOldUslLife As PopupCalcEditExt
    Private CE_TaxOldBalSum As PopupCalcEditExt
    Private CE_TaxOldDepSum As PopupCalcEditExt
    Private CE_TaxOldLiqSum As PopupCalcEditExt
    Private CE_TaxNewUslLife As PopupCalcEditExt
    Private WithEvents CE_TaxNewBalSum As PopupCalcEditExt
    Private CE_TaxNewDepSum As PopupCalcEditExt
    Private CE_TaxNewLiqSum As PopupCalcEditExt

    Private WithEvents GLE_Entries As EntriesControl

    ''' <summary>
    ''' Shared with the entries control. The date and analytic-group handlers keep its ParamDate and
    ''' analytic codes in step with the header controls.
    ''' </summary>
    Private DocParams As PatternParams

    ''' <summary>
    ''' Created in AddItemsToRibbon whether or not the user has permission, so the unconditional
    ''' IsEnabled assignments elsewhere never meet Nothing.
    ''' </summary>
    Private WithEvents BarSubItemReports As DevExpress.Xpf.Bars.BarSubItem
    Private WithEvents BarButtonFAOperReport As DevExpress.Xpf.Bars.BarButtonItem
    Private WithEvents BarButtonJumpTo As DevExpress.Xpf.Bars.BarButtonItem
#End Region

    ''' <summary>
    ''' The setter derives the edit mode from DocType and also hands the same object to the base
    ''' window as Doc.
    ''' </summary>
    Public Property REC_RVL_PRTDoc As FAREC_RVL_PRTInner
        Get
            Return mFAREC_RVL_PRTInner
        End Get
        Set(value As FAREC_RVL_PRTInner)
            mFAREC_RVL_PRTInner = value
            Select Case mFAREC_RVL_PRTInner.DocType
                Case DocumentType.FAREC_ReconstructionDoc
                    DocEditMode = EditMode.RECMode
                Case DocumentType.FARVL_RevaluationDoc
                    DocEditMode = EditMode.RVLMode
                Case DocumentType.FAPRT_PartialLiquidationDoc
                    DocEditMode = EditMode.PRTMode
            End Select
            MyBase.Doc = value
        End Set
    End Property
    ''' <summary>
    ''' Casts the reloaded object to the concrete class matching the current mode. CType throws if
    ''' the reloaded object is of a different document class.
    ''' </summary>
    Protected Overrides Sub ReLoadDocument(ReLoadedDoc As PersistableObject)
        Select Case DocEditMode
            Case EditMode.RECMode
                REC_RVL_PRTDoc = CType(ReLoadedDoc, FAREC_Reconstruction)
            Case EditMode.RVLMode
                REC_RVL_PRTDoc = CType(ReLoadedDoc, FARVL_Revaluation)
            Case EditMode.PRTMode
                REC_RVL_PRTDoc = CType(ReLoadedDoc, FAPRT_PartialLiquidation)
        End Select
    End Sub
    Protected Overrides ReadOnly Property Caption As String
        Get
            Return REC_RVL_PRTDoc.Decode(True)
        End Get
    End Property
    ''' <summary>
    ''' Chooses a help topic by document type. Any other type yields an empty string.
    ''' </summary>
    Public Overrides ReadOnly Property HelpID As String
        Get
            Select Case mFAREC_RVL_PRTInner.DocType
                Case DocumentType.FAREC_ReconstructionDoc
                    Return "FixedAssets_Documents_Reconstruction"
                Case DocumentType.FARVL_RevaluationDoc
                    Return "FixedAssets_Documents_Revaluation"
                Case DocumentType.FAPRT_PartialLiquidationDoc
                    Return "FixedAssets_Documents_PartialLiquidation"
                Case Else
                    Return String.Empty
            End Select
        End Get
    End Property
    ''' <summary>
    ''' All three typed setters route through REC_RVL_PRTDoc so the edit mode is set. The following
    ''' MyBase.Doc assignment repeats what that setter already does.
    ''' </summary>
    Public WriteOnly Property FAREC_ReconstructionDoc As FAREC_Reconstruction
        Set(value As FAREC_Reconstruction)
            REC_RVL_PRTDoc = value
            MyBase.Doc = value
        End Set
    End Property
    Public WriteOnly Property FARVL_RevaluationDoc As FARVL_Revaluation
        Set(value As FARVL_Revaluation)
            REC_RVL_PRTDoc = value
            MyBase.Doc = value
        End Set
    End Property
    Public WriteOnly Property FAPRT_PartialLiquidationDoc As FAPRT_PartialLiquidation
        Set(value As FAPRT_PartialLiquidation)
            REC_RVL_PRTDoc = value
            MyBase.Doc = value
        End Set
    End Property

#Region "Construct UI"
    ''' <summary>
    ''' Builds the header, then a General tab with financial and tax old/new columns, then a
    ''' Transactions tab. Which editors are created depends on the edit mode and on
    ''' ParamAnalyticsCount.
    ''' </summary>
    Protected Overrides Sub ConstructUI()
        MyBase.ConstructUI()

        AddItemsToRibbon()

        ' A document not yet stored has nothing to report on or jump to, so both actions stay
        ' disabled until AfterStore enables them.
        If Not REC_RVL_PRTDoc.StoredInDb Then
            BarButtonFAOperReport.IsEnabled = False
            BarButtonJumpTo.IsEnabled = False
        End If

        Dim LightGrp As DevExpress.Xpf.LayoutControl.LayoutGroup = MyBase.AddLayoutGroup()

        DC_Date = AddDateControl(LightGrp, QuataVik.Core.Resources.DateWord, True)
        DC_Date.Margin = New Thickness(0, 0, 10, 0)

        BE_DocNum = AddButtonEditControl(LightGrp, QuataVik.Core.Resources.DocNumber, False, CommonConst.gLenDocNum)
        BE_DocNum.AllowMagicButton = True
        BE_DocNum.MagicToolTip = QuataVik.Core.Resources.DocNextNumbers

        ' Stored, non-draft documents list inventory numbers through FAInvNumsDataView. New, draft
        ' or deleted documents use FACardFoldersDataView built with the argument "9".
        ' BindInvNumCodeDataView makes the same choice after a save-and-new.
        Dim FAInvDV As IDataView = New FAInvNumsDataView()
        If Not REC_RVL_PRTDoc.StoredInDb OrElse REC_RVL_PRTDoc.IsDraftOrDeleted Then
            FAInvDV = New FACardFoldersDataView("9")
        End If
        DD_FAInvNum = AddDropDownControl(Nothing, BusinessObjects.Resources.Resources.FAInvNum, True, FAInvDV)
        ' Starts read-only. LoadDataToControls unlocks it for unsaved, draft or deleted documents,
        ' or when no code is set, and SetReadOnlyOnEditOnNewAfterSave may lock it again.
        DD_FAInvNum.IsReadOnly = True

        ' Department and responsible person are filled by DC_DateValueChanged from the asset's
        ' last state, never typed by the user, so both are read-only from the start.
        DD_FADepartment = AddDropDownControl(Nothing, BusinessObjects.Resources.Resources.FAWhereabouts, False,
                                             New FADepartmentsListDataView())
        DD_FADepartment.IsReadOnly = True

        DD_ResponsePerson = AddDropDownControl(Nothing, BusinessObjects.Resources.Resources.FAPersonInCharge, False,
                                               New EmployeesDataView(), True)
        DD_ResponsePerson.IsReadOnly = True

        ' The analytic drop-downs are created only when the document uses analytics: one group for
        ' a nonzero count, and the second only when the count is 2. Later code repeats these
        ' checks because the fields are otherwise Nothing.
        If REC_RVL_PRTDoc.ParamAnalyticsCount <> 0 Then
            DD_AnalyticGroup1 = AddDropDownControl(Nothing, BusinessObjects.Resources.Resources.AnalyticGroup1, False,
                                                   New AnalyticGroup1ListDataView())
            If REC_RVL_PRTDoc.ParamAnalyticsCount = 2 Then
                DD_AnalyticGroup2 = AddDropDownControl(Nothing, BusinessObjects.Resources.Resources.AnalyticGroup2, False,
                                                       New AnalyticGroup2ListDataView())
            End If
        End If

        ' Offers the captions cached under "STDCOMM" as suggestions. The combo still accepts free
        ' text up to 255 characters, and FillDocument stores its Text.
        Dim lst As List(Of CodeCaptionPairsRow) = BOS.Cache().CodeCaptionCache("STDCOMM").GetList()
        Dim comments As IEnumerable(Of String) = From row As CodeCaptionPairsRow In lst Select row.Caption
        CB_Comment = AddComboBoxControl(Nothing, QuataVik.Core.Resources.Comment, 255, False, comments)

        Dim tabControl As DevExpress.Xpf.Core.DXTabControl = AddTabControl()
        Dim General As DevExpress.Xpf.LayoutControl.LayoutGroup = AddTabedGroup(tabControl, QuataVik.Core.Resources.General)

        ' Each row holds two vertical groups side by side: the old column, whose editors carry the
        ' labels, and the new column, whose editors get empty captions.
        Dim FinRow As DevExpress.Xpf.LayoutControl.LayoutGroup = AddLayoutGroup(General, DevExpress.Xpf.LayoutControl.LayoutGroupView.GroupBox, Orientation.Horizontal, BusinessObjects.Resources.Resources.FAFinHinNorLng)
        FinRow.VerticalAlignment = VerticalAlignment.Top
        FinRow.HorizontalAlignment = HorizontalAlignment.Left

        Dim GrpOld As DevExpress.Xpf.LayoutControl.LayoutGroup = AddLayoutGroup(FinRow, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, Orientation.Vertical, BusinessObjects.Resources.Resources.FAFinancial)
        ' Old editors are skipped by Tab and cannot be edited; FillDocument still reads them back
        ' into the document.
        CE_FinOldUslLife = AddNumericControl(GrpOld, BusinessObjects.Resources.Resources.FAOgtakarJamket, False, 4, 0)
        CE_FinOldUslLife.IsTabStop = False
        CE_FinOldUslLife.IsReadOnly = True

        CE_FinOldBalSum = AddNumericControl(GrpOld, BusinessObjects.Resources.Resources.FAInitialValue, False, 16, 2)
        CE_FinOldBalSum.IsTabStop = False
        CE_FinOldBalSum.IsReadOnly = True

        ' Depreciation exists for revaluation and partial liquidation, but not for reconstruction.
        If DocEditMode <> EditMode.RECMode Then
            CE_FinOldDepSum = AddNumericControl(GrpOld, BusinessObjects.Resources.Resources.FADeprecValue, False, 16, 2)
            CE_FinOldDepSum.IsTabStop = False
            CE_FinOldDepSum.IsReadOnly = True
        End If
        ' Liquidation value exists only for revaluation.
        If DocEditMode = EditMode.RVLMode Then
            CE_FinOldLiqSum = AddNumericControl(GrpOld, BusinessObjects.Resources.Resources.LiquidationValue, False, 16, 2)
            CE_FinOldLiqSum.IsTabStop = False
            CE_FinOldLiqSum.IsReadOnly = True
        End If

        Dim GrpNew As DevExpress.Xpf.LayoutControl.LayoutGroup = AddLayoutGroup(FinRow, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, Orientation.Vertical, BusinessObjects.Resources.Resources.FAFinancial)
        ' New-column editors get names, and SetReadOnlyOnEditOnNewAfterSave decides whether they
        ' can be edited.
        CE_FinNewUslLife = AddNumericControl(GrpNew, "", False, 4, 0)
        CE_FinNewUslLife.Name = "FinNewUsLife"

        CE_FinNewBalSum = AddNumericControl(GrpNew, "", False, 16, 2)
        CE_FinNewBalSum.Name = "FinNewBalSum"

        If DocEditMode <> EditMode.RECMode Then
            CE_FinNewDepSum = AddNumericControl(GrpNew, "", False, 16, 2)
            CE_FinNewDepSum.Name = "FinNewDepSum"
        End If
        If DocEditMode = EditMode.RVLMode Then
            CE_FinNewLiqSum = AddNumericControl(GrpNew, "", False, 16, 2)
            CE_FinNewLiqSum.Name = "FinNewLiqSum"
        End If

        Dim TaxRow As DevExpress.Xpf.LayoutControl.LayoutGroup = AddLayoutGroup(General, DevExpress.Xpf.LayoutControl.LayoutGroupView.GroupBox, Orientation.Horizontal, BusinessObjects.Resources.Resources.FATaxHinNorLng)
        TaxRow.VerticalAlignment = VerticalAlignment.Top
        TaxRow.HorizontalAlignment = HorizontalAlignment.Left

        Dim GrpTaxOld As DevExpress.Xpf.LayoutControl.LayoutGroup = AddLayoutGroup(TaxRow, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, Orientation.Vertical, BusinessObjects.Resources.Resources.FATax)
        CE_TaxOldUslLife = AddNumericControl(GrpTaxOld, BusinessObjects.Resources.Resources.FAOgtakarJamket, False, 4, 0)
        CE_TaxOldUslLife.IsTabStop = False
        CE_TaxOldUslLife.IsReadOnly = True

        CE_TaxOldBalSum = AddNumericControl(GrpTaxOld, BusinessObjects.Resources.Resources.FAInitialValue, False, 16, 2)
        CE_TaxOldBalSum.IsTabStop = False
        CE_TaxOldBalSum.IsReadOnly = True

        If DocEditMode <> EditMode.RECMode Then
            CE_TaxOldDepSum = AddNumericControl(GrpTaxOld, BusinessObjects.Resources.Resources.FADeprecValue, False, 16, 2)
            CE_TaxOldDepSum.IsTabStop = False
            CE_TaxOldDepSum.IsReadOnly = True
        End If
        If DocEditMode = EditMode.RVLMode Then
            CE_TaxOldLiqSum = AddNumericControl(GrpTaxOld, BusinessObjects.Resources.Resources.LiquidationValue, False, 16, 2)
            CE_TaxOldLiqSum.IsTabStop = False
            CE_TaxOldLiqSum.IsReadOnly = True
        End If

        Dim GrpTaxNew As DevExpress.Xpf.LayoutControl.LayoutGroup = AddLayoutGroup(TaxRow, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, Orientation.Vertical, BusinessObjects.Resources.Resources.FATax)
        CE_TaxNewUslLife = AddNumericControl(GrpTaxNew, "", False, 4, 0)
        CE_TaxNewBalSum = AddNumericControl(GrpTaxNew, "", False, 16, 2)

        CE_TaxNewUslLife.Name = "TaxNewUsLife"
        CE_TaxNewBalSum.Name = "TaxNewBalSum"

        If DocEditMode <> EditMode.RECMode Then
            CE_TaxNewDepSum = AddNumericControl(GrpTaxNew, "", False, 16, 2)
            CE_TaxNewDepSum.Name = "TaxNewDepSum"
        End If
        If DocEditMode = EditMode.RVLMode Then
            CE_TaxNewLiqSum = AddNumericControl(GrpTaxNew, "", False, 16, 2)
            CE_TaxNewLiqSum.Name = "TaxNewLiqSum"
        End If

        Dim Transactions As DevExpress.Xpf.LayoutControl.LayoutGroup = AddTabedGroup(tabControl, BusinessObjects.Resources.Resources.Transactions)
        ' Automatic pattern entries are switched off. The parameters start on the hosting
        ' environment's current date, and DC_Date_EditValueChanged replaces that date later.
        GLE_Entries = AddEntriesControl(Transactions, HorizontalAlignment.Stretch, VerticalAlignment.Stretch)
        GLE_Entries.AllowPattern = False
        DocParams = New PatternParams(Settings.HostingEnvironment().CurrentDate, BOS.NCC())
        GLE_Entries.DocParams = DocParams

        MyBase.MinWidth = SizeCalculator.Width(610)
        MyBase.MinHeight = SizeCalculator.Height(530)

        ' Keying saved settings by DocType gives each of the three document kinds its own stored
        ' window settings. The key is set before RestoreSettings reads them.
        RegistryKey = REC_RVL_PRTDoc.DocType.ToString()

        MyBase.RestoreSettings(650, 550)

    End Sub
#End Region

#Region "Document Events"
    ''' <summary>
    ''' Starts a new document. The entries grid is empty, the controls are loaded from the fresh
    ''' document, and the next number comes from the per-type counter.
    ''' </summary>
    Protected Overrides Sub OnNew()
        MyBase.OnNew()

        GLE_Entries.EntriesRows = New BindingList(Of EntriesRow)

        LoadDataToControls()
        SetNextDocumentNumber()

        ' For a new document, LoadDataToControls has unlocked the inventory number. Unless the
        ' window came from FolderPIO, the date defaults to today, which raises
        ' DC_Date_EditValueChanged and recalculates.
        If Not DD_FAInvNum.IsReadOnly Then
            If Me.Folder <> CardFolder.FolderPIO Then
                DC_Date.EditValue = Settings.HostingEnvironment().CurrentDate
            End If
        End If
        ' When the document already carries today's date, the assignment above writes no new value
        ' into DC_Date. The recalculation is therefore started directly here.
        If REC_RVL_PRTDoc.DocDate = Settings.HostingEnvironment().CurrentDate Then
            DC_DateValueChanged()
        End If
    End Sub
    ''' <summary>
    ''' After a save-and-new, a fresh document of the same class replaces the stored one before the
    ''' base call. The inventory number, new values and entries are then cleared, and the fields are
    ''' unlocked.
    ''' </summary>
    Protected Overrides Sub OnNewAfterSave()

        Select Case DocEditMode
            Case EditMode.RECMode
                REC_RVL_PRTDoc = New FAREC_Reconstruction(BOS)
            Case EditMode.RVLMode
                REC_RVL_PRTDoc = New FARVL_Revaluation(BOS)
            Case EditMode.PRTMode
                REC_RVL_PRTDoc = New FAPRT_PartialLiquidation(BOS)
        End Select

        MyBase.OnNewAfterSave()
        SetNextDocumentNumber()

        DD_FAInvNum.Code = ""
        ' The new document is not stored, so this switches the inventory list back to the
        ' card-folder view.
        BindInvNumCodeDataView()

        ' New Short() is 0, matching the zero reset of the decimal editors below.
        CE_FinNewUslLife.EditValue = New Short()
        CE_FinNewBalSum.EditValue = 0D
        If DocEditMode <> EditMode.RECMode Then
            CE_FinNewDepSum.EditValue = 0D
        End If
        If DocEditMode = EditMode.RVLMode Then
            CE_FinNewLiqSum.EditValue = 0D
        End If

        CE_TaxNewUslLife.EditValue = New Short()
        CE_TaxNewBalSum.EditValue = 0D
        If DocEditMode <> EditMode.RECMode Then
            CE_TaxNewDepSum.EditValue = 0D
        End If
        If DocEditMode = EditMode.RVLMode Then
            CE_TaxNewLiqSum.EditValue = 0D
        End If

        SetReadOnlyOnEditOnNewAfterSave(False)

        GLE_Entries.EntriesRows = New BindingList(Of EntriesRow)

        BarButtonFAOperReport.IsEnabled = False
        BarButtonJumpTo.IsEnabled = False
    End Sub
    ''' <summary>
    ''' Stored, non-draft documents keep their date, inventory number and new values locked. This
    ''' call comes after LoadDataToControls, so it also relocks an inventory number that was
    ''' unlocked only because its code was empty.
    ''' </summary>
    Protected Overrides Sub OnEdit()
        MyBase.OnEdit()
        LoadDataToControls()

        SetReadOnlyOnEditOnNewAfterSave(Not REC_RVL_PRTDoc.IsDraftOrDeleted)

        Me.SetFocusOnActivation = BE_DocNum
        WriteInHistory()
    End Sub
    ''' <summary>
    ''' View mode locks every editable control. Department and responsible person need no change
    ''' because ConstructUI already made them read-only.
    ''' </summary>
    Protected Overrides Sub OnView()
        MyBase.OnView()
        LoadDataToControls()

        SetReadOnlyOnEditOnNewAfterSave(True)

        BE_DocNum.IsReadOnly = True
        If REC_RVL_PRTDoc.ParamAnalyticsCount <> 0 Then
            DD_AnalyticGroup1.IsReadOnly = True
            If REC_RVL_PRTDoc.ParamAnalyticsCount = 2 Then
                DD_AnalyticGroup2.IsReadOnly = True
            End If
        End If
        CB_Comment.IsReadOnly = True
        GLE_Entries.IsReadOnly = True
    End Sub

    ''' <summary>
    ''' The parameter means "make read-only": True locks the date, the inventory number and all
    ''' new-column editors that exist in the current mode.
    ''' </summary>
    Private Sub SetReadOnlyOnEditOnNewAfterSave(ByVal OnEdit As Boolean)
        DC_Date.IsReadOnly = OnEdit
        DD_FAInvNum.IsReadOnly = OnEdit

        CE_FinNewUslLife.IsReadOnly = OnEdit
        CE_FinNewBalSum.IsReadOnly = OnEdit
        If DocEditMode <> EditMode.RECMode Then
            CE_FinNewDepSum.IsReadOnly = OnEdit
        End If
        If DocEditMode = EditMode.RVLMode Then
            CE_FinNewLiqSum.IsReadOnly = OnEdit
        End If

        CE_TaxNewUslLife.IsReadOnly = OnEdit
        CE_TaxNewBalSum.IsReadOnly = OnEdit
        If DocEditMode <> EditMode.RECMode Then
            CE_TaxNewDepSum.IsReadOnly = OnEdit
        End If
        If DocEditMode = EditMode.RVLMode Then
            CE_TaxNewLiqSum.IsReadOnly = OnEdit
        End If
    End Sub

#End Region

#Region "Load Document"
    ''' <summary>
    ''' Copies header fields, then old/new values, into the controls. Stored entries are cloned
    ''' against MyBase.Doc, so grid edits leave the document's list alone until FillDocument writes
    ''' them back.
    ''' </summary>
    Private Sub LoadDataToControls()
        With REC_RVL_PRTDoc
            BE_DocNum.EditValue = .DocNum
            DC_Date.EditValue = .DocDate
            If .ParamAnalyticsCount <> 0 Then
                DD_AnalyticGroup1.Code = .AnalyticGroup1
                If .ParamAnalyticsCount = 2 Then
                    DD_AnalyticGroup2.Code = .AnalyticGroup2
                End If
            End If
            DD_FAInvNum.Code = .InvNumCode
            ' The inventory number becomes editable for unsaved, draft or deleted documents, or
            ' when no code is set yet.
            If Not .StoredInDb OrElse String.IsNullOrWhiteSpace(DD_FAInvNum.Code) OrElse .IsDraftOrDeleted Then
                DD_FAInvNum.IsReadOnly = False
            End If
            CB_Comment.EditValue = .Comment
            InnerLoadFromDocument()

            Dim list As List(Of EntriesRow) = New List(Of EntriesRow)()
            For Each entry As EntriesRow In .GetStoredEntriesList()
                list.Add(entry.Clone(MyBase.Doc))
            Next
            GLE_Entries.EntriesRows = list
        End With

    End Sub
    ''' <summary>
    ''' Same view choice as in ConstructUI, with True passed to either view's constructor.
    ''' </summary>
    Private Sub BindInvNumCodeDataView()
        If (Not REC_RVL_PRTDoc.StoredInDb OrElse REC_RVL_PRTDoc.IsDraftOrDeleted) Then
            DD_FAInvNum.DataView = New FACardFoldersDataView("9", True)
        Else
            DD_FAInvNum.DataView = New FAInvNumsDataView(True)
        End If
    End Sub

    ''' <summary>
    ''' Comparing string forms treats Nothing and an empty string as equal, so only a real change of
    ''' the asset triggers recalculation of the old values.
    ''' </summary>
    Private Sub DD_FAInvNum_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_FAInvNum.EditValueChanged
        If Convert.ToString(e.NewValue) <> Convert.ToString(e.OldValue) Then
            DC_DateValueChanged()
        End If
    End Sub

    ''' <summary>
    ''' Pushes department, responsible person and all old/new values from the document into the
    ''' editors, skipping those the mode lacks. DC_DateValueChanged calls it last to display what it
    ''' computed.
    ''' </summary>
    Private Sub InnerLoadFromDocument()
        With REC_RVL_PRTDoc
            DD_FADepartment.Code = .Department
            DD_ResponsePerson.Code = .ResponsePersonCode
            CE_FinOldUslLife.Value = .OldFinUslLife
            CE_FinOldBalSum.Value = .OldFinBalSum
            If DocEditMode <> EditMode.RECMode Then
                CE_FinOldDepSum.Value = .OldFinDepSum
            End If
            If DocEditMode = EditMode.RVLMode Then
                CE_FinOldLiqSum.Value = .OldFinLiqSum
            End If
            CE_FinNewUslLife.Value = .NewFinUslLife
            CE_FinNewBalSum.Value = .NewFinBalSum
            If DocEditMode <> EditMode.RECMode Then
                CE_FinNewDepSum.Value = .NewFinDepSum
            End If
            If DocEditMode = EditMode.RVLMode Then
                CE_FinNewLiqSum.Value = .NewFinLiqSum
            End If

            CE_TaxOldUslLife.Value = .OldTaxUslLife
            CE_TaxOldBalSum.Value = .OldTaxBalSum
            If DocEditMode <> EditMode.RECMode Then
                CE_TaxOldDepSum.Value = .OldTaxDepSum
            End If
            If DocEditMode = EditMode.RVLMode Then
                CE_TaxOldLiqSum.Value = .OldTaxLiqSum
            End If
            CE_TaxNewUslLife.Value = .NewTaxUslLife
            CE_TaxNewBalSum.Value = .NewTaxBalSum
            If DocEditMode <> EditMode.RECMode Then
                CE_TaxNewDepSum.Value = .NewTaxDepSum
            End If
            If DocEditMode = EditMode.RVLMode Then
                CE_TaxNewLiqSum.Value = .NewTaxLiqSum
            End If
        End With
    End Sub
#End Region

#Region "DocNum"
    ''' <summary>
    ''' Refills the number from the per-type counter and selects it, so typing replaces it at once.
    ''' </summary>
    Private Sub BE_DocNum_MagicClick() Handles BE_DocNum.MagicClick
        SetNextDocumentNumber()
        BE_DocNum.SelectAll()
    End Sub
    ''' <summary>
    ''' Each document type has its own counter in BOS.Params. AfterStore advances it when the saved
    ''' number matches it.
    ''' </summary>
    Private Sub SetNextDocumentNumber()
        Select Case REC_RVL_PRTDoc.DocType
            Case DocumentType.FAREC_ReconstructionDoc
                BE_DocNum.EditValue = BOS.Params().FARECNumber
            Case DocumentType.FARVL_RevaluationDoc
                BE_DocNum.EditValue = BOS.Params().FARVLNumber
            Case DocumentType.FAPRT_PartialLiquidationDoc
                BE_DocNum.EditValue = BOS.Params().FAPRTNumber
        End Select
    End Sub
#End Region

#Region "Date"
    ''' <summary>
    ''' Only a valid, non-empty date updates the entry parameters and recalculates the asset's
    ''' values. Clearing the date changes nothing here.
    ''' </summary>
    Private Sub DC_Date_EditValueChanged(ByVal sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DC_Date.EditValueChanged
        If DC_Date.DoValidate() Then
            If DC_Date.EditValue.HasValue Then
                DocParams.ParamDate = DC_Date.EditValue.Value
                DC_DateValueChanged()
            End If
        End If
    End Sub

    Private Sub DD_AnalyticGroup1_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_AnalyticGroup1.EditValueChanged
        DocParams.ParamAnalyticGroup1 = DD_AnalyticGroup1.Code
    End Sub
    Private Sub DD_AnalyticGroup2_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_AnalyticGroup2.EditValueChanged
        DocParams.ParamAnalyticGroup2 = DD_AnalyticGroup2.Code
    End Sub

    ''' <summary>
    ''' Runs only for unsaved documents or when the inventory number is editable. It rebuilds the
    ''' old values from the asset's last recorded state at the chosen date, then copies old into
    ''' new. A user-entered new balance is kept only while the asset stays the same.
    ''' </summary>
    Private Sub DC_DateValueChanged()
        With REC_RVL_PRTDoc
            If Not .StoredInDb OrElse Not DD_FAInvNum.IsReadOnly Then
                ' Despite its name, each flag is True when the new balance currently differs from
                ' the old one, meaning the user typed a balance. Both are taken from the controls
                ' before the old values are rebuilt.
                Dim IsEqualFinBalSum As Boolean = CE_FinOldBalSum.Value <> CE_FinNewBalSum.Value
                Dim IsEqualTaxBalSum As Boolean = CE_TaxOldBalSum.Value <> CE_TaxNewBalSum.Value

                Try
                    ' With no date entered, .Value throws, and control goes straight to the Catch
                    ' and Finally blocks.
                    Dim mDate As Date = DC_Date.EditValue.Value

                    If Not DD_FAInvNum.IsReadOnly Then
                        Dim InvNum As InvNum = New InvNum(BOS, DD_FAInvNum.Code)

                        ' Choosing a different asset discards any typed balance, so the new
                        ' balances restart from the new asset's old balances.
                        If .InvNumID <> InvNum.InvNumID Then
                            IsEqualFinBalSum = False
                            IsEqualTaxBalSum = False
                        End If

                        .InvNumID = InvNum.InvNumID
                    End If

                    ' Without a positive asset ID, no state is read and the old values stay as
                    ' they were.
                    If .InvNumID > 0 Then
                        Dim state As FAInvNumState = BOS.CS().GetFAInvNumLastState(.InvNumID)

                        ' Department and responsible person follow the asset only while the
                        ' inventory number is editable. For locked documents, the stored values
                        ' are kept.
                        If Not DD_FAInvNum.IsReadOnly Then
                            .Department = state.Department
                            ' An employee ID of -1 in the state means no responsible person. An ID
                            ' with no cached employee also yields an empty code.
                            If state.EmplIDResp = -1 Then
                                .ResponsePersonCode = ""
                            Else
                                Dim Empl As EmployeesCacheRow = BOS.Cache().Employees().GetEmployeeByID(state.EmplIDResp, True)
                                .ResponsePersonCode = If(Empl IsNot Nothing, Empl.EmployeeCode, "")
                            End If
                        End If

                        .OldFinUslLife = state.FinUslLifeRem
                        .OldFinBalSum = state.FinBalRem
                        .OldFinDepSum = state.FinFullDepRem
                        .OldFinLiqSum = state.FinLiqRem

                        .OldTaxUslLife = state.TaxUslLifeRem
                        .OldTaxBalSum = state.TaxBalRem
                        .OldTaxDepSum = state.TaxFullDepRem
                        .OldTaxLiqSum = state.TaxLiqRem

                        ' An operation may not be dated before the asset's last recorded date.
                        ' Throwing here skips the depreciation and useful-life adjustments below;
                        ' the Catch and Finally blocks still run.
                        If state.AMTLastDate > mDate Then
                            Throw New ASException(String.Format(BusinessObjects.Resources.Resources.FAOpDateOpLastDate, DD_FAInvNum.Code.Trim(), DateExtension.FormatDDMMYY(state.AMTLastDate)))
                        End If

                        ' Reconstruction has no depreciation fields. For the other types, the two
                        ' sums start at zero, and after CalcDepreciation they are added on top of
                        ' the state's accrued depreciation up to mDate.
                        If .DocType <> DocumentType.FAREC_ReconstructionDoc Then
                            Dim deprsum, taxdeprsum As Decimal
                            deprsum = 0
                            taxdeprsum = 0
                            BOS.CS().CalcDepreciation(mDate, .InvNumID, state, deprsum, taxdeprsum)
                            .OldFinDepSum = .OldFinDepSum + deprsum
                            .OldTaxDepSum = .OldTaxDepSum + taxdeprsum
                        End If

                        If state.FinIsDepreciate Then
                            ' DateDiff with "m" counts calendar month boundaries. A last
                            ' calculation on 31 January and a date of 15 April give 3, so a
                            ' remaining life of 24 becomes 21. A remaining life of 2 would go
                            ' negative and is clamped to 0.
                            Dim mDiff As Short = DateDiff("m", state.FinCalcLastDate, mDate)
                            If mDiff > 0 Then
                                If state.FinUslLifeRem - mDiff >= 0 Then
                                    .OldFinUslLife = .OldFinUslLife - mDiff
                                Else
                                    .OldFinUslLife = 0
                                End If
                            End If
                        End If
                        ' Same month-based reduction for the tax useful life, using the tax
                        ' calculation date.
                        If state.TaxIsDepreciate Then
                            Dim mDiff As Short = DateDiff("m", state.TaxCalcLastDate, mDate)
                            If mDiff > 0 Then
                                If state.TaxUslLifeRem - mDiff >= 0 Then
                                    .OldTaxUslLife = .OldTaxUslLife - mDiff
                                Else
                                    .OldTaxUslLife = 0
                                End If
                            End If
                        End If

                    End If

                Catch ex As Exception
                    ' Any failure is absorbed here. Only when the inventory number is editable and
                    ' empty are the department, person and all old values zeroed, with both
                    ' balance flags cleared. Otherwise, whatever was set before the failure stays.
                    If Not DD_FAInvNum.IsReadOnly AndAlso String.IsNullOrWhiteSpace(DD_FAInvNum.Code) Then
                        .Department = ""
                        .ResponsePersonCode = ""
                        .OldFinUslLife = 0
                        .OldFinBalSum = 0D
                        .OldFinDepSum = 0D
                        .OldFinLiqSum = 0D

                        .OldTaxUslLife = 0
                        .OldTaxBalSum = 0D
                        .OldTaxDepSum = 0D
                        .OldTaxLiqSum = 0D
                        IsEqualFinBalSum = False
                        IsEqualTaxBalSum = False
                    End If
                Finally
                    ' Always runs. New values mirror the old ones, except a balance the user typed
                    ' differently for the same asset. For example, old 1000 with typed 1200 keeps
                    ' 1200 after a date change.
                    .NewFinUslLife = .OldFinUslLife
                    If IsEqualFinBalSum Then
                        .NewFinBalSum = CE_FinNewBalSum.Value
                    Else
                        .NewFinBalSum = .OldFinBalSum
                    End If
                    .NewFinDepSum = .OldFinDepSum
                    .NewFinLiqSum = .OldFinLiqSum

                    .NewTaxUslLife = .OldTaxUslLife
                    If IsEqualTaxBalSum Then
                        .NewTaxBalSum = CE_TaxNewBalSum.Value
                    Else
                        .NewTaxBalSum = .OldTaxBalSum
                    End If
                    .NewTaxDepSum = .OldTaxDepSum
                    .NewTaxLiqSum = .OldTaxLiqSum
                    'Load from Document
                    InnerLoadFromDocument()
                End Try
            End If
        End With
    End Sub

    ''' <summary>
    ''' In revaluation and partial liquidation, while the new depreciation still equals the old, it
    ''' is scaled with the balance. Old depreciation 300 and old balance 1000 with a new balance of
    ''' 1200 give 300/1000*1200 = 360.00. Once it differs from the old value, later balance edits
    ''' leave it alone.
    ''' </summary>
    Private Sub CE_FinNewBalSum_EditValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles CE_FinNewBalSum.EditValueChanged
        If DocEditMode <> EditMode.RECMode Then
            If Not CE_FinNewBalSum.IsReadOnly Then
                If CDec(CE_FinNewDepSum.EditValue) = CDec(CE_FinOldDepSum.EditValue) Then
                    ' A zero old balance would make the Decimal division throw, so no scaling
                    ' happens then.
                    If CDec(CE_FinOldBalSum.EditValue) <> 0D Then
                        CE_FinNewDepSum.EditValue = (CDec(CE_FinOldDepSum.EditValue) / CDec(CE_FinOldBalSum.EditValue) * CDec(CE_FinNewBalSum.EditValue)).RoundAs(2)
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Tax counterpart of the financial handler above, with the same proportional rule and the same
    ''' zero-balance guard.
    ''' </summary>
    Private Sub CE_TaxNewBalSum_EditValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles CE_TaxNewBalSum.EditValueChanged
        If DocEditMode <> EditMode.RECMode Then
            If Not CE_TaxNewBalSum.IsReadOnly Then
                If CDec(CE_TaxNewDepSum.EditValue) = CDec(CE_TaxOldDepSum.EditValue) Then
                    If CDec(CE_TaxOldBalSum.EditValue) <> 0D Then
                        CE_TaxNewDepSum.EditValue = (CDec(CE_TaxOldDepSum.EditValue) / CDec(CE_TaxOldBalSum.EditValue) * CDec(CE_TaxNewBalSum.EditValue)).RoundAs(2)
                    End If
                End If
            End If
        End If
    End Sub
#End Region

#Region "Print"
    Protected Overrides Sub onPrintPreview(ByVal template As PrintTemplate, ByVal mode As PrintMode)
        PrintPreview(mFAREC_RVL_PRTInner, template, mode)
    End Sub
    ''' <summary>
    ''' Printing is offered for reconstruction and partial liquidation only; revaluation documents
    ''' are not printable from this window.
    ''' </summary>
    Protected Overrides Function AllowPrint() As Boolean
        Return Doc.DocType = DocumentType.FAREC_ReconstructionDoc OrElse Doc.DocType = DocumentType.FAPRT_PartialLiquidationDoc
    End Function
    ''' <summary>
    ''' Templates come from the "D" template cache, selected by this document's type.
    ''' </summary>
    Protected Overrides Function PrintTemplates() As List(Of PrintTemplate)
        Return BOS.Cache().Templates("D").GetDocumentPrintTemplates(mFAREC_RVL_PRTInner.DocType, "")
    End Function
    Protected Overrides Function DefaultPrintTemplate() As PrintTemplate
        Return BOS.Cache().Templates("D").GetDocumentDefaultPrintTemplate(mFAREC_RVL_PRTInner.DocType, "")
    End Function
#End Region

#Region "Document Actions"
    ''' <summary>
    ''' The reports submenu is always added to the toolbar. The operation-report and jump-to buttons
    ''' are linked only when the user has the matching permission; otherwise they exist but are
    ''' never shown.
    ''' </summary>
    Private Sub AddItemsToRibbon()
        AddRibbonPageGroupReportes()
        BarSubItemReports = New DevExpress.Xpf.Bars.BarSubItem
        With BarSubItemReports
            .Content = ""
            .Glyph = Settings.GetImage("report_16.png", False, "")
            .LargeGlyph = Settings.GetImage("report_32.png", False, "")
        End With

        BarButtonFAOperReport = New DevExpress.Xpf.Bars.BarButtonItem()
        If BOS.CSBase.AllowOperationOrView(BusinessObjects.Common.SubSystemTypes.FixedAssetsSS, BusinessObjects.NavigationBarCommands.FAByOperReport, True) Then
            With BarButtonFAOperReport
                .Content = BusinessObjects.Resources.Resources.FAReportByOper
                .Glyph = Settings.GetImage("report_16.png", False, "")
                .LargeGlyph = Settings.GetImage("report_32.png", False, "")
            End With
            ' One button gets two links: one in the reports ribbon group, and one merged into the
            ' toolbar submenu.
            RibbonPageGroupReportes.ItemLinks.Add(BarButtonFAOperReport.CreateLink)

            Dim BarLink As DevExpress.Xpf.Bars.BarItemLink = BarButtonFAOperReport.CreateLink()
            BarLink.MergeType = DevExpress.Xpf.Bars.BarItemMergeType.MergeItems
            BarSubItemReports.ItemLinks.Add(BarLink)
        End If

        BarButtonJumpTo = New DevExpress.Xpf.Bars.BarButtonItem()
        If BOS.CSBase.AllowOperationOrView(BusinessObjects.Common.SubSystemTypes.AccountantSS, BusinessObjects.NavigationBarCommands.AllDocumentsJournal, True) Then
            AddRibbonPageGroupActions()
            With BarButtonJumpTo
                .Content = QuataVik.Core.Resources.JumpTo
                .Glyph = Settings.GetImage("doc_JumpTo_16.png", False, "")
                .LargeGlyph = Settings.GetImage("doc_JumpTo_32.png", False, "")
            End With
            RibbonPageGroupActions.ItemLinks.Add(BarButtonJumpTo.CreateLink)
            Ribbon.ToolbarItemLinks.Add(BarButtonJumpTo.CreateLink)
        End If
        BarManager.Items.Add(BarSubItemReports)
        Ribbon.ToolbarItemLinks.Add(BarSubItemReports.CreateLink)
    End Sub

    Private Sub BarButtonFAOperReport_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonFAOperReport.ItemClick
        ShowDocReportByISN(NavigationBarCommands.FAByOperReport, REC_RVL_PRTDoc, False)
    End Sub
    ''' <summary>
    ''' Opens the all-documents journal on this document, using its date as both the start and end
    ''' of the range.
    ''' </summary>
    Private Sub BarButtonJumpTo_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonJumpTo.ItemClick
        JumpToDocInJournal(REC_RVL_PRTDoc.ISN, REC_RVL_PRTDoc.DocType, REC_RVL_PRTDoc.DocDate, REC_RVL_PRTDoc.DocDate, "ALLDOCUMENT")
    End Sub

#End Region

#Region "Store"
    ''' <summary>
    ''' Writes every control back into the document, including the read-only old values, and skips
    ''' fields absent in the current mode. Useful life is converted to Int16, and an empty date is
    ''' stored as Date.MinValue.
    ''' </summary>
    Protected Overrides Sub FillDocument(sr As StoreRequest)
        With REC_RVL_PRTDoc
            .InvNumCode = DD_FAInvNum.Code
            .DocNum = BE_DocNum.Text
            If DC_Date.EditValue.HasValue Then
                .DocDate = DC_Date.EditValue.Value
            Else
                .DocDate = Date.MinValue
            End If
            .Department = DD_FADepartment.Code
            .ResponsePersonCode = DD_ResponsePerson.Code
            If .ParamAnalyticsCount <> 0 Then
                .AnalyticGroup1 = DD_AnalyticGroup1.Code
                If .ParamAnalyticsCount = 2 Then
                    .AnalyticGroup2 = DD_AnalyticGroup2.Code
                End If
            End If
            .Comment = CB_Comment.Text

            .OldFinUslLife = CType(CE_FinOldUslLife.Value, Int16)
            .OldFinBalSum = CE_FinOldBalSum.Value
            If DocEditMode <> EditMode.RECMode Then
                .OldFinDepSum = CE_FinOldDepSum.Value
            End If
            If DocEditMode = EditMode.RVLMode Then
                .OldFinLiqSum = CE_FinOldLiqSum.Value
            End If
            .NewFinUslLife = CType(CE_FinNewUslLife.Value, Int16)
            .NewFinBalSum = CE_FinNewBalSum.Value
            If DocEditMode <> EditMode.RECMode Then
                .NewFinDepSum = CE_FinNewDepSum.Value
            End If
            If DocEditMode = EditMode.RVLMode Then
                .NewFinLiqSum = CE_FinNewLiqSum.Value
            End If

            .OldTaxUslLife = CType(CE_TaxOldUslLife.Value, Int16)
            .OldTaxBalSum = CE_TaxOldBalSum.Value
            If DocEditMode <> EditMode.RECMode Then
                .OldTaxDepSum = CE_TaxOldDepSum.Value
            End If
            If DocEditMode = EditMode.RVLMode Then
                .OldTaxLiqSum = CE_TaxOldLiqSum.Value
            End If
            .NewTaxUslLife = CType(CE_TaxNewUslLife.Value, Int16)
            .NewTaxBalSum = CE_TaxNewBalSum.Value
            If DocEditMode <> EditMode.RECMode Then
                .NewTaxDepSum = CE_TaxNewDepSum.Value
            End If
            If DocEditMode = EditMode.RVLMode Then
                .NewTaxLiqSum = CE_TaxNewLiqSum.Value
            End If

            ' Manually edited entries replace the document's entry list row by row. Otherwise, the
            ' store request is asked to regenerate entries from the document.
            If GLE_Entries.EntriesState = EntriesStates.ManualEdited Then
                .SetNewEntryList()
                For Each e As EntriesRow In GLE_Entries.EntriesRows
                    .AddNewEntry(e)
                Next
            Else
                sr.RegenerateEntries = True
            End If
        End With
    End Sub
    ''' <summary>
    ''' Runs after a successful store. It advances the counter, writes history, refreshes the list
    ''' panel and enables the actions that need a stored document.
    ''' </summary>
    Protected Overrides Sub AfterStore(sr As StoreRequest, isNewDocument As Boolean)
        With REC_RVL_PRTDoc
            Select Case .DocType
                Case DocumentType.FAREC_ReconstructionDoc
                    ' The counter advances only when the saved number equals its current value
                    ' after trimming. A manually typed different number leaves the counter as it
                    ' is.
                    If BOS.Params().FARECNumber.Trim() = .DocNum.Trim() Then
                        BOS.Params().FARECNumber = .DocNum.NextDocNum(CommonConst.gLenDocNum)
                    End If
                Case DocumentType.FARVL_RevaluationDoc
                    If BOS.Params().FARVLNumber.Trim() = .DocNum.Trim() Then
                        BOS.Params().FARVLNumber = .DocNum.NextDocNum(CommonConst.gLenDocNum)
                    End If
                Case DocumentType.FAPRT_PartialLiquidationDoc
                    If BOS.Params().FAPRTNumber.Trim() = .DocNum.Trim() Then
                        BOS.Params().FAPRTNumber = .DocNum.NextDocNum(CommonConst.gLenDocNum)
                    End If
            End Select

            WriteInHistory()

            Dim dp As DataViewPanel = Settings.HostingEnvironment().FindDataViewPanel(dvpID)
            If Not dp Is Nothing Then
                ' Document lists are refreshed by document ISN, while asset-card lists are
                ' refreshed by the asset's InvNumID.
                If Folder = CardFolder.FolderDocuments Then
                    dp.Update(.ISN, True)
                Else
                    dp.Update(.InvNumID, True)
                End If
            End If
        End With

        BarButtonFAOperReport.IsEnabled = True
        BarButtonJumpTo.IsEnabled = True
    End Sub
#End Region

#Region "Entries"
    Private Sub GLE_Entries_WriteToStatusBarForCurrentRow(sender As Object, msg As String) Handles GLE_Entries.WriteToStatusBarForCurrentRow
        StatusBarCurrentRow.Content = msg
    End Sub
    ''' <summary>
    ''' Regenerates entries without storing the document, then reloads the grid only if regeneration
    ''' reported success.
    ''' </summary>
    Private Sub GLE_Entries_AutoGenerateEntries(sender As Object) Handles GLE_Entries.AutoGenerateEntries
        If RegenerateEntriesWithoutStore() Then
            RefreshEntriesControlFromDocument()
        End If
    End Sub
    ''' <summary>
    ''' Shows the document's stored entries as they are, without cloning them as LoadDataToControls
    ''' does.
    ''' </summary>
    Protected Overrides Sub RefreshEntriesControlFromDocument()
        GLE_Entries.EntriesRows = REC_RVL_PRTDoc.GetStoredEntriesList()
    End Sub
#End Region

#Region "SourceControlByName"
    ''' <summary>
    ''' Maps field names to editors, using the new-column editor for each value. Unknown names
    ''' return Nothing, and so do editors not created in this mode or without analytics.
    ''' </summary>
    Protected Overrides Function ControlByName(Name As String) As Controls.Control
        Select Case Name
            Case ("Date") : Return DC_Date
            Case ("FAInvNum") : Return DD_FAInvNum
            Case ("FADepartment") : Return DD_FADepartment
            Case ("ResponsePerson") : Return DD_ResponsePerson
            Case ("AnalyticGroup1") : Return DD_AnalyticGroup1
            Case ("AnalyticGroup2") : Return DD_AnalyticGroup2

            Case ("FinUslLife") : Return CE_FinNewUslLife
            Case ("FinBalSum") : Return CE_FinNewBalSum
            Case ("FinDepSum") : Return CE_FinNewDepSum

            Case ("TaxUslLife") : Return CE_TaxNewUslLife
            Case ("TaxBalSum") : Return CE_TaxNewBalSum
            Case ("TaxDepSum") : Return CE_TaxNewDepSum

            Case ("EntriesEngine") : Return GLE_Entries

            Case Else : Return Nothing
        End Select
    End Function
#End Region

End Class
