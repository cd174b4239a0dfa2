''' <summary>
''' Abstract data view that shows its rows in a DevExpress tree list hosted in a TreeViewPanel.
''' ShowBrowser creates the panel and runs BeforeLoadData. It then binds and docks the panel, either
''' loading data at once or queuing a modal progress window on the dispatcher. ShowProgressWindow
''' finishes that deferred path with AfterLoadData and column fitting. The DataViewPanel load hooks
''' are sealed as no-ops, so subclasses override the TreeViewPanel overloads instead.
''' LoadUpdatedRows edits the shared Data list in place, and card view and transactions are turned
''' off.
''' </summary>
Public MustInherit Class TreeView(Of T, B As BusinessObjectsServerBase)
    Inherits DataView(Of T, B)
    Implements ITreeView

    Protected Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' The tree's key and parent fields are the view's KeyFieldName and ParentFieldName.
    ''' </summary>
    Private ReadOnly Property TreeKeyFieldName As String Implements ITreeView.KeyFieldName
        Get
            Return KeyFieldName()
        End Get
    End Property

    Private ReadOnly Property TreeParentFieldName As String Implements ITreeView.ParentFieldName
        Get
            Return ParentFieldName()
        End Get
    End Property

    ''' <summary>
    ''' These defaults give a tree with no node images and no recursive selection; subclasses
    ''' override them to change what the ITreeView consumer receives.
    ''' </summary>
    Public Overridable ReadOnly Property ShowImage As Boolean Implements ITreeView.ShowImage
        Get
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property ImageFieldName As String Implements ITreeView.ImageFieldName
        Get
            Return String.Empty
        End Get
    End Property

    Public Overridable ReadOnly Property ImageSelector As DevExpress.Xpf.Grid.TreeListNodeImageSelector Implements ITreeView.ImageSelector
        Get
            Return Nothing
        End Get
    End Property

    Public Overridable ReadOnly Property AllowRecursiveSelection As Boolean Implements ITreeView.AllowRecursiveSelection
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Sealed empty overrides, so the base DataView load sequence does nothing for trees and only
    ''' the TreeViewPanel overloads carry hook logic.
    ''' </summary>
    Protected NotOverridable Overloads Overrides Sub AfterLoadData(dvp As DataViewPanel)
    End Sub

    Protected NotOverridable Overloads Overrides Sub BeforeLoadData(dvp As DataViewPanel)
    End Sub

    ''' <summary>
    ''' Leaves Data unchanged and always returns -1; the ITreeView path uses the TreeViewPanel
    ''' overload.
    ''' </summary>
    Public Overloads Function LoadUpdatedRows(ByVal key As Object, ByVal dvp As DataViewPanel) As Integer

        Return -1

    End Function

    Protected Overridable Overloads Sub AfterLoadData(tvp As TreeViewPanel) Implements ITreeView.AfterLoadData
    End Sub

    Protected Overridable Overloads Sub BeforeLoadData(tvp As TreeViewPanel) Implements ITreeView.BeforeLoadData
    End Sub

    ''' <summary>
    ''' Returns the index of the last appended row, or -1 if nothing was appended. Example: with 5
    ''' rows where rows 1 and 3 match the key and 2 updated rows come back, rows 3 and 1 are
    ''' removed, leaving 3 rows, the 2 new rows are appended, and 4 is returned.
    ''' </summary>
    Public Overloads Function LoadUpdatedRows(ByVal key As Object, ByVal tvp As TreeViewPanel) As Integer Implements ITreeView.LoadUpdatedRows

        Dim ind As Integer = -1

        ' Parameters are pushed first so GetUpdatedRows runs against the view's current
        ' parameters; a DataProvider that is not an UpdatableDataProviderBase makes this cast
        ' throw.
        ApplyParametersToDataProvider()
        Dim entityList As List(Of T) = CType(DataProvider, UpdatableDataProviderBase(Of T, B)).GetUpdatedRows(key)

        Dim rowssToRemove As List(Of Integer) = New List(Of Integer)

        For i As Integer = 0 To Data.Count - 1
            ' Every row must implement IMatchedUpdateKey, or this cast throws.
            If (CType(Data(i), IMatchedUpdateKey).Matched(key)) Then rowssToRemove.Add(i)
        Next

        If rowssToRemove.Count <> 0 Then
            ' Removing from the highest index down keeps the stored indexes of rows not yet
            ' removed valid.
            For i As Integer = rowssToRemove.Count - 1 To 0 Step -1
                Data.RemoveAt(rowssToRemove(i))
            Next
            ' Summary is refreshed only when rows were removed; appending alone does not trigger
            ' it here.
            tvp.Tree.UpdateTotalSummary()
        End If

        If entityList.Count <> 0 Then
            For Each en As T In entityList
                Data.Add(en)
            Next
            ind = Data.Count - 1
        End If

        Return ind

    End Function

    Private Delegate Sub ShowProgressWindowDelegate(ByVal value As TreeViewPanel)

    Private Sub ShowProgressWindow(ByVal tvp As TreeViewPanel) Implements ITreeView.ShowProgressWindow

        ' Clears the wait cursor set in ShowBrowser before the modal dialog takes over.
        System.Windows.Input.Mouse.OverrideCursor = Nothing

        Dim pw As New DataViewLoadProgressWindow(Me, tvp)
        pw.Owner = Settings.HostingEnvironment
        pw.ShowDialog()

        ' In the deferred path ShowBrowser skipped AfterLoadData, so it runs here after the dialog
        ' closes.
        AfterLoadData(tvp)

        tvp.FitColumns()

        If tvp.Tree.VisibleRowCount > 0 Then
            System.Windows.Input.FocusManager.SetFocusedElement(tvp, tvp.Tree)
        End If

    End Sub

    ''' <summary>
    ''' A wait cursor is set here and cleared either at Loaded priority on the synchronous path or
    ''' in ShowProgressWindow.
    ''' </summary>
    Protected Overrides Sub ShowBrowser(Optional ByVal bOpenAsChild As Boolean = False)

        System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait

        Dim tvp As TreeViewPanel = New TreeViewPanel(Me)
        BeforeLoadData(tvp)
        ' LoadIndication.None means load synchronously and run AfterLoadData right away; otherwise
        ' loading is deferred to the progress window.
        If LoadingIndication = LoadIndication.None Then
            LoadData()
            AfterLoadData(tvp)
        End If

        tvp.BindData()

        tvp.SetRibbonItemsStates()

        Settings.HostingEnvironment.AddPanelToDocumentGroup(tvp, bOpenAsChild)


        If LoadingIndication = LoadIndication.None Then

            tvp.FitColumns()
            Settings.HostingEnvironment.LayoutManager.Activate(tvp)

            Settings.HostingEnvironment.Dispatcher.BeginInvoke(New Action(Sub() System.Windows.Input.Mouse.OverrideCursor = Nothing),
                                                                                  System.Windows.Threading.DispatcherPriority.Loaded,
                                                                                  Nothing)
        Else
            Settings.HostingEnvironment.LayoutManager.Activate(tvp)

            ' ApplicationIdle priority queues the dialog behind the docking, layout and render
            ' work already pending for the new panel.
            Settings.HostingEnvironment.Dispatcher.BeginInvoke(New ShowProgressWindowDelegate(AddressOf ShowProgressWindow),
                                                                                                     System.Windows.Threading.DispatcherPriority.ApplicationIdle,
                                                                                                     {tvp})
        End If


        ' Focus moves to the tree only when it shows rows, which on the deferred path may still be
        ' none at this point.
        If tvp.Tree.VisibleRowCount > 0 Then
            System.Windows.Input.FocusManager.SetFocusedElement(tvp, tvp.Tree)
        End If

    End Sub

    Protected Overridable Sub ButtonTooltipClick(ByVal dataRow As Object) Implements ITreeView.ButtonTooltipClick
    End Sub

    ''' <summary>
    ''' Card view is sealed off for trees, so the card templates below are never supplied.
    ''' </summary>
    Public NotOverridable Overrides Function CardViewAllowed() As Boolean
        Return False
    End Function

    Public NotOverridable Overrides Function GetCardHeaderTemplate() As System.Windows.DataTemplate

        Return Nothing

    End Function

    Public NotOverridable Overrides Function GetCardTemplate() As System.Windows.DataTemplate

        Return Nothing

    End Function

    Public NotOverridable Overrides ReadOnly Property AllowShowTransactions As Boolean
        Get
            Return False
        End Get
    End Property

End Class
