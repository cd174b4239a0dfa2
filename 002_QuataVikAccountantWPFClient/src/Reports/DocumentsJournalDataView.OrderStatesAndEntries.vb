' Runs the journal's document commands: moving a document's order number within its day, switching
' documents between draft and processed state, setting their ETL state, and generating or deleting
' their system entries. Most commands act on the selected rows when any are selected, and
' otherwise on the focused row. Each row's document is loaded through Main.BOS.CS and filtered by
' eligibility. The state and entry commands then reload each document and store it in its own
' BeginTrans/CommitTrans pair. Every command that reaches its last step refreshes the changed rows
' in Main.CurrentViewPanel by ISN.
Imports System.Windows
Imports System.Windows.Input
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Accountant.BusinessObjects.EntriesEngine
Imports QuataVik.Accountant.BusinessObjects.Reports.DocumentsJournalDataProvider
Imports QuataVik.Accountant.WPFClient.DirectoriesInner
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports MessageBox = QuataVik.Core.UI.MessageBox

Namespace Reports
Partial Public Class DocumentsJournalDataView
  Inherits DataView(Of DataRow, BusinessObjectsServer)

#Region "Methods Override"

  ''' <summary>
  ''' Asks CS for the previous free order number, given the document's ISN, current number and date.
  ''' When the same number comes back there is no free slot, so nothing is stored or refreshed.
  ''' Errors go to Settings.ErrorHandler instead of reaching the key handler.
  ''' </summary>
  Private Sub DocumentOrderNumberUp()
    If Main.CurrentViewPanel Is Nothing Then Return
    Try
      Dim row As DataRow = CType(Main.CurrentViewPanel.FocusedRow(), DataRow)
      If row Is Nothing Then Return
      Dim OrderNumber As Integer = Main.BOS.CS.GetPreviousFreeOrderNumber(row.ISN, row.OrderNum, row.Date)
      If OrderNumber <> row.OrderNum Then
        Main.BOS.BeginTrans()
        ' The last argument is False here and True in DocumentOrderNumberDown.
        Main.BOS.CS.ChangeDocumentOrderNumber(row.ISN, OrderNumber, False)
        Main.BOS.CommitTrans()
        Main.CurrentViewPanel.Update(row.ISN, True)
      End If
    Catch Exc As Exception
      Settings.ErrorHandler(Exc)
    End Try
  End Sub


  ''' <summary>
  ''' Mirror of DocumentOrderNumberUp, using the next free order number instead of the previous one.
  ''' </summary>
  Private Sub DocumentOrderNumberDown()
    If Main.CurrentViewPanel Is Nothing Then Return
    Try
      Dim row As DataRow = CType(Main.CurrentViewPanel.FocusedRow(), DataRow)
      If row Is Nothing Then Return
      Dim OrderNumber As Integer = Main.BOS.CS.GetNextFreeOrderNumber(row.ISN, row.OrderNum, row.Date)
      If OrderNumber <> row.OrderNum Then
        Main.BOS.BeginTrans()
        Main.BOS.CS.ChangeDocumentOrderNumber(row.ISN, OrderNumber, True)
        Main.BOS.CommitTrans()
        Main.CurrentViewPanel.Update(row.ISN, True)
      End If
    Catch Exc As Exception
      Settings.ErrorHandler(Exc)
    End Try
  End Sub

  ''' <summary>
  ''' Ctrl+Up and Ctrl+Down move the focused document to the previous or next free order number of
  ''' its day, in the journals that show the order number.
  ''' </summary>
  Private Sub DocumentsJournalShowDialog_PreviewKeyDown(sender As Object, e As KeyEventArgs)
    ' Modifiers must equal Control exactly, so Ctrl+Shift+Up is ignored. The whole shortcut is off
    ' when the order number column is hidden.
    If Not IsVisibleOrderNumColumn OrElse Keyboard.Modifiers <> ModifierKeys.Control Then Return
    If e.Key = Key.Up Then
      DocumentOrderNumberUp()
      ' The key is marked handled even when no free number exists, so the grid focus does not move
      ' either way.
      e.Handled = True
    ElseIf e.Key = Key.Down Then
      DocumentOrderNumberDown()
      e.Handled = True
    End If
  End Sub

  Private Sub SetDocDraftState()
    StoreDocuments(True)
  End Sub

  Private Sub SetDocProcessedState()
    StoreDocuments(False)
  End Sub

  ''' <summary>
  ''' True makes documents drafts and False makes them processed. Selected rows that don't qualify
  ''' are skipped silently, while an unqualified focused row throws. An empty result throws
  ''' OperationNotWritten.
  ''' </summary>
  Private Sub StoreDocuments(IsDraftState As Boolean)
    Dim mDocsList As New List(Of Document)
    Dim mDoc As Document

    If Main.CurrentViewPanel Is Nothing = False Then
      If Main.CurrentViewPanel.GetSelectedAny Then
        ' One confirmation covers the whole selection and comes before any document is loaded.
        If MessageBox.Show(If(IsDraftState, QuataVik.Core.Resources.ConfSelDocDraft, QuataVik.Core.Resources.ConfProcSelDrDoc), CommonConst.ProgramName, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then
          Exit Sub
        End If

        For Each mRow As DataRow In Main.CurrentViewPanel.GetSelectedRows(Of DataRow)()
          mDoc = Main.BOS.CS.LoadDocument(mRow.fDocType, mRow.ISN, False)
          If mDoc Is Nothing = False Then
            If mDoc.AllowStoreAsDraft Then
              ' In VB, AndAlso binds tighter than OrElse. The test therefore reads: making drafts
              ' needs a document that is not yet a draft, and processing needs one that is a draft
              ' or deleted.
              If IsDraftState = True AndAlso mDoc.IsDraft() = False OrElse IsDraftState = False AndAlso mDoc.IsDraftOrDeleted Then
                mDocsList.Add(mDoc)
              End If
            End If
          End If
        Next
      Else
        Dim mRow As DataRow = CType(Main.CurrentViewPanel.FocusedRow(), DataRow)
        If mRow Is Nothing = False Then
          mDoc = Main.BOS.CS.LoadDocument(mRow.fDocType, mRow.ISN, False)
          ' Same test as in the selection loop, but it also requires AllowStoreAsDraft. The
          ' confirmation names the document through Decode(True).
          If mDoc Is Nothing = False AndAlso mDoc.AllowStoreAsDraft AndAlso (IsDraftState = True AndAlso mDoc.IsDraft() = False OrElse IsDraftState = False AndAlso mDoc.IsDraftOrDeleted) Then
            If MessageBox.Show(String.Format(If(IsDraftState, QuataVik.Core.Resources.ConfDocDraft, QuataVik.Core.Resources.ConfProcDrDoc), mDoc.Decode(True)), CommonConst.ProgramName, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then
              Exit Sub
            End If
            mDocsList.Add(mDoc)
          Else
            Throw New ASException(QuataVik.Core.Resources.UnnecessaryMakeThisOperation)
          End If
        End If
      End If
    End If

    ' Also reached when no panel exists, no row is focused, or every selected document was
    ' filtered out.
    If mDocsList.Count = 0 Then
      Throw New ASException(QuataVik.Core.Resources.OperationNotWritten)
    End If

    ' Making drafts goes newest first and processing goes oldest first. Example: day1 #3, day1 #5
    ' and day2 #1 are made drafts as day2 #1, day1 #5, day1 #3, and processed in the reverse
    ' order.
    If mDocsList.Count <> 1 Then
      Dim mDocsListSorted As New List(Of Document)
      If IsDraftState = True Then
        mDocsListSorted.AddRange(mDocsList.OrderByDescending(Function(row As Document) row.DocDate).ThenByDescending(Function(row As Document) row.DocOrderNum))
      Else
        mDocsListSorted.AddRange(mDocsList.OrderBy(Function(row As Document) row.DocDate).ThenBy(Function(row As Document) row.DocOrderNum))
      End If
      mDocsList = mDocsListSorted
    End If

    Dim IsStateChangeAllowed As Boolean
    For Each lDoc In mDocsList
      ' Reloaded by ISN because storing earlier documents in this loop may have changed this one.
      ' The state test is repeated below for the same reason.
      mDoc = Main.BOS.CS.LoadDocument(lDoc.ISN, False)
      With mDoc
        IsStateChangeAllowed = False
        If IsDraftState AndAlso Not .IsDraft() OrElse Not IsDraftState AndAlso .IsDraftOrDeleted Then
          Main.BOS.BeginTrans()
          ' Entries that are not system generated (processed or draft) are not regenerated. They
          ' are cloned and put back as new entries so the store keeps them.
          Dim IsRegenerateEntries As Boolean = SettingsHelper.Inlist(.EntryState, EntryStates.SystemGenerated_Processed, EntryStates.SystemGenerated_Draft)
          ' Count is used as a Boolean here, so any nonzero count is True.
          If IsRegenerateEntries = False AndAlso .GetStoredEntriesList.Count Then
            Dim EntriesListCopy As New List(Of EntriesRow)
            For Each oEntriesRow As EntriesRow In .GetStoredEntriesList
              ' Each clone is made with lDoc, the copy loaded during filtering, as its argument.
              EntriesListCopy.Add(oEntriesRow.Clone(lDoc))
            Next
            ' The entry list is cleared and the clones are added back, so the following Store
            ' receives them as new entries.
            .SetNewEntryList()
            For Each oEntriesRow As EntriesRow In EntriesListCopy
              .AddNewEntry(oEntriesRow)
            Next
          End If
          ' Processing a document whose system entries must be regenerated, when its type does not
          ' allow regeneration while it is a draft, takes two stores. The first changes the state
          ' and the second regenerates the entries.
          If IsDraftState = False AndAlso IsRegenerateEntries AndAlso .AllowRegenerateSystemEntriesWhenStoreAsDraft = False Then
            If IsFASystemAmortDocs Then
              ' The cast assumes every document is an FAAMT_Amortisation whenever
              ' IsFASystemAmortDocs is set. The flag must be set before either Store call.
              Dim mAmortisationDoc As FAAMT_Amortisation = CType(mDoc, FAAMT_Amortisation)
              mAmortisationDoc.AllowDeleteOrMakeDraftFinalizeSystemDoc = True
              mAmortisationDoc.Store(New StoreRequest() With {.MakeDraft = IsDraftState, .IsDataChanged = False})
              mAmortisationDoc.Store(New StoreRequest() With {.StoreMode = StoreMode.WithRegenerateSystemEntriesOrDeleteEntries, .MakeDraft = IsDraftState, .RegenerateEntries = IsRegenerateEntries, .IsDataChanged = False})
            Else
              .Store(New StoreRequest() With {.MakeDraft = IsDraftState, .IsDataChanged = False})
              If Main.BOS.CS.IsMTDocument(.DocType) Then
                ' MT documents are reloaded between the two stores. Other types reuse the same
                ' instance.
                mDoc = Main.BOS.CS.LoadDocument(lDoc.ISN, False)
              End If
              mDoc.Store(New StoreRequest() With {.StoreMode = StoreMode.WithRegenerateSystemEntriesOrDeleteEntries, .MakeDraft = IsDraftState, .RegenerateEntries = IsRegenerateEntries, .IsDataChanged = False})
            End If
          Else
            ' Turning a deleted document into a draft does not regenerate its system entries when
            ' its type forbids regeneration in draft.
            If .AllowRegenerateSystemEntriesWhenStoreAsDraft = False AndAlso IsDraftState = True AndAlso .IsDeleted Then
              If IsRegenerateEntries Then
                IsRegenerateEntries = False
              End If
            End If
            If IsFASystemAmortDocs Then
              Dim mAmortisationDoc As FAAMT_Amortisation = CType(mDoc, FAAMT_Amortisation)
              mAmortisationDoc.AllowDeleteOrMakeDraftFinalizeSystemDoc = True
              mAmortisationDoc.Store(New StoreRequest() With {.MakeDraft = IsDraftState, .RegenerateEntries = IsRegenerateEntries, .IsDataChanged = False})
            Else
              .Store(New StoreRequest() With {.MakeDraft = IsDraftState, .RegenerateEntries = IsRegenerateEntries, .IsDataChanged = False})
            End If
          End If
          ' Each document commits on its own, so documents already stored stay committed if a
          ' later one throws.
          Main.BOS.CommitTrans()
        End If
      End With
    Next

    If Main.CurrentViewPanel Is Nothing = False Then
      For Each lDoc In mDocsList
        Main.CurrentViewPanel.Update(lDoc.ISN, True)
      Next
    End If
  End Sub

  ''' <summary>
  ''' Asks for the target ETL state first, and a cancelled dialog aborts. There is no confirmation,
  ''' and deleted documents or types that do not take part in ETL are skipped. An empty list simply
  ''' does nothing here.
  ''' </summary>
  Private Sub ChangeETLState()
    If Main.CurrentViewPanel Is Nothing Then Return
    Dim mDocsList As New List(Of Document)
    Dim mDoc As Document
    Dim ETLState As String = ""

    If Not GetETLState(ETLState) Then Return

    If Main.CurrentViewPanel.GetSelectedAny Then
      For Each mRow As DataRow In Main.CurrentViewPanel.GetSelectedRows(Of DataRow)()
        mDoc = Main.BOS.CS.LoadDocument(mRow.fDocType, mRow.ISN, False)
        If mDoc Is Nothing = False AndAlso mDoc.IsDeleted() = False AndAlso Main.BOS.CS.DocTypeParticipateInETL(mDoc.DocType) = True Then
          mDocsList.Add(mDoc)
        End If
      Next
    Else
      Dim mRow As DataRow = CType(Main.CurrentViewPanel.FocusedRow(), DataRow)
      If mRow Is Nothing = False Then
        mDoc = Main.BOS.CS.LoadDocument(mRow.fDocType, mRow.ISN, False)
        If mDoc Is Nothing = False AndAlso mDoc.IsDeleted() = False AndAlso Main.BOS.CS.DocTypeParticipateInETL(mDoc.DocType) = True Then
          mDocsList.Add(mDoc)
        End If
      End If
    End If

    Mouse.OverrideCursor = Cursors.Wait
    For Each mDocument In mDocsList
      ' Both the document's current ETL state and the chosen one are passed.
      Main.BOS.CS.UpdateDocETLState(mDocument.ISN, mDocument.ETLState, ETLState)
      ' The row is refreshed by DocISN() rather than by ISN.
      Main.CurrentViewPanel.Update(mDocument.DocISN(), True)
    Next
    Mouse.OverrideCursor = Nothing
  End Sub

  ''' <summary>
  ''' The chosen state comes back through the ByRef parameter. The function returns True only when
  ''' the dialog is confirmed, and on cancel ETLState stays empty.
  ''' </summary>
  Private Function GetETLState(ByRef ETLState As String) As Boolean
    ETLState = ""

    Dim mDialogWindow = New DialogWindow(mDialogOwnerWindow) With {.Caption = QuataVik.Core.Resources.ETLState}
    mDialogWindow.Name = "ChangeETLState"
    mDialogWindow.AddDropDownControl("ETLState", QuataVik.Core.Resources.ETLState, New ETLStatesDataView(), True, False, True, True, -1)
    If mDialogWindow.ShowDialog() Then
      ' The key passed to Value matches the name given to the drop-down above.
      ETLState = CStr(mDialogWindow.Value("ETLState"))
      Return True
    End If
    Return False
  End Function

  Private Sub DeleteEntries()
    GenerateSystemEntriesOrDeleteEntries(True)
  End Sub

  Private Sub GenerateSystemEntries()
    GenerateSystemEntriesOrDeleteEntries(False)
  End Sub


  ''' <summary>
  ''' True deletes entries and False generates system entries. The selection, confirmation and
  ''' exception rules are the same as in StoreDocuments, with the checks handled by
  ''' IsPossibleEntriesDelete and IsPossibleGenerateSystemEntries.
  ''' </summary>
  Private Sub GenerateSystemEntriesOrDeleteEntries(IsEntriesDelete As Boolean)
    Dim mDocsList As New List(Of Document)
    Dim mDoc As Document

    If Main.CurrentViewPanel Is Nothing = False Then
      If Main.CurrentViewPanel.GetSelectedAny Then
        If MessageBox.Show(If(IsEntriesDelete = True, QuataVik.Accountant.BusinessObjects.Resources.Resources.ConfSelDocDeleteEntries, QuataVik.Accountant.BusinessObjects.Resources.Resources.ConfSelDocGenerateSystemEntries), CommonConst.ProgramName, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then
          Exit Sub
        End If

        For Each mRow As DataRow In Main.CurrentViewPanel.GetSelectedRows(Of DataRow)()
          mDoc = Main.BOS.CS.LoadDocument(mRow.fDocType, mRow.ISN, False)
          If mDoc Is Nothing = False AndAlso mDoc.IsDeleted() = False Then
            If IsEntriesDelete AndAlso IsPossibleEntriesDelete(mDoc) OrElse Not IsEntriesDelete AndAlso IsPossibleGenerateSystemEntries(mDoc) Then
              mDocsList.Add(mDoc)
            End If
          End If
        Next
      Else
        Dim mRow As DataRow = CType(Main.CurrentViewPanel.FocusedRow(), DataRow)
        If mRow Is Nothing = False Then
          mDoc = Main.BOS.CS.LoadDocument(mRow.fDocType, mRow.ISN, False)
          If mDoc Is Nothing = False AndAlso mDoc.IsDeleted() = False AndAlso (IsEntriesDelete AndAlso IsPossibleEntriesDelete(mDoc) OrElse Not IsEntriesDelete AndAlso IsPossibleGenerateSystemEntries(mDoc)) Then
            If MessageBox.Show(String.Format(If(IsEntriesDelete = True, QuataVik.Accountant.BusinessObjects.Resources.Resources.ConfDocDeleteEntries, QuataVik.Accountant.BusinessObjects.Resources.Resources.ConfDocGenerateSystemEntries), mDoc.Decode(True)), CommonConst.ProgramName, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then
              Exit Sub
            End If
            mDocsList.Add(mDoc)
          Else
            Throw New ASException(QuataVik.Core.Resources.UnnecessaryMakeThisOperation)
          End If
        End If
      End If
    End If

    If mDocsList.Count = 0 Then
      Throw New ASException(QuataVik.Core.Resources.OperationNotWritten)
    End If

    If mDocsList.Count <> 1 Then
      Dim mDocsListSorted As New List(Of Document)
      ' Deleting goes newest first by date and order number, and generating goes oldest first.
      If IsEntriesDelete Then
        mDocsListSorted.AddRange(mDocsList.OrderByDescending(Function(row As Document) row.DocDate).ThenByDescending(Function(row As Document) row.DocOrderNum))
      Else
        mDocsListSorted.AddRange(mDocsList.OrderBy(Function(row As Document) row.DocDate).ThenBy(Function(row As Document) row.DocOrderNum))
      End If
      mDocsList = mDocsListSorted
    End If

    Dim mDocLoaded As Document
    For Each lDoc In mDocsList
      mDocLoaded = Main.BOS.CS.LoadDocument(lDoc.ISN, False)
      With mDocLoaded
        If .IsDeleted() = False Then
          ' The eligibility checks are repeated on the freshly loaded document, since earlier
          ' stores in this loop may have changed it.
          If IsEntriesDelete AndAlso IsPossibleEntriesDelete(mDocLoaded) OrElse Not IsEntriesDelete AndAlso IsPossibleGenerateSystemEntries(mDocLoaded) Then
            Main.BOS.BeginTrans()
            ' MakeDraft keeps the document's current draft state, so only its entries change.
            ' RegenerateEntries and DeleteEntries are always opposites here.
            .Store(New StoreRequest() With {.StoreMode = StoreMode.WithRegenerateSystemEntriesOrDeleteEntries, .MakeDraft = mDocLoaded.IsDraft(), .RegenerateEntries = Not IsEntriesDelete, .DeleteEntries = IsEntriesDelete, .IsDataChanged = False})
            Main.BOS.CommitTrans()
          End If
        End If
      End With
    Next

    If Main.CurrentViewPanel Is Nothing = False Then
      For Each lDoc In mDocsList
        Main.CurrentViewPanel.Update(lDoc.ISN, True)
      Next
    End If
  End Sub

  Private Function IsPossibleEntriesDelete(mDoc As Document) As Boolean
    ' Needs stored entries, or a SystemGenerated_Draft entry state. It also needs
    ' AllowCreateAnyEntries, and types that cannot be stored with an empty entry list qualify only
    ' when draft or deleted. Count is used as a Boolean here.
    Return (mDoc.GetStoredEntriesList.Count OrElse mDoc.EntryState = EntryStates.SystemGenerated_Draft) AndAlso (Not Main.BOS.CS.IsDocumentCannotStoreWithEmptyEntriesList(mDoc.DocType) OrElse mDoc.IsDraftOrDeleted) AndAlso mDoc.AllowCreateAnyEntries
  End Function

  Private Function IsPossibleGenerateSystemEntries(mDoc As Document) As Boolean
    ' Generation is offered only when the document allows system entries and has no stored entries
    ' at all.
    Return mDoc.AllowGenerateSystemEntries AndAlso mDoc.GetStoredEntriesList.Count = 0
  End Function

#End Region

End Class
End Namespace
