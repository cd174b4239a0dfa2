' Defines an abstract grid view of received waybills, filtered by a creation-date period and an
' "extended" flag. The constructor builds a data provider from an identity callback and registers
' the DateBegin, DateEnd and Extended parameters and the grid columns. The typed properties read
' and write those named parameter entries, so the dialog, the caption and the provider request all
' share that state. ShowDialog lets the user edit the parameters, checked by
' ParametersDialogValidation. ApplyParametersToDataProvider turns them into a fresh request, and
' BeforeLoadData shows or hides the extended columns and sets the default sort.
Namespace GE

  Public MustInherit Class RSServiceReceivedWayBillsBaseDataView
    Inherits DataView(Of QuataVik.Core.GE.eWayBills.BuyerWayBillsResponseRow, BusinessObjectsServerBase)

    ''' <summary>
    ''' When False, the first opening skips the parameter dialog and loads with the current
    ''' parameter values; a refresh still shows the dialog.
    ''' </summary>
    Private mShowIntialDialog As Boolean

    Public Sub New(IdentityProvider As RSIdentityProvider, Optional ShowIntialDialog As Boolean = True)
      mShowIntialDialog = ShowIntialDialog
      ' The identity is handed over as a delegate, not a value, so the provider invokes it when it
      ' needs an identity.
      Dim provider As QuataVik.Core.GE.RSServiceReceivedWayBillsDataProvider = QuataVik.Core.GE.Common.GECommon.BOSExtension().GetRSServiceReceivedWayBillsDataProvider(AddressOf IdentityProvider.GetRSIdentity)
      DataProvider = provider

      ' These parameter names are the keys used by the DateBegin, DateEnd and Extended properties,
      ' the dialog and the validation, so all of them must change together. Defaults come from the
      ' hosting environment's period.
      AddParameter("DateBegin", QuataVik.Core.Resources.DatePeriodBegin, Settings.HostingEnvironment.DateBegin, "dd/MM/yy")
      AddParameter("DateEnd", QuataVik.Core.Resources.DatePeriodEnd, Settings.HostingEnvironment.DateEnd, "dd/MM/yy")
      AddParameter("Extended", QuataVik.Core.Resources.Extended, False)
      ' The TIN, WayBillID, InvoiceIDStr, IsCorrected, CreateDate, CloseDate, ReceptionInfo and
      ' ReceiverInfo columns are hidden by BeforeLoadData unless Extended is set.
      With Columns
        .Add("WayBillNumber", QuataVik.Core.GE.Resources.WayBillN)
        .Add("IsImportedToOurSystemFromRS", QuataVik.Core.GE.Resources.IsImportedToOurSystemFromRS)
        .Add("StatusCaption", QuataVik.Core.GE.Resources.RSWayBillStatus)
        .Add("IsConfirmed", QuataVik.Core.GE.Resources.RSIsConfirmed)
        .Add("TypeCaption", QuataVik.Core.GE.Resources.ShippingType)
        .Add("BuyerName", QuataVik.Core.Resources.Buyer)
        .Add("BuyerTIN", QuataVik.Core.Resources.OptionsTaxCode)
        .Add("SellerName", QuataVik.Core.Resources.SupplierName)
        .Add("SellerTIN", QuataVik.Core.Resources.SupplierTaxCode)
        ' Only the amount column gets a footer total.
        .Add("FullAmount", QuataVik.Core.Resources.Summa).FooterSum = True
        .Add("DriverTIN", QuataVik.Core.GE.Resources.DriverID)
        .Add("DriverName", QuataVik.Core.GE.Resources.DriverPerson)
        .Add("CarNumber", QuataVik.Core.GE.Resources.CarNumber)
        .Add("TransportCost", QuataVik.Core.GE.Resources.ShippingCostsSumm)
        .Add("StartAddress", QuataVik.Core.GE.Resources.ShippingAddressStart)
        .Add("EndAddress", QuataVik.Core.GE.Resources.ShippingAddressEnd)

        ' The result of Add is cast to DataColumn to set a date-time format; these columns show
        ' hours and minutes, unlike the dd/MM/yy period parameters.
        CType(.Add("ActivateDate", QuataVik.Core.GE.Resources.RSActivateDate), DataColumn).Format = "dd/MM/yy HH:mm"
        CType(.Add("BeginDate", QuataVik.Core.GE.Resources.ShippingStartDate), DataColumn).Format = "dd/MM/yy HH:mm"
        CType(.Add("DeliveryDate", QuataVik.Core.GE.Resources.ShippingEndDate), DataColumn).Format = "dd/MM/yy HH:mm"

        .Add("Comment", QuataVik.Core.Resources.Comment)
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
      ' The caption is the title followed by the period in day/month/year form, so it tracks
      ' whatever period the parameters currently hold.
      Return QuataVik.Core.GE.Resources.RSServiceReceivedWayBills + " " + DateBegin.FormatDDMMYY + " - " + DateEnd.FormatDDMMYY()
    End Function

    Public Overrides ReadOnly Property Name As String
      Get
        Return "RSServiceReceivedWayBillsJournals"
      End Get
    End Property

    Public Overrides ReadOnly Property HelpID As String
      Get
        Return "Documents_RSGEImportReceived"
      End Get
    End Property

    Public Overrides ReadOnly Property LoadingIndication As LoadIndication
      Get
        Return LoadIndication.Allways
      End Get
    End Property

    Public Property DateBegin As DateTime
      Get
        ' The parameter value is converted implicitly to DateTime.
        Return Parameters("DateBegin").Value
      End Get
      Set(value As DateTime)
        Parameters("DateBegin").Value = value
      End Set
    End Property

    Public Property DateEnd As DateTime
      Get
        Return Parameters("DateEnd").Value
      End Get
      Set(value As DateTime)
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
      ' The dialog appears on every refresh, and on the first opening only when the constructor
      ' flag allows it. Otherwise True is returned so loading goes ahead.
      If IsRefreshMode OrElse mShowIntialDialog = True Then
        Dim dialog As New DialogWindow()
        dialog.Caption = QuataVik.Core.GE.Resources.RSServiceReceivedWayBills
        dialog.Name = Name
        dialog.HelpId = HelpID

        Dim horizontalLayoutGroup1 As DevExpress.Xpf.LayoutControl.LayoutGroup = dialog.AddHorizontalLayoutGroup(Nothing, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group)
        ' The store-values button appears only on the first opening, not on a refresh.
        If Not IsRefreshMode Then
          dialog.AddStoreValuesButton(horizontalLayoutGroup1)
        End If

        Dim editControlDateBegin As DateEditControl = dialog.AddDateControl(horizontalLayoutGroup1, "DateBegin", QuataVik.Core.Resources.DatePeriod, False, True, True)
        ' UseParamValues chooses between the current parameter values and the environment's
        ' default period. The Extended box falls back to unchecked rather than to a default.
        editControlDateBegin.EditValue = If(UseParamValues, DateBegin, Settings.HostingEnvironment.DateBegin)
        Dim editControlDateEnd As DateEditControl = dialog.AddDateControl(horizontalLayoutGroup1, "DateEnd", "", False, True, True)
        editControlDateEnd.EditValue = If(UseParamValues, DateEnd, Settings.HostingEnvironment.DateEnd)
        dialog.AddSpecialDateButton(horizontalLayoutGroup1, editControlDateBegin, editControlDateEnd)

        Dim editControlExtended As DevExpress.Xpf.Editors.CheckEdit = dialog.AddBooleanControl("Extended", QuataVik.Core.Resources.Extended, True)
        editControlExtended.IsChecked = If(UseParamValues, Extended, False)

        ' Validation runs ValidateWrongPeriod on the two dialog dates before the dialog can close.
        AddHandler dialog.WindowValidation, AddressOf ParametersDialogValidation
        Dim result = dialog.ShowDialog()
        ' The parameters are overwritten only on confirmation; on cancel they stay as they were
        ' and False is returned.
        If result = True Then
          DateBegin = dialog("DateBegin")
          DateEnd = dialog("DateEnd")
          Extended = dialog("Extended")
          Return True
        Else
          Return False
        End If
      Else
        Return True
      End If

    End Function

    Private Sub ParametersDialogValidation(ByVal dialog As DialogWindow, args As DialogWindowValidationArgs)
      Settings.ValidateWrongPeriod(dialog("DateBegin"), dialog("DateEnd"))
    End Sub

    Protected Overrides Sub ApplyParametersToDataProvider()
      ' The cast relies on DataProvider still being the provider assigned in the constructor.
      Dim provider As QuataVik.Core.GE.RSServiceReceivedWayBillsDataProvider = CType(DataProvider, QuataVik.Core.GE.RSServiceReceivedWayBillsDataProvider)
      ' A new request is built on every apply, so nothing from an earlier load carries over.
      provider.Request = New QuataVik.Core.GE.eWayBills.BuyerWayBillsRequest()
      provider.Request.CreateDateStart = DateBegin
      ' The end bound is pushed one day later. When DateEnd holds a midnight date, the bound
      ' becomes the next midnight, so waybills created at any time on the last day fall inside the
      ' range.
      provider.Request.CreateDateEnd = DateEnd.AddDays(1)
    End Sub

    Protected Overrides Sub BeforeLoadData(dvp As DataViewPanel)
      With dvp
        .ColumnVisible("BuyerTIN") = Extended
        .ColumnVisible("SellerTIN") = Extended
        .ColumnVisible("WayBillID") = Extended
        .ColumnVisible("InvoiceIDStr") = Extended
        .ColumnVisible("IsCorrected") = Extended
        .ColumnVisible("CreateDate") = Extended
        .ColumnVisible("CloseDate") = Extended
        .ColumnVisible("ReceptionInfo") = Extended
        .ColumnVisible("ReceiverInfo") = Extended

        ' The default descending sort by waybill number is applied only when the user has not
        ' already sorted the grid.
        If Not .IsSorted Then
          .ColumnSortOrder("WayBillNumber") = DevExpress.Data.ColumnSortOrder.Descending
        End If

      End With
    End Sub

  End Class

End Namespace
