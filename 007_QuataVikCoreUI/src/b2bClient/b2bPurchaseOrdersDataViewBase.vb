Imports DevExpress.Xpf.LayoutControl

Namespace b2bClient
    ''' <summary>
    ''' Grid of purchase orders for a date period. The columns are listed explicitly here and not
    ''' filled from a provider.
    ''' </summary>
    Public Class b2bPurchaseOrdersDataViewBase
        Inherits DataView(Of QuataVik.Core.b2bClient.b2bPurchaseOrdersRowBase, BusinessObjectsServerBase)

        ''' <summary>
        ''' Registers the two period parameters under the keys "StartDate" and "EndDate", with the
        ''' hosting environment's period as defaults. The StartDate and EndDate properties, the
        ''' dialog controls and the validation handler all look values up by these same keys, so a
        ''' rename must be made everywhere at once.
        ''' </summary>
        Public Sub New()
            AddParameter("StartDate", Resources.DatePeriodBegin, Settings.HostingEnvironment.DateBegin, "dd/MM/yy", True, Nothing)
            AddParameter("EndDate", Resources.DatePeriodEnd, Settings.HostingEnvironment.DateEnd, "dd/MM/yy", True, Nothing)
            With Columns
                .Add("DeliveryDate", Resources.DeliveryDate)
                .Add("Customer", Resources.Customer)
                .Add("CustomerName", Resources.CustomerName)
                .Add("Comment", Resources.Comment)
                .Add("Amount", Resources.Summa)
                .Add("ExistsOrder", Resources.SalesOrder)
                .Add("StateName", Resources.State)
                ' Only the two audit timestamp columns get an explicit format, which adds the
                ' 24-hour time with seconds. The other columns keep whatever format the grid
                ' applies by default.
                .Add("ModifiedDate", Resources.ModifiedDate).Format = "dd/MM/yy H:mm:ss"
                .Add("CreationDate", Resources.CreationDate).Format = "dd/MM/yy H:mm:ss"
            End With
        End Sub
        Public Overrides Function Caption() As String
            Return Resources.b2bPurchaseOrders
        End Function
        ''' <summary>
        ''' The same string is passed to the parameter dialog as its Name in ShowDialog.
        ''' </summary>
        Public Overrides ReadOnly Property Name As String
            Get
                Return "b2bPurchaseOrders"
            End Get
        End Property

        ''' <summary>
        ''' ShowDialog hands this value to the parameter dialog as its HelpId.
        ''' </summary>
        Public Overrides ReadOnly Property HelpID As String
            Get
                Return "Sales_Journals_B2b.quatavik.am_Orders"
            End Get
        End Property

        ''' <summary>
        ''' StartDate and EndDate do not hold their own state; they read and write the parameter
        ''' values, so the dialog and ApplyParametersToDataProvider see the same dates.
        ''' </summary>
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
        Public Overrides ReadOnly Property DialogSupported As Boolean
            Get
                Return True
            End Get
        End Property
        ''' <summary>
        ''' The base preparation runs first, and then the panel is set to wrap column headers onto
        ''' two lines.
        ''' </summary>
        Protected Overrides Sub BeforeLoadData(dvp As DataViewPanel)
            MyBase.BeforeLoadData(dvp)
            dvp.ColHeadersShowIn2lines = True
        End Sub
        ''' <summary>
        ''' Prefilling and acceptance work as in the documents view. The store-values button is
        ''' added only outside refresh mode.
        ''' </summary>
        Protected Overrides Function ShowDialog(useParamValues As Boolean, isRefreshMode As Boolean) As Boolean
            Dim dialog = New DialogWindow(Nothing) With {.Caption = Caption(), .Name = Name, .HelpId = HelpID}
            Dim dlg_lg = dialog.AddHorizontalLayoutGroup(Nothing, LayoutGroupView.Group, "")
            If Not isRefreshMode Then
                dialog.AddStoreValuesButton(dlg_lg)
            End If
            Dim dlg_StartDate = dialog.AddDateControl(dlg_lg, "StartDate", Resources.DatePeriod, False, False, Not useParamValues)
            ' A reopened dialog shows the current parameter values. Otherwise it falls back to the
            ' hosting environment's default period, so earlier choices are ignored.
            dlg_StartDate.EditValue = If(useParamValues, StartDate, Settings.HostingEnvironment.DateBegin)
            ' The caption is empty because the start control's period label already covers both
            ' dates in this horizontal group.
            Dim dlg_EndDate = dialog.AddDateControl(dlg_lg, "EndDate", "", False, False, Not useParamValues)
            dlg_EndDate.EditValue = If(useParamValues, EndDate, Settings.HostingEnvironment.DateEnd)
            dialog.AddSpecialDateButton(dlg_lg, dlg_StartDate, dlg_EndDate)
            ' The period is validated only when both dates are filled.
            AddHandler dialog.WindowValidation, AddressOf ParametersDialogValidation
            ' The parameters change only when the dialog is accepted. On cancel they keep their
            ' old values and False is returned.
            If dialog.ShowDialog() Then
                StartDate = dlg_StartDate.EditValue
                EndDate = dlg_EndDate.EditValue
                Return True
            Else
                Return False
            End If
        End Function
        Private Sub ParametersDialogValidation(dialog As DialogWindow, args As DialogWindowValidationArgs)
            ' The indexer looks values up by the control names given in ShowDialog. DirectCast
            ' unboxes the values to Date, so each control must hold a Date whenever it is not
            ' Nothing.
            If dialog("StartDate") IsNot Nothing AndAlso dialog("EndDate") IsNot Nothing Then
                Settings.ValidateWrongPeriod(DirectCast(dialog("StartDate"), Date), DirectCast(dialog("EndDate"), Date), True)
            End If
        End Sub
        Protected Overrides Sub ApplyParametersToDataProvider()
            ' The DataProvider must be a b2bPurchaseOrdersDataProviderBase, otherwise this cast
            ' throws.
            Dim provider = CType(DataProvider, QuataVik.Core.b2bClient.b2bPurchaseOrdersDataProviderBase)
            ' Both dates are passed to the provider exactly as they are, including Nothing.
            provider.StartDate = StartDate
            provider.EndDate = EndDate
        End Sub

        Public Overrides ReadOnly Property AllowView As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Every row is a purchase order, so the order window opens for any focused row. The panel
        ''' Id is handed over as dvpID.
        ''' </summary>
        Public Overrides Sub View()
            ' Nothing happens when no view panel is active.
            If Settings.HostingEnvironment.CurrentViewPanel Is Nothing Then Return
            ' The focused row is taken as a purchase-order row. If there is no focus, the method
            ' returns without opening a window.
            Dim row As QuataVik.Core.b2bClient.b2bPurchaseOrdersRowBase = Settings.HostingEnvironment.CurrentViewPanel.FocusedRow()
            If row Is Nothing Then Return
            ' The order document is built from the business objects server and the row's Id. The
            ' Id of the panel the row came from is also passed on.
            Dim b2bPOwin = New b2bPurchaseOrderWindow() With {.Doc = New b2bPurchaseOrder(Settings.HostingEnvironment.BOS(), row.Id), .dvpID = Settings.HostingEnvironment.CurrentViewPanel.Id}
            b2bPOwin.Show(True)
        End Sub

    End Class
End Namespace
