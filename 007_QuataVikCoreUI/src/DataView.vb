' Provides a generic base for grid data views whose rows of type T come from a data provider tied
' to a business-object server of type B, with overridable defaults for most IDataView members.
' Rows sit in a BindingList that LoadData, FillData and LoadUpdatedRows rebuild or patch.
' ShowBrowser drives opening: BeforeLoadData, an optional synchronous load, panel binding and
' docking, then either a cursor reset or a deferred progress window after which AfterLoadData
' runs. A stored data view definition can replace or extend Columns and the provider's row schema,
' and ApplySettings then reorders, trims, sorts and groups those columns from saved settings.
' Parameters registered through AddParameter feed both ComposeTitle and the schema's parameter
' dictionary, and lookup members reload lazily when nothing is loaded yet or the provider reports
' the cached timestamp stale.
Option Strict On
Option Explicit On

Imports DevExpress.Xpf.Grid
Imports QuataVik.Core.Directories
Imports DevExpress.Xpf.Map
Imports QuataVik.Core.Exchange

''' <summary> 
''' Generic version of IDataView interface 
''' </summary> 
''' <typeparam name="T">Row data type</typeparam> 
''' <typeparam name="B">Business object server class type</typeparam>
''' <remarks> 
''' This class provides base implementation for majority of IDataView methods,
''' the data view classes shold inherit from this class instead of implementing the 
''' IDataView interface directly .
''' </remarks> 
Public MustInherit Class DataView(Of T, B As BusinessObjectsServerBase)
    Implements IDataView

    Private _FilterString As String
    ''' <summary>
    ''' Grid filter expression; ApplySettings overwrites it with the saved settings' filter every
    ''' time it runs, even when that saved filter is blank.
    ''' </summary>
    Public Property FilterString As String Implements IDataView.FilterString
        Get
            Return _FilterString
        End Get
        Set(ByVal value As String)
            _FilterString = value
        End Set
    End Property

    Public Property HeaderImage As System.Windows.Media.ImageSource Implements IDataView.HeaderImage
    ''' <summary>
    ''' Exposes MyPanelRibbon, which the base class never assigns, so it stays Nothing unless
    ''' derived code such as an InitPanelRibbonFunctions override fills it.
    ''' </summary>
    Public ReadOnly Property PanelRibbon As AsRibbon Implements IDataView.PanelRibbon
        Get
            Return MyPanelRibbon
        End Get
    End Property

    Protected Overridable Function GetDefaultFunction() As String Implements IDataView.GetDefaultFunction
        Return ""
    End Function

    ''' <summary>
    ''' Keyed by the trimmed parameter name. The order these entries are enumerated in sets both the
    ''' order of the lines ComposeTitle writes and the order values are copied into the schema
    ''' parameters.
    ''' </summary>
    Protected ReadOnly Parameters As New Dictionary(Of String, DataViewParameter)

    ''' <summary>
    ''' Backs AllowOperation and starts True.
    ''' </summary>
    Private mAllowOperation As Boolean = True

    ''' <summary>
    ''' The view's active column list. ApplyDataViewDefinition and ApplySettings rebuild and reorder
    ''' it in place, and GetColumnType caches inferred types on its entries.
    ''' </summary>
    Public ReadOnly Columns As New DataViewColumnsCollection

    Public MustOverride ReadOnly Property Name As String Implements IDataView.Name

    ''' <summary> 
    ''' Returns browser Caption , is overrided in all browsers
    ''' </summary>
    Public MustOverride Function Caption() As String Implements IDataView.Caption

    Public Overridable ReadOnly Property HelpID As String Implements IDataView.HelpID
        Get
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' Defaults to ComposeTitle, so a report header carries the caption plus one line per flagged
    ''' parameter.
    ''' </summary>
    Public Overridable Function ReportTitle() As String Implements IDataView.ReportTitle
        Return ComposeTitle()
    End Function

    ''' <summary>
    ''' Defaults to the plain caption. ComposeTitle starts from this value, so overriding it also
    ''' changes the first line of the report title.
    ''' </summary>
    Public Overridable Function CaptionToolTip() As String Implements IDataView.CaptionToolTip
        Return Caption()
    End Function

    ''' <summary>
    ''' Builds a multi-line title: the tooltip caption first, then for each parameter flagged
    ''' IncludeCaptionToolTip a new line of three spaces, the caption, two spaces, a dash and the
    ''' rendered value. For example, a parameter captioned Branch with string value 12 and no linked
    ''' view adds the line '   Branch  - "12"'.
    ''' </summary>
    Public Function ComposeTitle() As String
        Dim sb As New System.Text.StringBuilder()
        sb.Append(CaptionToolTip())
        For Each param As DataViewParameter In Parameters.Values
            If param.IncludeCaptionToolTip Then
                sb.AppendLine()
                sb.Append(Space(3))
                sb.Append(param.Caption)
                sb.Append("  - ")
                ' A string value that is blank means no restriction and renders as the All
                ' resource. Otherwise the linked view's key-to-description dictionary is tried
                ' first, and the quoted raw value is the fallback when there is no linked view, no
                ' dictionary or no matching key.
                If TypeOf param.Value Is String Then
                    If String.IsNullOrWhiteSpace(param.Value.ToString()) Then
                        sb.Append(My.Resources.All)
                    Else
                        If IsNothing(param.DataView) Then
                            sb.Append("""").Append(param.Value.ToString()).Append("""")
                        Else
                            ' The linked view returns Nothing here unless its provider enables the
                            ' key-values dictionary, hence the null check before ContainsKey.
                            Dim KeyValuesDict = param.DataView.GetKeyValuesDict
                            If KeyValuesDict IsNot Nothing AndAlso KeyValuesDict.ContainsKey(param.Value.ToString) Then
                                sb.Append(KeyValuesDict(param.Value.ToString))
                            Else
                                sb.Append("""").Append(param.Value.ToString()).Append("""")
                            End If
                        End If
                    End If
                Else
                    ' Nothing is not TypeOf String, so a null string parameter lands here rather
                    ' than in the blank-string branch. A null value on a parameter formatted
                    ' dd/MM/yy or dd/MM/yyyy reads as the empty-comparison resource; any other
                    ' null value reads as All.
                    If IsNothing(param.Value) Then
                        If param.Format.Inlist({"dd/MM/yy", "dd/MM/yyyy"}) Then
                            sb.Append(My.Resources.CompareOpEmpty)
                        Else
                            sb.Append(My.Resources.All)
                        End If
                    Else
                        ' With no format, Booleans render as the Yes or No resources and other
                        ' values through ToString. With a format, VB Format applies it; for
                        ' example, a date with dd/MM/yyyy prints the day, month and four-digit
                        ' year separated by slashes.
                        If String.IsNullOrWhiteSpace(param.Format) Then
                            If TypeOf param.Value Is Boolean Then
                                If CBool(param.Value) Then
                                    sb.Append(My.Resources.Yes)
                                Else
                                    sb.Append(My.Resources.No)
                                End If
                            Else
                                sb.Append(param.Value.ToString)
                            End If
                        Else
                            sb.Append(Format(param.Value, param.Format))
                        End If
                    End If
                End If
            End If
        Next
        Return sb.ToString
    End Function

    Public Overridable Function ToolTipContent(ByVal sender As Object) As Windows.Controls.ToolTip Implements IDataView.GetButtonsToolTip
        Return Nothing
    End Function

    Public Overridable Function GetImageForPrinting(ByVal ColName As String, ByVal Row As Object) As Byte() Implements IDataView.GetImageForPrinting
        Return Nothing
    End Function

    ''' <summary>
    ''' The row store behind IDataView.Data. LoadData can swap in a new instance, so anything still
    ''' holding the old reference keeps the cleared list instead of the new rows.
    ''' </summary>
    Protected Property Data As New ComponentModel.BindingList(Of T)
    ''' <summary>
    ''' Must be assigned before loading, lookup, schema or definition calls, since those members
    ''' dereference it without checking for Nothing.
    ''' </summary>
    Public Property DataProvider As DataProviderBase(Of T, B)

    Public Property ColHeadersIn2Lines As Boolean Implements IDataView.ColHeadersIn2Lines
    Public Property ConditionalFormattingList As List(Of AsFormatting) Implements IDataView.ConditionalFormattingList
    ''' <summary>
    ''' Set by LoadData and FillData. Together with CachedTS it decides whether Validate,
    ''' GetRowByValue and ValuesList must reload first.
    ''' </summary>
    Protected Property DataLoadedAtLeastOnce As Boolean = False
    ''' <summary>
    ''' The provider's fill timestamp, captured after each load and handed back to ReloadRequired to
    ''' detect stale data.
    ''' </summary>
    Protected Property CachedTS As Byte()
    ''' <summary>
    ''' Empty by default, which makes ApplyDefaultDataViewDefinition do nothing. When set, it also
    ''' prefixes the schema's extension name in ApplyDataViewDefinition.
    ''' </summary>
    Public Overridable ReadOnly Property DataViewGroup As String Implements IDataView.DataViewGroup
        Get
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Pushes the collection's default sort and grouping onto the panel, each only when the panel
    ''' is not already sorted or grouped, so a layout already on the panel is not overwritten. In
    ''' each group list the first column is passed False and later ones True; for example, [Region,
    ''' City] yields GroupBy(Region, False) then GroupBy(City, True).
    ''' </summary>
    Protected Overridable Sub BeforeLoadData(dvp As DataViewPanel) Implements IDataView.BeforeLoadData
        With dvp
            If Not .IsSorted AndAlso Columns.SortOrder.Count > 0 Then
                For Each sortSetting As DataViewColumnSorting In Columns.SortOrder
                    .ColumnSortOrder(sortSetting.Column.Name) = If(sortSetting.Descending, DevExpress.Data.ColumnSortOrder.Descending, DevExpress.Data.ColumnSortOrder.Ascending)
                Next
            End If
            If Not .IsGrouped AndAlso Columns.GroupBy.Count > 0 Then
                For Each groupColl As List(Of DataViewColumn) In Columns.GroupBy
                    ' Null group lists are skipped rather than causing an exception.
                    If groupColl IsNot Nothing Then
                        For gIndex = 0 To groupColl.Count - 1
                            If gIndex = 0 Then
                                .GroupBy(groupColl(gIndex).Name, False)
                            Else
                                .GroupBy(groupColl(gIndex).Name, True)
                            End If
                        Next
                    End If
                Next
            End If
        End With
    End Sub

    ''' <summary>
    ''' Unlike the panel overload, this one applies sorting whether or not the grid is already
    ''' sorted, and it never applies grouping.
    ''' </summary>
    Protected Overridable Sub BeforeLoadData(grid As GridControl) Implements IDataView.BeforeLoadData
        If Columns.SortOrder.Count > 0 Then
            For Each sortSetting As DataViewColumnSorting In Columns.SortOrder
                ColumnSortOrder(grid, sortSetting.Column.Name) = If(sortSetting.Descending, DevExpress.Data.ColumnSortOrder.Descending, DevExpress.Data.ColumnSortOrder.Ascending)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Matches the grid column Name case-insensitively and sets only the first match. An unknown
    ''' name is silently ignored.
    ''' </summary>
    Protected Default WriteOnly Property ColumnSortOrder(grid As GridControl, ByVal columnName As String) As DevExpress.Data.ColumnSortOrder
        Set(value As DevExpress.Data.ColumnSortOrder)
            For Each gridCol As GridColumn In grid.Columns
                If gridCol.Name.ToUpper = columnName.ToUpper Then
                    gridCol.SortOrder = value
                    Return
                End If
            Next
        End Set
    End Property

    ''' <summary>
    ''' The getter returns False for a name no grid column has. The setter acts only when the grid's
    ''' view is a TableView.
    ''' </summary>
    Protected Property ColumnVisible(grid As GridControl, ByVal columnName As String) As Boolean
        Get
            For Each gridCol As GridColumn In grid.Columns
                If gridCol.Name.ToUpper = columnName.ToUpper Then
                    Return gridCol.Visible
                End If
            Next
            Return False
        End Get
        Set(value As Boolean)
            ' The setter walks every grid column in order and gives consecutive VisibleIndex
            ' values to the target (when being shown) and to columns already in VisibleColumns.
            ' For example, visible A, target B being shown and visible C become 0, 1 and 2.
            Dim VisIndex As Integer = 0
            If TypeOf grid.View Is TableView Then
                For Each gridCol As GridColumn In grid.Columns
                    If gridCol.Name.ToUpper = columnName.ToUpper Then
                        ' A request to show a column that is hidden but already offered in the
                        ' column chooser leaves it hidden; in every other case Visible follows
                        ' value.
                        If Not gridCol.Visible AndAlso value AndAlso CType(gridCol, ColumnBase).ShowInColumnChooser Then
                            gridCol.Visible = False
                        Else
                            gridCol.Visible = value
                        End If
                        ' ShowInColumnChooser always tracks value, so hiding a column also takes
                        ' it out of the chooser.
                        CType(gridCol, ColumnBase).ShowInColumnChooser = value
                        If value Then
                            gridCol.VisibleIndex = VisIndex
                            VisIndex += 1
                        End If
                    ElseIf CType(grid.View, TableView).VisibleColumns.Contains(gridCol) Then
                        gridCol.VisibleIndex = VisIndex
                        VisIndex += 1
                    End If
                Next
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reloads everything from the provider. The parameter hook runs, Execute's rows are appended
    ''' to Data, and the fill timestamp is cached so later lookups can tell whether the data went
    ''' stale.
    ''' </summary>
    Public Sub LoadData() Implements IDataView.LoadData
        ' Clear raises a reset on the old list so anything bound to it empties before a fresh
        ' BindingList replaces it. An already-empty list is reused as is.
        If Data.Count > 0 Then
            Data.Clear()
            Data = New ComponentModel.BindingList(Of T)
        End If
        ' ApplyParametersToDataProvider is the derived class's hook for copying parameter values
        ' into the provider before Execute runs.
        ApplyParametersToDataProvider()
        Dim fillList = DataProvider.Execute()
        For Each row In fillList
            Data.Add(row)
        Next
        CachedTS = DataProvider.FillTS
        DataLoadedAtLeastOnce = True
    End Sub

    ''' <summary>
    ''' ShowBrowser calls this with the panel after a synchronous load, and ShowProgressWindow calls
    ''' it after the progress dialog closes.
    ''' </summary>
    Protected Overridable Sub AfterLoadData(dvp As DataViewPanel) Implements IDataView.AfterLoadData
        'Here can be set PanelIsLoaded option
    End Sub

    Protected Overridable Sub AfterLoadData(Grid As GridControl) Implements IDataView.AfterLoadData
        'Here can be set PanelIsLoaded option
    End Sub

    ''' <summary>
    ''' Takes rows produced elsewhere. The argument must be a List(Of T) or the CType throws. Unlike
    ''' LoadData, it keeps the same BindingList instance, so a bound grid sees the new rows
    ''' directly, and it still reads FillTS from the provider.
    ''' </summary>
    Public Sub FillData(filledList As Object) Implements IDataView.FillData
        Dim Fillist As List(Of T) = CType(filledList, List(Of T))
        If Data.Count > 0 Then
            Data.Clear()
        End If
        For Each row In Fillist
            Data.Add(row)
        Next
        CachedTS = DataProvider.FillTS
        DataLoadedAtLeastOnce = True
    End Sub

    ''' <summary>
    ''' Every row must implement IMatchedUpdateKey or the cast throws. Matching rows come back in
    ''' list order, and the result is an empty list when none match.
    ''' </summary>
    Public Function MatchedRows(key As Object) As List(Of Object) Implements IDataView.MatchedRows
        Dim rows As New List(Of Object)
        For Each row In Data
            If CType(CObj(row), IMatchedUpdateKey).Matched(key) Then
                rows.Add(row)
            End If
        Next
        Return rows
    End Function

    ''' <summary>
    ''' Refreshes the rows tied to key from the provider, which must be an UpdatableDataProviderBase
    ''' or the cast throws. The row list and the panel are updated through RowAdded, RowDeleted and
    ''' UpdateSelectedRow, and an index of the affected row is returned.
    ''' </summary>
    Public Function LoadUpdatedRows(key As Object, dvp As DataViewPanel) As Integer Implements IDataView.LoadUpdatedRows
        Dim rowsToInsert As Integer = -1
        ApplyParametersToDataProvider()
        Dim fillList As List(Of T) = CType(DataProvider, UpdatableDataProviderBase(Of T, B)).GetUpdatedRows(key)
        Dim indexes As New List(Of Integer)
        For i = 0 To Data.Count - 1
            If CType(CObj(Data.Item(i)), IMatchedUpdateKey).Matched(key) Then
                indexes.Add(i)
            End If
        Next
        ' When no current row matches, every fetched row is appended. The return is Data.Count - 1
        ' even when nothing was fetched; for example, 10 existing rows and an empty fetch return
        ' 9.
        If indexes.Count = 0 Then
            For Each row In fillList
                Data.Add(row)
                dvp.RowAdded()
            Next
            rowsToInsert = Data.Count - 1
        ElseIf indexes.Count = 1 And fillList.Count = 1 Then
            Dim isSelected As Boolean = dvp.SelectedRows.Contains(indexes(0))
            Data(indexes(0)) = fillList.Item(0)
            Data.ResetItem(indexes(0))
            If isSelected Then
                dvp.UpdateSelectedRow(indexes(0))
            End If
            rowsToInsert = indexes(0)
        Else
            ' Otherwise, matched rows are removed from the highest index down so the lower indexes
            ' stay valid; matches at 2 and 5 remove 5, then 2. Fetched rows are then appended, and
            ' -1 is returned when the fetch is empty.
            For rowIndex = indexes.Count - 1 To 0 Step -1
                Data.RemoveAt(indexes(rowIndex))
                dvp.RowDeleted(indexes(rowIndex))
            Next
            For Each row In fillList
                Data.Add(row)
                dvp.RowAdded()
                rowsToInsert = Data.Count - 1
            Next
        End If
        Return rowsToInsert
    End Function

    ''' <summary>
    ''' Runs the provider with a per-row callback and returns its raw result, leaving Data, CachedTS
    ''' and DataLoadedAtLeastOnce untouched.
    ''' </summary>
    Public Function ExecuteDataProvider(callback As RowProcessedCallback) As Object Implements IDataView.ExecuteDataProvider
        ApplyParametersToDataProvider()
        Return DataProvider.Execute(callback)
    End Function

    Public Sub CancelSQLExecution() Implements IDataView.CancelSQLExecution
        DataProvider.CancelSQLExecution()
    End Sub

    ''' <summary>
    ''' Infers a column's type from the public property of T named by the column's Source, but only
    ''' while the stored type is Unknown, and caches the result on the column. Unknown column names
    ''' throw InvalidOperationException.
    ''' </summary>
    Public Function GetColumnType(ByVal Name As String) As DataColumnType Implements IDataView.GetColumnType
        If Columns.Contains(Name) Then
            Dim col As DataViewColumn = Columns.Item(Name)
            If col.Type = DataColumnType.Unknown Then
                Dim pi As System.Reflection.PropertyInfo = GetType(T).GetProperty(col.Source)
                If pi IsNot Nothing Then
                    ' Types are matched exactly. String, DateTime, Decimal (the last two also
                    ' nullable), Boolean, Int32 and Int64 map to their kinds. Byte() stays
                    ' Unknown, so it is inspected again on each call. Every other type, including
                    ' nullable Boolean or Int32, becomes String. A Source naming no property
                    ' leaves the type Unknown.
                    Select Case pi.PropertyType
                        Case GetType(String)
                            col.Type = DataColumnType.String
                        Case GetType(DateTime), GetType(DateTime?)
                            col.Type = DataColumnType.Date
                        Case GetType(Decimal), GetType(Decimal?)
                            col.Type = DataColumnType.Decimal
                        Case GetType(Boolean)
                            col.Type = DataColumnType.Boolean
                        Case GetType(Int32)
                            col.Type = DataColumnType.Integer
                        Case GetType(Int64)
                            col.Type = DataColumnType.Integer
                        Case GetType(Byte())
                            col.Type = DataColumnType.Unknown
                        Case Else
                            col.Type = DataColumnType.String
                    End Select
                End If
            End If
            Return col.Type
        Else
            Throw New InvalidOperationException("Invalid column name " & Name)
        End If
    End Function

    ''' <summary>
    ''' Returns Nothing when T has no public property of that name.
    ''' </summary>
    Protected Function GetPropertyInfo(ByVal propertyName As String) As System.Reflection.PropertyInfo Implements IDataView.GetPropertyInfo
        Return GetType(T).GetProperty(propertyName)
    End Function

    Public ReadOnly Property RowType As Type Implements IDataView.RowType
        Get
            Return GetType(T)
        End Get
    End Property

    ''' <summary> 
    ''' Add dataview parameter  
    ''' </summary>
    Protected Sub AddParameter(ByVal name As String, ByVal caption As String, ByVal defaultValue As Object, Optional ByVal format As String = "", Optional ByVal IncludeCaptionToolTip As Boolean = True, Optional DataView As IDataView = Nothing)
        ' The blank check comes before trimming. Because the name is trimmed before becoming the
        ' key, ' Period ' and 'Period' collide, and a duplicate makes Dictionary.Add throw
        ' ArgumentException.
        If String.IsNullOrWhiteSpace(name) Then
            Throw New InvalidOperationException("Parameter name is empty.")
        End If
        Dim param As New DataViewParameter
        With param
            .Name = Trim(name)
            .Caption = caption
            .Value = defaultValue
            .Format = format
            .IncludeCaptionToolTip = IncludeCaptionToolTip
            .DataView = DataView
            Parameters.Add(.Name, param)
        End With
    End Sub

    ''' <summary>
    ''' Is called before the data view is loaded 
    ''' </summary>
    Protected Overridable Sub ApplyParametersToDataProvider()
    End Sub

    ''' <summary>
    ''' Explicit IDataView.Data implementation that reads Data on every access, so callers always
    ''' get whichever BindingList LoadData last installed.
    ''' </summary>
    Private ReadOnly _
        Property Data1 As System.ComponentModel.IBindingList Implements IDataView.Data
        Get
            Return Data
        End Get
    End Property

    Private ReadOnly _
        Property Columns1 As DataViewColumnsCollection Implements IDataView.Columns
        Get
            Return Columns
        End Get
    End Property

    ''' <summary>
    ''' Defaults to the current column list. ApplySettings searches this list for saved columns
    ''' missing from Columns, so an override returning a wider list lets saved settings restore
    ''' extra columns.
    ''' </summary>
    Public Overridable ReadOnly Property PotentiallyColumns As List(Of DataViewColumn) Implements IDataView.PotentiallyColumns
        Get
            Return Columns.ViewList
        End Get
    End Property

    ''' <summary>
    ''' ApplySettings replaces grouping only while this returns True.
    ''' </summary>
    Public Overridable ReadOnly Property AllowChangeGrouping As Boolean Implements IDataView.AllowChangeGrouping
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' ApplySettings replaces sorting only while this returns True.
    ''' </summary>
    Public Overridable ReadOnly Property AllowChangeSorting As Boolean Implements IDataView.AllowChangeSorting
        Get
            Return True
        End Get
    End Property

    Private ReadOnly _
        Property Parameters1 As Dictionary(Of String, DataViewParameter) Implements IDataView.Parameters
        Get
            Return Parameters
        End Get
    End Property

    Public Property AllowOperation As Boolean
        Get
            Return mAllowOperation
        End Get
        Set(value As Boolean)
            mAllowOperation = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the definition last applied by ApplyDataViewDefinition. It is reset to Nothing when
    ''' the provider has no schema or a null definition is applied.
    ''' </summary>
    Private mDVD As Core.MetaData.DataViewDefinition = Nothing

    ''' <summary>
    ''' Each Allow flag defaults to False, and the matching action method throws
    ''' NotImplementedException, so a view that enables an action has to override both.
    ''' </summary>
    Public Overridable ReadOnly Property AllowAdd As Boolean Implements IDataView.AllowAdd
        Get
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property AllowEdit As Boolean Implements IDataView.AllowEdit
        Get
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property AllowView As Boolean Implements IDataView.AllowView
        Get
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property AllowDelete As Boolean Implements IDataView.AllowDelete
        Get
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property AllowCreateCopy As Boolean Implements IDataView.AllowCreateCopy
        Get
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property AllowPreview As Boolean Implements IDataView.AllowPreview
        Get
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property AllowExport As Boolean Implements IDataView.AllowExport
        Get
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property AllowDocumentHistory As Boolean Implements IDataView.AllowDocumentHistory
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Defaults to 1000.
    ''' </summary>
    Public Overridable ReadOnly Property SearchDelay As Integer Implements IDataView.SearchDelay
        Get
            Return 1000
        End Get
    End Property

    ''' <summary>
    ''' The period a view shows, for views that show one period at a time (Nothing otherwise).
    ''' </summary>
    Public Overridable ReadOnly Property CurrentPeriod As Nullable(Of DateTime)
        Get
            Return Nothing
        End Get
    End Property

    Public Overridable Function ViewPeriodString() As String
        Return String.Empty
    End Function

    ''' <summary>
    ''' True where the view can show its rows grouped by period or plain.
    ''' </summary>
    Public Overridable ReadOnly Property HasGroupMode As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overridable Function GetDefaultGroupMode() As Boolean
        Return False
    End Function

    Public Overridable Function GetDefaultDateFieldName() As String
        Return Nothing
    End Function

    Public Overridable Sub Add() Implements IDataView.Add
        Throw New NotImplementedException
    End Sub

    Public Overridable Sub Edit() Implements IDataView.Edit
        Throw New NotImplementedException
    End Sub

    Public Overridable Sub View() Implements IDataView.View
        Throw New NotImplementedException
    End Sub

    Public Overridable Sub Delete() Implements IDataView.Delete
        Throw New NotImplementedException
    End Sub

    Public Overridable Sub CreateCopy() Implements IDataView.CreateCopy
        Throw New NotImplementedException
    End Sub

    Public Overridable Sub DocumentHistory() Implements IDataView.DocumentHistory
        Throw New NotImplementedException
    End Sub

    ''' <summary>
    ''' Returns Nothing unless a derived view overrides it.
    ''' </summary>
    Public Overridable Function Preview(Optional RowHandle As Integer = -1, Optional Template As PrintTemplate = Nothing) As Object Implements IDataView.Preview
        Return Nothing
    End Function

    Public Overridable Function PreviewDescriptor() As DataViewPrintDescriptor Implements IDataView.PreviewDescriptor
        Return Nothing
    End Function

    ''' <summary>
    ''' Untyped IDataView entry point. It casts the row to T, which throws for an incompatible type,
    ''' and dispatches to the typed overridable overload that returns Nothing by default.
    ''' </summary>
    Public Function PrepareToExport(rowObject As Object) As ExchangeBase() Implements IDataView.PrepareToExport
        Return PrepareToExport(CType(rowObject, T))
    End Function

    Public Overridable Function PrepareToExport(row As T) As ExchangeBase()
        Return Nothing
    End Function

    ''' <summary>
    ''' Filled only by derived code such as an InitContextFunctions override; ContextRibbon returns
    ''' it as is, including Nothing.
    ''' </summary>
    Protected MyContextRibbon As AsRibbon
    Protected MyPanelRibbon As AsRibbon

    ''' <summary> 
    ''' This function is called whenever the new data view panel is opened to fill the MyContextRibbon data. 
    ''' </summary>
    Protected Overridable Sub InitContextFunctions() Implements IDataView.InitContextFunctions
    End Sub

    ''' <summary> 
    ''' This function is called whenever the new data view panel is opened to fill the MyPanelRibbon data. 
    ''' </summary>
    Protected Overridable Sub InitPanelRibbonFunctions() Implements IDataView.InitPanelRibbonFunctions
    End Sub

    Public ReadOnly Property ContextRibbon As AsRibbon Implements IDataView.ContextRibbon
        Get
            Return MyContextRibbon
        End Get
    End Property

    Public Overridable ReadOnly Property AllowShowTransactions As Boolean Implements IDataView.AllowShowTransactions
        Get
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property ShowTransactionsOnOpen As Boolean Implements IDataView.ShowTransactionsOnOpen
        Get
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property TransactionsControlDefaultPosition As String Implements IDataView.TransactionsControlDefaultPosition
        Get
            Return "Bottom"
        End Get
    End Property

    Public Overridable ReadOnly Property TransactionsPanelCaption As String Implements IDataView.TransactionsPanelCaption
        Get
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Both sizes default to zero through the ByRef arguments.
    ''' </summary>
    Public Overridable Sub SetTransactionsPanelsDefaultSize(ByRef TotalsPanelHeight As Double, ByRef TotalsPanelRightWidth As Double) Implements IDataView.SetTransactionsPanelsDefaultSize
        TotalsPanelHeight = 0.0
        TotalsPanelRightWidth = 0.0
    End Sub

    Public Overridable Sub TransactionsPanelRibbonSettings(ByRef RibbonCommandCaption As String, ByRef SmallImage As Windows.Media.ImageSource, ByRef LargeImage As Windows.Media.ImageSource) Implements IDataView.TransactionsPanelRibbonSettings
        RibbonCommandCaption = ""
        SmallImage = Nothing
        LargeImage = Nothing
    End Sub

    Public Overridable Sub ShowTransactions(ShowAtRight As Boolean) Implements IDataView.ShowTransactions
    End Sub

    Public Overridable Function CreateTransactionsControl() As Windows.Controls.Control Implements IDataView.CreateTransactionsControl
        Return Nothing
    End Function

    ''' <summary>
    ''' Only ApplyDataViewDefinition changes this. None makes ShowBrowser load synchronously; any
    ''' other value makes ShowBrowser skip the load and schedule ShowProgressWindow.
    ''' </summary>
    Private mLoadingIndication As LoadIndication = LoadIndication.None
    Public Overridable ReadOnly Property LoadingIndication As LoadIndication Implements IDataView.LoadingIndication
        Get
            Return mLoadingIndication
        End Get
    End Property

    Public Overridable ReadOnly Property DialogSupported As Boolean Implements IDataView.DialogSupported
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Scheduled by ShowBrowser at ApplicationIdle priority when loading is deferred. It clears the
    ''' wait cursor before the modal progress dialog. After the dialog closes, it completes what
    ''' ShowBrowser skipped: AfterLoadData, marking the panel loaded and fitting columns.
    ''' </summary>
    Private Sub ShowProgressWindow(dvp As DataViewPanel) Implements IDataView.ShowProgressWindow
        System.Windows.Input.Mouse.OverrideCursor = Nothing
        Dim DataPovider As New DataViewLoadProgressWindow(Me, dvp) With {.Owner = CType(HostingEnvironment(), Windows.Window)}
        DataPovider.ShowDialog()
        AfterLoadData(dvp)
        dvp.PanelIsLoaded = True
        dvp.FitColumns()
        ' When rows are visible, the grid gets focus; groups are expanded only if ShowExpanded
        ' returns True and the grid view implements IPanelView.
        If dvp.Grid.VisibleRowCount > 0 Then
            Windows.Input.FocusManager.SetFocusedElement(dvp, dvp.Grid)
            If ShowExpanded AndAlso Not IsNothing(TryCast(dvp.Grid.View, IPanelView)) Then
                CType(dvp.Grid.View, IPanelView).ExpandGroups()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Opening runs inside an operation context stored with the caption and cleared at the end.
    ''' When DialogSupported is True, the browser opens only if ShowDialog returns True.
    ''' </summary>
    Public Sub Show(Optional UseParamValues As Boolean = False, Optional bOpenAsChild As Boolean = True)
        HostingEnvironment().BOS.CSBase.StoreOperationContext(Caption(), My.Resources.FolderView)
        If DialogSupported Then
            If ShowDialog(UseParamValues, False) Then
                ShowBrowser(bOpenAsChild)
            End If
        Else
            ShowBrowser(bOpenAsChild)
        End If
        HostingEnvironment().BOS.CSBase.ClearOperationContext()
    End Sub

    ''' <summary>
    ''' The default accepts without showing anything, so Show goes straight on to the browser.
    ''' </summary>
    Protected Overridable Function ShowDialog(UseParamValues As Boolean, IsRefreshMode As Boolean) As Boolean Implements IDataView.ShowDialog
        Return True
    End Function

    ''' <summary>
    ''' Creates the panel and runs the opening sequence. The wait cursor set first is cleared later,
    ''' either by the Loaded-priority callback below or inside ShowProgressWindow.
    ''' </summary>
    Protected Overridable Sub ShowBrowser(Optional bOpenAsChild As Boolean = False)
        System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait
        Dim dvp As New DataViewPanel(Me)
        ' Default sort and grouping go onto the panel before any rows are loaded or bound.
        BeforeLoadData(dvp)
        If LoadingIndication = LoadIndication.None Then
            LoadData()
            AfterLoadData(dvp)
            dvp.PanelIsLoaded = True
        End If
        ' Caption, binding and bar states are applied in both load modes, so a deferred panel
        ' opens bound to the still-empty Data.
        dvp.SetCaption()
        dvp.BindData()
        dvp.SetBarStates()
        HostingEnvironment.AddPanelToDocumentGroup(dvp, bOpenAsChild)
        HostingEnvironment().LayoutManager.Activate(dvp)
        ' Column fitting waits for a synchronous load; in the deferred case ShowProgressWindow
        ' fits the columns after loading.
        If LoadingIndication = LoadIndication.None Then
            dvp.FitColumns()
        End If
        HostingEnvironment().LayoutManager.Activate(dvp)
        If LoadingIndication = LoadIndication.None Then
            ' Posting the cursor reset at Loaded priority keeps the wait cursor until the
            ' dispatcher has run the higher-priority work queued by binding and activation.
            HostingEnvironment().Dispatcher.BeginInvoke(New Action(Sub()
                                                                       System.Windows.Input.Mouse.OverrideCursor = Nothing 'SET CURSOR
                                                                   End Sub), System.Windows.Threading.DispatcherPriority.Loaded)
        Else
            ' ApplicationIdle priority lets the panel show before the progress window. The panel
            ' is passed as the single argument of ShowProgressWindow.
            HostingEnvironment().Dispatcher.BeginInvoke(New Action(Of DataViewPanel)(AddressOf ShowProgressWindow), Windows.Threading.DispatcherPriority.ApplicationIdle, New Object() {dvp})
        End If
        ' In the deferred case this runs before ShowProgressWindow, so it acts only if the panel
        ' already shows rows. It focuses the grid, makes the first visible row current and clears
        ' the selection.
        If dvp.Grid.VisibleRowCount > 0 Then
            Windows.Input.FocusManager.SetFocusedElement(dvp, dvp.Grid)
            dvp.Grid.CurrentItem = dvp.Grid.GetRow(dvp.Grid.GetRowHandleByVisibleIndex(0))
            dvp.Grid.SelectedItem = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Does nothing in refresh mode. Otherwise it loads the definition named by the control's Code
    ''' for this DataViewGroup, but passes Nothing, clearing the current definition, when the
    ''' control is Nothing or its Code equals the group name.
    ''' </summary>
    Public Sub ApplyDataViewDefinition(ByVal DD_Control As DropDownControl, Optional ByVal isRefreshMode As Boolean = False)
        If Not isRefreshMode Then
            Dim dvd As Core.MetaData.DataViewDefinition = Nothing
            If DD_Control IsNot Nothing Then
                If DD_Control.Code <> DataViewGroup Then
                    dvd = Core.MetaData.DataViewDefinition.LoadFromDB(DataViewGroup, DD_Control.Code, HostingEnvironment.BOS)
                End If
            End If
            ApplyDataViewDefinition(dvd)
        End If
    End Sub

    ''' <summary>
    ''' A provider without a schema just drops the stored definition. A null definition clears mDVD
    ''' and also clears the schema unless it holds reference columns, which ApplySettings adds.
    ''' Otherwise each definition column is added, removed or adjusted in order. Script, extension
    ''' handler, parameters, sort order and load indication are then taken from the definition.
    ''' </summary>
    Public Sub ApplyDataViewDefinition(ByVal dvd As Core.MetaData.DataViewDefinition) Implements IDataView.ApplyDataViewDefinition
        Dim dataSchema As Core.MetaData.ExtendableRowSchema = DataProvider.Schema
        If dataSchema Is Nothing Then
            mDVD = Nothing
            Return
        End If

        If dvd Is Nothing Then
            mDVD = Nothing
            If Not dataSchema.HasReferenceColumns Then
                dataSchema.Clear()
            End If
        Else
            ' Snapshot taken before rebuilding, so a column the definition re-adds by name is
            ' taken from this snapshot instead of being rebuilt from the schema.
            Dim oldCols As DataViewColumnsCollection = Columns.Clone
            ' With PreserveColumns the current columns stay and the definition is layered on top;
            ' without it, the list starts empty and only Add entries fill it again.
            If Not dvd.PreserveColumns Then
                Columns.Clear()
            End If
            For Each column As Core.MetaData.ViewColumn In dvd.ViewColumns
                If column.Action = Core.MetaData.ViewColumnAction.Add Then
                    ' An Add for a name already present throws. With PreserveColumns, that means
                    ' the definition cannot add a column the view already has.
                    If Columns.Contains(column.Name) Then
                        Throw New ASException(String.Format(My.Resources.ColumnAlreadyExists, column.Name))
                    End If
                    If oldCols.Contains(column.Name) Then
                        Columns.Add(oldCols.Item(column.Name))
                    Else
                        ' A new column must exist in the schema or among the definition's
                        ' calculated columns, which are first registered on the schema; any other
                        ' name throws.
                        Dim dataSchemaColumn As Core.MetaData.ExtendableRowColumn = Nothing
                        If dataSchema.Columns.ContainsKey(column.Name) Then
                            dataSchemaColumn = dataSchema.Columns.Item(column.Name)
                        ElseIf dvd.CalculatedColumns.ContainsKey(column.Name) Then
                            dataSchema.AddCalculatedColumn(dvd.CalculatedColumns.Item(column.Name))
                            dataSchemaColumn = dataSchema.Columns.Item(column.Name)
                        Else
                            Throw New ASException(String.Format(My.Resources.InvalidColumnName, column.Name))
                        End If

                        ' Calculated columns are added with their Source expression. Others become
                        ' dynamic columns whose source is their own name, with the schema type
                        ' mapped to DataColumnType. A type outside the five mapped cases leaves
                        ' columnType at its enum default.
                        If dataSchemaColumn.SourceType = Core.MetaData.ColumnSourceType.Calculated Then
                            Columns.Add(dataSchemaColumn.Name, dataSchemaColumn.Caption, dataSchemaColumn.Source)
                        Else
                            Dim columnType As DataColumnType
                            Select Case dataSchemaColumn.Type
                                Case Core.MetaData.ColumnType.String
                                    columnType = DataColumnType.String
                                Case Core.MetaData.ColumnType.Boolean
                                    columnType = DataColumnType.Boolean
                                Case Core.MetaData.ColumnType.Date
                                    columnType = DataColumnType.Date
                                Case Core.MetaData.ColumnType.Decimal
                                    columnType = DataColumnType.Decimal
                                Case Core.MetaData.ColumnType.Integer
                                    columnType = DataColumnType.Integer
                            End Select
                            Columns.AddDynamic(dataSchemaColumn.Name, dataSchemaColumn.Caption, dataSchemaColumn.Name, columnType)
                        End If
                        ' The schema's format is set first; a non-blank format in the definition
                        ' column overrides it further down.
                        Columns.Item(dataSchemaColumn.Name).Format = dataSchemaColumn.Format
                    End If
                Else
                    ' Actions other than Add must target a column that is already present.
                    If Not Columns.Contains(column.Name) Then
                        Throw New ASException(String.Format(My.Resources.InvalidColumnName, column.Name))
                    End If
                End If

                ' Remove drops the column. Any other action copies visibility and footer sum,
                ' copies the caption whenever either Caption or CaptionId is non-blank, copies a
                ' non-blank format, and moves the column after After, or before Before when After
                ' is blank.
                If column.Action = Core.MetaData.ViewColumnAction.Remove Then
                    Columns.Remove(column.Name)
                Else
                    Dim dvColumn As DataViewColumn = Columns(column.Name)
                    dvColumn.Visible = column.Visible
                    dvColumn.FooterSum = column.FooterSum
                    If Not String.IsNullOrWhiteSpace(column.CaptionId) OrElse Not String.IsNullOrWhiteSpace(column.Caption) Then
                        dvColumn.Caption = column.Caption
                    End If
                    If Not String.IsNullOrWhiteSpace(column.Format) Then
                        dvColumn.Format = column.Format
                    End If
                    If Not String.IsNullOrWhiteSpace(column.After) Then
                        Columns.Move(column.Name, column.After, True)
                    ElseIf Not String.IsNullOrWhiteSpace(column.Before) Then
                        Columns.Move(column.Name, column.Before, False)
                    End If
                End If
            Next

            ' The extension name joins the group and definition names with an underscore; for
            ' example, group Sales and definition Monthly give Sales_Monthly.
            dataSchema.Script = dvd.Script
            dataSchema.DataViewExtensionName = DataViewGroup & "_" & dvd.Name
            dataSchema.Caption = dvd.Caption
            ' ExtentionHandler is assigned only when the schema has a script, so otherwise the
            ' handler the schema already holds is the one configured below.
            If dataSchema.HasScript Then
                dataSchema.ExtentionHandler = HostingEnvironment.BOS.MetaDataInfo.DataViewExtentionHandler(DataViewGroup, dvd.Name)
            End If
            If dvd.DialogExtention IsNot Nothing Then
                dataSchema.ExtendedParameters = dvd.DialogExtention.Values
            End If

            mDVD = dvd
            ' Parameters are copied before the handler gets them, so SetParameters receives the
            ' view parameters plus any extended ones not shadowed by them.
            ApplyDataViewDefinitionParametersInner(dataSchema)

            ' Conditional formatting is replaced only when a handler exists; otherwise the
            ' previous list stays.
            If dataSchema.ExtentionHandler IsNot Nothing Then
                dataSchema.ExtentionHandler.SetBOS(HostingEnvironment.BOS)
                dataSchema.ExtentionHandler.SetParameters(dataSchema.Parameters)
                ConditionalFormattingList = dataSchema.ExtentionHandler.ConditionalFormatting
            End If

            ' The definition's sort order replaces column sorting only when it lists at least one
            ' column.
            If dvd.SortOrder.Count > 0 Then
                Columns.ClearSorting()
                For Each order As Core.MetaData.ColumnOrder In dvd.SortOrder
                    Columns.AddSorting(order.Name, order.Descending)
                Next
            End If
            ' The load indication decides whether ShowBrowser loads synchronously (None) or defers
            ' to the progress window.
            Select Case dvd.Indication
                Case Core.MetaData.ViewLoadIndication.Allways
                    mLoadingIndication = LoadIndication.Allways
                Case Core.MetaData.ViewLoadIndication.LoadOnly
                    mLoadingIndication = LoadIndication.LoadOnly
                Case Core.MetaData.ViewLoadIndication.None
                    mLoadingIndication = LoadIndication.None
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Reorders Columns to match saved settings. Each saved name already present moves to the next
    ''' position. A name found only in PotentiallyColumns is inserted there and registered on the
    ''' schema as a reference column, and unknown names are skipped. For example, current [A, B, C]
    ''' and saved [C, A] give C at 0 and A at 1, and B is then removed.
    ''' </summary>
    Public Sub ApplySettings(ByVal dvs As DataViewSettings) Implements IDataView.ApplySettings
        Dim colOrder As Integer = 0
        For c As Integer = 0 To dvs.Columns.Count - 1
            Dim colName As String = dvs.Columns(c)
            If Columns.Contains(colName) Then
                Columns.Move(colName, colOrder)
                colOrder += 1
            Else
                Dim col As DataViewColumn = Nothing
                For Each viewCol As DataViewColumn In PotentiallyColumns
                    If viewCol.Name = colName Then
                        col = viewCol
                        Exit For
                    End If
                Next
                If col IsNot Nothing Then
                    Columns.Insert(colOrder, col)
                    Dim rowSchema As Core.MetaData.ExtendableRowSchema = DataProvider.Schema
                    ' Unlike ApplyDataViewDefinition, this path needs a non-null schema, and the
                    ' inserted view column must be a DataColumn for the cast to succeed.
                    If rowSchema.Columns.ContainsKey(col.Name) = False Then
                        rowSchema.AddReferenceColumn(CType(col, DataColumn))
                    End If
                    colOrder += 1
                End If
            End If
        Next
        ' Walks backwards from the end so the removals do not shift the positions still to be
        ' visited, dropping every column past the last placed one.
        For c As Integer = Columns.ViewList.Count - 1 To colOrder Step -1
            Columns.Remove(Columns.ViewList(c).Name)
        Next
        ' Saved sorting replaces the current sort only when changing sort is allowed and the
        ' settings list at least one column.
        If AllowChangeSorting AndAlso dvs.SortOrder.Count > 0 Then
            Columns.ClearSorting()
            For Each order As Core.MetaData.ColumnOrder In dvs.SortOrder
                Columns.AddSorting(order.Name, order.Descending)
            Next
        End If
        ' Empty saved group lists are skipped, so they never create empty groups.
        If AllowChangeGrouping AndAlso dvs.GroupBy.Count > 0 Then
            Columns.ClearGroupBy()
            For Each groupColl As List(Of String) In dvs.GroupBy
                If groupColl.Count > 0 Then
                    Columns.AddGroup()
                    For Each colName As String In groupColl
                        Columns.AddToLastGroup(colName)
                    Next
                End If
            Next
        End If
        FilterString = dvs.FilterString
    End Sub

    Public ReadOnly Property DVD As Core.MetaData.DataViewDefinition Implements IDataView.DVD
        Get
            Return mDVD
        End Get
    End Property

    ''' <summary>
    ''' Needs a non-blank DataViewGroup. When no default definition is stored, the current columns
    ''' and definition stay as they are, unlike passing Nothing to ApplyDataViewDefinition.
    ''' </summary>
    Public Sub ApplyDefaultDataViewDefinition() Implements IDataView.ApplyDefaultDataViewDefinition
        If Not String.IsNullOrWhiteSpace(DataViewGroup) Then
            Dim dvd As Core.MetaData.DataViewDefinition = Core.MetaData.DataViewDefinition.LoadDefaultFromDB(DataViewGroup, HostingEnvironment.BOS)
            If dvd IsNot Nothing Then
                ApplyDataViewDefinition(dvd)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Re-syncs the schema parameters from the current parameter values; skipped when the provider
    ''' has no schema.
    ''' </summary>
    Friend Sub ApplyDataViewDefinitionParameters() Implements IDataView.ApplyDataViewDefinitionParameters
        Dim dataSchema As Core.MetaData.ExtendableRowSchema = DataProvider.Schema
        If dataSchema IsNot Nothing Then
            ApplyDataViewDefinitionParametersInner(dataSchema)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the schema's parameter dictionary: view parameters first, then extended parameters
    ''' only for names not already taken, so a view parameter wins over an extended one with the
    ''' same name.
    ''' </summary>
    Private Sub ApplyDataViewDefinitionParametersInner(ByVal dataSchema As Core.MetaData.ExtendableRowSchema)
        dataSchema.Parameters.Clear()
        For Each param As KeyValuePair(Of String, DataViewParameter) In Parameters
            dataSchema.Parameters.Add(param.Value.Name, param.Value.Value)
        Next
        If dataSchema.ExtendedParameters IsNot Nothing Then
            For Each param As KeyValuePair(Of String, Object) In dataSchema.ExtendedParameters
                If Not dataSchema.Parameters.ContainsKey(param.Key) Then
                    dataSchema.Parameters.Add(param.Key, param.Value)
                End If
            Next
        End If
    End Sub

    Public Overridable Function CardViewAllowed() As Boolean Implements IDataView.CardViewAllowed
        Return True
    End Function

    Public Overridable Function GetCardHeaderTemplate() As Windows.DataTemplate Implements IDataView.GetCardHeaderTemplate
        Return Nothing
    End Function

    Public Overridable Function GetCardTemplate() As Windows.DataTemplate Implements IDataView.GetCardTemplate
        Return Nothing
    End Function

    Public Overridable Function GetCardPrintTemplate() As Windows.DataTemplate Implements IDataView.GetCardPrintTemplate
        Return Nothing
    End Function

    Public Overridable Function TreeViewAllowed(ByRef SetIsDefault As Boolean) As Boolean Implements IDataView.TreeViewAllowed
        SetIsDefault = False
        Return False
    End Function

    Public Overridable Function KeyFieldName() As String Implements IDataView.KeyFieldName
        Return ""
    End Function

    Public Overridable Function ParentFieldName() As String Implements IDataView.ParentFieldName
        Return ""
    End Function
    Public Overridable Function IsLeafFieldName() As String Implements IDataView.IsLeafFieldName
        Return ""
    End Function

    ''' <summary>
    ''' ShowProgressWindow reads this to decide whether to expand grid groups after a deferred load.
    ''' </summary>
    Public Overridable Function ShowExpanded() As Boolean Implements IDataView.ShowExpanded
        Return False
    End Function

#Region "Implement IDATAVIEW"
    ''' <summary>
    ''' These throw until overridden; the matching Supported flags default to False.
    ''' </summary>
    Protected Overridable Function AddNew(ByRef Value As String, ByRef Comment As String, Owner As Windows.Window, Top As Double, Left As Double) As Boolean Implements IDataView.AddNew
        Throw New NotImplementedException
    End Function
    Protected Overridable Function Edit(ByRef Value As String, ByRef Comment As String, Owner As Windows.Window, Top As Double, Left As Double) As Boolean Implements IDataView.Edit
        Throw New NotImplementedException
    End Function
    Protected Overridable Function FilteredSearch(ByRef Value As String, ByRef Comment As String, Owner As Windows.Window, Top As Double, Left As Double) As Boolean Implements IDataView.FilteredSearch
        Throw New NotImplementedException
    End Function
