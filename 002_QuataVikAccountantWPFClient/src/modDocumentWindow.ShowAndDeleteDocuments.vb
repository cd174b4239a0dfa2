' Opens, exports and deletes accounting documents loaded through BOS.CS, and removes single
' fixed-asset inventory rows from multi-row documents. ShowDocument loads or creates a document
' and hands it to the window that GetDocumentWindow returns. When a revaluation or VAT-correction
' document is being copied, ShowDocument opens a remains or availability report instead of a
' window. Every deletion path ends in DeleteDoc, which asks for confirmation if needed and then
' deletes inside a transaction under an application lock. DeleteOneRecordFromFADocument deletes
' the whole document through DeleteDoc when the targeted row is the last one; otherwise it removes
' the row and stores the document again in its own transaction.
Imports DevExpress.Xpf.Docking
Imports System.Windows
Imports DevExpress.Office.Internal

Partial Module modDocumentWindow


    ''' <summary>
    ''' Opens a document window. An empty DocISN creates a new document of DocType and needs a type
    ''' other than 0 (no type). forCreateCopy loads an existing document as the source of a copy.
    ''' </summary>
    Friend Sub ShowDocument(DocISN As Guid, Optional DocType As DocumentType = 0, Optional IsReadOnly As Boolean = False, Optional forCreateCopy As Boolean = False, Optional dvpId As Integer = -1)
        Dim Doc As Document = Nothing
        If DocISN = Guid.Empty Then
            ' With no ISN, the method can only create a new document, and that needs a concrete
            ' type, so type 0 is rejected here.
            If DocType = 0 Then
                Throw New ASException(Core.Resources.GUIDisEmpty)
            Else
                Doc = BOS.CS.CreateNewDocument(DocType)
            End If
        Else
            ' A known DocType selects the typed LoadDocument overload; with type 0 the loader
            ' works out the type from the ISN alone.
            If DocType = 0 Then
                Doc = BOS.CS.LoadDocument(DocISN, forCreateCopy)
            Else
                Doc = BOS.CS.LoadDocument(DocType, DocISN, forCreateCopy)
            End If

            ' This check runs only when copying. Copies of these three types are not opened in a
            ' window; the user is sent to a report to build the new documents from, and no window
            ' is shown.
            If forCreateCopy AndAlso Doc.DocType.Inlist(DocumentType.MTRevaluationDoc, DocumentType.SyntAccRevaluationDoc, DocumentType.MTVATCorrectionDoc) Then
                If Doc.DocType = DocumentType.SyntAccRevaluationDoc Then
                    ShowSyntheticAccountsRemains(BusinessObjects.Resources.Resources.RevAccFromRemains)
                    Exit Sub
                ElseIf Doc.DocType = DocumentType.MTVATCorrectionDoc OrElse Doc.DocType = DocumentType.MTRevaluationDoc Then
                    ShowMTAvailabilityDataViewForCreateDocs(Doc.DocType)
                    Exit Sub
                End If

            End If
        End If

        ' Doc stays Nothing only if the loader or CreateNewDocument returned Nothing; the message
        ' then names the requested DocType, which is 0 when only an ISN was given.
        If Not Doc Is Nothing Then
            Dim DocWin = GetDocumentWindow(Doc)
            If Not DocWin Is Nothing Then
                With DocWin
                    ' -1 is the default and leaves the window's own dvpID untouched.
                    If dvpId <> -1 Then .dvpID = dvpId
                    ' A stored document dated outside the working period is forced read-only even
                    ' if the caller asked for edit mode. New, unsaved documents skip this check.
                    If Not IsReadOnly AndAlso Doc.StoredInDb AndAlso Not BOS.CS.CheckWorkingPeriod(Doc.DocDate) Then
                        IsReadOnly = True
                    End If
                    .Show(IsReadOnly)
                End With
            Else
                ' GetDocumentWindow returned Nothing, meaning no window is available for this
                ' document type yet.
                MessageBox.Show($"While ""{Doc.Decode(True)}"" form not ready ", CommonConst.ProgramName, MessageBoxButton.OK, MessageBoxImage.Asterisk)
            End If
        Else
            MessageBox.Show($"While class of ""{DocType}"" document type not ready ", CommonConst.ProgramName, MessageBoxButton.OK, MessageBoxImage.Asterisk)
        End If

    End Sub


    Friend Sub ShowSyntheticAccountsRemains(message As String)
        ' The view is built before the message so its HelpID can be attached to the message box.
        ' The message is always shown, but the view opens only if the user has access to the
        ' command.
        Dim arw = New Reports.SyntheticAccountsRemainsDataView
        Core.UI.MessageBox.Show(message, CommonConst.ProgramName, MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK, Settings.HostingEnvironment, -1, HelpId:=arw.HelpID)
        If BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, NavigationBarCommands.SyntheticAccountsRemains) Then
            arw.ShowForReval = True
            ' These string codes are passed to the report as they stand.
            arw.ReportCurrTypes = "3"
            arw.SyntAccBalanceTypes = "1"
            arw.ShowNames = True
            arw.ShowLastLevel = True
            arw.Show(True, False)
        End If
    End Sub

    Friend Sub ShowPartnersRemains(message As String)
        ' Same pattern as ShowSyntheticAccountsRemains, but checks the PartnersRemains command and
        ' does not set ShowLastLevel.
        Dim arw = New Reports.PartnersRemainsDataView(False)
        Core.UI.MessageBox.Show(message, CommonConst.ProgramName, MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK, Settings.HostingEnvironment, -1, HelpId:=arw.HelpID)
        If BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, NavigationBarCommands.PartnersRemains) Then
            arw.ShowForReval = True
            arw.ReportCurrTypes = "3"
            arw.SyntAccBalanceTypes = "1"
            arw.ShowNames = True
            arw.Show(True, False)
        End If
    End Sub

    ''' <summary>
    ''' MTRevaluationDoc gets RevMaterialFromRemains and MTVATCorrectionDoc gets
    ''' MTVATCorrectionFromRemains. Only MTVATCorrectionDoc turns on ShowVATSumma.
    ''' </summary>
    Friend Sub ShowMTAvailabilityDataViewForCreateDocs(doctype As DocumentType)
        ' Any type other than MTRevaluationDoc gets the VAT-correction text.
        Dim stMessagetext = If(doctype = BusinessObjects.DocumentType.MTRevaluationDoc, BusinessObjects.Resources.Resources.RevMaterialFromRemains, BusinessObjects.Resources.Resources.MTVATCorrectionFromRemains)

        Dim arw = New Reports.MTAvailabilityDataView
        Core.UI.MessageBox.Show(stMessagetext, CommonConst.ProgramName, MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK, Settings.HostingEnvironment, -1, HelpId:=arw.HelpID)
        ' Access is checked under the materials subsystem here, not the accountant one used by the
        ' other two reports.
        If BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.MaterialsSS, NavigationBarCommands.MTAvailability) Then
            arw.ShowForReval = True
            arw.ShowByDifferentParties = True
            arw.ShowByDifferentAcc = True
            arw.ShowVATSumma = (doctype = DocumentType.MTVATCorrectionDoc)
            arw.Show(True, False)
        End If
    End Sub

    Friend Function PrepareDocumentToExport(DocISN As Guid) As Core.Exchange.ExchangeBase()
        Dim Doc As Document = Nothing
        ' An empty ISN is rejected before loading; otherwise the document's own PrepareToExport
        ' builds the exchange records.
        If DocISN = Guid.Empty Then
            Throw New ASException(Core.Resources.GUIDisEmpty)
        Else
            Doc = BOS.CS.LoadDocument(DocISN)
            Return Doc.PrepareToExport()
        End If
    End Function


    ''' <summary>
    ''' Returns True only when DeleteDoc actually deleted, and False when the loader returned
    ''' Nothing or the user declined the confirmation.
    ''' </summary>
    Friend Function DeleteDocument(DocISN As Guid, Optional DocumentType As DocumentType = 0, Optional IsFullDelete As Boolean = False) As Boolean
        Dim Document As Document
        If DocumentType = 0 Then
            Document = BOS.CS.LoadDocument(DocISN)
        Else
            Document = BOS.CS.LoadDocument(DocumentType, DocISN)
        End If

        If Not Document Is Nothing Then

            ' An already deleted document can only be deleted again as a full delete; otherwise
            ' DocIsDeleted is thrown. For example, IsDeleted=True with IsFullDelete=False throws,
            ' and IsDeleted=True with IsFullDelete=True proceeds.
            If Not Document.IsDeleted OrElse IsFullDelete Then
                Return DeleteDoc(Document, , , IsFullDelete)
            Else
                Throw New ASException(Core.Resources.DocIsDeleted)
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Takes an already loaded document and calls DeleteDoc with bConfirmDel False, so no question
    ''' is asked. The deleted-state rule matches DeleteDocument.
    ''' </summary>
    Friend Function DeleteDocumentWithOutConfirm(Document As Document, Optional IsFullDelete As Boolean = False) As Boolean
        If Not Document Is Nothing Then
            If Not Document.IsDeleted OrElse IsFullDelete Then
                Return DeleteDoc(Document, , False, IsFullDelete)
            Else
                Throw New ASException(Core.Resources.DocIsDeleted)
            End If
        End If
        Return False
    End Function


    Private Function DeleteDoc(Document As Document, Optional AdditionErrorMsq As String = "", Optional bConfirmDel As Boolean = True, Optional IsFullDelete As Boolean = False) As Boolean
        Dim rb As Boolean = BOS.CS.CheckWorkingPeriod(Document.DocDate, True)
        ' The confirmation text is built from the document's decoded description. A non-blank
        ' AdditionErrorMsq goes on its own line above it, which is how the last-row warning
        ' reaches the user.
        Dim s As String = $"{String.Format(Core.Resources.ConfDocDel, Document.Decode(True))}"
        If Not String.IsNullOrWhiteSpace(AdditionErrorMsq) Then s = $"{AdditionErrorMsq}{vbCrLf}{s}"
        ' When confirmation is off, the short-circuit skips the dialog. No is the default button,
        ' so a user who just presses Enter does not delete.
        If Not bConfirmDel OrElse MessageBox.Show(s, CommonConst.ProgramName, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then
            BOS.BeginTrans()
            ' The lock on the document ISN is scoped to "Transaction", so it lasts as long as the
            ' transaction started just above.
            BOS.AppLock("Document", Document.ISN.ToString, , , "Transaction")
            Document.Delete(IsFullDelete)
            BOS.CommitTrans()
            Return True
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' The result is carried in isPeriodeOpen. It starts as the working-period check and ends as
    ''' True only when a row or the whole document was actually removed.
    ''' </summary>
    Friend Function DeleteOneRecordFromFADocument(DocISN As Guid, intInvNumID As Integer) As Boolean
        Dim bAmountMsST As Boolean = False
        Dim Document As Document = BOS.CS.LoadDocument(DocISN)
        Dim isPeriodeOpen As Boolean = BOS.CS.CheckWorkingPeriod(Document.DocDate, True)
        Dim isEntriesReGenerationRequired As Boolean = False
        ' Documents whose entries are system-generated (processed or draft) have their entries
        ' rebuilt on store. Others may hold stored entries that removing a row would affect.
        Dim isDocumentWithEntriesList As Boolean = Core.StringExtension.Inlist(Document.EntryState, BusinessObjects.EntryStates.SystemGenerated_Processed, BusinessObjects.EntryStates.SystemGenerated_Draft)
        If Document.IsDeleted Then
            Throw New ASException(Core.Resources.DocIsDeleted)
        End If
        ' Any nonzero count of stored entries counts as True. Answering No cancels the whole
        ' operation with False. Answering Yes marks the entries for regeneration and skips the
        ' later per-row confirmation.
        If Not isDocumentWithEntriesList AndAlso Document.GetStoredEntriesList.Count Then
            If MessageBox.Show(BusinessObjects.Resources.Resources.FAConfInvNumEntriesDel, CommonConst.ProgramName, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then
                isPeriodeOpen = False
            Else
                isEntriesReGenerationRequired = True
            End If
        End If
        If isPeriodeOpen Then

            ' The inventory number code is looked up once and formatted into the log, confirmation
            ' and lock messages used by all three branches.
            Dim strInvNumCode As String = New InvNum(BOS, intInvNumID).InvNumCode
            Dim FADeletedOneRecordFromList As String = BusinessObjects.Resources.Resources.FADeletedOneRecordFromList
            FADeletedOneRecordFromList = String.Format(FADeletedOneRecordFromList, strInvNumCode)
            Dim ConfRecordDel As String = Core.Resources.ConfRecordDel
            ConfRecordDel = String.Format(ConfRecordDel, strInvNumCode)
            Dim FARecordLockedMessage As String = BusinessObjects.Resources.Resources.FAInvNumResourceLocked
            FARecordLockedMessage = String.Format(FARecordLockedMessage, strInvNumCode)

            ' The three branches below follow the same rules on their own row lists. An empty list
            ' throws. A single row is deleted by deleting the whole document, but only if that row
            ' is the target. Longer lists lose just the target row.
            If Document.DocType = DocumentType.FAAMT_AmortisationDoc Then
                Dim docAmT_AmortisationDoc As FAAMT_Amortisation = DirectCast(Document, FAAMT_Amortisation)
                ' For example, with rows for InvNumIDs 5, 7 and 9, removing 7 takes the multi-row
                ' path. With only row 5, removing 5 deletes the document and removing 7 throws
                ' FAInvNumIsMissingFromList.
                If docAmT_AmortisationDoc.FAAmortList.Count = 0 Then
                    Throw New ASException(String.Format(Core.Resources.NamedListIsEpmty, BusinessObjects.Resources.Resources.FAInvNumsUnion))
                ElseIf docAmT_AmortisationDoc.FAAmortList.Count = 1 Then
                    If docAmT_AmortisationDoc.FAAmortList(0).InvNumID = intInvNumID Then
                        ' DeleteDoc asks its own confirmation with the last-record warning in
                        ' front, and its answer becomes the result.
                        isPeriodeOpen = DeleteDoc(Document, BusinessObjects.Resources.Resources.FADeleteLastRecordWarning)
                    Else
                        Throw New ASException(String.Format(BusinessObjects.Resources.Resources.FAInvNumIsMissingFromList, strInvNumCode))
                    End If
                Else
                    If isEntriesReGenerationRequired OrElse MessageBox.Show(ConfRecordDel, CommonConst.ProgramName, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then
                        BOS.BeginTrans()
                        ' The target row must exist in the list before anything is locked or
                        ' changed; the search starts after BeginTrans.
                        For Each Row In docAmT_AmortisationDoc.FAAmortList
                            If Row.InvNumID = intInvNumID Then
                                bAmountMsST = True
                                Exit For
                            End If
                        Next
                        If Not bAmountMsST Then
                            Throw New ASException(String.Format(BusinessObjects.Resources.Resources.FAInvNumIsMissingFromList, strInvNumCode))
                        End If

                        ' Both the document and the inventory number are locked for the
                        ' transaction, each with its own message for the case where the resource
                        ' is held elsewhere.
                        BOS.AppLock("Document", Document.ISN.ToString, Core.Resources.DocChanged, , "Transaction")
                        BOS.AppLock("FAInvNum", intInvNumID.ToString, FARecordLockedMessage, , "Transaction")
                        docAmT_AmortisationDoc.DeleteOneRecord(intInvNumID)
                        ' The document is reloaded after the row is removed, so the stores below
                        ' work from the document as it now loads from storage, not from the object
                        ' the row was removed through.
                        Document = BOS.CS.LoadDocument(DocISN)
                        docAmT_AmortisationDoc = DirectCast(Document, FAAMT_Amortisation)
                        ' For a non-draft document with system-generated entries that does not
                        ' allow regeneration on draft store, an extra store first writes the log
                        ' comment. The comment is then cleared so the full store below does not
                        ' log it a second time.
                        If Not docAmT_AmortisationDoc.IsDraft AndAlso isDocumentWithEntriesList AndAlso Not docAmT_AmortisationDoc.AllowRegenerateSystemEntriesWhenStoreAsDraft Then
                            docAmT_AmortisationDoc.Store(New Core.StoreRequest() With {
                                .MakeDraft = docAmT_AmortisationDoc.IsDraft,
                                .DocLogComment = FADeletedOneRecordFromList,
                                .IsDataChanged = False
                           })
                            FADeletedOneRecordFromList = ""
                        End If

                        ' The full store regenerates entries only for non-draft documents whose
                        ' entries are system-generated, and keeps the document's current draft
                        ' state.
                        docAmT_AmortisationDoc.Store(New Core.StoreRequest() With {
                            .StoreMode = StoreMode.All,
                            .MakeDraft = docAmT_AmortisationDoc.IsDraft,
                            .DocLogComment = FADeletedOneRecordFromList,
                            .RegenerateEntries = isDocumentWithEntriesList AndAlso Not docAmT_AmortisationDoc.IsDraft,
                            .IsDataChanged = False
                       })
                        BOS.CommitTrans()
                        isPeriodeOpen = True
                    Else
                        isPeriodeOpen = False
                    End If

                End If
            ElseIf Document.DocType = DocumentType.FASTR_StartDateDoc Then
                ' Start-date documents follow the amortisation branch step for step, using
                ' FASTRList.
                Dim docSTR_StartDate As FASTR_StartDate = DirectCast(Document, FASTR_StartDate)
                If docSTR_StartDate.FASTRList.Count = 0 Then
                    Throw New ASException(String.Format(Core.Resources.NamedListIsEpmty, BusinessObjects.Resources.Resources.FAInvNumsUnion))
                ElseIf docSTR_StartDate.FASTRList.Count = 1 Then
                    If docSTR_StartDate.FASTRList(0).InvNumID = intInvNumID Then
                        isPeriodeOpen = DeleteDoc(Document, BusinessObjects.Resources.Resources.FADeleteLastRecordWarning)
                    Else
                        Throw New ASException(String.Format(BusinessObjects.Resources.Resources.FAInvNumIsMissingFromList, strInvNumCode))
                    End If
                Else
                    If isEntriesReGenerationRequired OrElse MessageBox.Show(ConfRecordDel, CommonConst.ProgramName, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then
                        BOS.BeginTrans()
                        For Each Row In docSTR_StartDate.FASTRList
                            If Row.InvNumID = intInvNumID Then
                                bAmountMsST = True
                                Exit For
                            End If
                        Next
                        If Not bAmountMsST Then
                            Throw New ASException(String.Format(BusinessObjects.Resources.Resources.FAInvNumIsMissingFromList, strInvNumCode))
                        End If

                        BOS.AppLock("Document", Document.ISN.ToString, Core.Resources.DocChanged, , "Transaction")
                        BOS.AppLock("FAInvNum", intInvNumID.ToString, FARecordLockedMessage, , "Transaction")
                        docSTR_StartDate.DeleteOneRecord(intInvNumID)
                        Document = BOS.CS.LoadDocument(DocISN)
                        docSTR_StartDate = DirectCast(Document, FASTR_StartDate)
                        ' Same extra log-only store as in the amortisation branch, so the deletion
                        ' comment is written exactly once.
                        If Not docSTR_StartDate.IsDraft AndAlso isDocumentWithEntriesList AndAlso Not docSTR_StartDate.AllowRegenerateSystemEntriesWhenStoreAsDraft Then
                            docSTR_StartDate.Store(New Core.StoreRequest() With {
                                .MakeDraft = docSTR_StartDate.IsDraft,
                                .DocLogComment = FADeletedOneRecordFromList,
                                .IsDataChanged = False
                           })
                            FADeletedOneRecordFromList = ""
                        End If

                        docSTR_StartDate.Store(New Core.StoreRequest() With {
                            .StoreMode = StoreMode.All,
                            .MakeDraft = docSTR_StartDate.IsDraft,
                            .DocLogComment = FADeletedOneRecordFromList,
                            .RegenerateEntries = isDocumentWithEntriesList AndAlso Not docSTR_StartDate.IsDraft,
                            .IsDataChanged = False
                       })
                        BOS.CommitTrans()
                        isPeriodeOpen = True
                    Else
                        isPeriodeOpen = False
                    End If

                End If
            ElseIf BOS.CS.IsFixedAssetsMovementTypeOfDocument(Document.DocType) Then
                ' Every fixed-asset movement type is read through ConvertCorrespondingMoveDoc as
                ' FAMOV_Movement. The same conversion is repeated after the reload below.
                Dim FAMove_MovementDoc As FAMOV_Movement = ConvertCorrespondingMoveDoc(Document)
                If FAMove_MovementDoc.FAMoveList.Count = 0 Then
                    Throw New ASException(String.Format(Core.Resources.NamedListIsEpmty, BusinessObjects.Resources.Resources.FAInvNumsUnion))
                ElseIf FAMove_MovementDoc.FAMoveList.Count = 1 Then
                    If FAMove_MovementDoc.FAMoveList(0).InvNumID = intInvNumID Then
                        isPeriodeOpen = DeleteDoc(Document, BusinessObjects.Resources.Resources.FADeleteLastRecordWarning)
                    Else
                        Throw New ASException(String.Format(BusinessObjects.Resources.Resources.FAInvNumIsMissingFromList, strInvNumCode))
                    End If
                Else
                    If isEntriesReGenerationRequired OrElse MessageBox.Show(ConfRecordDel, CommonConst.ProgramName, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then
                        BOS.BeginTrans()
                        For Each Row In FAMove_MovementDoc.FAMoveList
                            If Row.InvNumID = intInvNumID Then
                                bAmountMsST = True
                                Exit For
                            End If
                        Next
                        If Not bAmountMsST Then
                            Throw New ASException(String.Format(BusinessObjects.Resources.Resources.FAInvNumIsMissingFromList, strInvNumCode))
                        End If

                        BOS.AppLock("Document", Document.ISN.ToString, Core.Resources.DocChanged, , "Transaction")
                        BOS.AppLock("FAInvNum", intInvNumID.ToString, FARecordLockedMessage, , "Transaction")

                        FAMove_MovementDoc.DeleteOneRecord(intInvNumID)
                        Document = BOS.CS.LoadDocument(DocISN)
                        FAMove_MovementDoc = ConvertCorrespondingMoveDoc(Document)
                        ' Same extra log-only store as in the other branches, keyed on the
                        ' reloaded movement document.
                        If Not FAMove_MovementDoc.IsDraft AndAlso isDocumentWithEntriesList AndAlso Not FAMove_MovementDoc.AllowRegenerateSystemEntriesWhenStoreAsDraft Then
                            FAMove_MovementDoc.Store(New Core.StoreRequest() With {
                                .MakeDraft = FAMove_MovementDoc.IsDraft,
                                .DocLogComment = FADeletedOneRecordFromList,
                                .IsDataChanged = False
                           })
                            FADeletedOneRecordFromList = ""
                        End If

                        FAMove_MovementDoc.Store(New Core.StoreRequest() With {
                            .StoreMode = StoreMode.All,
                            .MakeDraft = FAMove_MovementDoc.IsDraft,
                            .RegenerateEntries = isDocumentWithEntriesList AndAlso Not FAMove_MovementDoc.IsDraft,
                            .DocLogComment = FADeletedOneRecordFromList,
                            .IsDataChanged = False
                       })
                        BOS.CommitTrans()
                        isPeriodeOpen = True
                    Else
                        isPeriodeOpen = False
                    End If

                End If
            Else
                ' Reached only when the period is open and the document is not amortisation,
                ' start-date or a fixed-asset movement type.
                Throw New ASException(Core.Resources.CBDocTypeNotSupported)
            End If
        End If
        ' False here means the period was closed, the user declined, or DeleteDoc did not delete.
        Return isPeriodeOpen
    End Function

End Module
