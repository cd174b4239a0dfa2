' Activates, corrects and closes an invoice's waybill on the RS.GE eWayBills service from the
' retail invoice window. All three handlers follow the same path: make sure the document is saved,
' check its fields locally, open an eWayBillsClient, check the service user, and then store the
' document, call the service and store it again inside one BOS transaction. After that the window
' is refreshed. If any step throws, the error is reported and the document is reloaded from the
' database. Activation also shows a dialog for the shipping start date and time, and whether to
' close the waybill at once.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Core.GE
Imports QuataVik.Core.GE.eWayBills
Imports QuataVik.Core.GE.Common
Imports QuataVik.Core.UI.GE.GE
Imports DevExpress.Xpf.LayoutControl
Imports MessageBox = QuataVik.Core.UI.MessageBox

Partial Public Class MTInvoiceRetailGEWindow
    Inherits POEntriesDocumentWindow(Of BusinessObjects.MTInvoiceRetailGE)

#Region "override Properties"

#Region "RS.GE"

    ''' <summary>
    ''' Sends an invoice that has no waybill number yet to the service as a new waybill. On success,
    ''' the service's copy is written back into the invoice and the invoice is marked OnTheWay.
    ''' </summary>
    Protected Overrides Sub OnRSActivateWayBill()
        Dim IsFAContains As Boolean
        Dim IsServiceContains As Boolean
        Dim IsServiceQuestion As Boolean = False
        Dim message As String = ""

        ' AndAlso binds tighter than OrElse. A stored, unchanged document goes straight on.
        ' Otherwise the user is asked, and the handler continues only if they don't answer No and
        ' SaveDocument(False) succeeds.
        If Doc.StoredInDb AndAlso Not IsChanged OrElse MessageBox.Show(Core.Resources.SaveAndContinue, Core.Resources.ActivateWayBill, MessageBoxButton.YesNo, MessageBoxImage.Question) <> MessageBoxResult.No AndAlso SaveDocument(False) Then
            ' The ElseIf chain stops at the first failed check, so at most one message is shown.
            ' An empty message means every check passed.
            If Doc.IsDraftOrDeleted Then
                message = Core.GE.Resources.DocumentMustBeSavedNotDraft
            ElseIf Not String.IsNullOrWhiteSpace(Doc.WayBillN) Then
                message = Core.GE.Resources.DocumentAlreadyExportedToRSGE
            ElseIf String.IsNullOrWhiteSpace(Doc.ShippingType) Then
                message = Core.GE.Resources.ShippingTypeIsEmpty
            ElseIf Doc.ShippingType.Inlist({"4", "5"}) Then
                message = Core.GE.Resources.ShippingTypeNotSupportForRS
            ElseIf Doc.ShippingType = "2" AndAlso Doc.TransportType = "1" AndAlso String.IsNullOrWhiteSpace(Doc.ShippingCostsType) Then
                message = Core.GE.Resources.ShippingCostTypeIsRequired
            ElseIf Doc.ShippingType = "3" AndAlso String.IsNullOrWhiteSpace(Doc.ShippingAddressStart) Then
                message = Core.GE.Resources.ShippingAddressStartIsRequired
            ElseIf Doc.DocDate <> DateSerial(Now.Year, Now.Month, Now.Day) Then
                message = Core.GE.Resources.DocDateIsNotCurrentDate
            Else
                ' IsFAContains starts False and is read back after this call, so the question
                ' below is asked only when the call sets it.
                IsServiceContains = BOS.CS().IsExistsMaterial(Doc.MTList, IsFAContains)
                ' AndAlso short-circuits, so the service-export question appears only when
                ' IsFAContains is True. A No answer leaves IsServiceQuestion False.
                IsServiceQuestion = IsFAContains AndAlso MessageBox.Show(Core.GE.Resources.ExportServicesToRS, Core.Resources.ActivateWayBill, MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes
                ' The document is rejected only when the call found no qualifying rows and the
                ' user did not agree to export the other rows. Otherwise the repeated-code check
                ' decides, and an empty result lets the document pass.
                If Not IsServiceContains AndAlso Not IsServiceQuestion Then
                    message = Core.GE.Resources.ListContainsOnlyServicesRows
                Else
                    message = GetRepeatedCodeErrorMessage(Doc.MTList)
                End If

            End If

            If String.IsNullOrWhiteSpace(message) Then
                Dim IsAlsoClose As Boolean = False
                Dim ShippingDate As DateTime = DateTime.MinValue
                Dim LogComment As String
                ' Shipping type "3" skips the dialog and always closes on activation. ShippingDate
                ' stays MinValue, so the serialized BeginDate is kept below.
                If Doc.ShippingType = "3" Then
                    IsAlsoClose = True
                Else
                    Dim dialog As New DialogWindow(Me)
                    Dim mainGroup As LayoutGroup = dialog.AddHorizontalLayoutGroup(Nothing, LayoutGroupView.Group, "")
                    Dim dateGroup As LayoutGroup = AddLayoutGroup(mainGroup, LayoutGroupView.Group, Orientation.Horizontal, "")
                    Dim ShippingTime As String
                    Dim dateControl As DateEditControl = dialog.AddDateControl(dateGroup, "ShippingDate", Core.GE.Resources.ShippingStartDate, False, True, False)
                    ' The date control starts at the stored shipping start date, or at the
                    ' document date when there is none.
                    If Doc.ShippingStartDate.HasValue Then
                        dateControl.EditValue = Doc.ShippingStartDate
                    Else
                        dateControl.EditValue = Doc.DocDate
                    End If
                    dateControl = Nothing
                    dialog.Name = "ActivateWayBill"
                    dialog.Caption = Core.Resources.ActivateWayBill
                    Dim timeControl As TimeEditControl = dialog.AddTimeControl(dateGroup, "ShippingTime", "", False, False, False)
                    ' "  :  " is treated like an empty time. The default is the current time: for
                    ' "...T14:05", Right(…, 5) gives "14:05".
                    If String.IsNullOrWhiteSpace(Doc.ShippingStartTime) OrElse Doc.ShippingStartTime = "  :  " Then
                        timeControl.EditValue = Right(Format(Now, "yyyy-MM-ddTHH:mm"), 5)
                    Else
                        timeControl.EditValue = Doc.ShippingStartTime
                    End If
                    timeControl = Nothing
                    dialog.AddBooleanControl("IsAlsoClose", Core.GE.Resources.IsAlsoCloseWayBill, False).EditValue = False
                    ' ParametersDialogValidation rejects a shipping date earlier than the document
                    ' date before the dialog can close.
                    AddHandler dialog.WindowValidation, AddressOf ParametersDialogValidation
                    ' Cancelling the dialog leaves without any change to the document or the
                    ' service.
                    If Not dialog.ShowDialog() Then Exit Sub
                    ShippingDate = DirectCast(dialog.Value("ShippingDate"), DateTime)
                    ShippingTime = DirectCast(dialog.Value("ShippingTime"), String)
                    ' The date part is joined with the "HH:mm" text. For "09:30", Left gives 9
                    ' hours, Right gives 30 minutes, and seconds are 0. Text that is not numeric
                    ' makes CInt throw.
                    ShippingDate = New DateTime(ShippingDate.Year, ShippingDate.Month, ShippingDate.Day, CInt(Strings.Left(ShippingTime, 2)), CInt(Right(ShippingTime, 2)), 0)
                    IsAlsoClose = DirectCast(dialog.Value("IsAlsoClose"), Boolean)
                    dialog = Nothing
                End If
                ' The log comment records whether the waybill was activated only, or activated and
                ' closed.
                LogComment = If(IsAlsoClose, Core.GE.Resources.ExportWayBillToRSGEActivateAndClose, Core.GE.Resources.ExportWayBillToRSGEActivate)
                Try
                    Dim identityProvider As New RSIdentityProvider(Me)
                    ' The Using block disposes the client on every exit, including exceptions
                    ' caught below.
                    Using client As New eWayBillsClient(eWayBillsClientBufferSize.Big, AddressOf identityProvider.GetRSIdentity)
                        client.GetUserIdentity()
                        ' When CheckServiceUser returns False, nothing further happens and no
                        ' message is shown here.
                        If client.CheckServiceUser() Then
                            Mouse.OverrideCursor = Cursors.Wait
                            ' For a local driver with a foreign buyer, the driver's name is taken
                            ' from the service by the driver's TIN.
                            If Not Doc.DriverForeign AndAlso Doc.BuyerForeign Then
                                Doc.DriverPerson = client.GetNameFromTIN(Doc.DriverID)
                            End If
                            Dim wayBill As WayBill = BOS.CS().SerializeOneWayBill(Doc, IsAlsoClose, IsServiceQuestion)
                            wayBill.SellerUnId = client.UnId
                            ' Only a date chosen in the dialog overrides the waybill's BeginDate;
                            ' MinValue means the dialog was skipped.
                            If ShippingDate <> DateTime.MinValue Then
                                wayBill.BeginDate = ShippingDate
                            End If
                            ' The first Store keeps the document's draft state and writes all
                            ' parts inside the transaction before the service call. Status 0 means
                            ' success: the waybill is reloaded by its new number, copied back into
                            ' the invoice and stored with the log comment. Any other status
                            ' throws, so CommitTrans is skipped.
                            BOS.BeginTrans()
                            Doc.Store(New StoreRequest With {.MakeDraft = Doc.IsDraft, .StoreMode = StoreMode.All})
                            Dim saveResult As WayBillSaveResult = client.SaveWayBill(wayBill)
                            If saveResult.Status = 0 Then
                                wayBill = client.LoadWayBillByNumber(saveResult.WayBillNumber)
                                InheritFromRSWayBillToInvoice(wayBill, Doc, IsAlsoClose)
                                Doc.RSWayBillStatus = RSWayBillStatuses.OnTheWay
                                Doc.Store(New StoreRequest With {.DocLogComment = LogComment})
                            Else
                                saveResult.ThrowException()
                            End If
                            BOS.CommitTrans()
                            Mouse.OverrideCursor = Nothing
                            ' Once the commit is done, the controls are refilled, the document is
                            ' marked unchanged and the read-only state matches the saved document.
                            LoadDataToControls()
                            IsChanged = False
                            SetReadOnlyOnEditOnNewAfterSave(Not Doc.IsDraftOrDeleted)
                            UpdateDataViewPanel()
                        End If
                    End Using
                Catch ex As Exception
                    ' The error is reported, and the window's document is replaced by a fresh copy
                    ' loaded from the database. This drops the in-memory changes made above.
                    Core.UI.Settings.ErrorHandler(ex)
                    ReLoadDocument(BOS.CS().LoadDocument(Doc.DocISN(), False))
                End Try
            Else
                MessageBox.Show(message, BusinessObjects.Resources.Resources.ProgramName, MessageBoxButton.OK, MessageBoxImage.Information)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Throwing ASException with "ShippingDate" rejects the dialog input and ties the error to that
    ''' field.
    ''' </summary>
    Private Sub ParametersDialogValidation(dialog As DialogWindow, args As DialogWindowValidationArgs)
        If CDate(dialog.Value("ShippingDate")) < Doc.DocDate Then
            Throw New ASException(Core.Resources.InvalidDate, "ShippingDate")
        End If
    End Sub
    ''' <summary>
    ''' Sends local changes to a waybill that has already been exported. A waybill whose invoice has
    ''' an InvoiceID is refused. Unlike activation, there is no check that DocDate is today, and row
    ''' detection goes through ExistsMaterialOrFA.
    ''' </summary>
    Protected Overrides Sub OnRSCorrectWayBill()
        Dim message As String = ""
        Dim IsFAContains As Boolean
        Dim IsServiceContains As Boolean
        Dim IsServiceQuestion As Boolean = False
        If Doc.StoredInDb AndAlso Not IsChanged OrElse MessageBox.Show(Core.Resources.SaveAndContinue, Core.Resources.CorrectWayBill, MessageBoxButton.YesNo, MessageBoxImage.Question) <> MessageBoxResult.No AndAlso SaveDocument(False) Then
            If Doc.IsDraftOrDeleted Then
                message = Core.GE.Resources.DocumentMustBeSavedNotDraft
            ElseIf String.IsNullOrWhiteSpace(Doc.WayBillN) Then
                message = Core.GE.Resources.DocumentNotExportedToRSGE
            ElseIf Not String.IsNullOrWhiteSpace(Doc.InvoiceID) Then
                message = Core.GE.Resources.WayBillCantBeCorrected
            ElseIf String.IsNullOrWhiteSpace(Doc.ShippingType) Then
                message = Core.GE.Resources.ShippingTypeIsEmpty
            ElseIf Doc.ShippingType.Inlist({"4", "5"}) Then
                message = Core.GE.Resources.ShippingTypeNotSupportForRS
            ElseIf Doc.ShippingType = "2" AndAlso Doc.TransportType = "1" AndAlso String.IsNullOrWhiteSpace(Doc.ShippingCostsType) Then
                message = Core.GE.Resources.ShippingCostTypeIsRequired
            ElseIf Doc.ShippingType = "3" AndAlso String.IsNullOrWhiteSpace(Doc.ShippingAddressStart) Then
                message = Core.GE.Resources.ShippingAddressStartIsRequired
            Else
                IsServiceContains = BOS.CS().ExistsMaterialOrFA(Doc.MTList, IsFAContains)
                IsServiceQuestion = IsFAContains AndAlso MessageBox.Show(Core.GE.Resources.ExportServicesToRS, Core.Resources.CorrectWayBill, MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes
                If Not IsServiceContains AndAlso Not IsServiceQuestion Then
                    message = Core.GE.Resources.ListContainsOnlyServicesRows
                Else
                    message = GetRepeatedCodeErrorMessage(Doc.MTList)
                End If
            End If

            If String.IsNullOrWhiteSpace(message) Then
                Try
                    Dim identityProvider As New RSIdentityProvider(Me)
                    Using client As New eWayBillsClient(eWayBillsClientBufferSize.Big, AddressOf identityProvider.GetRSIdentity)
                        client.GetUserIdentity()
                        If client.CheckServiceUser() Then
                            Mouse.OverrideCursor = Cursors.Wait
                            ' The current waybill is loaded by its stored number. If the service
                            ' returns nothing, the handler throws before touching the document.
                            Dim wayBill As WayBill = client.LoadWayBillByNumber(Doc.WayBillN)
                            If wayBill Is Nothing Then
                                Throw New ASException(Core.GE.Resources.WayBillAbsentInRSGE)
                            End If
                            If Not Doc.DriverForeign AndAlso Doc.BuyerForeign Then
                                Doc.DriverPerson = client.GetNameFromTIN(Doc.DriverID)
                            End If
                            ' CorrectWayBill applies the invoice's data to the loaded waybill, and
                            ' the seller id comes from the signed-in client.
                            BOS.CS().CorrectWayBill(wayBill, Doc, IsServiceQuestion)
                            wayBill.SellerUnId = client.UnId
                            BOS.BeginTrans()
                            Doc.Store(New StoreRequest With {.MakeDraft = Doc.IsDraft, .StoreMode = StoreMode.All})
                            Dim saveResult As WayBillSaveResult = client.SaveWayBill(wayBill)
                            ' On success, only the log comment is stored. The waybill is not
                            ' reloaded and RSWayBillStatus is not changed, as activation does.
                            If saveResult.Status = 0 Then
                                Doc.Store(New StoreRequest With {.DocLogComment = Core.GE.Resources.WayBillCorrectedinRSGELogComment})
                            Else
                                saveResult.ThrowException()
                            End If
                            BOS.CommitTrans()
                            Mouse.OverrideCursor = Nothing
                            LoadDataToControls()
                            IsChanged = False
                            SetReadOnlyOnEditOnNewAfterSave(Not Doc.IsDraftOrDeleted)
                            UpdateDataViewPanel()
                        End If
                    End Using
                Catch ex As Exception
                    Core.UI.Settings.ErrorHandler(ex)
                    ReLoadDocument(BOS.CS().LoadDocument(Doc.DocISN(), False))
                End Try
            Else
                MessageBox.Show(message, BusinessObjects.Resources.Resources.ProgramName, MessageBoxButton.OK, MessageBoxImage.Information)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Closes an active waybill on the service, then copies the delivery and close date and time
    ''' into the invoice and marks it ClosedState.
    ''' </summary>
    Protected Overrides Sub OnRSCloseWayBill()
        Dim message As String = ""
        If Doc.StoredInDb AndAlso Not IsChanged OrElse MessageBox.Show(Core.Resources.SaveAndContinue, Core.Resources.CloseWayBill, MessageBoxButton.YesNo, MessageBoxImage.Question) <> MessageBoxResult.No AndAlso SaveDocument(False) Then
            If Doc.IsDraftOrDeleted Then
                message = Core.GE.Resources.DocumentMustBeSavedNotDraft
            ElseIf String.IsNullOrWhiteSpace(Doc.WayBillN) Then
                message = Core.GE.Resources.WayBillMustBeActivate
            ElseIf Doc.RSWayBillState <> RSWayBillStates.ActiveState Then
                message = Core.GE.Resources.WayBillIsNotActivatedState
            End If

            If String.IsNullOrWhiteSpace(message) Then
                Dim LogComment As String = Core.Resources.CloseWayBill
                Try
                    Dim identityProvider As New RSIdentityProvider(Me)
                    Using client As New eWayBillsClient(eWayBillsClientBufferSize.Big, AddressOf identityProvider.GetRSIdentity)
                        client.GetUserIdentity()
                        If client.CheckServiceUser() Then
                            Mouse.OverrideCursor = Cursors.Wait
                            Dim wayBill As WayBill = client.LoadWayBillByNumber(Doc.WayBillN)
                            If wayBill Is Nothing Then
                                Throw New ASException(Core.GE.Resources.WayBillAbsentInRSGE)
                            End If
                            ' Only a remote status of 1 passes. Any other value is reported as not
                            ' activated.
                            If wayBill.Status <> 1 Then
                                Throw New ASException(Core.GE.Resources.WayBillIsNotActivatedState)
                            End If
                            BOS.BeginTrans()
                            Doc.Store(New StoreRequest With {.MakeDraft = Doc.IsDraft, .StoreMode = StoreMode.All})
                            ' The stored WayBillID is converted with CInt, and text that is not
                            ' numeric throws. Only a return of 1 counts as success; anything else
                            ' throws "UnKnown Error.", so the transaction is never committed.
                            If client.CloseWayBillByID(CInt(Doc.WayBillID)) = 1 Then
                                wayBill = client.LoadWayBillByNumber(Doc.WayBillN)
                                If wayBill.DeliveryDate.HasValue Then
                                    Doc.ShippingEndDate = wayBill.DeliveryDate
                                    ' Times are cut to "HH:mm" the same way as during activation,
                                    ' e.g. "...T18:40" becomes "18:40".
                                    Doc.ShippingEndTime = Right(Format(wayBill.DeliveryDate.Value, "yyyy-MM-ddTHH:mm"), 5)
                                End If
                                Doc.ClosedDate = wayBill.CloseDate
                                Doc.ClosedTime = Right(Format(wayBill.CloseDate.Value, "yyyy-MM-ddTHH:mm"), 5)
                                ' The state is set before the second Store, so the log entry is
                                ' saved together with the closed state.
                                Doc.RSWayBillState = RSWayBillStates.ClosedState
                                Doc.Store(New StoreRequest With {.DocLogComment = LogComment})
                            Else
                                Throw New ASException("UnKnown Error.")
                            End If
                            BOS.CommitTrans()
                            Mouse.OverrideCursor = Nothing
                            LoadDataToControls()
                            IsChanged = False
                            SetReadOnlyOnEditOnNewAfterSave(Not Doc.IsDraftOrDeleted)
                            UpdateDataViewPanel()
                        End If
                    End Using
                Catch ex As Exception
                    Core.UI.Settings.ErrorHandler(ex)
                    ReLoadDocument(BOS.CS().LoadDocument(Doc.DocISN(), False))
                End Try
            Else
                MessageBox.Show(message, BusinessObjects.Resources.Resources.ProgramName, MessageBoxButton.OK, MessageBoxImage.Information)
            End If
        End If

    End Sub

#End Region

#End Region

End Class
