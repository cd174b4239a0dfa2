' Adds three RS.ge way bill operations (activate, correct and close) to the invoice window,
' talking to the service through eWayBillsClient. Each one follows the same path: make sure the
' document is stored and unchanged, then run a chain of checks that stops at the first failure and
' shows one message. Next it authenticates with the service. Inside a BOS transaction it stores
' the document without validation, calls the service, stores the result with a log comment,
' commits and refreshes the window. Any exception goes to Settings.ErrorHandler and the document
' is reloaded from the database by DocISN, so the window shows the stored state rather than the
' half-updated in-memory Doc.
Imports System.Windows
Imports System.Windows.Input
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.WPFClient.Definitions
Imports QuataVik.Core.GE.Common
Imports QuataVik.Core.GE
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Core.UI.GE.GE
Imports DevExpress.Xpf.Grid

Partial Public Class MTInvoiceGEWindow
    Inherits POEntriesDocumentWindow(Of MTInvoiceGE)

#Region "Rs.ge functionality"

    ''' <summary>
    ''' Activate wayBill operation
    ''' </summary>
    Protected Overrides Sub OnRSActivateWayBill()

        ' containServices ends True only when service rows exist and the user agrees to export
        ' them; it is later passed to SerializeOneWayBill. errorStr holds the first failed check,
        ' and staying empty means every check passed.
        Dim containServices As Boolean = False
        Dim errorStr As String = ""
        Dim isServicesRow As Boolean
        ' The checks and the service call work on the stored document, so a new or edited document
        ' must be saved first. Declining the prompt or a failed save ends the operation without
        ' any message.
        If Not (Doc.StoredInDb AndAlso Not IsChanged) Then
            If Core.UI.MessageBox.Show(Core.Resources.SaveAndContinue, Core.Resources.ActivateWayBill, MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.No Then
                Exit Sub
            End If

            If Not SaveDocument(False) Then
                Exit Sub
            End If
        End If
        ' The ElseIf chain reports only the first rule broken. For example, a draft with an empty
        ' shipping type gets the draft message, not the shipping type one.
        If Doc.IsDraftOrDeleted Then
            errorStr = Core.GE.Resources.DocumentMustBeSavedNotDraft
        ElseIf Not String.IsNullOrWhiteSpace(Doc.WayBillN) Then
            errorStr = Core.GE.Resources.DocumentAlreadyExportedToRSGE
        ElseIf String.IsNullOrWhiteSpace(Doc.ShippingType) Then
            errorStr = Core.GE.Resources.ShippingTypeIsEmpty
        ElseIf Doc.ShippingType.Inlist(GEConst.ShippingTypes.Distribution, GEConst.ShippingTypes.InternalShipping) Then
            errorStr = Core.GE.Resources.ShippingTypeNotSupportForRS
        ElseIf Doc.ShippingType = CStr(GEConst.ShippingTypes.SupplyWithShipping) AndAlso Doc.TransportType = CStr(GEConst.TransportTypes.Cars) AndAlso String.IsNullOrWhiteSpace(Doc.ShippingCostsType) Then
            errorStr = Core.GE.Resources.ShippingCostTypeIsRequired
        ElseIf Doc.ShippingType = CStr(GEConst.ShippingTypes.SupplyWithOutShipping) AndAlso String.IsNullOrWhiteSpace(Doc.ShippingAddressStart) Then
            errorStr = Core.GE.Resources.ShippingAddressStartIsRequired
        ElseIf Doc.VATType = "1" Then
            errorStr = Core.GE.Resources.InvalidVATType
        ElseIf Doc.DocDate <> DateSerial(Now.Year, Now.Month, Now.Day) Then
            errorStr = Core.GE.Resources.DocDateIsNotCurrentDate
        Else
            ' After this call, isServicesRow decides whether the user is asked about exporting
            ' service rows.
            Dim existsMaterial As Boolean = BOS.CS().ExistsMaterialOrFA(Doc.MTList, isServicesRow)
            containServices = isServicesRow AndAlso Core.UI.MessageBox.Show(Core.GE.Resources.ExportServicesToRS, Core.Resources.ActivateWayBill, MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes
            ' Only a list with no material or fixed-asset rows, where the user declined to export
            ' services, is rejected. Otherwise duplicate codes are checked, and an empty message
            ' from GetRepeatedCodeErrorMessage lets the export go ahead.
            If Not existsMaterial AndAlso Not containServices Then
                errorStr = Core.GE.Resources.ListContainsOnlyServicesRows
            Else
                errorStr = GetRepeatedCodeErrorMessage(Doc.MTList)
            End If
        End If
        If String.IsNullOrWhiteSpace(errorStr) Then
            Dim PrintWayBill As Boolean = False
            Dim dShippingDate As Date = Nothing
            ' Supply without shipping skips the dialog and always activates and closes in one
            ' step. It leaves dShippingDate as Nothing, so the serialized BeginDate is kept.
            If Doc.ShippingType = CStr(GEConst.ShippingTypes.SupplyWithOutShipping) Then
                PrintWayBill = True
            Else
                ' The dialog asks for the shipping start date and time and whether to close at
                ' once. Its defaults come from the document, falling back to the document date and
                ' the current time.
                Dim dg As New DialogWindow(Me)

                Dim group1 = dg.AddHorizontalLayoutGroup(Nothing, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, "")
                Dim group2 As DevExpress.Xpf.LayoutControl.LayoutGroup = AddLayoutGroup(group1, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, System.Windows.Controls.Orientation.Horizontal, "")
                Dim dateEdit As DateEditControl
                dateEdit = dg.AddDateControl(group2, "ShippingDate", Core.GE.Resources.ShippingStartDate, False, True, False)
                If Not Doc.ShippingStartDate Is Nothing Then
                    dateEdit.EditValue = Doc.ShippingStartDate
                Else
                    dateEdit.EditValue = Doc.DocDate
                End If
                dg.Name = "ActivateWayBill"
                dg.Caption = Core.Resources.ActivateWayBill

                Dim sTime As String
                Dim timeEdit As TimeEditControl = dg.AddTimeControl(group2, "ShippingTime", "", False, False, False)
                ' A blank value or the literal "  :  " counts as no time. The fallback takes the
                ' last five characters of the formatted current time, e.g. a value ending "T09:05"
                ' gives "09:05".
                If String.IsNullOrWhiteSpace(Doc.ShippingStartTime) OrElse Doc.ShippingStartTime = "  :  " Then
                    timeEdit.EditValue = Microsoft.VisualBasic.Right(Format(Now, "yyyy-MM-ddTHH:mm"), 5)
                Else
                    timeEdit.EditValue = Doc.ShippingStartTime
                End If
                dg.AddBooleanControl("IsAlsoClose", Core.GE.Resources.IsAlsoCloseWayBill, False).EditValue = False
                ' ParametersDialogValidation keeps the dialog open while the chosen date is
                ' earlier than the document date.
                AddHandler dg.WindowValidation, AddressOf ParametersDialogValidation
                ' Cancelling the dialog abandons activation before anything is sent or stored.
                If Not dg.ShowDialog() Then
                    Exit Sub
                End If
                dShippingDate = dg.Value("ShippingDate")
                sTime = dg.Value("ShippingTime")
                ' The time must be in HH:mm form: Left gives hours and Right gives minutes, so
                ' "09:05" becomes 9 hours 5 minutes with zero seconds on the chosen day.
                dShippingDate = New Date(dShippingDate.Year, dShippingDate.Month, dShippingDate.Day, Microsoft.VisualBasic.Left(sTime, 2), Microsoft.VisualBasic.Right(sTime, 2), 0)
                ' The close flag selects both the log comment and the flag passed to
                ' serialization.
                PrintWayBill = dg.Value("IsAlsoClose")
            End If

            Dim comment As String
            comment = If(PrintWayBill, Core.GE.Resources.ExportWayBillToRSGEActivateAndClose, Core.GE.Resources.ExportWayBillToRSGEActivate)
            Try
                Dim identityProvider As New RSIdentityProvider(Me)
                ' The client gets credentials through the identity provider callback. If
                ' CheckServiceUser is False, the whole block is skipped with no message and
                ' nothing is stored.
                Using wayBillsClient = New eWayBillsClient(eWayBillsClientBufferSize.Big, AddressOf identityProvider.GetRSIdentity)
                    wayBillsClient.GetUserIdentity()
                    If wayBillsClient.CheckServiceUser Then
                        Mouse.OverrideCursor = Cursors.Wait
                        ' For a local driver with a foreign buyer, the driver's name is fetched
                        ' from the service by the driver's TIN, overwriting DriverPerson.
                        If Not Doc.DriverForeign AndAlso Doc.BuyerForeign Then
                            Doc.DriverPerson = wayBillsClient.GetNameFromTIN(Doc.DriverID)
                        End If

                        Dim wayBill = BOS.CS().SerializeOneWayBill(Doc, PrintWayBill, containServices)
                        wayBill.SellerUnId = wayBillsClient.UnId
                        ' A Date set to Nothing equals Date.MinValue, so BeginDate is overwritten
                        ' only when the dialog supplied a date.
                        If Not dShippingDate = Nothing Then
                            wayBill.BeginDate = dShippingDate
                        End If

                        ' The document is stored first, keeping its draft flag and skipping
                        ' validation. This puts the local write in the same transaction as the
                        ' later write of service results.
                        BOS.BeginTrans()

                        Doc.Store(New StoreRequest With {.MakeDraft = Doc.IsDraft, .StoreMode = StoreMode.WithoutValidation})
                        Dim savedResult = wayBillsClient.SaveWayBill(wayBill)
                        ' Status 0 is success. The saved way bill is then reloaded by its new
                        ' number, so the values the service assigned are copied into the invoice
                        ' before it is marked on the way and stored with the log comment. Any
                        ' other status throws and lands in the Catch.
                        If savedResult.Status = 0 Then
                            wayBill = wayBillsClient.LoadWayBillByNumber(savedResult.WayBillNumber)
                            InheritFromRSWayBillToInvoice(wayBill, MyBase.Doc, PrintWayBill)
                            Doc.RSWayBillStatus = RSWayBillStatuses.OnTheWay
                            Doc.Store(New StoreRequest With {.DocLogComment = comment})
                        Else
                            savedResult.ThrowException()
                        End If

                        BOS.CommitTrans()
                        Mouse.OverrideCursor = Nothing
                        ' After commit, the controls are reloaded from Doc, the change flag is
                        ' cleared and editing is locked for non-draft documents.
                        LoadDataToControls()
                        IsChanged = False
                        SetReadOnlyOnEditOnNewAfterSave(Not Doc.IsDraftOrDeleted)
                        UpdateDataViewPanel()
                    End If
                End Using
            Catch ex As Exception
                ' On any failure the error is reported and the document is reloaded from the
                ' database, replacing in-memory fields such as DriverPerson that were changed
                ' before the failure.
                Settings.ErrorHandler(ex)
                ReLoadDocument(BOS.CS().LoadDocument(Doc.DocISN, False))
                Return
            End Try
        Else
            Core.UI.MessageBox.Show(errorStr, CommonConst.ProgramName, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
    End Sub


    ''' <summary>
    ''' The ASException names the "ShippingDate" field. A shipping date equal to the document date
    ''' is accepted; only earlier dates fail.
    ''' </summary>
    Private Sub ParametersDialogValidation(dialog As DialogWindow, args As DialogWindowValidationArgs)

        If CDate(dialog.Value("ShippingDate")) < Doc.DocDate Then
            Throw New QuataVik.Core.ASException(QuataVik.Core.Resources.InvalidDate, "ShippingDate")
        End If
    End Sub

    ''' <summary>
    ''' Resends an already exported way bill with the document's current data. It differs from
    ''' activation: it needs an existing WayBillN, refuses once an InvoiceID exists, skips the
    ''' today's-date check and shows no dialog.
    ''' </summary>
    Protected Overrides Sub OnRSCorrectWayBill()

        Dim containServices As Boolean = False
        Dim errorStr As String = ""
        Dim isServicesRow As Boolean
        If Not (Doc.StoredInDb AndAlso Not IsChanged) Then
            If Core.UI.MessageBox.Show(Core.Resources.SaveAndContinue, Core.Resources.CorrectWayBill, MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.No Then
                Exit Sub
            End If

            If Not SaveDocument(False) Then
                Exit Sub
            End If
        End If
        If Doc.IsDraftOrDeleted Then
            errorStr = Core.GE.Resources.DocumentMustBeSavedNotDraft
        ElseIf String.IsNullOrWhiteSpace(Doc.WayBillN) Then
            errorStr = Core.GE.Resources.DocumentNotExportedToRSGE
        ElseIf Not String.IsNullOrWhiteSpace(Doc.InvoiceID) Then
            errorStr = Core.GE.Resources.WayBillCantBeCorrected
        ElseIf String.IsNullOrWhiteSpace(Doc.ShippingType) Then
            errorStr = Core.GE.Resources.ShippingTypeIsEmpty
        ElseIf Doc.ShippingType.Inlist(GEConst.ShippingTypes.Distribution, GEConst.ShippingTypes.InternalShipping) Then
            errorStr = Core.GE.Resources.ShippingTypeNotSupportForRS
        ElseIf Doc.ShippingType = CStr(GEConst.ShippingTypes.SupplyWithShipping) AndAlso Doc.TransportType = CStr(GEConst.TransportTypes.Cars) AndAlso String.IsNullOrWhiteSpace(Doc.ShippingCostsType) Then
            errorStr = Core.GE.Resources.ShippingCostTypeIsRequired
        ElseIf Doc.ShippingType = CStr(GEConst.ShippingTypes.SupplyWithOutShipping) AndAlso String.IsNullOrWhiteSpace(Doc.ShippingAddressStart) Then
            errorStr = Core.GE.Resources.ShippingAddressStartIsRequired
        ElseIf Doc.VATType = "1" Then
            errorStr = Core.GE.Resources.InvalidVATType
        Else
            Dim hasMaterials As Boolean = BOS.CS().ExistsMaterialOrFA(Doc.MTList, isServicesRow)
            containServices = isServicesRow AndAlso Core.UI.MessageBox.Show(Core.GE.Resources.ExportServicesToRS, Core.Resources.CorrectWayBill, MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes
            If Not hasMaterials AndAlso Not containServices Then
                errorStr = Core.GE.Resources.ListContainsOnlyServicesRows
            Else
                errorStr = GetRepeatedCodeErrorMessage(Doc.MTList)
            End If
        End If
        If String.IsNullOrWhiteSpace(errorStr) Then
            Try
                Dim identityProvider As New RSIdentityProvider(Me)
                Using wayBillsClient = New eWayBillsClient(eWayBillsClientBufferSize.Big, AddressOf identityProvider.GetRSIdentity)
                    wayBillsClient.GetUserIdentity()
                    If wayBillsClient.CheckServiceUser Then
                        Mouse.OverrideCursor = Cursors.Wait
                        Dim wayBill As QuataVik.Core.GE.eWayBills.WayBill
                        ' The current copy is loaded from the service by number; if it is absent,
                        ' the operation fails before anything is stored.
                        wayBill = wayBillsClient.LoadWayBillByNumber(Doc.WayBillN)
                        If wayBill Is Nothing Then Throw New Core.ASException(Core.GE.Resources.WayBillAbsentInRSGE)
                        If Not Doc.DriverForeign AndAlso Doc.BuyerForeign Then
                            Doc.DriverPerson = wayBillsClient.GetNameFromTIN(Doc.DriverID)
                        End If
                        ' CorrectWayBill updates the loaded way bill from the document in place.
                        ' SellerUnId is set afterwards, so the client's UnId is what gets sent.
                        BOS.CS().CorrectWayBill(wayBill, Doc, containServices)
                        wayBill.SellerUnId = wayBillsClient.UnId

                        BOS.BeginTrans()

                        Doc.Store(New StoreRequest With {.MakeDraft = Doc.IsDraft, .StoreMode = StoreMode.WithoutValidation})
                        Dim savedResult = wayBillsClient.SaveWayBill(wayBill)

                        ' On success only a log entry is written; the document's way bill status
                        ' is left as it was.
                        If savedResult.Status = 0 Then
                            Doc.Store(New StoreRequest With {.DocLogComment = Core.GE.Resources.WayBillCorrectedinRSGELogComment})
                        Else
                            savedResult.ThrowException()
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
                Settings.ErrorHandler(ex)
                ReLoadDocument(BOS.CS().LoadDocument(Doc.DocISN, False))
                Return
            End Try
        Else
            Core.UI.MessageBox.Show(errorStr, CommonConst.ProgramName, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Closes an active way bill. It checks the local state first, then checks the remote status
    ''' again after loading it.
    ''' </summary>
    Protected Overrides Sub OnRSCloseWayBill()

        Dim errorStr As String = ""
        If Not (Doc.StoredInDb AndAlso Not IsChanged) Then
            If Core.UI.MessageBox.Show(Core.Resources.SaveAndContinue, Core.Resources.CloseWayBill, MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.No Then
                Exit Sub
            End If

            If Not SaveDocument(False) Then
                Exit Sub
            End If
        End If
        If Doc.IsDraftOrDeleted Then
            errorStr = Core.GE.Resources.DocumentMustBeSavedNotDraft
        ElseIf String.IsNullOrWhiteSpace(Doc.WayBillN) Then
            errorStr = Core.GE.Resources.WayBillMustBeActivate
        ElseIf Doc.RSWayBillState <> RSWayBillStates.ActiveState Then
            errorStr = Core.GE.Resources.WayBillIsNotActivatedState
        End If
        If String.IsNullOrWhiteSpace(errorStr) Then
            Dim comment As String
            comment = Core.Resources.CloseWayBill
            Try
                Dim identityProvider As New RSIdentityProvider(Me)
                Using wayBillsClient = New eWayBillsClient(eWayBillsClientBufferSize.Big, AddressOf identityProvider.GetRSIdentity)
                    wayBillsClient.GetUserIdentity()
                    If wayBillsClient.CheckServiceUser Then
                        Mouse.OverrideCursor = Cursors.Wait
                        Dim wayBill = wayBillsClient.LoadWayBillByNumber(Doc.WayBillN)
                        If wayBill Is Nothing Then Throw New Core.ASException(Core.GE.Resources.WayBillAbsentInRSGE)
                        ' The remote status must be 1; any other value is reported with the same
                        ' not-activated message, even when the local state says active.
                        If wayBill.Status <> 1 Then Throw New Core.ASException(Core.GE.Resources.WayBillIsNotActivatedState)

                        BOS.BeginTrans()

                        Doc.Store(New StoreRequest With {.MakeDraft = Doc.IsDraft, .StoreMode = StoreMode.WithoutValidation})

                        ' Closing goes by WayBillID, while loading goes by WayBillN. A return of 1
                        ' is success; any other value raises a generic error and lands in the
                        ' Catch.
                        If wayBillsClient.CloseWayBillByID(Doc.WayBillID) = 1 Then
                            wayBill = wayBillsClient.LoadWayBillByNumber(Doc.WayBillN)
                            ' The way bill is reloaded so the delivery and close dates come from
                            ' the service. The delivery date is optional and is copied only when
                            ' present.
                            If wayBill.DeliveryDate.HasValue() Then
                                Doc.ShippingEndDate = wayBill.DeliveryDate  ' Now we know exactly what is the date of delivery so we will set it without asking the user.
                                Doc.ShippingEndTime = Microsoft.VisualBasic.Right(Format(wayBill.DeliveryDate.Value, "yyyy-MM-ddTHH:mm"), 5)
                            End If
                            Doc.ClosedDate = wayBill.CloseDate
                            ' Close time uses the same last-five-characters trick as the start
                            ' time, giving HH:mm.
                            Doc.ClosedTime = Microsoft.VisualBasic.Right(Format(wayBill.CloseDate.Value, "yyyy-MM-ddTHH:mm"), 5)
                            Doc.RSWayBillState = RSWayBillStates.ClosedState
                            Doc.Store(New StoreRequest With {.DocLogComment = comment})
                        Else
                            Throw New Core.ASException("UnKnown Error.")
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
                Settings.ErrorHandler(ex)
                ReLoadDocument(BOS.CS().LoadDocument(Doc.DocISN, False))
                Return
            End Try
        Else
            Core.UI.MessageBox.Show(errorStr, CommonConst.ProgramName, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
    End Sub

#End Region

End Class
