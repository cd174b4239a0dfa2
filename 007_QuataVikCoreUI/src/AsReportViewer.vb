' Holds the state of a docking document panel that shows a report: the report object, its row
' lists, WPF flow documents for the body, header, footer and details, and the state for selection,
' page breaks and totals. Report title and name are read through the private MyReport field, and
' page width through the body flow document. Both must therefore be assigned before those members
' are used. Small accessor functions hand the ribbon, the details panel and the status bar
' contents to other code.
Imports System.Windows.Controls.Primitives
Imports System.Windows.Markup
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Collections.ObjectModel
Imports DevExpress.Xpf.Grid
Imports DevExpress.XtraPrinting
Imports DevExpress.Xpf.Charts
Imports QuataVik.Core
Imports System.Diagnostics.CodeAnalysis

Partial Public Class AsReportViewer
    Inherits DevExpress.Xpf.Docking.DocumentPanel


#Region "Báð¼????èñêèå ïåðåìåííûå"

    ''' <summary>
    ''' These are public fields, not properties, so other code can read or replace these toolbar
    ''' links directly.
    ''' </summary>
    Public AddFunction As DevExpress.Xpf.Bars.BarButtonItemLink
    Public EditFunction As DevExpress.Xpf.Bars.BarButtonItemLink
    Public DeleteFunction As DevExpress.Xpf.Bars.BarButtonItemLink
    Public CreateCopyFunction As DevExpress.Xpf.Bars.BarButtonItemLink
    Public PreviewFunction As DevExpress.Xpf.Bars.BarButtonItemLink
    Public DocumentHistoryFunction As DevExpress.Xpf.Bars.BarButtonItemLink
    Private Const MaxRowCount As Integer = 60

    ''' <summary>
    ''' Reads MyReport without a null check, so calling this before the report is assigned throws
    ''' NullReferenceException.
    ''' </summary>
    Public Function ReportTitle() As String
        Return Me.MyReport.ReportTitle
    End Function

    Public ReadOnly Property ReportName As String
        Get
            Return Me.MyReport.Name
        End Get
    End Property

    Public Property ExportName As String
    ''' <summary>
    ''' Private, so other code reaches the report only through ReportTitle and ReportName.
    ''' </summary>
    Private MyReport As AsReport
    Public RepRows As List(Of AsRepRow)
    Friend HeaderRows As List(Of AsRepRow)
    Friend FooterRows As List(Of AsRepRow)
    ''' <summary>
    ''' Ïîë?????å äîêóìåíòó â ðåæèìå ïðåäâàðèòåëü?í?ãî ïåðåãëÿäó
    ''' </summary>
    Public ReadOnly Property Pagewidth As Double
        Get
            ' Passes through the body document's PageWidth, which is Double.NaN unless a width was
            ' set on that document.
            Return Me.myFlowDocument.PageWidth
        End Get
    End Property

#Region "!!!!!!!!!! Âåñü ìîé äîêóìåíò è øàïêà"

    '!!!!!!!!!! Âåñü ìîé äîêóìåíò è øàïêà
    Private WithEvents myFlowDocument As FlowDocument
    ''' <summary>
    ''' WithEvents means assigning a new document to these fields moves any Handles-clause handlers
    ''' onto the new instance.
    ''' </summary>
    Private WithEvents myHeader As FlowDocument
    Private WithEvents myFooter As FlowDocument
    Private WithEvents DetailsDocument As FlowDocument

    Private FilledStartValue As Integer
    Private FilledEndValue As Integer
    Private FilledWidth As Double
    Public TablesDefs As Dictionary(Of String, AsRepTableDef)
    Friend PageBreaks As Dictionary(Of Integer, String)
    Public ActiveRow As ReportActiveRow
    Private ActiveCell As Object
    ''' <summary>
    ''' A SortedDictionary returns its entries in ascending key order, whatever order the rows were
    ''' selected in.
    ''' </summary>
    Public SelectedRows As SortedDictionary(Of Integer, Object)
    Private ColoredCells As ObservableCollection(Of String)
    Private AllSelected As Boolean
    Public Property UnmovableHeaderLinesCount As Integer
    Public Property UnmovableFooterLinesCount As Integer
    Private FirstFillDone As Boolean
    Private bSkipCalculation As Boolean
    Private scrl As System.Windows.Controls.ScrollViewer
    Private SelectedRange As TextSelection
    Private RowCell As Object ' Òàáëèöû èëè òåêñòû îòäåëüíûå îïðåäåëåííîé ñòðîêå
    Private OldBorder As Border
    Private bInRefresh As Boolean
    Public Property EvenOddStyle As Boolean
    Private _ShowInner As Boolean

    ''' <summary>
    ''' Only stores the flag. Setting it does not redraw or refresh anything by itself.
    ''' </summary>
    Public Property ShowInner As Boolean
        Get
            Return _ShowInner
        End Get
        Set(value As Boolean)
            _ShowInner = value
        End Set
    End Property
    Private SelectedRowBrush As Brush
    Private TotalsDct As Dictionary(Of Color, Integer)
    Private CellsTotals As List(Of TotalDetails)
    Private _Chart As AsChart
    Private _IsSPreadSheetMode As Boolean
    Private MySS As AsSpreadSheet
    Private _MouseWheelCount As Integer
    Private StopRepeat As Boolean

#End Region

#End Region

    Public Function StatusBarSelectedRowsContent() As Object
        ' CType throws InvalidCastException if the status bar element is not a BarItem.
        Return CType(Me.StatusBarSelectedRows, DevExpress.Xpf.Bars.BarItem).Content
    End Function
    Public Function StatusBarCurrentRowContent() As Object
        Return CType(Me.StatusBarCurrentRow, DevExpress.Xpf.Bars.BarItem).Content
    End Function

    ''' <summary>
    ''' Returns the existing ribbon instance, so changes made by callers act on the live control.
    ''' </summary>
    Public Function InnerRibbonControl() As DevExpress.Xpf.Ribbon.RibbonControl
        Return RibbonControl
    End Function

    Public Function InnerDetailsPanel() As DevExpress.Xpf.Docking.LayoutPanel
        Return DetailsPanel
    End Function

    Public Function InnerRibbonDefaultPageCategory() As DevExpress.Xpf.Ribbon.RibbonDefaultPageCategory
        Return RibbonDefaultPageCategory
    End Function

    Friend WithEvents ReportContextMenu As DevExpress.Xpf.Bars.PopupMenu
End Class
