Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

''' <summary>
''' Receives the row object the menu command was invoked for.
''' </summary>
Public Delegate Sub ContextMenuFunction(ByVal RowInfo As Object)

''' <summary>
''' Defines the contract possessed by classes that can be opened in Dataviews:
''' For example The Documents
''' </summary>
Public Interface IDataView

    ''' <summary>
    ''' THE Unique Technical Name of the View
    ''' </summary>
    ReadOnly Property Name() As String

    ''' <summary>
    ''' THE HelpID of the View
    ''' </summary>
    ReadOnly Property HelpID() As String

    ''' <summary>
    ''' The Display Caption Of this View
    ''' </summary>
    Function Caption() As String

    ''' <summary>
    ''' A Text Containing the Exact Content of the Caption just above the data grid in Dataview Panel
    ''' </summary>
    Function ReportTitle() As String

    ''' <summary>
    ''' A Text Containing the Detailed Description of Caption
    ''' </summary>
    Function CaptionToolTip() As String

    ''' <summary>
    ''' A String that is taken into account when executing the data provider within Filtered mode
    ''' </summary>
    Property FilterString As String

    ''' <summary>
    ''' Retrieves the ToolTip for the buttons of this view.
    ''' the Buttons may have a tooltip that may be customized per view
    ''' </summary>
    ''' <param name="sender">Identifies the sender Object</param>
    Function GetButtonsToolTip(ByVal sender As Object) As ToolTip


    ''' <summary>
    ''' Is called when Magnetic Card Data is scanned
    ''' Magnetic Data may contain Card number and Credentials
    ''' </summary>
    Sub OnMagneticCardReader(ByVal MCRData As String)

    ''' <summary>
    ''' Is called when Scanner data is read by scanner plug in
    ''' </summary>
    Sub OnScanner(ByVal ScannerData As String)


    ''' <summary>
    ''' Applies the Params, columns, Sort Order, Groupings Defined for Default DataView
    ''' </summary>
    Sub ApplyDefaultDataViewDefinition()


    ''' <summary>
    ''' Apply Datayview parameters to data shown. Only Non Date parameters will be processed
    ''' </summary>
    Sub ApplyDataViewDefinitionParameters()


    ''' <summary>
    ''' Defines the grouping of Dataviews
    ''' </summary>
    ReadOnly Property DataViewGroup() As String

    ''' <summary>
    ''' Apply the Param, columns, Sort Order, Groupings defined for the given DataView (If dvd is Nothing, then default)
    ''' </summary>
    ''' <param name="dvd">Dataview to use (Nothing if Default)</param>
    Sub ApplyDataViewDefinition(ByVal dvd As Core.MetaData.DataViewDefinition)

    ''' <summary>
    ''' Applies the data view specific Filter and Sort settings 
    ''' </summary>
    Sub ApplySettings(ByVal dvs As DataViewSettings)

    ''' <summary>
    ''' Dataview definition used in the active Control
    ''' </summary>
    ReadOnly Property DVD() As Core.MetaData.DataViewDefinition

    ''' <summary>
    ''' The data that populates the view (task list)
    ''' </summary>
    ReadOnly Property Data() As IBindingList

    ''' <summary>
    ''' Called just before data load 
    ''' </summary>
    Sub BeforeLoadData(ByVal dvp As DataViewPanel)
    ''' <summary>
    ''' Overload of the hook above that takes a GridControl instead of a DataViewPanel.
    ''' </summary>
    Sub BeforeLoadData(ByVal grid As DevExpress.Xpf.Grid.GridControl)

    ''' <summary>
    ''' Initiates Data Loading
    ''' </summary>
    Sub LoadData()


    ''' <summary>
    ''' Called just after Data were loaded
    ''' </summary>
    Sub AfterLoadData(ByVal dvp As DataViewPanel)
    ''' <summary>
    ''' Overload of the hook above that takes a GridControl instead of a DataViewPanel.
    ''' </summary>
    Sub AfterLoadData(ByVal grid As DevExpress.Xpf.Grid.GridControl)


    ''' <summary>
    ''' Passed List is filled by Data this View can Show
    ''' </summary>
    Sub FillData(ByVal filledList As Object)

    ''' <summary>
    ''' Executes Datayview SQL and finds Keys with matching specified condition
    ''' </summary>
    Function MatchedRows(ByVal key As Object) As List(Of Object)

    ''' <summary>
    ''' Sticks the list of row in the same specified dataview layer
    ''' </summary>
    Function LoadUpdatedRows(ByVal key As Object, ByVal dvp As DataViewPanel) As Integer

    ''' <summary>
    ''' Executes the data provider
    ''' </summary>
    ''' <param name="callback">An Method to be called when any row is Processed</param>
    ''' <returns>A grouped List of Rows if groupings present in DataviewDefinition, else a Flat list</returns>
    Function ExecuteDataProvider(ByVal callback As RowProcessedCallback) As Object

    ''' <summary>
    ''' Cancels the SQL execution pending
    ''' </summary>
    Sub CancelSQLExecution()

    ''' <summary>
    ''' Collection of columns
    ''' </summary>
    ReadOnly Property Columns() As DataViewColumnsCollection

    ''' <summary>
    ''' Allows two or more lines in column headers
    ''' </summary>
    Property ColHeadersIn2Lines() As Boolean

    ''' <summary>
    ''' Potential Columns that can be added to a current datayview
    ''' if Empty, Customization is not allowed
    ''' </summary>
    ReadOnly Property PotentiallyColumns() As List(Of DataViewColumn)

    ''' <summary>
    ''' Allows Change Column Sorting
    ''' </summary>
    ReadOnly Property AllowChangeSorting() As Boolean

    ''' <summary>
    ''' Allows Change Grouping
    ''' </summary>
    ReadOnly Property AllowChangeGrouping() As Boolean

    ''' <summary>
    ''' Gets the Type of Data represented here
    ''' </summary>
    Function GetColumnType(ByVal propertyName As String) As DataColumnType

    ''' <summary>
    ''' Gets the Property Info
    ''' </summary>
    Function GetPropertyInfo(ByVal propertyName As String) As Reflection.PropertyInfo

    ''' <summary>
    ''' Datayview Parameters Effective
    ''' </summary>
    ReadOnly Property Parameters() As Dictionary(Of String, DataViewParameter)

    ''' <summary>
    ''' Object Type showed by this Dataview
    ''' </summary>
    ReadOnly Property RowType() As Type

    ''' <summary>
    ''' The data schema (columns and orders) associated with an type instance
    ''' </summary>
    Function RowSchema() As Core.MetaData.ExtendableRowSchema


    ''' <summary>
    ''' Allows User to add a New Row
    ''' </summary>
    ReadOnly Property AllowAdd() As Boolean

    ''' <summary>
    ''' Allows User to Modify a row
    ''' </summary>
    ReadOnly Property AllowEdit() As Boolean

    ''' <summary>
    ''' Allows User to View a row
    ''' </summary>
    ReadOnly Property AllowView() As Boolean

    ''' <summary>
    ''' Allows User to Delete a row
    ''' </summary>
    ReadOnly Property AllowDelete() As Boolean

    ''' <summary>
    ''' Allows User to create a copy of Item
    ''' </summary>
    ReadOnly Property AllowCreateCopy() As Boolean

    ''' <summary>
    ''' Allows User to Preview
    ''' </summary>
    ReadOnly Property AllowPreview() As Boolean

    ''' <summary>
    ''' Allows Exporting to Excel
    ''' </summary>
    ReadOnly Property AllowExport() As Boolean


    ''' <summary>
    ''' Allows Document History Related to The document
    ''' </summary>
    ReadOnly Property AllowDocumentHistory() As Boolean

    ''' <summary>
    ''' Retrieves whether this DataView Requires a rather long Time to Load data
    ''' </summary>
    ReadOnly Property LoadingIndication() As LoadIndication

    ''' <summary>
    ''' Specifies whether this View is eligible to be shown in a popup Data Window
    ''' </summary>
    ReadOnly Property DialogSupported() As Boolean

    ''' <summary>
    ''' Specifies a delay in MS before searching in Filtered Mode
    ''' </summary>
    ReadOnly Property SearchDelay() As Integer

    ''' <summary>
    ''' Specifies the Image that should be shown in this View Header
    ''' </summary>
    Property HeaderImage() As ImageSource

    ''' <summary>
    ''' Specifies the Conditional Formattings that should be applied on Rows displayed in this View
    ''' </summary>
    Property ConditionalFormattingList() As List(Of AsFormatting)

#Region "Functions Implementations"

    ''' <summary>
    ''' Executes when A Addnew Action Occurs
    ''' </summary>
    Sub Add()

    ''' <summary>
    ''' Executes when A Modify Action Occurs
    ''' </summary>
    Sub Edit()
    ''' <summary>
    ''' Executes when A View Action Occurs
    ''' </summary>
    Sub View()

    ''' <summary>
    ''' Executes when A Delete Action Occurs
    ''' </summary>
    Sub Delete()

    ''' <summary>
    ''' Executes when A CreateCopy Action Occurs
    ''' </summary>
    Sub CreateCopy()

    ''' <summary>
    ''' Executes when An Action to View Related Documents Occurs
    ''' </summary>
    Sub DocumentHistory()

    ''' <summary>
    ''' Executes when an Action Preview Occurs
    ''' </summary>
    Function Preview(Optional ByVal RowHandle As Integer = -1, Optional ByVal Template As Core.Directories.PrintTemplate = Nothing) As Object

    ''' <summary>
    ''' Retrieves the Preview Descriptor to be passed to Preview Implementor
    ''' </summary>
    Function PreviewDescriptor() As DataViewPrintDescriptor

    ''' <summary>
    ''' Should Prepare all ExchangeBase Objects
    ''' </summary>
    ''' <param name="rowObject">Represents one Row passed</param>
    ''' <returns>Array containes ExchangeBase Objects</returns>
    Function PrepareToExport(ByVal rowObject As Object) As Exchange.ExchangeBase()

    ''' <summary>
    ''' PanelRibbon
    ''' </summary>
    ReadOnly Property PanelRibbon As AsRibbon

    ''' <summary>
    ''' Context Ribbon
    ''' </summary>
    ReadOnly Property ContextRibbon As AsRibbon

    ''' <summary>
    ''' Initialize Context Ribbon Companents
    ''' </summary>
    Sub InitContextFunctions()

    ''' <summary>
    ''' Creates the main ribbon elements
    ''' </summary>
    Sub InitPanelRibbonFunctions()

    ''' <summary>
    ''' Defines a Function that will be executed on Click
    ''' </summary>
    Function GetDefaultFunction() As String

    ''' <summary>
    ''' Shows a modal dialog
    ''' </summary>
    Function ShowDialog(ByVal UseParamValues As Boolean, ByVal IsRefreshMode As Boolean) As Boolean

    ''' <summary>
    ''' Shows a dialog where any form based progress may be shown
    ''' </summary>
    Sub ShowProgressWindow(ByVal dvp As DataViewPanel)

    ''' <summary>
    ''' Show Tranactions
    ''' </summary>
    Sub ShowTransactions(ByVal ShowAtRight As Boolean)

    Function CreateTransactionsControl() As Windows.Controls.Control
    ReadOnly Property AllowShowTransactions As Boolean
    ReadOnly Property ShowTransactionsOnOpen As Boolean
    ReadOnly Property TransactionsPanelCaption As String
    ReadOnly Property TransactionsControlDefaultPosition As String
    ''' <summary>
    ''' Both sizes are returned through the ByRef arguments.
    ''' </summary>
    Sub SetTransactionsPanelsDefaultSize(ByRef TotalsPanelHeight As Double, ByRef TotalsPanelRightWidth As Double)
    ''' <summary>
    ''' The caption and both images are returned through the ByRef arguments.
    ''' </summary>
    Sub TransactionsPanelRibbonSettings(ByRef RibbonCommandCaption As String, ByRef SmallImage As ImageSource, ByRef LargeImage As ImageSource)

