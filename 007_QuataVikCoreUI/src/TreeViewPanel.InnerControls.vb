' Hands outside callers the panel's inner controls (details layout panel, tree list, ribbon and
' its default page category) and the current content of two status-bar items, each through a
' parameterless function that returns the object directly.
Partial Public Class TreeViewPanel
    Inherits DevExpress.Xpf.Docking.DocumentPanel
    
    Public Function InnerDetailsPanel() As DevExpress.Xpf.Docking.LayoutPanel
        Return Me.DetailsPanel
    End Function
    
    Public Function InnerTree() As DevExpress.Xpf.Grid.TreeListControl
        Return Me.Tree
    End Function
    
    ''' <summary>
    ''' Returns the item's Content value rather than the item, so callers get whatever object was
    ''' last assigned, which may be Nothing.
    ''' </summary>
    Public Function StatusBarSelectedRowsContent() As Object
        Return Me.StatusBarSelectedRows.Content
    End Function
    
    Public Function StatusBarCurrentRowContent() As Object
        Return Me.StatusBarCurrentRow.Content
    End Function
    
    ''' <summary>
    ''' The ribbon and its default page category come back as references, so changes made by callers
    ''' act on the live controls.
    ''' </summary>
    Public Function InnerRibbonControl() As DevExpress.Xpf.Ribbon.RibbonControl
        Return Me.RibbonControl
    End Function
    
    Public Function InnerRibbonDefaultPageCategory() As DevExpress.Xpf.Ribbon.RibbonDefaultPageCategory
        Return Me.RibbonDefaultPageCategory
    End Function
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
End Class
