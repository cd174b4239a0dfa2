Imports QuataVik.Core.BusinessObjectsServerBase
Imports QuataVik.Core.DataInfoOptions
Imports QuataVik.Core.DialogWindowAlias
Imports QuataVik.Core.GE
Imports QuataVik.Core.GE.Common.GECommon
Imports QuataVik.Core.GE.eWayBills
Imports QuataVik.Core.PODocument
Imports QuataVik.Core.UI.GE.DirectoriesInner
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.LayoutControl
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Namespace GE

''' <summary>
''' Read-only view of one waybill and its goods. Drafts and new-after-save are disabled, and OnView
''' locks every editor after loading.
''' </summary>
Public Class RSWayBillWindow
    Inherits PODocumentWindow(Of RSWayBillDoc)

    ''' <summary>
    ''' Shows the goods of the waybill. It is built with its columns in ConstructUI, bound to
    ''' GoodsList in LoadDataToControls and made read-only at the end of OnView.
    ''' </summary>
    Private GoodsWayBillGrid As DocumentGridControl
    ''' <summary>
    ''' Holds the goods rows copied from Doc.Goods. The field stays Nothing until ConstructUI runs,
    ''' so LoadDataToControls depends on ConstructUI having run first.
    ''' </summary>
    Private GoodsList As BindingList(Of RSWayBillGoodsRow)

    ''' <summary>
    ''' One field per grid column, assigned in ConstructUI in display order: code, name, unit,
    ''' quantity, price, amount, VAT type.
    ''' </summary>
    Private ItemCodeCol As DocumentGridColumn
    Private ItemNameCol As DocumentGridColumn
    Private UnitCol As DocumentGridColumn
    Private QuantityCol As DocumentGridColumn
    Private PriceCol As DocumentGridColumn
    Private SummaCol As DocumentGridColumn
    Private VATTypeCol As DocumentGridColumn

    ''' <summary>
    ''' Each editor below goes through three steps: ConstructUI creates it, LoadDataToControls fills
    ''' it from Doc, and OnView locks it. A new field needs all three, or it stays empty or
    ''' editable.
    ''' </summary>
    Private TE_WayBillN As TextEditExt
    Private TE_WayBillID As TextEditExt
    Private TE_InvoiceN As TextEditExt
    Private TE_InvoiceID As TextEditExt
    Private DD_ShippingType As DropDownControl
    Private TE_Status As TextEditExt
    Private TE_ShippingAddressStart As TextEditExt
    Private TE_ShippingAddressEnd As TextEditExt
    Private DD_TransportType As DropDownControl
    Private TE_SellerName As TextEditExt
    Private TE_SellerTIN As TextEditExt
    Private TE_TransportOtherCaption As TextEditExt
    Private TE_DriverID As TextEditExt
    Private TE_DriverPerson As TextEditExt
    Private TE_CarNumber As TextEditExt
    Private DD_ShippingCostsType As DropDownControl
    Private CE_ShippingCostsSumm As PopupCalcEditExt
    Private DC_ActivationDate As DateEditControl
    Private TM_ActivationTime As TimeEditControl
    Private DC_ShippingStartDate As DateEditControl
    Private TM_ShippingStartTime As TimeEditControl
    Private DC_ShippingEndDate As DateEditControl
    Private TM_ShippingEndTime As TimeEditControl
    Private DC_CreateDate As DateEditControl
    Private TM_CreateTime As TimeEditControl
    Private DC_CloseDate As DateEditControl
    Private TM_CloseTime As TimeEditControl
    Private TE_SubmittPerson As TextEditExt
    Private TE_ReceiverPerson As TextEditExt
    Private TE_Comment As TextEditExt

    ''' <summary>
    ''' Set only by the constructor and read only by Caption.
    ''' </summary>
    Private isReceivedWayBill As Boolean

    ''' <summary>
    ''' The flag only chooses between the sent and received caption.
    ''' </summary>
    Public Sub New(bReceivedWayBill As Boolean)
        isReceivedWayBill = bReceivedWayBill
    End Sub

    ''' <summary>
    ''' Rebuilds the document from the service using the current Doc.Id. If no identity is obtained,
    ''' Doc is left as it was and the old data stays on screen.
    ''' </summary>
    Protected Overrides Sub ReLoadPersistableObject()
        ' A new provider is made on each reload. Nothing is fetched unless SureRSIdentity returns
        ' True.
        Dim rsPrv As New RSIdentityProvider
        If rsPrv.SureRSIdentity() Then
            ' GetRSIdentity is passed as a delegate rather than called here, and the current
            ' Doc.Id is passed so the same waybill is fetched again. This method does not touch
            ' the controls; LoadDataToControls is what copies Doc into them.
            Doc = New RSWayBillDoc(Settings.HostingEnvironment().BOS, AddressOf rsPrv.GetRSIdentity, Doc.Id)
        End If
    End Sub

    ''' <summary>
    ''' False gives the sent caption and True gives the received caption; nothing else reads the
    ''' flag.
    ''' </summary>
    Protected Overrides ReadOnly Property Caption As String
        Get
            If Not isReceivedWayBill Then
                Return QuataVik.Core.GE.Resources.SentWayBill
            Else
                Return QuataVik.Core.GE.Resources.ReceivedWayBill
            End If
        End Get
    End Property

    Protected Overrides Function AllowDraft() As Boolean
        Return False
    End Function

    Protected Overrides Function AllowNewAfterSave() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Base construction runs first, then every control is added in on-screen order. Passing
    ''' Nothing as the parent puts a control at the top level, and a horizontal group places its
    ''' controls side by side on one row.
    ''' </summary>
    Protected Overrides Sub ConstructUI()
        MyBase.ConstructUI()
        'Header
        Dim gr = AddLayoutGroup(Nothing, LayoutGroupView.Group, Orientation.Horizontal, "")
        TE_WayBillN = AddStringControl(gr, QuataVik.Core.GE.Resources.WayBillN, False, 13, HorizontalAlignment.Left)
        TE_WayBillID = AddStringControl(gr, QuataVik.Core.GE.Resources.WayBillID, False, 10, HorizontalAlignment.Left)

        TE_Status = AddStringControl(Nothing, QuataVik.Core.GE.Resources.RSWayBillStatus, False, 10, HorizontalAlignment.Left)
        ' The dropdown's items come from ShippingTypesDataView. LoadDataToControls later selects
        ' an item by assigning Doc.ShippingType to Code.
        DD_ShippingType = AddDropDownControl(Nothing, QuataVik.Core.GE.Resources.ShippingType, False, New ShippingTypesDataView(True), False, HorizontalAlignment.Stretch)
        TE_ShippingAddressStart = AddStringControl(Nothing, QuataVik.Core.GE.Resources.ShippingAddressStart, False, 255, HorizontalAlignment.Stretch)
        TE_ShippingAddressEnd = AddStringControl(Nothing, QuataVik.Core.GE.Resources.ShippingAddressEnd, False, 255, HorizontalAlignment.Stretch)

        ' Each date shares a row with its time editor, which has an empty caption so the pair
        ' reads under the date's label.
        gr = AddLayoutGroup(Nothing, LayoutGroupView.Group, Orientation.Horizontal, "")
        DC_ActivationDate = AddDateControl(gr, QuataVik.Core.GE.Resources.RSActivateDate, False, False, HorizontalAlignment.Left)
        TM_ActivationTime = AddTimeControl(gr, "", False, False, HorizontalAlignment.Left)

        TE_SellerName = AddStringControl(Nothing, Core.Resources.SupplierName, False, 50, HorizontalAlignment.Stretch)
        TE_SellerTIN = AddStringControl(Nothing, Core.Resources.SupplierTaxCode, False, 20, HorizontalAlignment.Stretch)

        TE_Comment = AddStringControl(Nothing, Core.Resources.Comment, False, 50, HorizontalAlignment.Stretch)
        'Goods
        GoodsWayBillGrid = AddGrid(Nothing, Core.Resources.ItemList, HorizontalAlignment.Stretch, VerticalAlignment.Stretch, True)
        ' IsRequired is set before OnView makes the grid read-only.
        GoodsWayBillGrid.IsRequired = True
        ' Row buttons are hidden, so the rows come only from Doc.Goods through LoadDataToControls.
        GoodsWayBillGrid.ShowButtons = False
        GoodsWayBillGrid.ToolTip = Core.Resources.ItemList

        ' The first string in each column call is the key the column is created with: "Code",
        ' "Name", "UnitText", "Quantity", "Price", "Amount" and "VATType".
        ItemCodeCol = GoodsWayBillGrid.AddStringColumn("Code", Core.Resources.Code, 20, True)
        ItemNameCol = GoodsWayBillGrid.AddStringColumn("Name", Core.Resources.Name, 255, True)
        UnitCol = GoodsWayBillGrid.AddStringColumn("UnitText", Core.Resources.MeasureUnit, 7, True)
        ' Quantity and price are added with the same flag pattern. Only the amount column differs,
        ' with True as its sixth argument.
        QuantityCol = GoodsWayBillGrid.AddNumberColumn("Quantity", Core.Resources.Quantity, 14, 4, False, False, True, False)
        PriceCol = GoodsWayBillGrid.AddNumberColumn("Price", Core.Resources.Price, 18, 4, False, False, True, False)
        SummaCol = GoodsWayBillGrid.AddNumberColumn("Amount", Core.Resources.Summa, 16, 2, False, True, True, False)
        VATTypeCol = GoodsWayBillGrid.AddStringColumn("VATType", Core.Resources.VATType, 10, True)

        ' Created once and reused. LoadDataToControls clears and refills it on every view.
        GoodsList = New BindingList(Of RSWayBillGoodsRow)

        'Other
        Dim grOther = AddLayoutGroup(Nothing, LayoutGroupView.GroupBox, Orientation.Vertical, Core.Resources.Other)
        ' The Other box can be collapsed and expanded by the user.
        grOther.IsCollapsible = True
        ' The secondary transport and date fields start collapsed so the header and goods take the
        ' space.
        grOther.IsCollapsed = True

        ' Transport, driver, car and shipping-cost fields go into the Other box, not the header.
        DD_TransportType = AddDropDownControl(grOther, QuataVik.Core.GE.Resources.TransportType, False, New TransportTypesDataView(True), False, HorizontalAlignment.Stretch)
        TE_TransportOtherCaption = AddStringControl(grOther, QuataVik.Core.GE.Resources.OtherTransportCaption, False, 50, HorizontalAlignment.Left)
        TE_DriverID = AddStringControl(grOther, QuataVik.Core.GE.Resources.DriverID, False, 100, HorizontalAlignment.Stretch)
        TE_DriverPerson = AddStringControl(grOther, QuataVik.Core.GE.Resources.DriverPerson, False, 50, HorizontalAlignment.Stretch)
        TE_CarNumber = AddStringControl(grOther, QuataVik.Core.GE.Resources.CarNumber, False, 12, HorizontalAlignment.Stretch)
        ' Unlike the shipping and transport dropdowns, this data view is built without arguments.
        DD_ShippingCostsType = AddDropDownControl(grOther, QuataVik.Core.GE.Resources.ShippingCostsType, False, New ShippingCostsTypesDataView(), False, HorizontalAlignment.Stretch)
        CE_ShippingCostsSumm = AddNumericControl(grOther, QuataVik.Core.GE.Resources.ShippingCostsSumm, False, 16, 2, False, True, HorizontalAlignment.Left)


        ' Each date/time pair below sits in its own horizontal group inside grOther, so the pairs
        ' stay collapsed together with the rest of the box.
        gr = AddLayoutGroup(grOther, LayoutGroupView.Group, Orientation.Horizontal, "")
        DC_ShippingStartDate = AddDateControl(gr, QuataVik.Core.GE.Resources.ShippingStartDate, False, False, HorizontalAlignment.Left)
        TM_ShippingStartTime = AddTimeControl(gr, "", False, False, HorizontalAlignment.Left)

        gr = AddLayoutGroup(grOther, LayoutGroupView.Group, Orientation.Horizontal, "")
        DC_ShippingEndDate = AddDateControl(gr, QuataVik.Core.GE.Resources.ShippingEndDate, False, False, HorizontalAlignment.Left)
        TM_ShippingEndTime = AddTimeControl(gr, "", False, False, HorizontalAlignment.Left)

        gr = AddLayoutGroup(grOther, LayoutGroupView.Group, Orientation.Horizontal, "")
        DC_CreateDate = AddDateControl(gr, QuataVik.Core.GE.Resources.RSCreateDate, False, False, HorizontalAlignment.Left)
        TM_CreateTime = AddTimeControl(gr, "", False, False, HorizontalAlignment.Left)

        gr = AddLayoutGroup(grOther, LayoutGroupView.Group, Orientation.Horizontal, "")
        DC_CloseDate = AddDateControl(gr, QuataVik.Core.GE.Resources.RSCloseDate, False, False, HorizontalAlignment.Left)
        TM_CloseTime = AddTimeControl(gr, "", False, False, HorizontalAlignment.Left)

        ' The submitter and receiver fields close the Other box. LoadDataToControls fills them
        ' from ReceptionInfo and ReceiverInfo.
        TE_SubmittPerson = AddStringControl(grOther, QuataVik.Core.GE.Resources.SubmittPerson, False, 50, HorizontalAlignment.Stretch)
        TE_ReceiverPerson = AddStringControl(grOther, QuataVik.Core.GE.Resources.ReceiverPerson, False, 50, HorizontalAlignment.Stretch)

        'This
        MinWidth = SizeCalculator.Width(620)
        MinHeight = SizeCalculator.Height(250)
        ' Key under which this window's settings are grouped. Every RSWayBillWindow shares it,
        ' whether sent or received.
        RegistryKey = "RSWayBillDoc"
        ' RegistryKey is assigned before RestoreSettings. 1090 by 500 is the size passed when no
        ' saved size is applied.
        RestoreSettings(1090, 500)
    End Sub


    Protected Overrides Sub OnView()

        ' The base view runs first, then values are loaded, then every control is locked, so the
        ' window only displays.
        MyBase.OnView()

        LoadDataToControls()

        ' One line per editor. Every field created in ConstructUI appears here, so none stays
        ' editable after viewing.
        TE_CarNumber.IsReadOnly = True
        TE_DriverID.IsReadOnly = True
        TE_DriverPerson.IsReadOnly = True
        TE_ReceiverPerson.IsReadOnly = True
        TE_SellerName.IsReadOnly = True
        TE_SellerTIN.IsReadOnly = True
        TE_ShippingAddressEnd.IsReadOnly = True
        TE_ShippingAddressStart.IsReadOnly = True
        TE_Status.IsReadOnly = True
        TE_SubmittPerson.IsReadOnly = True
        TE_TransportOtherCaption.IsReadOnly = True
        TE_WayBillID.IsReadOnly = True
        TE_WayBillN.IsReadOnly = True
        TE_Comment.IsReadOnly = True

        ' The dropdowns keep the codes LoadDataToControls selected but can no longer be changed.
        DD_ShippingType.IsReadOnly = True
        DD_ShippingCostsType.IsReadOnly = True
        DD_TransportType.IsReadOnly = True

        DC_ActivationDate.IsReadOnly = True
        DC_CloseDate.IsReadOnly = True
        DC_CreateDate.IsReadOnly = True
        DC_ShippingEndDate.IsReadOnly = True
        DC_ShippingStartDate.IsReadOnly = True

        TM_ActivationTime.IsReadOnly = True
        TM_CloseTime.IsReadOnly = True
        TM_CreateTime.IsReadOnly = True
        TM_ShippingEndTime.IsReadOnly = True
        TM_ShippingStartTime.IsReadOnly = True

        ' The shipping-cost number is locked last among the editors, before the grid.
        CE_ShippingCostsSumm.IsReadOnly = True

        ' The grid is locked last. Its IsRequired flag was already set in ConstructUI.
        GoodsWayBillGrid.IsReadOnly = True
    End Sub

    ''' <summary>
    ''' Copies each Doc field into its editor. Data only flows from Doc to the controls; nothing
    ''' here writes back to Doc. OnView is its only caller, after the controls exist.
    ''' </summary>
    Private Sub LoadDataToControls()

        ' The With block works on the Doc held when it starts, including a Doc replaced by
        ' ReLoadPersistableObject.
        With Doc

            ' Id 0 leaves the field empty instead of showing "0".
            If .Id <> 0 Then TE_WayBillID.EditValue = .Id.ToString
            TE_WayBillN.EditValue = .WayBillNumber
            ' The dropdown selects its item by matching this code against its data view's items.
            DD_ShippingType.Code = .ShippingType
            ' Status is shown as decoded text, not its raw value.
            TE_Status.EditValue = DecodeRSGEWayBillStatus(.Status)
            TE_SellerName.EditValue = .SellerName
            TE_SellerTIN.EditValue = .SellerTIN
            TE_ShippingAddressStart.Text = .StartAddress
            TE_ShippingAddressEnd.Text = .EndAddress

            ' The transport type selects the dropdown item, and TransportText goes to a separate
            ' text editor beside it.
            DD_TransportType.Code = .TransportType
            TE_TransportOtherCaption.Text = .TransportText

            TE_DriverID.Text = .DriverTIN
            TE_DriverPerson.Text = .DriverName

            TE_CarNumber.Text = .CarNumber

            ' The payer is selected by code in the cost-type dropdown, and the amount is set as a
            ' number, not text.
            DD_ShippingCostsType.Code = .TransportCostPayer
            CE_ShippingCostsSumm.Value = .TransportCost

            ' Each date is nullable. A missing date leaves both its date and time editors empty.
            ' The time is the last five characters of "dd/MM/yyyy HH:mm", so 14:07 on any day
            ' gives "14:07".
            If .ActivateDate IsNot Nothing Then
                ' The date editor receives the whole nullable value. Only its time part is cut out
                ' as text for the time editor.
                DC_ActivationDate.EditValue = .ActivateDate
                ' Right counts from the end of the string, so the day and month never affect the
                ' five characters taken.
                TM_ActivationTime.EditValue = Right(Format(.ActivateDate.Value, "dd/MM/yyyy HH:mm"), 5)
            End If
            If .BeginDate IsNot Nothing Then
                DC_ShippingStartDate.EditValue = .BeginDate
                TM_ShippingStartTime.EditValue = Right(Format(.BeginDate.Value, "dd/MM/yyyy HH:mm"), 5)
            End If
            If .DeliveryDate IsNot Nothing Then
                DC_ShippingEndDate.EditValue = .DeliveryDate
                TM_ShippingEndTime.EditValue = Right(Format(.DeliveryDate.Value, "dd/MM/yyyy HH:mm"), 5)
            End If
            If .CreateDate IsNot Nothing Then
                DC_CreateDate.EditValue = .CreateDate
                TM_CreateTime.EditValue = Right(Format(.CreateDate.Value, "dd/MM/yyyy HH:mm"), 5)
            End If
            If .CloseDate IsNot Nothing Then
                DC_CloseDate.EditValue = .CloseDate
                TM_CloseTime.EditValue = Right(Format(.CloseDate.Value, "dd/MM/yyyy HH:mm"), 5)
            End If

            ' ReceptionInfo is shown in the submitter field and ReceiverInfo in the receiver
            ' field.
            TE_SubmittPerson.Text = .ReceptionInfo
            TE_ReceiverPerson.Text = .ReceiverInfo

            TE_Comment.Text = .Comment

            ' Clearing first keeps a reload from appending the same goods a second time.
            GoodsList.Clear()
            ' When Doc.Goods is empty the cleared list stays empty, and the grid shows no rows.
            For Each row As RSWayBillGoodsRow In .Goods
                GoodsList.Add(row)
            Next
            ' ItemsSource is reassigned on each load to the same list instance.
            GoodsWayBillGrid.ItemsSource = GoodsList

        End With

    End Sub

End Class

End Namespace