#End Region

    ''' <summary>
    ''' lEKSIKONI
    ''' </summary>
    Function ValueMemberLength() As Short
    ''' <summary>
    ''' Besides the result, Comment and RealValue are returned through ByRef arguments.
    ''' </summary>
    Function Validate(ByVal Value As String, ByRef Comment As String, ByRef RealValue As String) As Boolean
    Function ValueMember(ByVal Index As Integer) As String
    Function CommentMember(ByVal Index As Integer) As String
    Function KeyMember(ByVal Index As Integer) As Object
    ''' <summary>
    ''' Value and Comment are ByRef, so the added entry can be written back to the caller.
    ''' </summary>
    Function AddNew(ByRef Value As String, ByRef Comment As String, ByVal Owner As Window, ByVal Top As Double, ByVal Left As Double) As Boolean
    ''' <summary>
    ''' Value and Comment are ByRef, so the chosen entry can be written back to the caller.
    ''' </summary>
    Function FilteredSearch(ByRef Value As String, ByRef Comment As String, ByVal Owner As Window, ByVal Top As Double, ByVal Left As Double) As Boolean
    ''' <summary>
    ''' Value and Comment are ByRef, so the edited entry can be written back to the caller.
    ''' </summary>
    Function Edit(ByRef Value As String, ByRef Comment As String, ByVal Owner As Window, ByVal Top As Double, ByVal Left As Double) As Boolean
    Function GetRowByValue(ByVal Value As String) As Object
    ''' <summary>
    ''' What the drop-down editors offer for this view: adding or editing an entry, a filtered
    ''' search, and a key member beside the value.
    ''' </summary>
    ReadOnly Property AddNewSupported() As Boolean
    ReadOnly Property AddNewEnabled() As Boolean
    ReadOnly Property EditSupported() As Boolean
    ReadOnly Property EditEnabled() As Boolean
    ReadOnly Property FilteredSearchSupported() As Boolean
    ReadOnly Property FilteredSearchEnabled() As Boolean
    ReadOnly Property KeyMemberSupported() As Boolean
    Function GetKeyValuesDict() As Dictionary(Of String, String)
    Function ValuesList() As List(Of String)

    Function CardViewAllowed() As Boolean

    Function GetCardTemplate() As DataTemplate
    Function GetCardPrintTemplate() As DataTemplate
    Function GetCardHeaderTemplate() As DataTemplate
    Function GetImageForPrinting(ByVal ColName As String, ByVal Row As Object) As Byte()


    ''' <summary>
    ''' SetIsDefault is ByRef and can be set by the implementation in addition to the result.
    ''' </summary>
    Function TreeViewAllowed(ByRef SetIsDefault As Boolean) As Boolean
    Function ShowExpanded() As Boolean
    Function KeyFieldName() As String
    Function ParentFieldName() As String
    Function IsLeafFieldName() As String

