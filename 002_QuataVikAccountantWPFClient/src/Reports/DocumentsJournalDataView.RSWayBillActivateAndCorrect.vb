' Sends journal documents (retail invoices and goods moves) to the RS electronic waybill service,
' either activating a new waybill or correcting one that was already exported. Each per-document
' method validates the document, builds or loads a WayBill, and then stores the document and saves
' the waybill inside one Main.BOS transaction. When a document fails, its method adds a line to a
' shared EnumerateErrorsReportViewer and returns, so the rest of the batch keeps going. For
' correction, RSCorrectWayBill collects documents from the current view,
' CheckWayBillsForCorrectInRSGE filters them, and CorrectWayBillToRSGE opens one eWayBillsClient
' and corrects each document in turn. The report viewer and the success counter are passed ByRef
' through every level, so one run shares a single error list and a single count.
Imports QuataVik.Accountant.BusinessObjects.Reports
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.WPFClient.Printing
Imports System.Windows.Controls
Imports System.Windows.Input
Imports QuataVik.Accountant.BusinessObjects

Namespace Reports

    Partial Public Class DocumentsJournalDataView
        Inherits DataView(Of DocumentsJournalDataProvider.DataRow, BusinessObjectsServer)

        ''' <summary>
        ''' Activates a waybill for one retail invoice. The checks run in a fixed order and stop at
        ''' the first one that fails, so each document reports at most one validation reason.
        ''' Passing the checks leads to a save on the service, and CountExported grows only when the
        ''' service returns status 0.
        ''' </summary>
        Private Sub ActivateOneWayBillToRSGE(Doc As MTInvoiceGE, IsAlsoClose As Boolean, IncludeServices As Boolean,
                                             CurrentDate As Date, RSWayBillsClient As Core.GE.eWayBillsClient,
                                             ByRef repViewer As EnumerateErrorsReportViewer, ByRef CountExported As Integer)
            Dim ActionName As String
            Dim RepeatedCodeErrorMessage = ""
            ' A supply without shipping is always activated and closed together, even when the
            ' caller passed IsAlsoClose = False. Because this runs before ActionName is chosen,
            ' the report and log text then say "activate and close".
            If DirectCast(Doc, MTInvoiceRetailGE).ShippingType = CStr(Core.GE.Common.GEConst.ShippingTypes.SupplyWithOutShipping) Then
                IsAlsoClose = True
            End If
            ActionName = If(IsAlsoClose, Core.GE.Resources.ExportWayBillToRSGEActivateAndClose, Core.GE.Resources.ExportWayBillToRSGEActivate)
            ' Computed before the other checks but only reported after them, so an empty shipping
            ' type or a wrong date takes precedence over a repeated-code message.
            RepeatedCodeErrorMessage = GetRepeatedCodeErrorMessage(DirectCast(Doc, MTInvoiceRetail).MTList)

            ' A list with no material or fixed-asset rows can be sent only when the user chose to
            ' include services.
            If Not Main.BOS.CS().ExistsMaterialOrFA(DirectCast(Doc, MTInvoiceRetail).MTList, False) AndAlso Not IncludeServices Then
                AddMessageToRepViewer(repViewer, ActionName, Core.GE.Resources.ListContainsOnlyServicesRows, Doc)
                Exit Sub
            End If
            If String.IsNullOrWhiteSpace(DirectCast(Doc, MTInvoiceRetailGE).ShippingType) Then
                AddMessageToRepViewer(repViewer, ActionName, Core.GE.Resources.ShippingTypeIsEmpty, Doc)
                Exit Sub
            End If
            ' Distribution and internal shipping are rejected here even though they are valid
            ' shipping types on the document.
            If StringExtension.Inlist(DirectCast(Doc, MTInvoiceRetailGE).ShippingType, CStr(Core.GE.Common.GEConst.ShippingTypes.Distribution), CStr(Core.GE.Common.GEConst.ShippingTypes.InternalShipping)) Then
                AddMessageToRepViewer(repViewer, ActionName, Core.GE.Resources.ShippingTypeNotSupportForRS, Doc)
                Exit Sub
            End If
            ' A cost type is required only for the combination of supply with shipping and car
            ' transport; other transport types pass without it.
            If DirectCast(Doc, MTInvoiceRetailGE).ShippingType = CStr(Core.GE.Common.GEConst.ShippingTypes.SupplyWithShipping) AndAlso
                DirectCast(Doc, MTInvoiceRetailGE).TransportType = CStr(Core.GE.Common.GEConst.TransportTypes.Cars) AndAlso
                String.IsNullOrWhiteSpace(DirectCast(Doc, MTInvoiceRetailGE).ShippingCostsType) Then
                AddMessageToRepViewer(repViewer, ActionName, Core.GE.Resources.ShippingCostTypeIsRequired, Doc)
                Exit Sub
            End If
            ' Without shipping, the start address is the only location the waybill has, so it must
            ' be filled in.
            If DirectCast(Doc, MTInvoiceRetailGE).ShippingType = CStr(Core.GE.Common.GEConst.ShippingTypes.SupplyWithOutShipping) AndAlso
                String.IsNullOrWhiteSpace(DirectCast(Doc, MTInvoiceRetailGE).ShippingAddressStart) Then
                AddMessageToRepViewer(repViewer, ActionName, Core.GE.Resources.ShippingAddressStartIsRequired, Doc)
                Exit Sub
            End If
            If Doc.VATType = "1" Then
                AddMessageToRepViewer(repViewer, ActionName, Core.GE.Resources.InvalidVATType, Doc)
                Exit Sub
            End If
            ' Activation is allowed only for documents dated CurrentDate. The comparison uses the
            ' full Date value, so a document date that carries a time part does not match a
            ' midnight CurrentDate.
            If Doc.DocDate <> CurrentDate Then
                AddMessageToRepViewer(repViewer, ActionName, Core.GE.Resources.DocDateIsNotCurrentDate, Doc)
                Exit Sub
            End If
            If Not String.IsNullOrWhiteSpace(RepeatedCodeErrorMessage) Then
                AddMessageToRepViewer(repViewer, ActionName, RepeatedCodeErrorMessage, Doc)
                Exit Sub
            End If
            ' For a domestic driver and a foreign buyer, the driver name is replaced with the name
            ' the service returns for DriverID. This happens before serialization, so both the
            ' waybill and the stored document carry the fetched name.
            If Not DirectCast(Doc, MTInvoiceRetailGE).DriverForeign AndAlso DirectCast(Doc, MTInvoiceRetailGE).BuyerForeign Then
                DirectCast(Doc, MTInvoiceRetailGE).DriverPerson = RSWayBillsClient.GetNameFromTIN(DirectCast(Doc, MTInvoiceRetailGE).DriverID)
            End If
            ' SellerUnId is taken from the client after serialization, so the waybill names the
            ' seller the service identified at login.
            Dim WayBill As Core.GE.eWayBills.WayBill = Main.BOS.CS().SerializeOneWayBill(Doc, IsAlsoClose, IncludeServices)
            WayBill.SellerUnId = RSWayBillsClient.UnId
            Dim ShippingStartDate As Date
            Dim SaveResult As Core.GE.eWayBills.WayBillSaveResult
            ' A supply without shipping has no transport leg, so no start time is applied to it.
            If DirectCast(Doc, MTInvoiceRetailGE).ShippingType <> CStr(Core.GE.Common.GEConst.ShippingTypes.SupplyWithOutShipping) Then
                If DirectCast(Doc, MTInvoiceRetailGE).ShippingStartDate.HasValue Then
                    ShippingStartDate = DirectCast(Doc, MTInvoiceRetailGE).ShippingStartDate.Value
                    ' A blank value or "  :  " (an empty time mask) means no time was entered, and
                    ' the current hour and minute are used instead.
                    If String.IsNullOrWhiteSpace(DirectCast(Doc, MTInvoiceRetailGE).ShippingStartTime) OrElse DirectCast(Doc, MTInvoiceRetailGE).ShippingStartTime = "  :  " Then
                        ShippingStartDate = New Date(ShippingStartDate.Year, ShippingStartDate.Month, ShippingStartDate.Day, Now.Hour, Now.Minute, 0)
                    Else
                        Try
                            ' The first two characters are read as the hour and the last two as
                            ' the minute, so "14:30" gives 14 and 30. A value such as "25:00"
                            ' fails inside the Date constructor, which reports the document and
                            ' skips it.
                            ShippingStartDate = New Date(ShippingStartDate.Year, ShippingStartDate.Month, ShippingStartDate.Day, Left(DirectCast(Doc, MTInvoiceRetailGE).ShippingStartTime, 2),
                                                         Right(DirectCast(Doc, MTInvoiceRetailGE).ShippingStartTime, 2), 0)
                        Catch ex As Exception
                            AddMessageToRepViewer(repViewer, ActionName, ex.Message, Doc)
                            Exit Sub
                        End Try
                    End If
                    ' The computed start is applied only if it is not earlier than DocDate.
                    ' Otherwise BeginDate stays as serialization set it.
                    If ShippingStartDate >= Doc.DocDate Then WayBill.BeginDate = ShippingStartDate
                End If
            End If
            ' The document is stored before SaveWayBill, so its edits (such as the driver name)
            ' are written in the same transaction as the result.
            Try
                Main.BOS.BeginTrans()
                DirectCast(Doc, MTInvoiceRetail).Store(New StoreRequest With {.MakeDraft = Doc.IsDraft, .StoreMode = StoreMode.All})
                SaveResult = RSWayBillsClient.SaveWayBill(WayBill)
                ' On status 0 the waybill is reloaded by the number the service assigned. Its data
                ' is copied back into the invoice, which is marked OnTheWay and stored again with
                ' ActionName as the log comment.
                If SaveResult.Status = 0 Then
                    WayBill = RSWayBillsClient.LoadWayBillByNumber(SaveResult.WayBillNumber)
                    InheritFromRSWayBillToInvoice(WayBill, Doc, IsAlsoClose)
                    DirectCast(Doc, MTInvoiceRetailGE).RSWayBillStatus = Core.GE.Common.RSWayBillStatuses.OnTheWay
                    DirectCast(Doc, MTInvoiceRetail).Store(New StoreRequest With {.DocLogComment = ActionName})
                    CountExported += 1
                Else
                    ' A non-zero status is reported, but the transaction is still committed, so
                    ' the first Store remains in effect.
                    AddMessageToRepViewer(repViewer, ActionName, SaveResult.ErrorMessage, Doc)
                End If
                Main.BOS.CommitTrans()
            Catch ex As Exception
                ' Any exception, whether from Store or from a client call, rolls back the Main.BOS
                ' transaction and is reported under the same action name.
                Main.BOS.RollBackTrans()
                AddMessageToRepViewer(repViewer, ActionName, ex.Message, Doc)
            End Try
        End Sub

        ''' <summary>
        ''' Goods-move version of activation. It runs only the date check, and it applies the
        ''' shipping start time whatever the shipping type. The transaction and counting steps match
        ''' the invoice overload.
        ''' </summary>
        Private Sub ActivateOneWayBillToRSGE(Doc As MTMoveGE, IsAlsoClose As Boolean, CurrentDate As Date, RSWayBillsClient As Core.GE.eWayBillsClient,
                                             ByRef repViewer As EnumerateErrorsReportViewer, ByRef CountExported As Integer)
            Dim ActionName As String
            ActionName = If(IsAlsoClose, Core.GE.Resources.ExportWayBillToRSGEActivateAndClose, Core.GE.Resources.ExportWayBillToRSGEActivate)
            ' As for invoices, only documents dated CurrentDate can be activated.
            If Doc.DocDate <> CurrentDate Then
                AddMessageToRepViewer(repViewer, ActionName, Core.GE.Resources.DocDateIsNotCurrentDate, Doc)
                Exit Sub
            End If
            Dim WayBill As Core.GE.eWayBills.WayBill = Main.BOS.CS().SerializeOneWayBillForMTMove(Doc, IsAlsoClose)
            WayBill.SellerUnId = RSWayBillsClient.UnId
            Dim ShippingStartDate As Date
            Dim SaveResult As Core.GE.eWayBills.WayBillSaveResult
            ' Same time handling as the invoice overload: a blank value or "  :  " takes the
            ' current time, and otherwise the first two and last two characters are read as hour
            ' and minute.
            If Doc.ShippingStartDate.HasValue Then
                ShippingStartDate = Doc.ShippingStartDate.Value
                If String.IsNullOrWhiteSpace(Doc.ShippingStartTime) OrElse Doc.ShippingStartTime = "  :  " Then
                    ShippingStartDate = New Date(ShippingStartDate.Year, ShippingStartDate.Month, ShippingStartDate.Day, Now.Hour, Now.Minute, 0)
                Else
                    Try
                        ShippingStartDate = New Date(ShippingStartDate.Year, ShippingStartDate.Month, ShippingStartDate.Day, Left(Doc.ShippingStartTime, 2),
                                                     Right(Doc.ShippingStartTime, 2), 0)
                    Catch ex As Exception
                        AddMessageToRepViewer(repViewer, ActionName, ex.Message, Doc)
                        Exit Sub
                    End Try
                End If
                If ShippingStartDate >= Doc.DocDate Then WayBill.BeginDate = ShippingStartDate
            End If
            ' The document is stored first, and after a successful save the move takes the
            ' returned waybill's data and the OnTheWay status.
            Try
                Main.BOS.BeginTrans()
                Doc.Store(New StoreRequest With {.MakeDraft = Doc.IsDraft, .StoreMode = StoreMode.All})
                SaveResult = RSWayBillsClient.SaveWayBill(WayBill)
                If SaveResult.Status = 0 Then
                    WayBill = RSWayBillsClient.LoadWayBillByNumber(SaveResult.WayBillNumber)
                    InheritFromRSWayBillToMTMove(WayBill, Doc, IsAlsoClose)
                    Doc.RSWayBillStatus = Core.GE.Common.RSWayBillStatuses.OnTheWay
                    Doc.Store(New StoreRequest With {.DocLogComment = ActionName})
                    CountExported += 1
                Else
                    AddMessageToRepViewer(repViewer, ActionName, SaveResult.ErrorMessage, Doc)
                End If
                Main.BOS.CommitTrans()
            Catch ex As Exception
                Main.BOS.RollBackTrans()
                AddMessageToRepViewer(repViewer, ActionName, ex.Message, Doc)
            End Try
        End Sub

        ''' <summary>
        ''' Entry point for correction. It builds a list of retail invoices and goods moves from the
        ''' view, filters it, corrects what remains, and then refreshes the view and reports the
        ''' results.
        ''' </summary>
        Private Sub RSCorrectWayBill()
            If Main.CurrentViewPanel Is Nothing Then Exit Sub

            Dim Doc As MTInvoiceGE
            Dim MTDoc As MTMoveGE
            Dim DocList As New List(Of Document)

            ' Used only for the "none suitable" message, so it counts selected rows of every type,
            ' not just the documents kept.
            Dim RowCount As Integer = 1
            If Not Main.CurrentViewPanel.GetSelectedAny Then
                Dim row0 As DocumentsJournalDataProvider.DataRow = Main.CurrentViewPanel.FocusedRow
                If row0 IsNot Nothing Then
                    With row0
                        ' Only retail invoices and goods moves are loaded. Any other document type
                        ' is dropped silently, which can leave the list empty.
                        If .fDocType = DocumentType.MTInvoiceRetailDoc Then
                            Doc = New MTInvoiceGE(Main.BOS, .ISN)
                            If Doc IsNot Nothing Then DocList.Add(Doc)
                        ElseIf .fDocType = DocumentType.MTMoveDoc Then
                            MTDoc = New MTMoveGE(Main.BOS, .ISN)
                            If MTDoc IsNot Nothing Then DocList.Add(MTDoc)
                        End If
                    End With
                End If
            Else
                ' With a multi-selection, the focused row is ignored and only the selected rows
                ' are used.
                RowCount = Main.CurrentViewPanel.GetSelectedCount
                For Each row As DocumentsJournalDataProvider.DataRow In Main.CurrentViewPanel.GetSelectedRows(Of DocumentsJournalDataProvider.DataRow)()
                    With row
                        If .fDocType = DocumentType.MTInvoiceRetailDoc Then
                            Doc = New MTInvoiceGE(Main.BOS, .ISN)
                            If Doc IsNot Nothing Then DocList.Add(Doc)
                        ElseIf .fDocType = DocumentType.MTMoveDoc Then
                            MTDoc = New MTMoveGE(Main.BOS, .ISN)
                            If MTDoc IsNot Nothing Then DocList.Add(MTDoc)
                        End If
                    End With
                Next
            End If
            ' The check removes unsuitable documents from DocList in place, so correction and the
            ' refresh below see only the remaining ones.
            If CheckWayBillsForCorrectInRSGE(DocList, RowCount) AndAlso DocList.Count > 0 Then
                Dim repViewer As EnumerateErrorsReportViewer = Nothing
                Dim CountCorrected As Integer = CorrectWayBillToRSGE(DocList, repViewer)
                ' Every remaining document is refreshed, including ones that failed. The message
                ' shows how many the service accepted.
                If CountCorrected > 0 Then
                    For Each CorrectedDoc As Document In DocList
                        Main.CurrentViewPanel.Update(CorrectedDoc.ISN, True)
                    Next
                    Core.UI.MessageBox.Show(String.Format(Core.GE.Resources.TaxInvCorrectedCount, CountCorrected), Core.Resources.CorrectWayBill, Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Information)
                End If
                ' repViewer starts as Nothing and is only passed on ByRef, so it is tested before
                ' use.
                If repViewer IsNot Nothing AndAlso repViewer.HasErrors Then
                    repViewer.Show(False, True)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Returns True when at least one document can be corrected, meaning it has a waybill
        ''' number and is neither a draft nor deleted. A single document gets an explicit reason for
        ''' rejection, while with several documents the unsuitable ones are removed silently.
        ''' </summary>
        Private Function CheckWayBillsForCorrectInRSGE(Docs As List(Of Document), DocsCountAtFirst As Integer) As Boolean
            CheckWayBillsForCorrectInRSGE = False
            Dim WayBillN As String = ""
            ' With one document the draft or deleted state is reported in preference to a missing
            ' number, and the function returns False without reaching the count message.
            If Docs.Count = 1 Then
                Dim Doc = Docs(0)
                If Doc.DocType = DocumentType.MTInvoiceRetailDoc Then
                    WayBillN = DirectCast(DirectCast(Docs(0), MTInvoiceGE), MTInvoiceRetailGE).WayBillN
                Else
                    WayBillN = DirectCast(Docs(0), MTMoveGE).WayBillN
                End If
                If String.IsNullOrWhiteSpace(WayBillN) OrElse Doc.IsDraftOrDeleted Then
                    If Doc.IsDraftOrDeleted Then
                        Core.UI.MessageBox.Show(Core.GE.Resources.DocumentNotForCorrectionInRSGE & vbNewLine & Core.GE.Resources.DocumentMustBeSavedNotDraft, Core.Resources.CorrectWayBill)
                    Else
                        Core.UI.MessageBox.Show(Core.GE.Resources.DocumentNotForCorrectionInRSGE & vbNewLine & Core.GE.Resources.DocumentNotExportedToRSGE,
                        Core.Resources.CorrectWayBill)
                    End If
                    Exit Function
                End If
            Else
                ' Iterates backwards so that removing an item does not shift the indices still to
                ' be visited. For example, 5 documents of which 3 lack a number leave 2 in the
                ' list.
                For i = Docs.Count - 1 To 0 Step -1
                    Dim Doc = Docs(i)
                    If Doc.DocType = DocumentType.MTInvoiceRetailDoc Then
                        WayBillN = DirectCast(DirectCast(Docs(i), MTInvoiceGE), MTInvoiceRetailGE).WayBillN
                    Else
                        WayBillN = DirectCast(Docs(i), MTMoveGE).WayBillN
                    End If
                    If String.IsNullOrWhiteSpace(WayBillN) OrElse Doc.IsDraftOrDeleted Then
                        Docs.Remove(Docs(i))
                    End If
                Next
            End If
            ' Also reached when the list was empty from the start. DocsCountAtFirst, not the list
            ' size, goes into the message.
            If Docs.Count = 0 Then
                Core.UI.MessageBox.Show(String.Format(Core.GE.Resources.SelectedDocumentsNotForCorrectionInRSGE, DocsCountAtFirst))
            Else
                CheckWayBillsForCorrectInRSGE = True
            End If
        End Function

        ''' <summary>
        ''' Returns the number of documents the service accepted. The function's own return variable
        ''' is passed ByRef as the counter, so each successful correction adds to the result
        ''' directly.
        ''' </summary>
        Private Function CorrectWayBillToRSGE(DocsList As List(Of Document), ByRef repViewer As EnumerateErrorsReportViewer) As Integer
            CorrectWayBillToRSGE = 0
            Dim identityProvider = New Core.UI.GE.GE.RSIdentityProvider()
            ' One client, with the big buffer size and identity from RSIdentityProvider, serves
            ' the whole batch and is disposed when the Using block ends.
            Using RSWayBillsClient As New Core.GE.eWayBillsClient(Core.GE.eWayBillsClientBufferSize.Big, AddressOf identityProvider.GetRSIdentity)
                RSWayBillsClient.GetUserIdentity()
                'Check service user
                If Not RSWayBillsClient.CheckServiceUser Then Exit Function
                ' If the service-user check fails, the function returns 0 with no message from
                ' this code.
                Dim IsFirst As Boolean = True
                Dim IncludeServices As Boolean = False
                Mouse.OverrideCursor = Cursors.Wait
                For Each Doc As Document In DocsList
                    If Doc.DocType = DocumentType.MTInvoiceRetailDoc Then
                        ' The services question is asked once, at the first retail invoice, and
                        ' the answer is reused for every later invoice. Goods moves never ask it.
                        If IsFirst Then
                            IncludeServices = Core.UI.MessageBox.Show(Core.GE.Resources.ExportServicesToRS, Core.Resources.CorrectWayBill,
                                                                      Windows.MessageBoxButton.YesNo, Windows.MessageBoxImage.Question) = Windows.MessageBoxResult.Yes
                            IsFirst = False
                        End If
                        CorrectOneWayBillToRSGE(DirectCast(Doc, MTInvoiceGE), IncludeServices, RSWayBillsClient, repViewer, CorrectWayBillToRSGE)
                    Else
                        CorrectOneWayBillToRSGE(DirectCast(Doc, MTMoveGE), RSWayBillsClient, repViewer, CorrectWayBillToRSGE)
                    End If
                Next
                Mouse.OverrideCursor = Nothing
            End Using
        End Function

        ''' <summary>
        ''' Corrects an existing waybill for one retail invoice. It runs the same validations as
        ''' activation, except the date check and the forced close. The waybill is then loaded by
        ''' the number stored on the invoice and updated from the document.
        ''' </summary>
        Private Sub CorrectOneWayBillToRSGE(Doc As MTInvoiceGE, IncludeServices As Boolean, RSWayBillsClient As Core.GE.eWayBillsClient,
                                            ByRef repViewer As EnumerateErrorsReportViewer, ByRef CountExported As Integer)
            Dim RepeatedCodeErrorMessage = ""
            RepeatedCodeErrorMessage = GetRepeatedCodeErrorMessage(DirectCast(Doc, MTInvoiceRetail).MTList)

            If Not Main.BOS.CS().ExistsMaterialOrFA(DirectCast(Doc, MTInvoiceRetail).MTList, False) AndAlso Not IncludeServices Then
                AddMessageToRepViewer(repViewer, Core.GE.Resources.ExportWayBillToRSGECorrect, Core.GE.Resources.ListContainsOnlyServicesRows, Doc)
                Exit Sub
            End If
            If String.IsNullOrWhiteSpace(DirectCast(Doc, MTInvoiceRetailGE).ShippingType) Then
                AddMessageToRepViewer(repViewer, Core.GE.Resources.ExportWayBillToRSGECorrect, Core.GE.Resources.ShippingTypeIsEmpty, Doc)
                Exit Sub
            End If
            If StringExtension.Inlist(DirectCast(Doc, MTInvoiceRetailGE).ShippingType, CStr(Core.GE.Common.GEConst.ShippingTypes.Distribution), CStr(Core.GE.Common.GEConst.ShippingTypes.InternalShipping)) Then
                AddMessageToRepViewer(repViewer, Core.GE.Resources.ExportWayBillToRSGECorrect, Core.GE.Resources.ShippingTypeNotSupportForRS, Doc)
                Exit Sub
            End If
            If DirectCast(Doc, MTInvoiceRetailGE).ShippingType = CStr(Core.GE.Common.GEConst.ShippingTypes.SupplyWithShipping) AndAlso
                DirectCast(Doc, MTInvoiceRetailGE).TransportType = CStr(Core.GE.Common.GEConst.TransportTypes.Cars) AndAlso
                String.IsNullOrWhiteSpace(DirectCast(Doc, MTInvoiceRetailGE).ShippingCostsType) Then
                AddMessageToRepViewer(repViewer, Core.GE.Resources.ExportWayBillToRSGECorrect, Core.GE.Resources.ShippingCostTypeIsRequired, Doc)
                Exit Sub
            End If
            If DirectCast(Doc, MTInvoiceRetailGE).ShippingType = CStr(Core.GE.Common.GEConst.ShippingTypes.SupplyWithOutShipping) AndAlso
                String.IsNullOrWhiteSpace(DirectCast(Doc, MTInvoiceRetailGE).ShippingAddressStart) Then
                AddMessageToRepViewer(repViewer, Core.GE.Resources.ExportWayBillToRSGECorrect, Core.GE.Resources.ShippingAddressStartIsRequired, Doc)
                Exit Sub
            End If
            If Doc.VATType = "1" Then
                AddMessageToRepViewer(repViewer, Core.GE.Resources.ExportWayBillToRSGECorrect, Core.GE.Resources.InvalidVATType, Doc)
                Exit Sub
            End If
            ' The repeated-code message, computed at the start, is reported only after all other
            ' checks have passed.
            If Not String.IsNullOrWhiteSpace(RepeatedCodeErrorMessage) Then
                AddMessageToRepViewer(repViewer, Core.GE.Resources.ExportWayBillToRSGECorrect, RepeatedCodeErrorMessage, Doc)
                Exit Sub
            End If
            Try
                Dim wayBill As Core.GE.eWayBills.WayBill
                ' A number the service does not know gives Nothing, which is turned into an
                ' exception so that the catch below reports it.
                wayBill = RSWayBillsClient.LoadWayBillByNumber(DirectCast(Doc, MTInvoiceRetailGE).WayBillN)
                If wayBill Is Nothing Then
                    Throw New Core.ASException(Core.GE.Resources.WayBillAbsentInRSGE)
                End If
                ' The driver name is fetched before CorrectWayBill, so the corrected waybill
                ' carries the name returned for DriverID.
                If Not DirectCast(Doc, MTInvoiceRetailGE).DriverForeign AndAlso DirectCast(Doc, MTInvoiceRetailGE).BuyerForeign Then
                    DirectCast(Doc, MTInvoiceRetailGE).DriverPerson = RSWayBillsClient.GetNameFromTIN(DirectCast(Doc, MTInvoiceRetailGE).DriverID)
                End If
                ' Unlike activation, the loaded waybill is updated in place and sent back. It is
                ' not reloaded afterwards, and RSWayBillStatus is left unchanged.
                Main.BOS.CS().CorrectWayBill(wayBill, Doc, IncludeServices)
                wayBill.SellerUnId = RSWayBillsClient.UnId
                Main.BOS.BeginTrans()
                DirectCast(Doc, MTInvoiceRetail).Store(New StoreRequest With {.MakeDraft = Doc.IsDraft, .StoreMode = StoreMode.All})
                Dim saveResult = RSWayBillsClient.SaveWayBill(wayBill)
                ' Success stores the invoice again with the correction log comment. A non-zero
                ' status is reported, but the first Store is still committed.
                If saveResult.Status = 0 Then
                    DirectCast(Doc, MTInvoiceRetail).Store(New StoreRequest With {.DocLogComment = Core.GE.Resources.WayBillCorrectedinRSGELogComment})
                    CountExported += 1
                Else
                    AddMessageToRepViewer(repViewer, Core.GE.Resources.ExportWayBillToRSGECorrect, saveResult.ErrorMessage, Doc)
                End If
                Main.BOS.CommitTrans()
            Catch ex As Exception
                Main.BOS.RollBackTrans()
                AddMessageToRepViewer(repViewer, Core.GE.Resources.ExportWayBillToRSGECorrect, ex.Message, Doc)
            End Try
        End Sub
    End Class

End Namespace
