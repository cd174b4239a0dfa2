' A DevExpress report template that callers fill with their own content. The designer builds its
' empty bands and a stylesheet of control styles, and read-only properties expose those bands to
' callers. Before printing, it hands the top margin band to XtraReportTemplate.PrintAsInfo with
' the report name, the company name and the isPreview flag. Boolean_BeforePrint is a public
' handler that callers can attach to table cells to show a boolean column as "+" or "-".
' AdjustBookmarks can be called once the document is built to collapse neighbouring bookmarks that
' have the same text.
Imports DevExpress.XtraReports

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class ReportGrid
    Inherits DevExpress.XtraReports.UI.XtraReport

    'Обязательно для конструктора форм Windows Forms
    Private components As System.ComponentModel.IContainer

    '''<summary>
    '''Освободить все используемые ресурсы.
    '''</summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' InitializeComponent never assigns components, so it can still be Nothing here; the check
        ' avoids calling Dispose on it in that case.
        If disposing AndAlso Not components Is Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents Detail As DevExpress.XtraReports.UI.DetailBand
    Friend WithEvents TopMargin As DevExpress.XtraReports.UI.TopMarginBand
    Friend WithEvents BottomMargin As DevExpress.XtraReports.UI.BottomMarginBand
    Friend WithEvents XrControlStyle1 As DevExpress.XtraReports.UI.XRControlStyle
    Friend WithEvents XrControlStyle2 As DevExpress.XtraReports.UI.XRControlStyle
    Friend WithEvents XrControlStyle3 As DevExpress.XtraReports.UI.XRControlStyle
    Friend WithEvents XrControlStyle4 As DevExpress.XtraReports.UI.XRControlStyle
    Friend WithEvents PageHeader As DevExpress.XtraReports.UI.PageHeaderBand
    Friend WithEvents ReportHeader As DevExpress.XtraReports.UI.ReportHeaderBand
    Friend WithEvents PageFooter As DevExpress.XtraReports.UI.PageFooterBand
    Friend WithEvents XrControlStyle5 As DevExpress.XtraReports.UI.XRControlStyle
    Friend WithEvents XrControlStyle6 As DevExpress.XtraReports.UI.XRControlStyle
    Friend WithEvents XrControlStyle7 As DevExpress.XtraReports.UI.XRControlStyle
    Friend WithEvents XrControlStyle8 As DevExpress.XtraReports.UI.XRControlStyle
    ''' <summary>
    ''' Set by the caller before printing; ReportGrid_BeforePrint reads it and passes it to
    ''' PrintAsInfo.
    ''' </summary>
    Public Property isPreview As Boolean
    ''' <summary>
    ''' These properties give callers outside the assembly access to the Friend band fields, so they
    ''' can add controls to the bands.
    ''' </summary>
    Public ReadOnly Property RepDetail As DevExpress.XtraReports.UI.DetailBand
        Get
            Return Detail
        End Get
    End Property
    Public ReadOnly Property RepTopMargin As DevExpress.XtraReports.UI.TopMarginBand
        Get
            Return TopMargin
        End Get
    End Property
    Public ReadOnly Property RepBottomMargin As DevExpress.XtraReports.UI.BottomMarginBand
        Get
            Return BottomMargin
        End Get
    End Property
    Public ReadOnly Property RepPageHeader As DevExpress.XtraReports.UI.PageHeaderBand
        Get
            Return PageHeader
        End Get
    End Property
    Public ReadOnly Property RepHeader As DevExpress.XtraReports.UI.ReportHeaderBand
        Get
            Return ReportHeader
        End Get
    End Property
    Public ReadOnly Property RepPageFooter As DevExpress.XtraReports.UI.PageFooterBand
        Get
            Return PageFooter
        End Get
    End Property
    'NOTE: The following procedure is required by the Report Designer
    'It can be modified using the Report Designer.  
    'Do not modify it using the code editor.
    Private Sub InitializeComponent()
        Me.Detail = New DevExpress.XtraReports.UI.DetailBand()
        Me.TopMargin = New DevExpress.XtraReports.UI.TopMarginBand()
        Me.BottomMargin = New DevExpress.XtraReports.UI.BottomMarginBand()
        Me.XrControlStyle4 = New DevExpress.XtraReports.UI.XRControlStyle()
        Me.PageHeader = New DevExpress.XtraReports.UI.PageHeaderBand()
        Me.ReportHeader = New DevExpress.XtraReports.UI.ReportHeaderBand()
        Me.PageFooter = New DevExpress.XtraReports.UI.PageFooterBand()
        Me.XrControlStyle5 = New DevExpress.XtraReports.UI.XRControlStyle()
        Me.XrControlStyle6 = New DevExpress.XtraReports.UI.XRControlStyle()
        Me.XrControlStyle7 = New DevExpress.XtraReports.UI.XRControlStyle()
        Me.XrControlStyle8 = New DevExpress.XtraReports.UI.XRControlStyle()
        DirectCast(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'Detail
        '
        Me.Detail.Expanded = False
        Me.Detail.HeightF = 7.291667!
        Me.Detail.Name = "Detail"
        Me.Detail.Padding = New DevExpress.XtraPrinting.PaddingInfo(0, 0, 0, 0, 100.0!)
        Me.Detail.TextAlignment = DevExpress.XtraPrinting.TextAlignment.TopLeft
        '
        'Margins
        '
        Me.Margins.Left = 100
        Me.Margins.Right = 100
        '
        'TopMargin
        '
        Me.TopMargin.HeightF = 36.45833!
        Me.TopMargin.Name = "TopMargin"
        Me.TopMargin.Padding = New DevExpress.XtraPrinting.PaddingInfo(0, 0, 0, 0, 100.0!)
        Me.TopMargin.TextAlignment = DevExpress.XtraPrinting.TextAlignment.TopLeft
        '
        'BottomMargin
        '
        Me.BottomMargin.HeightF = 48.95833!
        Me.BottomMargin.Name = "BottomMargin"
        Me.BottomMargin.Padding = New DevExpress.XtraPrinting.PaddingInfo(0, 0, 0, 0, 100.0!)
        Me.BottomMargin.TextAlignment = DevExpress.XtraPrinting.TextAlignment.TopLeft
        '
        'XrControlStyle4
        '
        Me.XrControlStyle4.BackColor = System.Drawing.Color.Gainsboro
        Me.XrControlStyle4.Name = "XrControlStyle4"
        Me.XrControlStyle4.TextAlignment = DevExpress.XtraPrinting.TextAlignment.MiddleLeft
        '
        'PageHeader
        '
        Me.PageHeader.HeightF = 12.5!
        Me.PageHeader.Name = "PageHeader"
        '
        'ReportHeader
        '
        Me.ReportHeader.HeightF = 40.625!
        Me.ReportHeader.Name = "ReportHeader"
        '
        'PageFooter
        '
        Me.PageFooter.HeightF = 6.25!
        Me.PageFooter.Name = "PageFooter"
        '
        'XrControlStyle5
        '
        Me.XrControlStyle5.Font = New System.Drawing.Font("Times New Roman", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.XrControlStyle5.Name = "XrControlStyle5"
        '
        'XrControlStyle6
        '
        Me.XrControlStyle6.BackColor = System.Drawing.SystemColors.ActiveCaption
        Me.XrControlStyle6.BorderColor = System.Drawing.Color.Transparent
        Me.XrControlStyle6.Borders = DevExpress.XtraPrinting.BorderSide.All
        Me.XrControlStyle6.BorderWidth = 2.0!
        Me.XrControlStyle6.Font = New System.Drawing.Font("Times New Roman", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.XrControlStyle6.Name = "XrControlStyle6"
        Me.XrControlStyle6.TextAlignment = DevExpress.XtraPrinting.TextAlignment.MiddleLeft
        '
        'XrControlStyle7
        '
        Me.XrControlStyle7.Name = "XrControlStyle7"
        Me.XrControlStyle7.TextAlignment = DevExpress.XtraPrinting.TextAlignment.MiddleLeft
        '
        'XrControlStyle8
        '
        Me.XrControlStyle8.Name = "XrControlStyle8"
        '
        'ReportGrid
        '
        Me.Bands.AddRange(New DevExpress.XtraReports.UI.Band() {Me.Detail, Me.TopMargin, Me.BottomMargin, Me.PageHeader, Me.ReportHeader, Me.PageFooter})
        Me.Margins = New System.Drawing.Printing.Margins(100, 100, 36, 49)
        Me.StyleSheet.AddRange(New DevExpress.XtraReports.UI.XRControlStyle() {Me.XrControlStyle4, Me.XrControlStyle5, Me.XrControlStyle6, Me.XrControlStyle7, Me.XrControlStyle8})
        Me.Version = "11.2"
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

    Sub New()

        ' Этот вызов является обязательным для работы конструктора.
        InitializeComponent()
        ' Добавьте все инициализирующие действия после вызова InitializeComponent().
    End Sub

    ''' <summary>
    ''' The column name is the cell name without its first five characters. For example, a cell
    ''' named "Cell_Active" reads the column "Active". A Nothing value converts to False and shows
    ''' "-".
    ''' </summary>
    Public Sub Boolean_BeforePrint(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintEventArgs)
        Dim txt As DevExpress.XtraReports.UI.XRTableCell
        txt = CType(sender, DevExpress.XtraReports.UI.XRTableCell)
        If System.Convert.ToBoolean(Me.GetCurrentColumnValue(Mid(txt.Name, 6))) Then
            DirectCast(txt, DevExpress.XtraReports.UI.XRFieldEmbeddableControl).Text = "+"
        Else
            DirectCast(txt, DevExpress.XtraReports.UI.XRFieldEmbeddableControl).Text = "-"
        End If
    End Sub


    ''' <summary>
    ''' Needs PrintingSystem.Document to be built already. When bookmark i has the same text as
    ''' bookmark i-1, the earlier one is removed and i stays put, because the list has shifted. For
    ''' example, A,A,A,B first becomes A,A,B, then A,B, and then i moves past B. The last bookmark
    ''' of each run is kept, and identical texts that are not neighbours are all kept. With zero or
    ''' one bookmark the loop does not run.
    ''' </summary>
    Public Sub AdjustBookmarks()
        Dim bm As DevExpress.XtraPrinting.IBookmarkNodeCollection
        bm = PrintingSystem.Document.BookmarkNodes
        Dim i As Integer = 1
        While i < bm.Count
            If bm(i).Text = bm(i - 1).Text Then
                bm.RemoveAt(i - 1)
            Else
                i += 1
            End If
        End While
    End Sub

    Private Sub ReportGrid_BeforePrint(sender As Object, e As Drawing.Printing.PrintEventArgs) Handles Me.BeforePrint
        Dim bandMargin As DevExpress.XtraReports.UI.Band = Nothing
        Dim bPvw As Boolean = DirectCast(sender, Core.UI.ReportGrid).isPreview
        ' If the report has more than one TopMarginBand, the last one found wins. If it has none,
        ' bandMargin stays Nothing and nothing extra is printed.
        For Each oBand In DirectCast(sender, Core.UI.ReportGrid).Bands
            If Not IsNothing(TryCast(oBand, DevExpress.XtraReports.UI.TopMarginBand)) Then
                bandMargin = DirectCast(oBand, DevExpress.XtraReports.UI.TopMarginBand)
            End If
        Next
        If Not IsNothing(bandMargin) Then
            XtraReportTemplate.PrintAsInfo(bandMargin, Me.Name, Settings.HostingEnvironment.BOS.CoreParams.CompanyName, bPvw)
        End If

    End Sub

End Class