End Interface

''' <summary>
''' The contract the report template uses. PrintAsInfo gates the attribution and date lines,
''' CompanyName is passed to PrintAsInfo before printing, and calculated fields and their values
''' come from here.
''' </summary>
Public Interface IDocumentPrint
    ''' <summary>
    ''' The template reports this value through its own DocType property.
    ''' </summary>
    Property DocType As Byte
    ReadOnly Property CompanyName As String
    ''' <summary>
    ''' Called whenever a calculated field is evaluated. source is the report's current DataSource
    ''' and Code is the field's Name.
    ''' </summary>
    Function GetExtensionValue(ByVal source As Object, ByVal Code As String) As Object
    ''' <summary>
    ''' Each entry becomes a calculated field in the designer. Nothing or an empty list adds none.
    ''' </summary>
    Function GetCalculatedFieldsInfo() As List(Of Core.MetaData.CalculatedFieldInfo)
    ''' <summary>
    ''' Returns the designer's data source. The template passes DisplayName in empty and ignores
    ''' what comes back.
    ''' </summary>
    Function InitDesignerByDocumentType(ByRef DisplayName As String) As Object
    ''' <summary>
    ''' RepType is ByRef. The template always passes 0 and keeps whatever the implementation writes
    ''' back. The result becomes the report's data source.
    ''' </summary>
    Function InitByReportType(ByRef RepType As Byte, Optional ByVal source As Object = Nothing) As Object
    ''' <summary>
    ''' DataSource is an output. The template assigns it to the report, and the returned string is
    ''' handed back to the template's caller.
    ''' </summary>
    Function InitByDocumentType(Optional ByVal source As Object = Nothing, Optional ByRef DataSource As Object = Nothing) As String
    ''' <summary>
    ''' When False, the template prints neither the attribution line nor the print date.
    ''' </summary>
    ReadOnly Property PrintAsInfo As Boolean
End Interface

Public Enum FindDirection
    ''' <summary>
    ''' The found row will be higher than the currently selected one
    ''' </summary>
    Forward
    ''' <summary>
    ''' The found row will be below the currently selected one
    ''' </summary>
    Back
End Enum

''' <summary>
''' Stored as Short with implicit values 0 to 3 in declaration order. Reordering the members changes
''' their numbers.
''' </summary>
Public Enum ChartType As Short
    Bars2d
    Lines
    Pie3D
    Pie2D
End Enum