#End Region

    Protected Overridable ReadOnly Property AddNewSupported As Boolean Implements IDataView.AddNewSupported
        Get
            Return False
        End Get
    End Property
    Protected Overridable ReadOnly Property EditSupported As Boolean Implements IDataView.EditSupported
        Get
            Return False
        End Get
    End Property
    Protected Overridable ReadOnly Property FilteredSearchSupported As Boolean Implements IDataView.FilteredSearchSupported
        Get
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Each Enabled flag follows its Supported flag unless overridden.
    ''' </summary>
    Protected Overridable ReadOnly Property AddNewEnabled As Boolean Implements IDataView.AddNewEnabled
        Get
            Return AddNewSupported
        End Get
    End Property
    Protected Overridable ReadOnly Property EditEnabled As Boolean Implements IDataView.EditEnabled
        Get
            Return EditSupported
        End Get
    End Property
    Protected Overridable ReadOnly Property FilteredSearchEnabled As Boolean Implements IDataView.FilteredSearchEnabled
        Get
            Return FilteredSearchSupported
        End Get
    End Property
    Protected Overridable ReadOnly Property DropDownSupported As Boolean
        Get
            Return False
        End Get
    End Property
    Protected Overridable ReadOnly Property KeyMemberSupported As Boolean Implements IDataView.KeyMemberSupported
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Right-trims the input and reloads when nothing is loaded or the provider reports CachedTS
    ''' stale. It then scans rows in order, comparing right-trimmed ValueMember values
    ''' case-sensitively, and on the first match returns True with CommentMember as Comment and the
    ''' stored value as RealValue. For example, input 'A1  ' matches stored 'A1' and yields 'A1'.
    ''' Derived views must override ValueMember and CommentMember.
    ''' </summary>
    Protected Overridable Function Validate(ByVal Value As String, ByRef Comment As String, ByRef RealValue As String) As Boolean Implements IDataView.Validate
        Value = RTrim(Value)
        If Not DataLoadedAtLeastOnce OrElse DataProvider.ReloadRequired(CachedTS) Then
            LoadData()
        End If
        For i As Integer = 0 To Data.Count - 1
            Dim T1 As String = ValueMember(i)
            If RTrim(T1) = Value Then
                Comment = CommentMember(i)
                RealValue = T1
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Private, but reachable through IDataView, which is how ComposeTitle reads a linked view's
    ''' descriptions. Returns Nothing unless the provider enables the dictionary.
    ''' </summary>
    Private Function GetKeyValuesDict() As Dictionary(Of String, String) Implements IDataView.GetKeyValuesDict
        If DataProvider.EnableKeyValuesDictionary Then
            Return DataProvider.GetKeyValuesDictionary
        End If
        Return Nothing
    End Function

    Private Function GetRowByValue1(ByVal Value As String) As Object Implements IDataView.GetRowByValue
        Return GetRowByValue(Value)
    End Function

    ''' <summary>
    ''' Uses the same reload check and right-trimmed matching as Validate. Returns Nothing, meaning
    ''' T's default value, when no row matches.
    ''' </summary>
    Public Overridable Function GetRowByValue(ByVal Value As String) As T
        Value = RTrim(Value)
        If Not DataLoadedAtLeastOnce OrElse DataProvider.ReloadRequired(CachedTS) Then
            LoadData()
        End If
        For i As Integer = 0 To Data.Count - 1
            If RTrim(ValueMember(i)) = Value Then
                Return Data(i)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns every ValueMember value untrimmed in row order, after the same staleness reload as
    ''' Validate.
    ''' </summary>
    Protected Overridable Function ValuesList() As List(Of String) Implements IDataView.ValuesList
        Dim List As New List(Of String)
        If Not DataLoadedAtLeastOnce OrElse DataProvider.ReloadRequired(CachedTS) Then
            LoadData()
        End If
        For i As Integer = 0 To Data.Count - 1
            List.Add(ValueMember(i))
        Next
        Return List
    End Function

    ''' <summary>
    ''' The base throws, and Validate, GetRowByValue and ValuesList all depend on an override of
    ''' this member.
    ''' </summary>
    Protected Overridable Function ValueMember(ByVal Index As Integer) As String Implements IDataView.ValueMember
        Throw New NotImplementedException
    End Function

    Protected Overridable Function ValueMemberLength() As Short Implements IDataView.ValueMemberLength
        Throw New NotImplementedException
    End Function

    Protected Overridable Function CommentMember(ByVal Index As Integer) As String Implements IDataView.CommentMember
        Throw New NotImplementedException
    End Function

    Protected Overridable Function KeyMember(ByVal Index As Integer) As Object Implements IDataView.KeyMember
        Throw New NotImplementedException
    End Function

    ''' <summary>
    ''' No-op by default.
    ''' </summary>
    Public Overridable Sub OnMagneticCardReader(ByVal MCRData As String) Implements IDataView.OnMagneticCardReader

    End Sub

    Public Overridable Sub OnScanner(ByVal ScannerData As String) Implements IDataView.OnScanner

    End Sub

    ''' <summary>
    ''' Appends every provider column in list order. Columns is not cleared first, so existing
    ''' entries stay ahead of the provider's columns.
    ''' </summary>
    Protected Overridable Sub FillColumnsFromDataProvider()
        Dim dataColumns As DataColumnsCollection = DataProvider.Columns
        For Each dataColumn As DataColumn In dataColumns.List
            Columns.Add(dataColumn)
        Next
    End Sub

    ''' <summary>
    ''' Returns the provider's schema, which ApplyDataViewDefinition and
    ''' ApplyDataViewDefinitionParameters allow to be Nothing.
    ''' </summary>
    Public Function RowSchema() As Core.MetaData.ExtendableRowSchema Implements IDataView.RowSchema
        Return DataProvider.Schema
    End Function

End Class
