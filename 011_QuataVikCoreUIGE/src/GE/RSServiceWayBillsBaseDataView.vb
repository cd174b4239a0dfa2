' Shows a journal of RS service waybills for a date period, loaded through a provider that
' receives the RS identity callback. The constructor registers three parameters: DateBegin,
' DateEnd and Extended. They are edited in the ShowDialog parameters dialog and exposed as typed
' properties over the same Parameters entries. Before loading, ApplyParametersToDataProvider
' copies the period onto the provider, and BeforeLoadData shows or hides the extended columns
' according to Extended.
Imports QuataVik.Core
Imports QuataVik.Core.BusinessObjectsServerBase
Imports QuataVik.Core.DateExtension
Imports QuataVik.Core.GE
Imports QuataVik.Core.GE.Common.GECommon
Imports DevExpress.Xpf.LayoutControl
Imports QuataVik.Core.UI
Imports DevExpress.Xpf.Editors

Namespace GE

Public Class RSServiceWayBillsBaseDataView
    Inherits DataView(Of eWayBills.WayBillsResponseRow, BusinessObjectsServerBase)

    ''' <summary>
    ''' When False, the first non-refresh call to ShowDialog skips the dialog and keeps the
    ''' parameter defaults set in the constructor.
    ''' </summary>
    Private mShowIntialDialog As Boolean

    Public Sub New(IdentityProvider As RSIdentityProvider, Optional ShowIntialDialog As Boolean = True)
        mShowIntialDialog = ShowIntialDialog
        DataProvider = BOSExtension.GetRSServiceWayBillsDataProvider(AddressOf IdentityProvider.GetRSIdentity)

        ' Defaults come from the hosting environment period. These keys must match the strings
        ' used by the DateBegin, DateEnd and Extended properties and by the dialog controls.
        AddParameter("DateBegin", Core.Resources.DatePeriodBegin, Settings.HostingEnvironment.DateBegin, "dd/MM/yy", True, Nothing)
        AddParameter("DateEnd", Core.Resources.DatePeriodEnd, Settings.HostingEnvironment.DateEnd, "dd/MM/yy", True, Nothing)
        AddParameter("Extended", Core.Resources.Extended, False, "", True, Nothing)

        With Columns
            .Add("WayBillNumber", QuataVik.Core.GE.Resources.WayBillN)
            .Add("IsImportedToOurSystemFromRS", QuataVik.Core.GE.Resources.IsImportedToOurSystemFromRS)
            .Add("StatusCaption", QuataVik.Core.GE.Resources.RSWayBillStatus)
            .Add("IsConfirmed", QuataVik.Core.GE.Resources.RSIsConfirmed)
            .Add("TypeCaption", QuataVik.Core.GE.Resources.ShippingType)
            .Add("BuyerName", Core.Resources.Buyer)
            .Add("BuyerTIN", Core.Resources.OptionsTaxCode)
            ' The amount column is flagged for a footer sum.
            .Add("FullAmount", Core.Resources.Summa).FooterSum = True
            .Add("DriverTIN", QuataVik.Core.GE.Resources.DriverID)
            .Add("DriverName", QuataVik.Core.GE.Resources.DriverPerson)
            .Add("CarNumber", QuataVik.Core.GE.Resources.CarNumber)
            .Add("TransportCost", QuataVik.Core.GE.Resources.ShippingCostsSumm)
            .Add("StartAddress", QuataVik.Core.GE.Resources.ShippingAddressStart)
            .Add("EndAddress", QuataVik.Core.GE.Resources.ShippingAddressEnd)
            ' Date columns are cast to DataColumn to set a format that shows time down to minutes.
            CType(.Add("ActivateDate", QuataVik.Core.GE.Resources.RSActivateDate), DataColumn).Format = "dd/MM/yy HH:mm"
            CType(.Add("BeginDate", QuataVik.Core.GE.Resources.ShippingStartDate), DataColumn).Format = "dd/MM/yy HH:mm"
            CType(.Add("DeliveryDate", QuataVik.Core.GE.Resources.ShippingEndDate), DataColumn).Format = "dd/MM/yy HH:mm"
            .Add("Comment", Core.Resources.Comment)
            'Extended
            .Add("WayBillID", QuataVik.Core.GE.Resources.WayBillID)
            .Add("InvoiceIDStr", QuataVik.Core.GE.Resources.InvoiceID)
            .Add("IsCorrected", QuataVik.Core.GE.Resources.RSIsCorrected)
            CType(.Add("CreateDate", QuataVik.Core.GE.Resources.RSCreateDate), DataColumn).Format = "dd/MM/yy HH:mm"
            CType(.Add("CloseDate", QuataVik.Core.GE.Resources.RSCloseDate), DataColumn).Format = "dd/MM/yy HH:mm"
            .Add("ReceptionInfo", QuataVik.Core.GE.Resources.SubmittPerson)
            .Add("ReceiverInfo", QuataVik.Core.GE.Resources.ReceiverPerson)
        End With
    End Sub

    Public Overrides Function Caption() As String
        ' The period is appended via FormatDDMMYY, so the caption follows any change to the date
        ' parameters.
        Return QuataVik.Core.GE.Resources.RSServiceWayBills & " " & DateBegin.FormatDDMMYY & " - " & DateEnd.FormatDDMMYY
    End Function

    Public Overrides ReadOnly Property Name As String
        Get
            Return "RSServiceWayBillsJournals"
        End Get
    End Property

    Public Overrides ReadOnly Property HelpID As String
        Get
            Return "Documents_RSGEImport"
        End Get
    End Property

    Public Overrides ReadOnly Property LoadingIndication() As LoadIndication
        Get
            Return LoadIndication.Allways
        End Get
    End Property

    Public Property DateBegin As Date
        Get
            ' The parameter value is converted implicitly to Date, so this relies on the
            ' "DateBegin" entry holding a date.
            Return Parameters("DateBegin").Value
        End Get
        Set(value As Date)
            Parameters("DateBegin").Value = value
        End Set
    End Property

    Public Property DateEnd As Date
        Get
            Return Parameters("DateEnd").Value
        End Get
        Set(value As Date)
            Parameters("DateEnd").Value = value
        End Set
    End Property

    Public Property Extended As Boolean
        Get
            Return Parameters("Extended").Value
        End Get
        Set(value As Boolean)
            Parameters("Extended").Value = value
        End Set
    End Property

    Public Overrides ReadOnly Property DialogSupported As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides Function ShowDialog(UseParamValues As Boolean, IsRefreshMode As Boolean) As Boolean
        ' A refresh always shows the dialog, while the initial call shows it only if
        ' mShowIntialDialog is set. Returning True lets loading go ahead with the current
        ' parameters.
        If Not IsRefreshMode AndAlso Not mShowIntialDialog Then Return True
        Dim Dialog As New DialogWindow(Nothing)
        With Dialog
            .Caption = QuataVik.Core.GE.Resources.RSServiceWayBills
            .Name = Name
            .HelpId = HelpID
            Dim gr As LayoutGroup = .AddHorizontalLayoutGroup()
            ' The store-values button is offered only on the initial dialog, not when refreshing.
            If Not IsRefreshMode Then .AddStoreValuesButton(gr)
            Dim dc1 As DateEditControl = .AddDateControl(gr, "DateBegin", Core.Resources.DatePeriod, False)
            ' With UseParamValues the current parameters are shown; otherwise the hosting
            ' environment period is used and Extended falls back to False.
            dc1.EditValue = If(UseParamValues, Me.DateBegin, Settings.HostingEnvironment().DateBegin)
            Dim dc2 As DateEditControl = .AddDateControl(gr, "DateEnd")
            dc2.EditValue = If(UseParamValues, Me.DateEnd, Settings.HostingEnvironment().DateEnd)
            .AddSpecialDateButton(gr, dc1, dc2)

            With .AddBooleanControl("Extended", Core.Resources.Extended)
                .IsChecked = If(UseParamValues, Me.Extended, False)
            End With

            ' On validation the dialog runs ParametersDialogValidation, which checks the chosen
            ' period.
            AddHandler .WindowValidation, AddressOf ParametersDialogValidation

            ' Values are copied back into the parameters only on confirmation; cancelling returns
            ' False and leaves them unchanged.
            If Dialog.ShowDialog Then
                DateBegin = .Value("DateBegin")
                DateEnd = .Value("DateEnd")
                Extended = .Value("Extended")
                Return True
            End If
        End With
        Return False
    End Function

    Private Sub ParametersDialogValidation(dialog As DialogWindow, args As DialogWindowValidationArgs)
        ' The period check is left wholly to Settings.ValidateWrongPeriod; args is not used here.
        Settings.ValidateWrongPeriod(dialog.Value("DateBegin"), dialog.Value("DateEnd"))
    End Sub

    Protected Overrides Sub ApplyParametersToDataProvider()
        ' The direct cast assumes the provider set in the constructor is an
        ' RSServiceWayBillsDataProvider; any other type would throw InvalidCastException.
        Dim rsDP = CType(DataProvider, RSServiceWayBillsDataProvider)
        rsDP.CreateDateStart = DateBegin
        ' The end bound is one day past DateEnd, so 31/01 becomes 01/02. This keeps waybills
        ' created during the chosen last day within range.
        rsDP.CreateDateEnd = DateEnd.AddDays(1)
    End Sub

    Protected Overrides Sub BeforeLoadData(dvp As DataViewPanel)
        With dvp
            ' BuyerTIN sits among the always-listed columns but is still hidden unless Extended is
            ' set.
            .ColumnVisible("BuyerTIN") = Extended
            'Extended
            .ColumnVisible("WayBillID") = Extended
            .ColumnVisible("InvoiceIDStr") = Extended
            .ColumnVisible("IsCorrected") = Extended
            .ColumnVisible("CreateDate") = Extended
            .ColumnVisible("CloseDate") = Extended
            .ColumnVisible("ReceptionInfo") = Extended
            .ColumnVisible("ReceiverInfo") = Extended

            ' The default sort by waybill number applies only when no sort is active, so a user's
            ' own sort survives reloads.
            If Not .IsSorted Then .ColumnSortOrder("WayBillNumber") = DevExpress.Data.ColumnSortOrder.Ascending
        End With
    End Sub


End Class

End Namespace
