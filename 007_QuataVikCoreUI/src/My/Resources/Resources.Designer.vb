Option Strict On
Option Explicit On


Namespace My.Resources

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "15.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("QuataVik.Core.UI.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Override the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property
        Friend ReadOnly Property All() As String
            Get
                Return ResourceManager.GetString("All", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ApplicationCannotAccessTheFile() As String
            Get
                Return ResourceManager.GetString("ApplicationCannotAccessTheFile", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Bank() As String
            Get
                Return ResourceManager.GetString("Bank", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Banks() As String
            Get
                Return ResourceManager.GetString("Banks", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property BarCode() As String
            Get
                Return ResourceManager.GetString("BarCode", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property BeginOfPeriodShort() As String
            Get
                Return ResourceManager.GetString("BeginOfPeriodShort", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CPAClassifications() As String
            Get
                Return ResourceManager.GetString("CPAClassifications", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CPACodeShort() As String
            Get
                Return ResourceManager.GetString("CPACodeShort", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CardView() As String
            Get
                Return ResourceManager.GetString("CardView", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ClearFilter() As String
            Get
                Return ResourceManager.GetString("ClearFilter", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ClearGrouping() As String
            Get
                Return ResourceManager.GetString("ClearGrouping", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ClearSort() As String
            Get
                Return ResourceManager.GetString("ClearSort", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ClearSortShort() As String
            Get
                Return ResourceManager.GetString("ClearSortShort", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Closed() As String
            Get
                Return ResourceManager.GetString("Closed", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CloudUnitedroductsCatalog() As String
            Get
                Return ResourceManager.GetString("CloudUnitedroductsCatalog", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Code() As String
            Get
                Return ResourceManager.GetString("Code", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CollapseGroups() As String
            Get
                Return ResourceManager.GetString("CollapseGroups", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Colors() As String
            Get
                Return ResourceManager.GetString("Colors", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ColumnAlreadyExists() As String
            Get
                Return ResourceManager.GetString("ColumnAlreadyExists", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CompareOpEmpty() As String
            Get
                Return ResourceManager.GetString("CompareOpEmpty", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CompareOpInvalidCondition() As String
            Get
                Return ResourceManager.GetString("CompareOpInvalidCondition", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ConfRecordDel() As String
            Get
                Return ResourceManager.GetString("ConfRecordDel", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CopiedAll() As String
            Get
                Return ResourceManager.GetString("CopiedAll", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Copy() As String
            Get
                Return ResourceManager.GetString("Copy", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CopyAll() As String
            Get
                Return ResourceManager.GetString("CopyAll", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CopyFilterString() As String
            Get
                Return ResourceManager.GetString("CopyFilterString", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Curr() As String
            Get
                Return ResourceManager.GetString("Curr", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Currencies() As String
            Get
                Return ResourceManager.GetString("Currencies", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CurrencyUnit() As String
            Get
                Return ResourceManager.GetString("CurrencyUnit", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CurrentDate() As String
            Get
                Return ResourceManager.GetString("CurrentDate", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property DataView() As String
            Get
                Return ResourceManager.GetString("DataView", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Delete() As String
            Get
                Return ResourceManager.GetString("Delete", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Description() As String
            Get
                Return ResourceManager.GetString("Description", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Documents() As String
            Get
                Return ResourceManager.GetString("Documents", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Edit() As String
            Get
                Return ResourceManager.GetString("Edit", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property EditCodeOfDirectories() As String
            Get
                Return ResourceManager.GetString("EditCodeOfDirectories", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property EndOfPeriodShort() As String
            Get
                Return ResourceManager.GetString("EndOfPeriodShort", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property EnterProductName() As String
            Get
                Return ResourceManager.GetString("EnterProductName", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property EntriesManual() As String
            Get
                Return ResourceManager.GetString("EntriesManual", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property EntriesSystemAndDraft() As String
            Get
                Return ResourceManager.GetString("EntriesSystemAndDraft", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ErrorWord() As String
            Get
                Return ResourceManager.GetString("ErrorWord", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ExpandGroups() As String
            Get
                Return ResourceManager.GetString("ExpandGroups", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ExpandLevel() As String
            Get
                Return ResourceManager.GetString("ExpandLevel", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ExpandToLevel() As String
            Get
                Return ResourceManager.GetString("ExpandToLevel", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ExploreFileFolder() As String
            Get
                Return ResourceManager.GetString("ExploreFileFolder", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Export() As String
            Get
                Return ResourceManager.GetString("Export", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ExportFile() As String
            Get
                Return ResourceManager.GetString("ExportFile", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ExportOk() As String
            Get
                Return ResourceManager.GetString("ExportOk", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ExportTo() As String
            Get
                Return ResourceManager.GetString("ExportTo", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ExportToExcel() As String
            Get
                Return ResourceManager.GetString("ExportToExcel", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ExportToWord() As String
            Get
                Return ResourceManager.GetString("ExportToWord", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ExportToXML() As String
            Get
                Return ResourceManager.GetString("ExportToXML", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Face() As String
            Get
                Return ResourceManager.GetString("Face", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FieldIsEmpty() As String
            Get
                Return ResourceManager.GetString("FieldIsEmpty", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FieldIsEmptyWithoutName() As String
            Get
                Return ResourceManager.GetString("FieldIsEmptyWithoutName", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FileExport() As String
            Get
                Return ResourceManager.GetString("FileExport", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FileNew() As String
            Get
                Return ResourceManager.GetString("FileNew", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FileSaveAs() As String
            Get
                Return ResourceManager.GetString("FileSaveAs", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Filter() As String
            Get
                Return ResourceManager.GetString("Filter", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FilterBy() As String
            Get
                Return ResourceManager.GetString("FilterBy", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FilterByCurrentValue() As String
            Get
                Return ResourceManager.GetString("FilterByCurrentValue", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FilterCondition() As String
            Get
                Return ResourceManager.GetString("FilterCondition", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FilterSelected() As String
            Get
                Return ResourceManager.GetString("FilterSelected", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Filtering() As String
            Get
                Return ResourceManager.GetString("Filtering", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Find() As String
            Get
                Return ResourceManager.GetString("Find", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FindNext() As String
            Get
                Return ResourceManager.GetString("FindNext", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FindPrevious() As String
            Get
                Return ResourceManager.GetString("FindPrevious", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FindWholeWord() As String
            Get
                Return ResourceManager.GetString("FindWholeWord", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FolderView() As String
            Get
                Return ResourceManager.GetString("FolderView", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property GridSummaryAvg() As String
            Get
                Return ResourceManager.GetString("GridSummaryAvg", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property GridSummaryCount() As String
            Get
                Return ResourceManager.GetString("GridSummaryCount", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property GridSummaryMax() As String
            Get
                Return ResourceManager.GetString("GridSummaryMax", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property GridSummaryMin() As String
            Get
                Return ResourceManager.GetString("GridSummaryMin", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property GroupByColumns() As String
            Get
                Return ResourceManager.GetString("GroupByColumns", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property GroupPanel() As String
            Get
                Return ResourceManager.GetString("GroupPanel", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Grouping() As String
            Get
                Return ResourceManager.GetString("Grouping", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Help() As String
            Get
                Return ResourceManager.GetString("Help", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property History() As String
            Get
                Return ResourceManager.GetString("History", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Home() As String
            Get
                Return ResourceManager.GetString("Home", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property IBANCODE() As String
            Get
                Return ResourceManager.GetString("IBANCODE", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property IBEndpointNotFound() As String
            Get
                Return ResourceManager.GetString("IBEndpointNotFound", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property IgnoreCase() As String
            Get
                Return ResourceManager.GetString("IgnoreCase", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ImportFile() As String
            Get
                Return ResourceManager.GetString("ImportFile", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ImportFromB2B() As String
            Get
                Return ResourceManager.GetString("ImportFromB2B", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ImportedOrUpdatedBanks() As String
            Get
                Return ResourceManager.GetString("ImportedOrUpdatedBanks", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property InvalidColumnName() As String
            Get
                Return ResourceManager.GetString("InvalidColumnName", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property InvalidTime() As String
            Get
                Return ResourceManager.GetString("InvalidTime", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property IsService() As String
            Get
                Return ResourceManager.GetString("IsService", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property IsWeight() As String
            Get
                Return ResourceManager.GetString("IsWeight", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LargeData() As String
            Get
                Return ResourceManager.GetString("LargeData", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LayoutDuplicate() As String
            Get
                Return ResourceManager.GetString("LayoutDuplicate", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LayoutLoad() As String
            Get
                Return ResourceManager.GetString("LayoutLoad", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LayoutRestoreDefault() As String
            Get
                Return ResourceManager.GetString("LayoutRestoreDefault", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LayoutTitle() As String
            Get
                Return ResourceManager.GetString("LayoutTitle", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Name() As String
            Get
                Return ResourceManager.GetString("Name", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NewAdd() As String
            Get
                Return ResourceManager.GetString("NewAdd", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NewCode() As String
            Get
                Return ResourceManager.GetString("NewCode", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NewCodeEqualToOldCode() As String
            Get
                Return ResourceManager.GetString("NewCodeEqualToOldCode", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property No() As String
            Get
                Return ResourceManager.GetString("No", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NoAttachmentsFound() As String
            Get
                Return ResourceManager.GetString("NoAttachmentsFound", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NoFound() As String
            Get
                Return ResourceManager.GetString("NoFound", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NotSelectedActorID() As String
            Get
                Return ResourceManager.GetString("NotSelectedActorID", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property OldCode() As String
            Get
                Return ResourceManager.GetString("OldCode", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Open() As String
            Get
                Return ResourceManager.GetString("Open", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property OptionsVAT() As String
            Get
                Return ResourceManager.GetString("OptionsVAT", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Parent() As String
            Get
                Return ResourceManager.GetString("Parent", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Paste() As String
            Get
                Return ResourceManager.GetString("Paste", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PreviewErrorsReportTitle() As String
            Get
                Return ResourceManager.GetString("PreviewErrorsReportTitle", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PreviewOptions() As String
            Get
                Return ResourceManager.GetString("PreviewOptions", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Print() As String
            Get
                Return ResourceManager.GetString("Print", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PrintPreview() As String
            Get
                Return ResourceManager.GetString("PrintPreview", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PrintTemplateNotFound() As String
            Get
                Return ResourceManager.GetString("PrintTemplateNotFound", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Records() As String
            Get
                Return ResourceManager.GetString("Records", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Refresh() As String
            Get
                Return ResourceManager.GetString("Refresh", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property RefreshAll() As String
            Get
                Return ResourceManager.GetString("RefreshAll", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ReportDetails() As String
            Get
                Return ResourceManager.GetString("ReportDetails", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ReportExportExcel() As String
            Get
                Return ResourceManager.GetString("ReportExportExcel", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property RowSelection() As String
            Get
                Return ResourceManager.GetString("RowSelection", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SQLCheckNetworkConfiguration() As String
            Get
                Return ResourceManager.GetString("SQLCheckNetworkConfiguration", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SQLServerCommunicationFail() As String
            Get
                Return ResourceManager.GetString("SQLServerCommunicationFail", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SWIFTCODE() As String
            Get
                Return ResourceManager.GetString("SWIFTCODE", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Save() As String
            Get
                Return ResourceManager.GetString("Save", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SearchUp() As String
            Get
                Return ResourceManager.GetString("SearchUp", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SelectAll() As String
            Get
                Return ResourceManager.GetString("SelectAll", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SelectByCondition() As String
            Get
                Return ResourceManager.GetString("SelectByCondition", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SelectColumns() As String
            Get
                Return ResourceManager.GetString("SelectColumns", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SelectMarked() As String
            Get
                Return ResourceManager.GetString("SelectMarked", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SelectRow() As String
            Get
                Return ResourceManager.GetString("SelectRow", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SelectedRows() As String
            Get
                Return ResourceManager.GetString("SelectedRows", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SelectingWord() As String
            Get
                Return ResourceManager.GetString("SelectingWord", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ShowDetails() As String
            Get
                Return ResourceManager.GetString("ShowDetails", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ShowDialog() As String
            Get
                Return ResourceManager.GetString("ShowDialog", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ShowDocumentLog() As String
            Get
                Return ResourceManager.GetString("ShowDocumentLog", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ShowFilterRow() As String
            Get
                Return ResourceManager.GetString("ShowFilterRow", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ShowSubTotals() As String
            Get
                Return ResourceManager.GetString("ShowSubTotals", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SmallChange() As String
            Get
                Return ResourceManager.GetString("SmallChange", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Sphere() As String
            Get
                Return ResourceManager.GetString("Sphere", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property StatusRows() As String
            Get
                Return ResourceManager.GetString("StatusRows", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property StatusSelectedRows() As String
            Get
                Return ResourceManager.GetString("StatusSelectedRows", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property System() As String
            Get
                Return ResourceManager.GetString("System", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Total() As String
            Get
                Return ResourceManager.GetString("Total", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property TreeView() As String
            Get
                Return ResourceManager.GetString("TreeView", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property UnSelectByCondition() As String
            Get
                Return ResourceManager.GetString("UnSelectByCondition", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property UnitedProductsDirectory() As String
            Get
                Return ResourceManager.GetString("UnitedProductsDirectory", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property UserCanntRemoveAMD() As String
            Get
                Return ResourceManager.GetString("UserCanntRemoveAMD", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ValidateWrongPeriod() As String
            Get
                Return ResourceManager.GetString("ValidateWrongPeriod", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ValueIsNegative() As String
            Get
                Return ResourceManager.GetString("ValueIsNegative", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property View() As String
            Get
                Return ResourceManager.GetString("View", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ViewDetails() As String
            Get
                Return ResourceManager.GetString("ViewDetails", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ViewMoreDetails() As String
            Get
                Return ResourceManager.GetString("ViewMoreDetails", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ViewTrans() As String
            Get
                Return ResourceManager.GetString("ViewTrans", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WrongDatePeriod() As String
            Get
                Return ResourceManager.GetString("WrongDatePeriod", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property XmlSchemaValidationError() As String
            Get
                Return ResourceManager.GetString("XmlSchemaValidationError", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Yes() As String
            Get
                Return ResourceManager.GetString("Yes", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
