' Adds entries grids (EntriesControl) to dialogs and document windows, and handles the base
' window's entries-related events. A dialog places a named control in a layout item. A document
' window binds the control to its Doc, routes the grid's status, key and cell-change events to
' window handlers, and registers it for tab validation. The base window raises events to refresh,
' clear, validate or focus entries grids, and each handler scans the window's Controls collection
' for EntriesControl instances. RegenerateEntriesWithoutStore rebuilds entries through InnerSave,
' first saving the document when its state requires that.
Option Explicit On

Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Core
Imports QuataVik.Core.UI

''' <summary>
''' Dialog variant that places entries controls by name, without binding them to a document.
''' </summary>
Public Class EntriesDialogWindow
    Inherits DialogWindow

    Public Sub New()
        MyBase.New(Nothing)
    End Sub

    ''' <summary>
    ''' Convenience overload that forwards to the container overload with Nothing as the container.
    ''' </summary>
    Public Function AddEntriesControl(name As String, Optional HorizontalAlignment As System.Windows.HorizontalAlignment = System.Windows.HorizontalAlignment.Stretch,
                                      Optional VerticalAlignment As System.Windows.VerticalAlignment = System.Windows.VerticalAlignment.Stretch) As EntriesControl
        Return AddEntriesControl(Nothing, name, HorizontalAlignment, VerticalAlignment)
    End Function

    Public Function AddEntriesControl(container As DevExpress.Xpf.LayoutControl.LayoutGroup, name As String,
                                      Optional HorizontalAlignment As System.Windows.HorizontalAlignment = System.Windows.HorizontalAlignment.Stretch,
                                      Optional VerticalAlignment As System.Windows.VerticalAlignment = System.Windows.VerticalAlignment.Stretch) As EntriesControl
        ' The name check runs before the layout item is created, so it precedes any layout change.
        CheckControlExistence(name)
        Dim myLayoutItem As LayoutItemWithRequired = AddLayoutItem(container, "")
        Dim ctrl As New EntriesControl
        ' The name is stored upper-cased, so "cash" and "CASH" give the same control name.
        ctrl.Name = name.ToUpper()
        ctrl.Owner = Me
        ctrl.HorizontalAlignment = HorizontalAlignment
        ctrl.VerticalAlignment = VerticalAlignment

        myLayoutItem.Content = ctrl
        AddInCollections(ctrl, myLayoutItem, False)
        Return ctrl
    End Function

End Class
Public MustInherit Class EntriesDocumentWindow
    Inherits POEntriesDocumentWindow(Of Document)

    Protected Sub LoadDataToExtensionControls([extension] As DocumentExtension)
        MyBase.LoadDataToExtensionControls()
    End Sub

    Protected Sub FillExtension([extension] As DocumentExtension)
        MyBase.FillExtension()
    End Sub

