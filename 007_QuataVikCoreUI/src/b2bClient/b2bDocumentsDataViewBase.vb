' Lists b2b documents for one direction, outgoing or incoming, fixed by the constructor flag,
' which also picks the data provider mode, the caption, the view name and which drop-down lists
' the filter dialog offers. Filter values live in the Parameters collection, and typed properties
' read and write them. ShowDialog fills those properties from user input.
' ApplyParametersToDataProvider then copies them onto the provider, turning the type and state
' codes into enum values. For the focused row, the context menu offers confirm, reject,
' return-to-sent and attachment viewing. Each action calls the b2b cloud client and then refreshes
' that row in the current view panel.
Imports QuataVik.b2b
Imports DevExpress.Xpf.LayoutControl

Namespace b2bClient
    Public Class b2bDocumentsDataViewBase
        Inherits DataView(Of QuataVik.Core.b2bClient.b2bDocumentRowBase, BusinessObjectsServerBase)
        Private mIsOutgoing As Boolean
        Public Sub New(ByVal IsOutgoing As Boolean)
            mIsOutgoing = IsOutgoing
            DataProvider = New QuataVik.Core.b2bClient.b2bDocumentsDataProviderBase(Settings.HostingEnvironment.BOS(), mIsOutgoing)
            ' The two date parameters start from the hosting environment's period and use a
            ' day/month/two-digit-year format.
            AddParameter("StartDate", Resources.DatePeriodBegin, Settings.HostingEnvironment.DateBegin, "dd/MM/yy", True, Nothing)
            AddParameter("EndDate", Resources.DatePeriodEnd, Settings.HostingEnvironment.DateEnd, "dd/MM/yy", True, Nothing)
            AddParameter("DocType", Resources.DocumentType, b2b.DocumentType.Undefined, "", True, Nothing)
            ' DocTypeFlag is registered with a False flag where the other filters use True, and
            ' the dialog never edits it, so only code setting the property changes it.
            AddParameter("DocTypeFlag", Resources.DocumentType, b2b.DocumentType.Undefined, "", False, Nothing)
            AddParameter("DocState", Resources.DocumentState, b2b.DocumentState.Undefined, "", True, Nothing)
            ' The columns must exist before the Amount column is looked up and the sort order is
            ' set.
            FillColumnsFromDataProvider()
            With Columns
                .Item("Amount").FooterSum = True
                .AddSorting("CreationDate", True)
                .AddSorting("Number", False)
            End With
        End Sub
        Public Overrides Function Caption() As String
            ' Example: for outgoing documents this yields "b2b" followed by the Documents resource
            ' and the Pending resource in parentheses, and for incoming documents Received
            ' replaces Pending.
            Return $"{"b2b"} {Resources.Documents} ({If(mIsOutgoing, Resources.Pending, Resources.Received)})"
        End Function
        Public Overrides ReadOnly Property Name As String
            Get
                ' Gives each direction a separate name, "b2bDocumentsOut" or "b2bDocumentsIn",
                ' which is also given to the filter dialog.
                Return "b2bDocuments" & If(mIsOutgoing, "Out", "In")
            End Get
        End Property
        Public Overrides ReadOnly Property LoadingIndication As LoadIndication
            Get
                Return LoadIndication.Allways
            End Get
        End Property

        Public Property StartDate As Date?
            Get
                Return Parameters("StartDate").Value
            End Get
            Set(value As Date?)
                Parameters("StartDate").Value = value
            End Set
        End Property
        Public Property EndDate As Date?
            Get
                Return Parameters("EndDate").Value
            End Get
            Set(value As Date?)
                Parameters("EndDate").Value = value
            End Set
        End Property
        ''' <summary>
        ''' Holds a document type code as text, and an empty or whitespace value means no type
        ''' filter once applied to the provider.
        ''' </summary>
        Public Property DocType As String
            Get
                Return Parameters("DocType").Value
            End Get
            Set(value As String)
                Parameters("DocType").Value = value
            End Set
        End Property
        Public Property DocTypeFlag As Short
            Get
                Return Parameters("DocTypeFlag").Value
            End Get
            Set(value As Short)
                Parameters("DocTypeFlag").Value = value
            End Set
        End Property
        ''' <summary>
        ''' Holds a document state code as text, read the same way as DocType.
        ''' </summary>
        Public Property DocState As String
            Get
                Return Parameters("DocState").Value
            End Get
            Set(value As String)
                Parameters("DocState").Value = value
            End Set
        End Property
        Public Overrides ReadOnly Property DialogSupported As Boolean
            Get
                Return True
            End Get
        End Property
        Protected Overrides Sub BeforeLoadData(dvp As DataViewPanel)
            MyBase.BeforeLoadData(dvp)
            dvp.ColHeadersShowIn2lines = True
        End Sub
        Protected Overrides Function ShowDialog(useParamValues As Boolean, isRefreshMode As Boolean) As Boolean
            Dim dialog = New DialogWindow(Nothing) With {.Caption = Caption(), .Name = Name, .HelpId = HelpID}
            Dim dlg_lg As LayoutGroup = dialog.AddHorizontalLayoutGroup(Nothing, LayoutGroupView.Group, "")
            ' The store-values button is offered only when the dialog is not opened for a refresh.
            If Not isRefreshMode Then
                dialog.AddStoreValuesButton(dlg_lg)
            End If
            Dim dlg_StartDate = dialog.AddDateControl(dlg_lg, "StartDate", Resources.DatePeriod, False, False, Not useParamValues)
            ' With useParamValues the controls show the current filter, and otherwise they reset
            ' to the hosting period and empty codes.
            dlg_StartDate.EditValue = If(useParamValues, StartDate, Settings.HostingEnvironment.DateBegin)
            Dim dlg_EndDate = dialog.AddDateControl(dlg_lg, "EndDate", "", False, False, Not useParamValues)
            dlg_EndDate.EditValue = If(useParamValues, EndDate, Settings.HostingEnvironment.DateEnd)
            dialog.AddSpecialDateButton(dlg_lg, dlg_StartDate, dlg_EndDate)
            ' The drop-down lists of types and states are built for the same direction as this
            ' view.
            Dim dlg_DocType = dialog.AddDropDownControl("DocType", Resources.DocumentType, New QuataVik.Core.UI.DirectoriesInner.b2bDocumentsTypesDataView(mIsOutgoing), False, False, True, True, -1)
            dlg_DocType.Code = If(useParamValues, DocType, String.Empty)
            Dim dlg_DocState = dialog.AddDropDownControl("DocState", Resources.DocumentState, New QuataVik.Core.UI.DirectoriesInner.b2bDocumentsStatesDataView(mIsOutgoing), False, False, True, True, -1)
            dlg_DocState.Code = If(useParamValues, DocState, String.Empty)
            ' The validation handler runs while the dialog is open, before its result is taken.
            AddHandler dialog.WindowValidation, AddressOf ParametersDialogValidation
            If dialog.ShowDialog() Then
                ' The properties are written only when the user accepts, so cancelling leaves the
                ' filter unchanged and returns False.
                StartDate = dlg_StartDate.EditValue
                EndDate = dlg_EndDate.EditValue
                DocType = dialog("DocType")
                DocState = dialog("DocState")
                Return True
            Else
                Return False
            End If
        End Function
        Private Sub ParametersDialogValidation(dialog As DialogWindow, args As DialogWindowValidationArgs)
            ' The period check runs only when both dates are filled in, so an open-ended period
            ' passes.
            If dialog("StartDate") IsNot Nothing AndAlso dialog("EndDate") IsNot Nothing Then
                Settings.ValidateWrongPeriod(DirectCast(dialog("StartDate"), Date), DirectCast(dialog("EndDate"), Date), True)
            End If
        End Sub
        Protected Overrides Sub ApplyParametersToDataProvider()
            With CType(DataProvider, QuataVik.Core.b2bClient.b2bDocumentsDataProviderBase)
                .StartDate = StartDate
                .EndDate = EndDate
                .DocTypeFlag = DocTypeFlag
                ' Codes are numeric strings: "3" becomes CShort 3 and is then cast to
                ' DocumentType, and blank means Undefined.
                If String.IsNullOrWhiteSpace(DocType) Then
                    .DocType = DocumentType.Undefined
                Else
                    .DocType = CType(CShort(DocType), DocumentType)
                End If
                If String.IsNullOrWhiteSpace(DocState) Then
                    .DocState = DocumentState.Undefined
                Else
                    ' The state code is first cast to the common b2bDocStates enum and then
                    ' converted to the provider's DocumentState through the server's
                    ' Encodeb2bDocState.
                    .DocState = Settings.HostingEnvironment.BOS().CSBase().Encodeb2bDocState(CType(CShort(DocState), CommonConstants.b2bDocStates))
                End If
            End With
        End Sub

        Public Overrides ReadOnly Property AllowView As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides Sub View()
            If Settings.HostingEnvironment.CurrentViewPanel Is Nothing Then Return
            ' Works on the row focused in the active panel and does nothing without a panel or a
            ' row.
            Dim row As QuataVik.Core.b2bClient.b2bDocumentRowBase = Settings.HostingEnvironment.CurrentViewPanel.FocusedRow()
            If row Is Nothing Then Return
            If row.DocType = b2b.DocumentType.PurchaseOrder Then
                ' Only purchase orders open a window, which receives the document loaded by row Id
                ' and the panel Id. Every other type raises ASException naming the type.
                Dim b2bPOwin = New b2bPurchaseOrderWindow() With {.Doc = New b2bPurchaseOrder(Settings.HostingEnvironment.BOS(), row.Id), .dvpID = Settings.HostingEnvironment.CurrentViewPanel.Id}
                b2bPOwin.Show(True)
            Else
                Throw New ASException(String.Format("While not implements view {0} doctype", QuataVik.Core.b2bClient.b2bDocumentsDataProviderBase.GetDocTypeName(row.DocType)))
            End If
        End Sub

        Protected Overrides Sub InitContextFunctions()
            If Settings.HostingEnvironment.CurrentViewPanel Is Nothing Then Return
            With Settings.HostingEnvironment.CurrentViewPanel
                Dim row = CType(.FocusedRow, QuataVik.Core.b2bClient.b2bDocumentRowBase)
                If Not IsNothing(row) Then
                    ' State-changing actions are offered only for incoming documents. Purchase
                    ' orders are judged by POState and other types by State.
                    If Not mIsOutgoing Then
                        If (row.DocType = b2b.DocumentType.PurchaseOrder AndAlso row.POState = PurchaseOrderState.Sent) OrElse (row.DocType <> b2b.DocumentType.PurchaseOrder AndAlso row.State = DocumentState.Sent) Then
                            ' A document in the Sent state can be confirmed or rejected.
                            .AddContextFunction("ContextFunctions", "Confirm", Resources.Confirm, New ButtonClickFunction(AddressOf SetDocStateConfirmed), "Check_16.png", "", False, True)
                            .AddContextFunction("ContextFunctions", "Reject", Resources.Reject, New ButtonClickFunction(AddressOf SetDocStateRejected), "delete_16.png", "", False, True)
                            .AddContextSeparator("ContextFunctions")
                        ElseIf (row.DocType = b2b.DocumentType.PurchaseOrder AndAlso (row.POState = PurchaseOrderState.Confirmed OrElse row.POState = PurchaseOrderState.Rejected)) OrElse (row.DocType <> b2b.DocumentType.PurchaseOrder AndAlso (row.State = DocumentState.Confirmed OrElse row.State = DocumentState.Rejected)) Then
                            ' A confirmed or rejected document can return to not-processed only
                            ' while it has no signatories.
                            If String.IsNullOrWhiteSpace(row.Signatories) Then
                                .AddContextFunction("ContextFunctions", "MakeNotProcessed", Resources.MakeNotProcessed, New ButtonClickFunction(AddressOf SetDocStateNotProcessed), "", "", False, True)
                                .AddContextSeparator("ContextFunctions")
                            End If
                        End If
                    End If
                    ' The attachments entry depends only on the row having attachments, so it
                    ' appears for both directions.
                    If row.ExistAttachment Then
                        .AddContextFunction("ContextFunctions", "ViewAttachments", Resources.ViewAttachments, New ButtonClickFunction(AddressOf ViewAttachments), "attach_16.png", "", False, True)
                    End If
                End If
            End With
        End Sub
        Private Sub SetDocStateConfirmed()
            SetDocStateConfirmedOrRejected(b2b.DocumentState.Confirmed)
        End Sub
        Private Sub SetDocStateRejected()
            SetDocStateConfirmedOrRejected(b2b.DocumentState.Rejected)
        End Sub
        Private Sub SetDocStateConfirmedOrRejected(b2bDocState As b2b.DocumentState)
            Dim certificateName As String = Nothing
            Dim certSerialNumber As String = Nothing
            Dim isWithSign As Boolean = False

            If Settings.HostingEnvironment.CurrentViewPanel Is Nothing Then Return
            Dim row = CType(Settings.HostingEnvironment.CurrentViewPanel.FocusedRow, QuataVik.Core.b2bClient.b2bDocumentRowBase)
            If row Is Nothing Then Return

            ' Confirming an invoice for payment or a waybill needs a certificate choice. Rejection
            ' and every other type ask for a comment instead.
            If ((row.DocType = b2b.DocumentType.InvoiceForPayment OrElse row.DocType = b2b.DocumentType.WayBill) AndAlso b2bDocState = DocumentState.Confirmed) Then
                Dim idCardDialog As New SigningWithIDCardDialog()
                ' The argument tells the dialog whether the row already has signatories. A Nothing
                ' result means the user cancelled, so nothing is sent.
                certificateName = idCardDialog.SelectCertificate(Not String.IsNullOrWhiteSpace(row.Signatories))
                If certificateName Is Nothing Then
                    Return '  Operation canceled
                End If
                certSerialNumber = idCardDialog.getCertSerialNumber()
                isWithSign = idCardDialog.getIsWithSign()
            Else
                Dim dialog = New DialogWindow(Nothing) With {.Caption = Resources.StateChangeComment}
                dialog.AddStringControl("Comment", Resources.Comment, 50, False, False)
                If Not dialog.ShowDialog() Then
                    Return ' Operation canceled
                End If
                ' The trimmed comment reuses certificateName, because both paths hand that
                ' variable to the state-change call as its last argument.
                certificateName = CStr(dialog("Comment")).Trim()
            End If

            Try
                ' The Using block disposes the client after the single state change, and the
                ' client authenticates through the same server object that created it.
                Using b2bClientCloud As b2b.b2bClient = Settings.HostingEnvironment.BOS().CreateB2BClient()
                    b2bClientCloud.AuthenticationProvider = Settings.HostingEnvironment.BOS()
                    If row.DocType = b2b.DocumentType.PurchaseOrder Then
                        ' Purchase orders use their own state enum, so Confirmed or Rejected is
                        ' mapped onto PurchaseOrderState.
                        b2bClientCloud.ChangePurchaseOrderState(Settings.HostingEnvironment.BOS.CoreParams.B2BActorId, row.Id, If(b2bDocState = DocumentState.Confirmed, PurchaseOrderState.Confirmed, PurchaseOrderState.Rejected), certificateName)
                    Else
                        If row.DocType = b2b.DocumentType.InvoiceForPayment OrElse row.DocType = b2b.DocumentType.WayBill Then
                            ' Attachments are signed before the state change, and only when the
                            ' certificate dialog reported signing.
                            If isWithSign = True Then
                                Dim lstIds As List(Of Guid) = New List(Of Guid) From {row.Id}
                                b2bModule.SignDocumentAttachmentsById(lstIds, certSerialNumber)
                            End If
                        End If
                        b2bClientCloud.ChangeDocumentState(Settings.HostingEnvironment.BOS.CoreParams.B2BActorId, row.Id, b2bDocState, certificateName)
                    End If
                End Using
            Catch ex As Exception
                Throw ex
            End Try

            ' The row is reloaded by Id only after the change succeeded, because an exception
            ' leaves the method before this point.
            Settings.HostingEnvironment.CurrentViewPanel.Update(row.Id, True)
        End Sub
        Private Sub SetDocStateNotProcessed()
            If Settings.HostingEnvironment.CurrentViewPanel Is Nothing Then Return
            Dim row = CType(Settings.HostingEnvironment.CurrentViewPanel.FocusedRow, QuataVik.Core.b2bClient.b2bDocumentRowBase)
            If row Is Nothing Then Return

            Dim dialog = New DialogWindow(Nothing) With {.Caption = Resources.StateChangeComment}
            dialog.AddStringControl("Comment", Resources.Comment, 50, False, False)
            If Not dialog.ShowDialog() Then Return ' Operation canceled
            Using b2bClientCloud As b2b.b2bClient = Settings.HostingEnvironment.BOS().CreateB2BClient()
                b2bClientCloud.AuthenticationProvider = Settings.HostingEnvironment.BOS()
                If row.DocType = b2b.DocumentType.PurchaseOrder Then
                    ' Returning to not-processed means setting the document back to Sent, through
                    ' the purchase-order call or the general one, with the trimmed comment.
                    b2bClientCloud.ChangePurchaseOrderState(Settings.HostingEnvironment.BOS.CoreParams.B2BActorId, row.Id, PurchaseOrderState.Sent, CStr(dialog("Comment")).Trim())
                Else
                    b2bClientCloud.ChangeDocumentState(Settings.HostingEnvironment.BOS.CoreParams.B2BActorId, row.Id, DocumentState.Sent, CStr(dialog("Comment")).Trim())
                End If
            End Using
            Settings.HostingEnvironment.CurrentViewPanel.Update(row.Id, True)
        End Sub
        Private Sub ViewAttachments()
            If Settings.HostingEnvironment.CurrentViewPanel Is Nothing Then Return
            Dim row = CType(Settings.HostingEnvironment.CurrentViewPanel.FocusedRow, QuataVik.Core.b2bClient.b2bDocumentRowBase)
            If row Is Nothing Then Return
            b2bModule.ViewDocumentAttachmentsById(row.Id)
        End Sub

    End Class

End Namespace
