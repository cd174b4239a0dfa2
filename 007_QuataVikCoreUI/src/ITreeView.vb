''' <summary>
''' Extends IDataView for hierarchical data. Shadows hides IDataView's members of the same name with
''' read-only key and parent field names that link each row to its parent. It adds settings for node
''' images and recursive selection, plus overloaded load hooks that receive the TreeViewPanel doing
''' the loading.
''' </summary>
Public Interface ITreeView
    Inherits IDataView

#Region "ReadOnly Properties"
    Shadows ReadOnly Property KeyFieldName As String
    Shadows ReadOnly Property ParentFieldName As String
    ReadOnly Property ShowImage As Boolean
    ReadOnly Property ImageFieldName As String
    ReadOnly Property ImageSelector As DevExpress.Xpf.Grid.TreeListNodeImageSelector
    ReadOnly Property AllowRecursiveSelection As Boolean
#End Region

#Region "Functions"
    Sub ButtonTooltipClick(dataRow As Object)
    Overloads Sub BeforeLoadData(tvp As TreeViewPanel)
    Overloads Sub AfterLoadData(tvp As TreeViewPanel)
    Overloads Sub ShowProgressWindow(tvp As TreeViewPanel)
    Overloads Function LoadUpdatedRows(key As Object, tvp As TreeViewPanel) As Integer
#End Region

End Interface
