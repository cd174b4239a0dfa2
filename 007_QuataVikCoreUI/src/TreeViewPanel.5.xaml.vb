Partial Public Class TreeViewPanel
    Inherits DevExpress.Xpf.Docking.DocumentPanel
    
    ''' <summary>
    ''' Friend fields are visible only inside this assembly, so these Public functions are how
    ''' outside callers reach the panel's parts. Each one returns the live instance, so changes a
    ''' caller makes show up in this panel.
    ''' </summary>
    Public Function InnerDetailsPanel() As DevExpress.Xpf.Docking.LayoutPanel
        Return Me.DetailsPanel
    End Function
    
    Public Function InnerTree() As DevExpress.Xpf.Grid.TreeListControl
        Return Me.Tree
    End Function
    
    ''' <summary>
    ''' Only the content is exposed, typed as Object. Callers can read the selected-rows text but
    ''' cannot replace the status item itself.
    ''' </summary>
    Public Function StatusBarSelectedRowsContent() As Object
        Return Me.StatusBarSelectedRows.Content
    End Function
    
    ''' <summary>
    ''' Read-only like the selected-rows accessor. A caller that casts the result must expect
    ''' whatever type was last assigned to Content.
    ''' </summary>
    Public Function StatusBarCurrentRowContent() As Object
        Return Me.StatusBarCurrentRow.Content
    End Function
    
    Public Function InnerRibbonControl() As DevExpress.Xpf.Ribbon.RibbonControl
        Return Me.RibbonControl
    End Function
    
    ''' <summary>
    ''' Code that adds ribbon pages from outside this class needs this category, not just the ribbon
    ''' control.
    ''' </summary>
    Public Function InnerRibbonDefaultPageCategory() As DevExpress.Xpf.Ribbon.RibbonDefaultPageCategory
        Return Me.RibbonDefaultPageCategory
    End Function
    
    Friend WithEvents cmdCopy As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents cmdCut As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents cmdPaste As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents bRefreshDataView As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents bShowDataViewDialog As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents chkReportDetail As DevExpress.Xpf.Bars.BarCheckItem
    
    Friend WithEvents cmdClearSort As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents cmdColumnChooser As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents cmdFind As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents cmdAutoFilter As DevExpress.Xpf.Bars.BarCheckItem
    
    Friend WithEvents cmdFilter As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents btnFilterSelected As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents btnClearFilter As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents cmdExpandGroups As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents cmdCollapseGroups As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents chkShowGroupSummaryEditor As DevExpress.Xpf.Bars.BarCheckItem
    
    Friend WithEvents cmdClearGroup As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents cmdGroupPanel As DevExpress.Xpf.Bars.BarCheckItem
    
    Friend WithEvents cmdSelectAll As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents cmdSelectMarked As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents cmdSelectByMask As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents cmdUnSelectByMask As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents cmdCardView As DevExpress.Xpf.Bars.BarCheckItem
    
    Friend WithEvents bSelect As DevExpress.Xpf.Bars.BarSubItem
    
    Friend WithEvents bExportDocumentWord As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents bExportDocumentExcel As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents bExportDocumentXML As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents bPrintPreview As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents bPrint As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents bPrintOptions As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents bExportToExcel As DevExpress.Xpf.Bars.BarSubItem
    
    Friend WithEvents bExportXls As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents bExportXlsX As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents cmdShowTransactions As DevExpress.Xpf.Bars.BarCheckItem
    
    Friend WithEvents BarButtonHelp As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents cmdSave As DevExpress.Xpf.Bars.BarButtonItem
    
    ''' <summary>
    ''' Static items only display content and raise no commands. The current-row and selected-rows
    ''' items are the only ones exposed above.
    ''' </summary>
    Friend WithEvents StatusBarCurrentRow As DevExpress.Xpf.Bars.BarStaticItem
    
    Friend WithEvents StatusBarSelectedRows As DevExpress.Xpf.Bars.BarStaticItem
    
    Friend WithEvents StatusBarDBName As DevExpress.Xpf.Bars.BarStaticItem
    
    Friend WithEvents StatusBarLogin As DevExpress.Xpf.Bars.BarStaticItem
    
    Friend WithEvents RibbonControl As DevExpress.Xpf.Ribbon.RibbonControl
    
    Friend WithEvents RibbonPageHome As DevExpress.Xpf.Ribbon.RibbonPage
    
    Friend WithEvents RibbonPageGroupRecords As DevExpress.Xpf.Ribbon.RibbonPageGroup
    
    Friend WithEvents RibbonPageGroupDataView As DevExpress.Xpf.Ribbon.RibbonPageGroup
    
    Friend WithEvents RibbonPageGroupPrint As DevExpress.Xpf.Ribbon.RibbonPageGroup
    
    Friend WithEvents RibbonPageGroupDocument As DevExpress.Xpf.Ribbon.RibbonPageGroup
    
    ''' <summary>
    ''' This link is one placement of cmdShowTransactions in a ribbon group. Changing the link
    ''' affects only that placement, while changing the item affects every place it appears.
    ''' </summary>
    Friend WithEvents cmdShowTransactionsLink As DevExpress.Xpf.Bars.BarCheckItemLink
    
    Friend WithEvents RibbonPageData As DevExpress.Xpf.Ribbon.RibbonPage
    
    Friend WithEvents RibbonPageGroupView As DevExpress.Xpf.Ribbon.RibbonPageGroup
    
    Friend WithEvents RibbonPageGroupDataFilter As DevExpress.Xpf.Ribbon.RibbonPageGroup
    
    Friend WithEvents RibbonPageGroupDataGroup As DevExpress.Xpf.Ribbon.RibbonPageGroup
    
    Friend WithEvents RibbonPageGroupSelect As DevExpress.Xpf.Ribbon.RibbonPageGroup
    
    Friend WithEvents RibbonPageExport As DevExpress.Xpf.Ribbon.RibbonPage
    
    Friend WithEvents RibbonPageGroupExport As DevExpress.Xpf.Ribbon.RibbonPageGroup
    
    Friend WithEvents RibbonPageHelp As DevExpress.Xpf.Ribbon.RibbonPage
    
    Friend WithEvents RibbonPageGroupHelp As DevExpress.Xpf.Ribbon.RibbonPageGroup
End Class