End Class
'В связи с внедрением расширений не выполняется множественное наследование. Перешли на лидеру
Public MustInherit Class POEntriesDocumentWindow(Of T As Document)
    Inherits PODocumentWindow(Of T)

    Protected Sub New()
        MyBase.New
    End Sub

    ''' <summary>
    ''' The control is created bound to the current Doc, so Doc must be set before this call. The
    ''' layout item always stretches vertically, whatever VerticalAlignment is passed; that argument
    ''' applies to the control itself.
    ''' </summary>
    Protected Function AddEntriesControl(Container As DevExpress.Xpf.LayoutControl.LayoutGroup, Optional HorizontalAlignment As System.Windows.HorizontalAlignment = System.Windows.HorizontalAlignment.Stretch, Optional VerticalAlignment As System.Windows.VerticalAlignment = System.Windows.VerticalAlignment.Stretch) As EntriesControl
        Dim newControl As New EntriesControl(Doc)
        Dim myLayoutItem As LayoutItemWithRequired = AddLayoutItem(Container, newControl, HorizontalAlignment)
        myLayoutItem.VerticalAlignment = System.Windows.VerticalAlignment.Stretch
        newControl.HorizontalAlignment = HorizontalAlignment
        newControl.VerticalAlignment = VerticalAlignment
        newControl.Owner = Me
        ' Grid events are routed to this window, so status-bar text, Escape, Ctrl+Enter and cell
        ' edits are all handled at window level.
        AddHandler newControl.Grid.WriteToStatusBarForCurrentRow, AddressOf Me.WriteToStatusBarForCurrentRow
        AddHandler newControl.Grid.EscapePressed, AddressOf OnGridEscapePressed
        AddHandler newControl.Grid.ControlEnterPressed, AddressOf OnGridControlEnterPressed
        AddHandler newControl.Grid.View.CellValueChanged, AddressOf GridCellValueChanged
        AddControl(newControl, "", Nothing)
        TabValidationHelper.RegisterControl(newControl)
        Return newControl
    End Function

    ''' <summary>
    ''' Returns True once entries are regenerated. Returns False if the user declines, the save
    ''' fails or an exception occurs; exceptions go to Settings.ErrorHandler.
    ''' </summary>
    Protected Function RegenerateEntriesWithoutStore() As Boolean
        Try
            ' Regeneration needs a stored, non-draft document unless the document allows
            ' regeneration for drafts. For example, a new unsaved document with
            ' AllowRegenerateSystemEntriesWhenStoreAsDraft False triggers the Yes/No prompt, whose
            ' default button is No.
            If Doc.AllowRegenerateSystemEntriesWhenStoreAsDraft = False AndAlso (Doc.StoredInDb = False OrElse Doc.IsDraftOrDeleted) Then
                If MessageBox.Show(QuataVik.Accountant.BusinessObjects.Resources.Resources.ForEntriesMustSaveDoc, CommonConst.ProgramName, Windows.MessageBoxButton.YesNo, Windows.MessageBoxImage.Question, Windows.MessageBoxResult.No) = Windows.MessageBoxResult.Yes Then
                    If Not SaveDocument(False) Then Return False
                Else
                    Return False
                End If
            End If

            ' StoreMode.None with RegenerateEntries asks InnerSave to rebuild entries without
            ' storing. StoreMode.None also makes InnerValidateEntriesControl skip its
            ' required-grid check.
            Dim StoreRequest As New StoreRequest With {.StoreMode = StoreMode.None, .RegenerateEntries = True}
            InnerSave(StoreRequest)
            Return True
        Catch ex As Exception
            Settings.ErrorHandler(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Empty hook that derived windows can override. It runs when the base reports an ASException
    ''' whose Field is EntriesEngine.
    ''' </summary>
    Protected Overridable Sub RefreshEntriesControlFromDocument()
    End Sub

    Private Sub DocumentWindow_RefreshRequiredEntriesGrids() Handles MyBase.RefreshRequiredEntriesGrids
        Dim ctl As System.Windows.Controls.Control
        ' Every EntriesControl in the window gets its transaction buttons reconfigured.
        For i As Integer = 0 To Controls.Count - 1
            ctl = Controls(i).Control
            If TypeOf ctl Is EntriesControl Then
                DirectCast(ctl, EntriesControl).GridControlTransactions.ConfigureButtons()
            End If
        Next
    End Sub
    Private Sub DocumentWindow_CallRefreshEntriesControlFromDocument(ex As ASException) Handles MyBase.CallRefreshEntriesControlFromDocument
        If ex.Field = "EntriesEngine" Then
            RefreshEntriesControlFromDocument()
        End If
    End Sub

    Private Sub DocumentWindow_ClearEntriesRows() Handles MyBase.ClearEntriesRows
        Dim ctl As System.Windows.Controls.Control
        ' The scan runs from the end, so only the last EntriesControl in Controls is examined. Its
        ' rows are cleared only when they are system generated and not already empty; otherwise
        ' nothing is cleared.
        For i As Integer = Controls.Count - 1 To 0 Step -1
            ctl = Controls(i).Control
            If TypeOf ctl Is EntriesControl Then
                Dim entriesControl = DirectCast(ctl, EntriesControl)
                If entriesControl.EntriesState <> EntriesStates.SystemGenerated OrElse entriesControl.EntriesRows.Count = 0 Then
                    Exit For
                End If
                entriesControl.EntriesRows.Clear()
                Exit Sub
            End If
        Next
    End Sub

    Private Sub DocumentWindow_InnerValidateEntriesControl(myControl As System.Windows.Controls.Control, sr As StoreRequest) Handles MyBase.InnerValidateEntriesControl
        If TypeOf myControl Is EntriesControl Then
            Dim EntriesControl = CType(myControl, EntriesControl)
            Dim grid = EntriesControl.GridControlTransactions
            ' An in-progress cell edit is committed first, so a row still being typed counts in
            ' VisibleRowCount.
            grid.View.CommitEditing()
            ' The emptiness check applies only to real saves. Draft requests and StoreMode.None
            ' requests, such as the regeneration request, pass even with an empty required grid.
            If Not sr.MakeDraft AndAlso sr.StoreMode <> StoreMode.None AndAlso grid.IsRequired Then
                If grid.Grid.VisibleRowCount = 0 Then
                    ' Focus moves to the grid before the throw, so the user lands on the list
                    ' named in the message.
                    SetFocus(grid, True)
                    Throw New ASException(String.Format(QuataVik.Core.Resources.NamedListIsEpmty, grid.Caption))
                End If
            End If
        End If
    End Sub

    Private Sub DocumentWindow_PreviewKeyDownControlKeyG() Handles MyBase.PreviewKeyDownControlKeyG
        Dim ctl As System.Windows.Controls.Control
        ' As with clearing rows, only the last EntriesControl is used. If it already has keyboard
        ' focus nothing happens; otherwise its tab is brought forward and a new row is started.
        For i As Integer = Controls.Count - 1 To 0 Step -1
            ctl = Controls(i).Control
            If TypeOf ctl Is EntriesControl Then
                Dim entriesControl = DirectCast(ctl, EntriesControl)
                If entriesControl.IsKeyboardFocusWithin Then
                    Exit For
                End If
                FocusingParentTab(entriesControl)
                entriesControl.SetFocusAndAddRow()
                Exit Sub
            End If
        Next
    End Sub

    Protected Sub WriteInHistory()
        ' Id is the document ISN. Description and Details both hold the type-date-number
        ' description, followed by the current local time in brackets.
        Dim newHistoryItem As New HistoryItem(HistoryItem.ItemCategory.Doc) With {.Type = 1}
        With newHistoryItem
            .Id = Doc.DocISN().ToString()
            .Description = Main.BOS.CS().GetDocumentDescription(Doc, DocumentDescriptionMode.TypeDateNum) & " [" & CStr(DateTime.Now) & "]"
            .Details = .Description
            .Icon = "doc_16.png"
        End With
        Settings.HostingEnvironment().WriteInHistory(newHistoryItem)
    End Sub
End Class
