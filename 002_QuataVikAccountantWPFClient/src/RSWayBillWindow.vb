' Shows a waybill document (RSWayBillDoc) read through an RS identity and lets the user map each
' waybill good to an internal material, then turns the waybill into a material income document or
' a return-to-supplier document. ConstructUI builds the header controls and goods grid once.
' OnView, and OnEdit through it, call LoadDataToControls, which fills the controls from Doc, picks
' the partner from the seller data and builds GoodsList, looking up or creating a partner-item
' mapping for each good. Grid events and the add-material button then change the InternalItem
' fields on GoodsList rows. BeforeStore and both create paths write those choices back to the
' partner mapping through UpdateInternalItemCodeAndCoeff. DD_Partner, DD_Storage, the mapping
' columns and the buttons are created only when the window is not read-only, so code that touches
' them sits behind IsReadOnly checks.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports QuataVik.Accountant.BusinessObjects.Resources
Imports QuataVik.Core.UI.GE
Imports QuataVik.Core.GE
Imports QuataVik.Core.UI
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.LayoutControl

''' <summary>
''' Doc is typed as RSWayBillDoc through the generic base, and the overrides below plug this waybill
''' into the base document window.
''' </summary>
Public Class RSWayBillWindow
    Inherits QuataVik.Core.UI.PODocumentWindow(Of QuataVik.Accountant.BusinessObjects.RSWayBillDoc)

#Region "MainGridControls"


#End Region

#Region "WayBillGoodsGridControls"
    ''' <summary>
    ''' Declared WithEvents so the BeforeAddNewDropDown handler below can open a new-material dialog
    ''' from the internal code column.
    ''' </summary>
    Private WithEvents GoodsWayBillGrid As QuataVik.Core.UI.DocumentGridControl
    ''' <summary>
    ''' Kept separately from the grid so the handlers can commit or hide the active editor and react
    ''' to CellValueChanged.
    ''' </summary>
    Private WithEvents GoodsWayBillTableView As DevExpress.Xpf.Grid.TableView
    ''' <summary>
    ''' The grid's items source, rebuilt by LoadDataToControls and read later by the create paths
    ''' and by BeforeStore to push mappings back to the partner directory.
    ''' </summary>
    Private GoodsList As BindingList(Of RSWayBillGoodsRow)
    Private ItemCodeCol As DocumentGridColumn
    Private ItemNameCol As DocumentGridColumn
    Private UnitCol As DocumentGridColumn
    Private QuantityCol As DocumentGridColumn
    Private PriceCol As DocumentGridColumn
    Private SummaCol As DocumentGridColumn
    Private VATTypeCol As DocumentGridColumn
    ''' <summary>
    ''' CoeffCol and the three InternalItem columns are created only when the window is editable, so
    ''' they stay Nothing in read-only mode.
    ''' </summary>
    Private CoeffCol As DocumentGridColumn
    Private InternalItemCodeCol As DocumentGridColumn
    Private InternalItemCaptionCol As DocumentGridColumn
    Private InternalItemUnitCol As DocumentGridColumn
    ''' <summary>
    ''' The three buttons are created only in editable mode, so their Click handlers can only fire
    ''' there.
    ''' </summary>
    Private WithEvents BE_AddNewMT As System.Windows.Controls.Button
    Private WithEvents BE_CreateDoc As Button
    Private WithEvents BE_ShowPartnerMT As Button
#End Region
#Region "WayBillGoodsGridControls"
    ''' <summary>
    ''' Created only in editable mode, which is why LoadDataToControls and OnView check IsReadOnly
    ''' before using them.
    ''' </summary>
    Private DD_Partner As DropDownControl
    Private DD_Storage As DropDownControl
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
#End Region
    ''' <summary>
    ''' Set once by the constructor and used only to pick the window caption.
    ''' </summary>
    Private isReceivedWayBill As Boolean
    ''' <summary>
    ''' Unit list loaded once in the constructor and passed to each unit-code lookup, so all rows
    ''' resolve units against the same snapshot.
    ''' </summary>
    Private mQntUnitsRowList As List(Of QntUnitsRow)
    ''' <summary>
    ''' Adds and edits partner-item mapping rows. It is used both when LoadDataToControls finds no
    ''' mapping and when a row's mapping is written back.
    ''' </summary>
    Private partItemsProvider As PartnersItemsDataProvider

    ''' <summary>
    ''' Stores the sent or received flag and prepares the unit list and mapping provider that later
    ''' methods share. The controls themselves are built later, in ConstructUI.
    ''' </summary>
    Public Sub New(ByVal bReceivedWayBill As Boolean)

        isReceivedWayBill = bReceivedWayBill
        mQntUnitsRowList = Main.BOS.Cache.QntUnits.GetList(True)
        partItemsProvider = New PartnersItemsDataProvider(Main.BOS)
    End Sub

    ''' <summary>
    ''' Rebuilds Doc from its current Id, passing the provider's GetRSIdentity as a delegate. When
    ''' SureRSIdentity returns False, Doc is left as it was.
    ''' </summary>
    Protected Overrides Sub ReLoadPersistableObject()

        Dim PRI As QuataVik.Core.UI.GE.GE.RSIdentityProvider = New QuataVik.Core.UI.GE.GE.RSIdentityProvider()
        If PRI.SureRSIdentity() Then
            Doc = New RSWayBillDoc(Settings.HostingEnvironment.BOS(), AddressOf PRI.GetRSIdentity, Doc.Id)
        End If
    End Sub

    ''' <summary>
    ''' Uses the received-waybill caption when the window was built with True, and the sent-waybill
    ''' caption otherwise. The same text labels the partner lookup and the toast in
    ''' LoadDataToControls.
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

    ''' <summary>
    ''' Returning False tells the base window not to offer draft saving for this document.
    ''' </summary>
    Protected Overrides Function AllowDraft() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Returning False tells the base window not to start a new waybill after saving.
    ''' </summary>
    Protected Overrides Function AllowNewAfterSave() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Builds all controls in screen order. The base call runs first so that the layout helpers
    ''' used below are ready to use.
    ''' </summary>
    Protected Overrides Sub ConstructUI()
        MyBase.ConstructUI()
        'Common Unit
        '_________________________________________________________________________________________
        'This group holds the info that is same for both Sender and Receiver
        Dim gmroh As LayoutGroup = AddLayoutGroup(Nothing, 0, Orientation.Horizontal)
        ' The waybill number and its ID share one horizontal group with the create-document
        ' button.
        TE_WayBillN = AddStringControl(gmroh, QuataVik.Core.GE.Resources.WayBillN, False, 13)
        TE_WayBillID = AddStringControl(gmroh, QuataVik.Core.GE.Resources.WayBillID, False, 10)
        ' The create button exists only in editable mode, so CreateMTIncome and
        ' CreateReturnToSupplier can only be started from an editable window.
        If Not IsReadOnly Then
            BE_CreateDoc = AddButton(gmroh, "", QuataVik.Core.Resources.CreateDoc, "", QuataVik.Core.Resources.CreateDoc)
        End If
        ' These header fields take their values in LoadDataToControls and are then locked by
        ' OnView.
        TE_Status = AddStringControl(Nothing, QuataVik.Core.GE.Resources.RSWayBillStatus, False, 10)
        DD_ShippingType = AddDropDownControl(Nothing, QuataVik.Core.GE.Resources.ShippingType, False, New QuataVik.Core.UI.GE.DirectoriesInner.ShippingTypesDataView(True), False, HorizontalAlignment.Stretch)
        TE_ShippingAddressStart = AddStringControl(Nothing, QuataVik.Core.GE.Resources.ShippingAddressStart, False, 255, HorizontalAlignment.Stretch)
        TE_ShippingAddressEnd = AddStringControl(Nothing, QuataVik.Core.GE.Resources.ShippingAddressEnd, False, 255, HorizontalAlignment.Stretch)
        Dim gmrohDATE As LayoutGroup = AddLayoutGroup(Nothing, 0, Orientation.Horizontal)
        ' Each date control is paired with a time control in one horizontal row.
        ' LoadDataToControls splits a single timestamp across the pair.
        DC_ActivationDate = MyBase.AddDateControl(gmrohDATE, QuataVik.Core.GE.Resources.RSActivateDate, False)
        TM_ActivationTime = MyBase.AddTimeControl(gmrohDATE, "", False)

        'Goods
        TE_SellerName = AddStringControl(Nothing, QuataVik.Core.Resources.SupplierName, False, 50, HorizontalAlignment.Stretch)
        TE_SellerTIN = AddStringControl(Nothing, QuataVik.Core.Resources.SupplierTaxCode, False, 20, HorizontalAlignment.Stretch)

        If Not IsReadOnly Then
            Dim gmroh1 As LayoutGroup = AddLayoutGroup(Nothing, 0, Orientation.Horizontal)
            ' The partner is looked up from the seller data rather than chosen by hand, since
            ' OnView locks this drop-down. Its code drives both the mapping lookups and the
            ' partner of the created document.
            DD_Partner = AddDropDownControl(gmroh1, QuataVik.Core.Resources.Partner, False, New Directories.PartnersDataView(Directories.ShowPartnersModeType.CodeCaption, True), True, HorizontalAlignment.Left)
            ' Opens the partner-item directory for the selected partner so mappings can be checked
            ' or edited outside this window.
            BE_ShowPartnerMT = AddButton(gmroh1, "", QuataVik.Accountant.BusinessObjects.Resources.Resources.PartnerMTDirectory, "", QuataVik.Accountant.BusinessObjects.Resources.Resources.PartnerMTDirectory)
            DD_Storage = AddDropDownControl(Nothing, QuataVik.Core.Resources.Storage, False, New Directories.StoragesDataView, False, HorizontalAlignment.Left)
            ' Preset to the default storage and left editable. CreateMTIncome stores a draft when
            ' this is blank, and CreateReturnToSupplier copies it onto each row.
            DD_Storage.Code = GetDefaultStorageCode()
        End If

        TE_Comment = AddStringControl(Nothing, QuataVik.Core.Resources.Comment, False, 50, HorizontalAlignment.Stretch)
        ' The goods grid is required and has no add or delete buttons, so its rows come only from
        ' the waybill.
        GoodsWayBillGrid = AddGrid(Nothing, QuataVik.Core.Resources.ItemList, HorizontalAlignment.Stretch, VerticalAlignment.Stretch, True)
        With GoodsWayBillGrid
            .IsRequired = True
            .ShowButtons = False
            GoodsWayBillTableView = GoodsWayBillGrid.View
            GoodsWayBillTableView.AutoWidth = True
            .ToolTip = QuataVik.Core.Resources.ItemList
            ' The field names given to each column must match property names on RSWayBillGoodsRow
            ' for binding. For example, UnitCol shows UnitText and SummaCol shows Amount.
            ItemCodeCol = .AddStringColumn("Code", QuataVik.Core.Resources.Code, 20, True)
            ItemNameCol = .AddStringColumn("Name", QuataVik.Core.Resources.Name, 255, True)
            UnitCol = .AddStringColumn("UnitText", QuataVik.Core.Resources.MeasureUnit, 7, True)
            QuantityCol = .AddNumberColumn("Quantity", QuataVik.Core.Resources.Quantity, 14, 4, False, True)
            PriceCol = .AddNumberColumn("Price", QuataVik.Core.Resources.Price, 18, 4)
            SummaCol = .AddNumberColumn("Amount", QuataVik.Core.Resources.Summa, 16, 2, False, True)
            VATTypeCol = .AddStringColumn("VATType", QuataVik.Core.Resources.VATType, 10, True)
            ' The mapping columns are added only in editable mode. Of these, OnView leaves
            ' CoeffCol and InternalItemCodeCol open for input.
            If Not IsReadOnly Then
                CoeffCol = .AddNumberColumn("Coeff", QuataVik.Core.Resources.Coefficient, 16, 5)
                ' Choosing a code here raises CellValueChanged, which fills the caption and unit
                ' columns. Its add-new action raises BeforeAddNewDropDown.
                InternalItemCodeCol = .AddDropDownColumn("InternalItemCode", QuataVik.Core.Resources.InternalCode, New Directories.MaterialsDataView(True, True, False))
                InternalItemCaptionCol = .AddStringColumn("InternalItemCaption", QuataVik.Core.Resources.InternalName, 50, True)
                InternalItemUnitCol = .AddStringColumn("InternalItemUnitName", QuataVik.Core.Resources.InternalUnit, 6, True)
                ' Grid-level button that creates or finds a material for every row that still
                ' lacks an internal code.
                BE_AddNewMT = .AddButton("", QuataVik.Accountant.BusinessObjects.Resources.Resources.AddNewMT, QuataVik.Accountant.BusinessObjects.Resources.Resources.AddNewMT)
            End If
        End With
        ' Created empty here. It is filled and attached to the grid only in LoadDataToControls,
        ' after the rows have been mapped.
        GoodsList = New BindingList(Of RSWayBillGoodsRow)

        'Doc Info
        Dim gmrohOtherInfo As LayoutGroup = AddLayoutGroup(Nothing, 1, Orientation.Vertical, QuataVik.Core.Resources.Other)
        ' Transport, cost, date and person details go into a group that starts collapsed.
        gmrohOtherInfo.IsCollapsible = True
        gmrohOtherInfo.IsCollapsed = True

        DD_TransportType = AddDropDownControl(gmrohOtherInfo, QuataVik.Core.GE.Resources.TransportType, False, New QuataVik.Core.UI.GE.DirectoriesInner.TransportTypesDataView(True), False, HorizontalAlignment.Stretch)

        TE_TransportOtherCaption = AddStringControl(gmrohOtherInfo, QuataVik.Core.GE.Resources.OtherTransportCaption, False, 50)

        TE_DriverID = AddStringControl(gmrohOtherInfo, QuataVik.Core.GE.Resources.DriverID, False, 100, HorizontalAlignment.Stretch)


        TE_DriverPerson = AddStringControl(gmrohOtherInfo, QuataVik.Core.GE.Resources.DriverPerson, False, 50, HorizontalAlignment.Stretch)

        TE_CarNumber = AddStringControl(gmrohOtherInfo, QuataVik.Core.GE.Resources.CarNumber, False, 12, HorizontalAlignment.Stretch)

        DD_ShippingCostsType = AddDropDownControl(gmrohOtherInfo, QuataVik.Core.GE.Resources.ShippingCostsType, False, New QuataVik.Core.UI.GE.DirectoriesInner.ShippingCostsTypesDataView, False, HorizontalAlignment.Stretch)

        CE_ShippingCostsSumm = AddNumericControl(gmrohOtherInfo, QuataVik.Core.GE.Resources.ShippingCostsSumm, False, 16, 2, False, True, HorizontalAlignment.Left)

        Dim gmroh2 As LayoutGroup = AddLayoutGroup(gmrohOtherInfo, 0, Orientation.Horizontal)
        DC_ShippingStartDate = MyBase.AddDateControl(gmroh2, QuataVik.Core.GE.Resources.ShippingStartDate, False)
        TM_ShippingStartTime = MyBase.AddTimeControl(gmroh2, "", False)

        Dim gmroh3 As LayoutGroup = AddLayoutGroup(gmrohOtherInfo, 0, Orientation.Horizontal)
        DC_ShippingEndDate = MyBase.AddDateControl(gmroh3, QuataVik.Core.GE.Resources.ShippingEndDate, False)
        TM_ShippingEndTime = MyBase.AddTimeControl(gmroh3, "", False)

        Dim gmroh4 As LayoutGroup = AddLayoutGroup(gmrohOtherInfo, 0, Orientation.Horizontal)
        DC_CreateDate = MyBase.AddDateControl(gmroh4, QuataVik.Core.GE.Resources.RSCreateDate, False)
        TM_CreateTime = MyBase.AddTimeControl(gmroh4, "", False)

        Dim gmroh5 As LayoutGroup = AddLayoutGroup(gmrohOtherInfo, 0, Orientation.Horizontal)
        DC_CloseDate = MyBase.AddDateControl(gmroh5, QuataVik.Core.GE.Resources.RSCloseDate, False)
        TM_CloseTime = MyBase.AddTimeControl(gmroh5, "", False)

        TE_SubmittPerson = AddStringControl(gmrohOtherInfo, QuataVik.Core.GE.Resources.SubmittPerson, False, 50, HorizontalAlignment.Stretch)

        TE_ReceiverPerson = AddStringControl(gmrohOtherInfo, QuataVik.Core.GE.Resources.ReceiverPerson, False, 50, HorizontalAlignment.Stretch)

        ' Minimum size is scaled by SizeCalculator before it is applied.
        MinWidth = SizeCalculator.Width(620)
        MinHeight = SizeCalculator.Height(250)
        ' RegistryKey is assigned before RestoreSettings, so the restore reads the settings stored
        ' under this document's key.
        RegistryKey = "RSWayBillDoc"
        RestoreSettings(1090, 500)
    End Sub

    ''' <summary>
    ''' Loads the data first, then locks every header control, because the waybill content is not
    ''' edited here.
    ''' </summary>
    Protected Overrides Sub OnView()
        MyBase.OnView()
        LoadDataToControls()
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

        CE_ShippingCostsSumm.IsReadOnly = True

        ' In editable mode only the columns filled from the waybill are locked. Coefficient,
        ' internal code and storage stay open for the user. The partner drop-down is locked here
        ' too, since LoadDataToControls picks it from the seller data.
        If Not IsReadOnly Then
            DD_Partner.IsReadOnly = True
            ItemCodeCol.ReadOnly = True
            ItemNameCol.ReadOnly = True
            UnitCol.ReadOnly = True
            QuantityCol.ReadOnly = True
            PriceCol.ReadOnly = True
            SummaCol.ReadOnly = True
            VATTypeCol.ReadOnly = True

            InternalItemCaptionCol.ReadOnly = True
            InternalItemUnitCol.ReadOnly = True

        Else
            ' In read-only mode the mapping columns were never created, so the whole grid is
            ' locked instead.
            GoodsWayBillGrid.IsReadOnly = True
        End If
    End Sub

    ''' <summary>
    ''' Edit mode shows the same locked layout as view mode. Calling OnView also reruns
    ''' LoadDataToControls, which clears and rebuilds GoodsList.
    ''' </summary>
    Protected Overrides Sub OnEdit()
        MyBase.OnEdit()
        OnView()
    End Sub

    ''' <summary>
    ''' Copies Doc into the controls, then builds GoodsList. In editable mode each good is matched
    ''' to the partner's item mapping. A matched row gets its internal material and coefficient
    ''' filled in; an unmatched row gets a new mapping row added with coefficient one. In read-only
    ''' mode the goods are shown as they are.
    ''' </summary>
    Private Sub LoadDataToControls()

        Dim wayBillDoc As RSWayBillDoc = Doc
        With wayBillDoc

            ' An Id of zero leaves the ID box untouched instead of showing "0".
            If .Id <> 0 Then
                TE_WayBillID.EditValue = .Id.ToString
            End If

            TE_WayBillN.EditValue = .WayBillNumber
            DD_ShippingType.Code = .ShippingType

            ' Status is stored as a number and shown as the text returned by
            ' DecodeRSGEWayBillStatus.
            TE_Status.EditValue = Common.GECommon.DecodeRSGEWayBillStatus(.Status)

            TE_SellerName.EditValue = .SellerName
            TE_SellerTIN.EditValue = .SellerTIN

            TE_ShippingAddressStart.Text = .StartAddress
            TE_ShippingAddressEnd.Text = .EndAddress

            DD_TransportType.Code = .TransportType
            TE_TransportOtherCaption.Text = .TransportText
            TE_DriverID.Text = .DriverTIN
            TE_DriverPerson.Text = .DriverName
            TE_CarNumber.Text = .CarNumber
            DD_ShippingCostsType.Code = .TransportCostPayer
            CE_ShippingCostsSumm.Value = .TransportCost

            If .ActivateDate.HasValue Then
                DC_ActivationDate.EditValue = .ActivateDate
                ' The custom format ends in "HH:mm", so its last five characters are the time
                ' whatever date separator is used. For a value at 14:05 the time box gets "14:05".
                ' A missing timestamp leaves both controls as they were.
                TM_ActivationTime.EditValue = Strings.Right(Strings.Format(.ActivateDate.Value, "dd/MM/yyyy HH:mm"), 5)
            End If

            If .BeginDate.HasValue Then
                DC_ShippingStartDate.EditValue = .BeginDate
                TM_ShippingStartTime.EditValue = Strings.Right(Strings.Format(.BeginDate.Value, "dd/MM/yyyy HH:mm"), 5)
            End If

            If .DeliveryDate.HasValue Then
                DC_ShippingEndDate.EditValue = .DeliveryDate
                TM_ShippingEndTime.EditValue = Strings.Right(Strings.Format(.DeliveryDate.Value, "dd/MM/yyyy HH:mm"), 5)
            End If

            If .CreateDate.HasValue Then
                DC_CreateDate.EditValue = .CreateDate
                TM_CreateTime.EditValue = Strings.Right(Strings.Format(.CreateDate.Value, "dd/MM/yyyy HH:mm"), 5)
            End If

            If .CloseDate.HasValue Then
                DC_CloseDate.EditValue = .CloseDate
                TM_CloseTime.EditValue = Strings.Right(Strings.Format(.CloseDate.Value, "dd/MM/yyyy HH:mm"), 5)
            End If

            TE_SubmittPerson.Text = .ReceptionInfo
            TE_ReceiverPerson.Text = .ReceiverInfo

            TE_Comment.Text = .Comment


            'Grid
            If Not IsReadOnly Then
                Dim partnerRow As QuataVik.Accountant.BusinessObjects.Partner
                ' Looks the partner up from the seller's TIN, name and start address. When no
                ' partner is returned, DD_Partner keeps its earlier value, which is empty on the
                ' first load.
                partnerRow = modDocumentWindow.GetPartnerDoc(.SellerTIN, .SellerName, .StartAddress, True, Caption)
                If partnerRow IsNot Nothing Then
                    DD_Partner.Code = partnerRow.PartCode
                End If
            End If
            ' The list is cleared on every load, so calling OnView again after OnEdit does not
            ' duplicate rows.
            GoodsList.Clear()
            If Not IsReadOnly Then
                ' Counts only mapping rows whose insert was committed. This count drives the toast
                ' below.
                Dim AddedPartsMT As Integer = 0 'Added Items count
                ' In editable mode the goods are added only inside this partner branch. With no
                ' resolved partner, the grid stays empty.
                If Not String.IsNullOrWhiteSpace(DD_Partner.Code) Then
                    Dim iPartID As Integer = Main.BOS.Cache.Partners.GetPartnerByCode(DD_Partner.Code).PartID

                    For Each eachGoodsWayBillRow As RSWayBillGoodsRow In .Goods

                        ' Resolves the waybill unit to a local unit code, using the unit ID or the
                        ' unit text. Together with the partner and barcode, this code is the key
                        ' for the mapping lookup.
                        Dim QuntUnitCode As String = modDocumentWindow.GetUnitCodeByUnitIDOrText(mQntUnitsRowList, eachGoodsWayBillRow.UnitId, eachGoodsWayBillRow.UnitText)
                        Dim eachPartsMT As PartnerMTRow = Main.BOS.CS.GetMTFromMapping(iPartID, eachGoodsWayBillRow.BarCode, QuntUnitCode)

                        ' An ItemID of -1 means no mapping exists for this partner, barcode and
                        ' unit. In that case the else branch inserts one.
                        If eachPartsMT.ItemID <> -1 Then
                            Dim MT As MaterialsCacheRow = Main.BOS.Cache.Materials.GetMaterialByID(eachPartsMT.ItemID)
                            ' If the mapped material is no longer in the cache, the row keeps
                            ' empty internal fields and is still listed.
                            If MT IsNot Nothing Then
                                'Update GoodsList
                                eachGoodsWayBillRow.InternalItemID = MT.MTID
                                eachGoodsWayBillRow.InternalItemCode = MT.MTCode
                                eachGoodsWayBillRow.InternalItemCaption = MT.Caption
                                eachGoodsWayBillRow.InternalItemUnit = MT.Unit
                                eachGoodsWayBillRow.InternalItemUnitName = MT.UnitBrief
                                ' The coefficient comes from the mapping. Later, the income path
                                ' multiplies quantity by it and divides price by it.
                                eachGoodsWayBillRow.Coeff = eachPartsMT.Coeff
                            End If
                        Else
                            Try
                                ' When no existing unit matches, GetNewUnitCodeByUnitIDOrText
                                ' supplies the unit code for the new mapping row.
                                If String.IsNullOrWhiteSpace(QuntUnitCode) Then
                                    QuntUnitCode = modDocumentWindow.GetNewUnitCodeByUnitIDOrText(mQntUnitsRowList, eachGoodsWayBillRow.UnitId, eachGoodsWayBillRow.UnitText)
                                End If
                                Main.BOS.BeginTrans()
                                ' The new mapping gets item ID -1 and coefficient one, so it
                                ' records the partner's item but leaves it unmapped. Barcode, name
                                ' and unit text pass through RemoveIllegalChars first.
                                partItemsProvider.Add(iPartID, "1", SettingsHelper.RemoveIllegalChars(eachGoodsWayBillRow.BarCode), SettingsHelper.RemoveIllegalChars(eachGoodsWayBillRow.Name), QuntUnitCode, eachGoodsWayBillRow.UnitId, SettingsHelper.RemoveIllegalChars(eachGoodsWayBillRow.UnitText), Decimal.One, -1, 0, True) 'Add if not found
                                Main.BOS.CommitTrans()
                                AddedPartsMT += 1
                            Catch ex As Exception
                                ' A failed insert is rolled back and not reported. The row is
                                ' still added to the grid below, and the counter is not increased.
                                Main.BOS.RollBackTrans()
                            End Try
                        End If
                        ' Every good is listed whether or not it was matched. Unmatched rows show
                        ' an empty internal code for the user to fill.
                        GoodsList.Add(eachGoodsWayBillRow)

                    Next
                End If

                ' The toast reports how many mapping rows were inserted, through the
                ' AddedRowsInPartnersMT format. It is shown only when that count is above zero.
                If AddedPartsMT > 0 Then
                    Dim TNVM As ToastNotificationViewModel = New ToastNotificationViewModel()
                    TNVM.Caption = Caption
                    TNVM.HistoryItem = New HistoryItem(HistoryItem.ItemCategory.Information)
                    TNVM.Image = SettingsHelper.CreateCoreImageUri("accept_48.png")
                    TNVM.Text = String.Format(QuataVik.Core.Resources.AddedRowsInPartnersMT, AddedPartsMT.ToString)

                    With TNVM.HistoryItem
                        .Description = TNVM.Text
                        .Details = TNVM.Text
                        .Icon = "accept_16.png"
                    End With
                    Settings.HostingEnvironment.ShowNotificationAsync(TNVM)
                End If
            Else
                ' The read-only path skips mapping and partner work and shows the goods as they
                ' are.
                For Each eachGoodsWayBillRow As RSWayBillGoodsRow In .Goods
                    GoodsList.Add(eachGoodsWayBillRow)
                Next
            End If

            ' The list is assigned only after every row is in it.
            GoodsWayBillGrid.ItemsSource = GoodsList
        End With
    End Sub

#Region "Grid"

    ''' <summary>
    ''' Runs only for the internal code column. It commits and closes the active editor, then opens
    ''' a new-material window prefilled with the row's name and unit. If the dialog is accepted, the
    ''' new material code is written to the focused row's cell, which raises CellValueChanged to
    ''' fill the caption and unit.
    ''' </summary>
    Private Sub GoodsWayBillGrid_BeforeAddNewDropDown(ByVal sender As Object, ByVal e As Core.UI.DocumentGridClickDropDownEventArgs) Handles GoodsWayBillGrid.BeforeAddNewDropDown
        Dim row As RSWayBillGoodsRow = GoodsWayBillGrid.Grid.GetRow(e.rowHandle)
        If e.column Is InternalItemCodeCol Then
            Try
                GoodsWayBillTableView.CommitEditing()
                GoodsWayBillTableView.HideEditor()
                Dim d As MaterialDocumentWindow = New MaterialDocumentWindow()
                d.Doc = New Material(Main.BOS)

                d.Owner = e.Owner
                d.Top = e.Top
                d.Left = e.Left
                d.Doc.Caption = row.Name
                d.Doc.FullCaption = row.Name
                Dim unitCode As String = modDocumentWindow.GetUnitCodeByUnitIDOrText(mQntUnitsRowList, row.UnitId, row.UnitText)
                d.Doc.Unit = unitCode

                ' WPF ShowDialog returns a nullable Boolean, so a cancelled or closed window
                ' leaves the cell unchanged.
                If d.ShowDialog Then
                    GoodsWayBillTableView.Grid.SetFocusedRowCellValue(e.column, d.Doc.MTCode)
                    GoodsWayBillTableView.CommitEditing()
                    GoodsWayBillTableView.ShowEditor()
                End If
            Catch ex As Exception
                ' Errors from the dialog or the grid calls are reported through the shared handler
                ' instead of reaching the grid event.
                Settings.ErrorHandler(ex)
            End Try
        End If
        e.rowHandle = -1 'The code is runs only once

    End Sub

    ''' <summary>
    ''' Keeps the row's internal fields in line with the chosen code. A blank value, or a code not
    ''' in the materials cache, resets the ID to -1 and clears caption and units. A known code
    ''' copies ID, caption, unit and brief unit name. The coefficient is not changed here.
    ''' </summary>
    Private Sub GoodsWayBillTableView_CellValueChanged(sender As Object, e As CellValueChangedEventArgs) Handles GoodsWayBillTableView.CellValueChanged
        Dim row As RSWayBillGoodsRow = GoodsWayBillGrid.Grid.GetRow(e.RowHandle)
        If e.Column Is InternalItemCodeCol Then
            With row

                If e.Value Is Nothing OrElse String.IsNullOrWhiteSpace(e.Value.ToString) Then
                    .InternalItemID = -1
                    .InternalItemCaption = ""
                    .InternalItemUnit = ""
                    .InternalItemUnitName = ""
                Else
                    Dim MT As MaterialsCacheRow
                    MT = Main.BOS.Cache.Materials.GetMaterialByCode(e.Value.ToString)
                    If MT IsNot Nothing Then
                        .InternalItemID = MT.MTID
                        .InternalItemCaption = MT.Caption
                        .InternalItemUnit = MT.Unit
                        .InternalItemUnitName = MT.UnitBrief
                    Else
                        .InternalItemID = -1
                        .InternalItemCaption = ""
                        .InternalItemUnit = ""
                        .InternalItemUnitName = ""
                    End If
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' The directory is filtered to the selected partner code. AllowOperation depends on the user's
    ''' access to the partner-items command.
    ''' </summary>
    Private Sub BE_ShowPartnerMT_Click(sender As Object, e As RoutedEventArgs) Handles BE_ShowPartnerMT.Click
        Dim partnerMTDV As New Directories.PartnersMTDataView(False)
        partnerMTDV.PartnerCode = DD_Partner.Code
        partnerMTDV.AllowOperation = Main.BOS.UserAccess(SubSystemTypes.MaterialsSS, NavigationBarCommands.PartnersMT, False)
        partnerMTDV.Show(False, False)
    End Sub

    ''' <summary>
    ''' Asks for a material group once, then runs AddNewMTOrFindMTForOneRow for each row with a
    ''' blank internal code, so rows that are already mapped stay as they are. Cancelling the dialog
    ''' changes nothing, but the grid is still refreshed.
    ''' </summary>
    Private Sub BE_AddNewMT_Click(sender As Object, e As RoutedEventArgs) Handles BE_AddNewMT.Click
        Dim AssignMTCodeWindow As DialogWindow = New DialogWindow()
        AssignMTCodeWindow.Owner = Me
        AssignMTCodeWindow.Name = "AddNewMT"
        AssignMTCodeWindow.HelpId = HelpID
        AssignMTCodeWindow.Caption = QuataVik.Accountant.BusinessObjects.Resources.Resources.AssignMTCode

        With AssignMTCodeWindow
            .AddDropDownControl("MTGroup", QuataVik.Accountant.BusinessObjects.Resources.Resources.MTGroupShort, New Directories.MTGroupDataView("", True), False, False, False, True, -1)
            If .ShowDialog() Then
                For rIndex As Integer = 0 To GoodsList.Count - 1
                    Dim CurrentRow As RSWayBillGoodsRow = GoodsList(rIndex)
                    If String.IsNullOrWhiteSpace(CurrentRow.InternalItemCode) Then
                        ' The chosen group is passed to every row handled in this run.
                        AddNewMTOrFindMTForOneRow(CurrentRow, .Value("MTGroup"))
                    End If
                Next
            End If
        End With

        ' The rows were changed directly rather than through grid editing, so the grid is
        ' refreshed to show the new internal codes.
        GoodsWayBillGrid.Grid.RefreshData()
    End Sub

    ''' <summary>
    ''' Builds a waybill Good that carries only the row's name, unit and barcode, with zeroed
    ''' amounts, and asks TryGetNewMaterial for a material. When one is returned, its code, caption,
    ''' ID and unit are copied to the row. The brief unit name is set only if the unit code is in
    ''' the cache. The coefficient is not touched.
    ''' </summary>
    Private Sub AddNewMTOrFindMTForOneRow(ByVal CurrentRow As RSWayBillGoodsRow, Optional ByVal MTGroup As String = "")
        Try
            Dim wayBillGood As New QuataVik.Core.GE.eWayBills.Good()
            wayBillGood.Id = 0
            wayBillGood.Name = CurrentRow.Name
            wayBillGood.UnitId = CurrentRow.UnitId
            wayBillGood.UnitText = CurrentRow.UnitText
            wayBillGood.BarCode = CurrentRow.BarCode
            wayBillGood.Quantity = Decimal.Zero
            wayBillGood.Price = Decimal.Zero
            wayBillGood.Amount = Decimal.Zero
            wayBillGood.QuantityExt = Decimal.Zero
            wayBillGood.ExciseId = 0
            wayBillGood.VATType = 0
            wayBillGood.Status = 1
            wayBillGood.QuantityF = Decimal.Zero

            Dim newMaterial As Material = modDocumentWindow.TryGetNewMaterial(mQntUnitsRowList, wayBillGood, True, MTGroup)
            If newMaterial IsNot Nothing Then
                With CurrentRow
                    .InternalItemCode = newMaterial.MTCode
                    .InternalItemCaption = newMaterial.Caption
                    .InternalItemID = newMaterial.MTID
                    .InternalItemUnit = newMaterial.Unit
                    Dim qntUnitRow As QntUnitsRow = Main.BOS.Cache.QntUnits.GetQntUnitByCode(newMaterial.Unit)
                    If qntUnitRow IsNot Nothing Then
                        .InternalItemUnitName = qntUnitRow.Brief
                    End If
                End With
            End If
        Catch ex As Exception
            ' Errors are reported inside this method, so the AddNewMT loop goes on to the next
            ' row.
            Settings.ErrorHandler(ex)
        End Try
    End Sub

#End Region
#Region "Buttons"
    Private Sub BE_CreateDoc_Click(sender As Object, e As RoutedEventArgs) Handles BE_CreateDoc.Click
        ' A shipping type of "5" creates a return-to-supplier document. Any other value creates a
        ' material income document.
        If Doc.ShippingType = "5" Then
            CreateReturnToSupplier()
        Else
            CreateMTIncome()
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Builds a material income document from the waybill and the mapped grid rows, then stores it.
    ''' The steps are: refuse if an income already exists for this waybill ID or the waybill status
    ''' is negative; copy header data and work out the state; attach the invoice; resolve the
    ''' partner and accounts; add one specification row per good; then store in a transaction. If
    ''' storing a posted document fails, it is stored as a draft instead.
    ''' </summary>
    Private Sub CreateMTIncome()
        Dim DocMTIncomeGE As New MTIncomeGE(Main.BOS)
        Dim NewItemsCount As Integer = 0
        Dim DocInvoice As eInvoicing.Invoce = Nothing
        Dim MakeDraft As Boolean = False
        Dim NewDocumentID As Guid = New Guid()
        Dim Message As String = ""
        Dim ErrMessage As String = ""

        ' Duplicate check keyed on the waybill ID, so a waybill can produce at most one income
        ' through this window.
        If Main.BOS.CS.ExistsMTIncomeByWayBillID(Doc.Id.ToString, NewDocumentID) Then
            QuataVik.Core.UI.MessageBox.Show(QuataVik.Core.GE.Resources.ThisWayBillNumberExists, QuataVik.Accountant.BusinessObjects.Resources.Resources.ProgramName, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If

        ' A negative status means the waybill is cancelled, and no document is built.
        If Doc.Status < 0 Then
            QuataVik.Core.UI.MessageBox.Show(QuataVik.Core.GE.Resources.DocumentIsCanceled, QuataVik.Accountant.BusinessObjects.Resources.Resources.ProgramName, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If

        With DocMTIncomeGE
            .WayBillN = Doc.WayBillNumber
            .WayBillID = Doc.Id.ToString

            If Doc.ActivateDate.HasValue Then
                .ActivatedDate = Doc.ActivateDate
                ' This format ends in "HH:mm", so the last five characters give the time, as in
                ' LoadDataToControls.
                .ActivatedTime = Strings.Right(Strings.Format(Doc.ActivateDate.Value, "yyyy-MM-ddTHH:mm"), 5)
            End If

            If Doc.DeliveryDate.HasValue Then
                .ShippingEndDate = Doc.DeliveryDate
                .ShippingEndTime = Strings.Right(Strings.Format(Doc.DeliveryDate, "yyyy-MM-ddTHH:mm"), 5)
            End If
            If Doc.CreateDate.HasValue Then
                ' DocDate keeps only the calendar date of CreateDate. The time is stored
                ' separately in CreatedTime.
                .DocDate = DateSerial(Doc.CreateDate.Value.Year,
                                      Doc.CreateDate.Value.Month,
                                      Doc.CreateDate.Value.Day)
                .CreatedTime = Strings.Right(Strings.Format(Doc.CreateDate, "yyyy-MM-ddTHH:mm"), 5)
            End If

            If Doc.BeginDate.HasValue Then
                .ShippingStartDate = Doc.BeginDate
                .ShippingStartTime = Strings.Right(Strings.Format(Doc.BeginDate, "yyyy-MM-ddTHH:mm"), 5)
            End If

            If Not String.IsNullOrWhiteSpace(Doc.DriverTIN) Then
                .DriverPerson = Doc.DriverName
            End If

            ' State comes from the numeric status. Status 2 gives Closed, with close date and time
            ' if present; status 0 is turned into Draft just below; any other status gives Active.
            If Doc.Status = 2 Then
                .RSWayBillState = Common.RSWayBillStates.ClosedState
                If Doc.CloseDate.HasValue Then
                    .ClosedDate = Doc.CloseDate
                    .ClosedTime = Strings.Right(Strings.Format(Doc.CloseDate, "yyyy-MM-ddTHH:mm"), 5)
                End If
            Else
                .RSWayBillState = Common.RSWayBillStates.ActiveState
            End If

            ' Set after WayBillN, which it reads, so the document number is the trimmed waybill
            ' number.
            .DocNum = .WayBillN.ToString.Trim

            If Doc.Status <= 0 Then
                If Doc.Status = 0 Then
                    .RSWayBillState = Common.RSWayBillStates.DraftState
                Else
                    .RSWayBillState = Common.RSWayBillStates.CanceledState
                End If
            End If

            ' A confirmed waybill is marked Confirmed. Otherwise Active and Closed waybills are
            ' marked OnTheWay, and a Draft waybill keeps the status the new document started with.
            If Doc.IsConfirmed Then
                .RSWayBillStatus = Common.RSWayBillStatuses.ConfirmedStatus
            Else
                If .RSWayBillState = Common.RSWayBillStates.ActiveState Then
                    .RSWayBillStatus = Common.RSWayBillStatuses.OnTheWay
                ElseIf .RSWayBillState = Common.RSWayBillStates.ClosedState Then
                    .RSWayBillStatus = Common.RSWayBillStatuses.OnTheWay
                End If
            End If

            ' An InvoiceId of zero means no invoice. Otherwise the invoice is fetched and its
            ' series and number joined, so series "AB" with number 12 gives "AB 12". With number 0
            ' the series alone is kept.
            If Doc.InvoiceId <> 0 Then
                .InvoiceID = Doc.InvoiceId.ToString
                DocInvoice = modDocumentWindow.GetInvoice(New QuataVik.Core.UI.GE.GE.RSIdentityProvider(), Doc.InvoiceId)
                If DocInvoice IsNot Nothing Then
                    .InvoiceN = DocInvoice.Series.Trim
                    If DocInvoice.Number > 0 Then
                        .InvoiceN += " " & DocInvoice.Number.ToString
                    End If

                    ' Invoice status maps to a state and status pair: 0 gives Created/Received; 1
                    ' gives SendedToBuyer/Received; 2, 3 and 4 give SendedToBuyer/Confirmed; 7 and
                    ' -1 give Canceled/Received; 8 gives Deleted/Confirmed. Any other value leaves
                    ' both at their initial values.
                    Select Case DocInvoice.Status
                        Case 0
                            .RSInvoiceState = Common.RSInvoiceStates.CreatedState
                            .RSInvoiceStatus = Common.RSInvoiceStatuses.Received

                        Case 1
                            .RSInvoiceState = Common.RSInvoiceStates.SendedToBuyerState
                            .RSInvoiceStatus = Common.RSInvoiceStatuses.Received
                        Case 4
                            .RSInvoiceState = Common.RSInvoiceStates.SendedToBuyerState
                            .RSInvoiceStatus = Common.RSInvoiceStatuses.ConfirmedStatus
                        Case 2, 3
                            .RSInvoiceState = Common.RSInvoiceStates.SendedToBuyerState
                            .RSInvoiceStatus = Common.RSInvoiceStatuses.ConfirmedStatus
                        Case 7
                            .RSInvoiceState = Common.RSInvoiceStates.CanceledState
                            .RSInvoiceStatus = Common.RSInvoiceStatuses.Received
                        Case 8
                            .RSInvoiceState = Common.RSInvoiceStates.DeletedState
                            .RSInvoiceStatus = Common.RSInvoiceStatuses.ConfirmedStatus
                        Case -1
                            .RSInvoiceState = Common.RSInvoiceStates.CanceledState
                            .RSInvoiceStatus = Common.RSInvoiceStatuses.Received
                        Case Else
                    End Select
                Else
                    ' This is thrown outside any Try in this method, so no document is built and
                    ' the exception leaves CreateMTIncome.
                    Throw New ASException(QuataVik.Core.GE.Resources.InvoiceDocumentAbsentInRSGE)
                End If

            End If

            .ShippingType = Doc.ShippingType
            .TransportType = Doc.TransportType
            ' Free transport text is copied only when the transport type is "4".
            If Doc.TransportType = "4" Then
                .TransportOtherCaption = Doc.TransportText.Trim
            End If
            .CarNumber = Doc.CarNumber
            .ShippingCostsSumm = Doc.TransportCost
            .ShippingAddressStart = Doc.StartAddress
            .ShippingAddressEnd = Doc.EndAddress
            .ShippingCostsType = Doc.TransportCostPayer
            .SubmittPerson = Doc.ReceptionInfo
            .ReceiverPerson = Doc.ReceiverInfo
            .Comment = Doc.Comment
            .DriverID = Doc.DriverTIN
            .DriverPerson = Doc.DriverName

            Dim Partner As PartnersCacheRow
            ' The partner comes from the cache by the selected code. If it is not found, the else
            ' branch below reports an empty or unknown code and nothing is stored.
            Partner = Main.BOS.Cache.Partners.GetPartnerByCode(DD_Partner.Code)
            If Partner IsNot Nothing Then
                .PartnerCode = Partner.PartCode
                .PartnerName = Partner.Caption
                ' VAT type is "2" for a VAT payer and "3" otherwise. CalcSummVAT sums VAT only for
                ' "1" or "2", so a non-payer partner adds no VAT.
                If Partner.VATPayer Then
                    .VATType = "2"
                Else
                    .VATType = "3"
                End If
                ' Smart logic
                Dim PartAcc As String = Main.BOS.Params.CreditForMTAcc
                ' The default accounts from the parameters are applied only when set, so blank
                ' parameters keep the document's own defaults.
                If Not String.IsNullOrWhiteSpace(PartAcc) Then
                    .PartnerSyntAcc = PartAcc
                End If
                Dim PrepayAcc As String = Main.BOS.Params.DepositMTAcc
                If Not String.IsNullOrWhiteSpace(PrepayAcc) Then
                    .PrePaymentSyntAcc = PrepayAcc
                End If
                Try
                    For Each goodsRow As RSWayBillGoodsRow In GoodsList
                        ' An unmapped row throws. The Catch below turns that into the error
                        ' message, and the remaining rows are not processed.
                        If String.IsNullOrWhiteSpace(goodsRow.InternalItemCode) Then
                            Throw New ASException(String.Format(QuataVik.Core.Resources.FieldIsEmpty, QuataVik.Core.Resources.InternalCode))
                        End If

                        ' AddMTToListFromMapping returns False only when the internal code is not
                        ' in the materials cache. The message then explains the row from its
                        ' barcode and unit data.
                        If Not AddMTToListFromMapping(DocMTIncomeGE, goodsRow, Partner.PartID, NewItemsCount) Then
                            If String.IsNullOrWhiteSpace(goodsRow.BarCode) Then
                                ' With no barcode and no unit text, the barcode-empty message is
                                ' always added. The unit-empty message is added first only when
                                ' UnitId is zero or less and not 99. For example, UnitId 0 gives
                                ' both messages joined by a space.
                                If goodsRow.UnitText Is Nothing OrElse String.IsNullOrWhiteSpace(goodsRow.UnitText) Then
                                    If goodsRow.UnitId <> 99 Then
                                        If goodsRow.UnitId <= 0 Then
                                            ErrMessage = String.Format(QuataVik.Core.Resources.FieldIsEmpty, QuataVik.Accountant.BusinessObjects.Resources.Resources.QntUnit)
                                        End If
                                    End If
                                    ErrMessage = ErrMessage & " " & String.Format(QuataVik.Core.Resources.FieldIsEmpty, QuataVik.Core.Resources.BarCode)
                                Else
                                    ErrMessage = String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.ValueDoesNotExistInTheListWithName,
                                                                   QuataVik.Accountant.BusinessObjects.Resources.Resources.QntUnit,
                                                                   If(goodsRow.UnitText Is Nothing, "", goodsRow.UnitText.Trim),
                                                                   QuataVik.Core.Resources.MeasureUnits)
                                End If
                            Else
                                ' A barcode longer than 20 characters after trimming gets a length
                                ' message that names the 20-character limit. A shorter one gets
                                ' the material-not-found message.
                                If goodsRow.BarCode.Trim.Length > 20 Then
                                    ErrMessage = String.Format(QuataVik.Core.Resources.FieldLengthExceeded, QuataVik.Core.Resources.BarCode, goodsRow.BarCode.Trim, 20)
                                Else
                                    ErrMessage = String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.MaterialNotExist, goodsRow.BarCode.Trim)
                                End If
                            End If
                        End If
                    Next
                    ' After the loop, NewItemsCount equals the number of specification rows added,
                    ' since each call takes one row ID and increases the counter.
                    .MaxRowId = NewItemsCount
                    .Storage = DD_Storage.Code
                    ' Runs only when every row was accepted, because any throw from the loop skips
                    ' it.
                    CalcSummVAT(DocMTIncomeGE)
                Catch ex As Exception
                    ErrMessage = ex.Message
                End Try
            Else
                If String.IsNullOrWhiteSpace(DD_Partner.Code) Then
                    ErrMessage = String.Format(QuataVik.Core.Resources.FieldIsEmpty, QuataVik.Core.Resources.Partner)
                Else
                    ErrMessage = String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.PartnerCodeIsNotExist, DD_Partner.Code)
                End If
            End If

        End With

        If String.IsNullOrWhiteSpace(ErrMessage) AndAlso DocMTIncomeGE IsNot Nothing Then
            Try
                Main.BOS.BeginTrans()
                ' A blank storage means the document cannot be posted, so it is stored as a draft
                ' from the start. MakeDraft records that for the message and for the error path.
                If String.IsNullOrWhiteSpace(DocMTIncomeGE.Storage) Then
                    MakeDraft = True
                    DocMTIncomeGE.Store(New StoreRequest() With {.IsImported = True, .MakeDraft = True, .DocLogComment = QuataVik.Core.GE.Resources.ImportedFromRSGE})
                Else
                    DocMTIncomeGE.Store(New StoreRequest() With {.IsImported = True, .DocLogComment = QuataVik.Core.GE.Resources.ImportedFromRSGE})
                End If
                Main.BOS.CommitTrans()
                Message = String.Format(If(MakeDraft, QuataVik.Accountant.BusinessObjects.Resources.Resources.DocSavedInDraftMode, QuataVik.Accountant.BusinessObjects.Resources.Resources.DocumentSuccessfullyCreated), QuataVik.Core.Resources.DocMTIncome)
            Catch ex As Exception
                ' A failed posted store is rolled back and tried once more as a draft in a new
                ' transaction. A failure while already saving a draft is only reported.
                If Not MakeDraft Then
                    Main.BOS.RollBackTrans()
                    Try
                        Main.BOS.BeginTrans()
                        DocMTIncomeGE.Store(New StoreRequest() With {.IsImported = True, .MakeDraft = True, .DocLogComment = QuataVik.Core.GE.Resources.ImportedFromRSGE})
                        Main.BOS.CommitTrans()
                        Message = String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.DocSavedInDraftMode, QuataVik.Core.Resources.DocMTIncome)
                    Catch ex2 As Exception
                        Settings.ErrorHandler(ex2)
                    End Try
                Else
                    Settings.ErrorHandler(ex)
                End If
            End Try

            ' Message is set only after a successful store. Only then are the toast shown and the
            ' new document opened.
            If Not String.IsNullOrWhiteSpace(Message) Then
                ' The toast description is the document's type and number followed by the current
                ' time in brackets.
                Dim Descr As String = Main.BOS.CS.GetDocumentDescription(DocMTIncomeGE, DocumentDescriptionMode.TypeNum) & " [" & Date.Now & "]"
                ShowDocumentNotification(QuataVik.Core.GE.Resources.ReceivedWayBill, Message, Descr, DocMTIncomeGE.DocISN.ToString)
                modDocumentWindow.GetDocumentWindow(DocMTIncomeGE).Show()
            End If
        Else
            QuataVik.Core.UI.MessageBox.Show(ErrMessage, QuataVik.Accountant.BusinessObjects.Resources.Resources.ProgramName, MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub

    ''' <summary>
    ''' Follows the same steps as CreateMTIncome for a return-to-supplier document, with these
    ''' differences. The duplicate check uses a document type argument. Buyer data is copied from
    ''' the waybill. The partner is built directly from the selected code. A transit account is used
    ''' instead of a prepayment account. Storage is set on each row rather than on the header.
    ''' Storing is always tried as posted first, with a draft as the fallback.
    ''' </summary>
    Private Sub CreateReturnToSupplier()
        Dim DocMTReturnToSupplierGE As MTReturnToSupplierGE = Nothing
        Dim NewItemsCount As Integer = 0
        Dim DocInvoice As eInvoicing.Invoce = Nothing
        Dim NewDocumentID As Guid = New Guid()
        Dim Message As String = ""
        Dim ErrMessage As String = ""

        ' Duplicate check for this document type and waybill ID. The numeric type argument is
        ' passed as it stands.
        If Main.BOS.CS.ExistsMTDocByTypeWayBillID(73, Doc.Id.ToString, NewDocumentID) Then
            QuataVik.Core.UI.MessageBox.Show(QuataVik.Core.GE.Resources.ThisWayBillNumberExists, QuataVik.Accountant.BusinessObjects.Resources.Resources.ProgramName, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If

        If Doc.Status < 0 Then
            QuataVik.Core.UI.MessageBox.Show(QuataVik.Core.GE.Resources.DocumentIsCanceled, QuataVik.Accountant.BusinessObjects.Resources.Resources.ProgramName, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If

        DocMTReturnToSupplierGE = New MTReturnToSupplierGE(Main.BOS)
        With DocMTReturnToSupplierGE
            .WayBillN = Doc.WayBillNumber
            .WayBillID = Doc.Id.ToString

            If Doc.ActivateDate.HasValue Then
                .ActivatedDate = Doc.ActivateDate
                .ActivatedTime = Strings.Right(Strings.Format(Doc.ActivateDate.Value, "yyyy-MM-ddTHH:mm"), 5)
            End If

            If Doc.CreateDate.HasValue Then
                .DocDate = DateSerial(Doc.CreateDate.Value.Year,
                                      Doc.CreateDate.Value.Month,
                                      Doc.CreateDate.Value.Day)
                .CreatedTime = Strings.Right(Strings.Format(Doc.CreateDate, "yyyy-MM-ddTHH:mm"), 5)
            End If

            If Doc.BeginDate.HasValue Then
                .ShippingStartDate = Doc.BeginDate
                .ShippingStartTime = Strings.Right(Strings.Format(Doc.BeginDate, "yyyy-MM-ddTHH:mm"), 5)
            End If

            If Not String.IsNullOrWhiteSpace(Doc.DriverTIN) Then
                .DriverPerson = Doc.DriverName
            End If

            If Doc.DeliveryDate.HasValue Then
                .ShippingEndDate = Doc.DeliveryDate
                .ShippingEndTime = Strings.Right(Strings.Format(Doc.DeliveryDate, "yyyy-MM-ddTHH:mm"), 5)

            End If
            ' Same state and status derivation as CreateMTIncome. Status 2 gives Closed, status 0
            ' gives Draft, and the rest give Active.
            If Doc.Status = 2 Then
                .RSWayBillState = Common.RSWayBillStates.ClosedState
                If Doc.CloseDate.HasValue Then
                    .ClosedDate = Doc.CloseDate
                    .ClosedTime = Strings.Right(Strings.Format(Doc.CloseDate, "yyyy-MM-ddTHH:mm"), 5)
                End If
            Else
                .RSWayBillState = Common.RSWayBillStates.ActiveState
            End If

            .DocNum = .WayBillN.ToString.Trim

            If Doc.Status <= 0 Then
                If Doc.Status = 0 Then
                    .RSWayBillState = Common.RSWayBillStates.DraftState
                Else
                    .RSWayBillState = Common.RSWayBillStates.CanceledState
                End If
            End If

            If Doc.IsConfirmed Then
                .RSWayBillStatus = Common.RSWayBillStatuses.ConfirmedStatus
            Else
                If .RSWayBillState = Common.RSWayBillStates.ActiveState Then
                    .RSWayBillStatus = Common.RSWayBillStatuses.OnTheWay
                ElseIf .RSWayBillState = Common.RSWayBillStates.ClosedState Then
                    .RSWayBillStatus = Common.RSWayBillStatuses.OnTheWay
                End If
            End If

            ' Same invoice lookup and status table as in CreateMTIncome. A missing invoice throws
            ' and leaves this method.
            If Doc.InvoiceId <> 0 Then
                .InvoiceID = Doc.InvoiceId.ToString
                DocInvoice = modDocumentWindow.GetInvoice(New QuataVik.Core.UI.GE.GE.RSIdentityProvider(), Doc.InvoiceId)
                If DocInvoice IsNot Nothing Then
                    .InvoiceN = DocInvoice.Series.Trim
                    If DocInvoice.Number > 0 Then
                        .InvoiceN += " " & DocInvoice.Number.ToString
                    End If

                    Select Case DocInvoice.Status
                        Case 0
                            .RSInvoiceState = Common.RSInvoiceStates.CreatedState
                            .RSInvoiceStatus = Common.RSInvoiceStatuses.Received

                        Case 1
                            .RSInvoiceState = Common.RSInvoiceStates.SendedToBuyerState
                            .RSInvoiceStatus = Common.RSInvoiceStatuses.Received
                        Case 4
                            .RSInvoiceState = Common.RSInvoiceStates.SendedToBuyerState
                            .RSInvoiceStatus = Common.RSInvoiceStatuses.ConfirmedStatus
                        Case 2, 3
                            .RSInvoiceState = Common.RSInvoiceStates.SendedToBuyerState
                            .RSInvoiceStatus = Common.RSInvoiceStatuses.ConfirmedStatus
                        Case 7
                            .RSInvoiceState = Common.RSInvoiceStates.CanceledState
                            .RSInvoiceStatus = Common.RSInvoiceStatuses.Received
                        Case 8
                            .RSInvoiceState = Common.RSInvoiceStates.DeletedState
                            .RSInvoiceStatus = Common.RSInvoiceStatuses.ConfirmedStatus
                        Case -1
                            .RSInvoiceState = Common.RSInvoiceStates.CanceledState
                            .RSInvoiceStatus = Common.RSInvoiceStatuses.Received
                        Case Else
                    End Select
                Else
                    Throw New ASException(QuataVik.Core.GE.Resources.InvoiceDocumentAbsentInRSGE)
                End If

            End If

            .ShippingType = Doc.ShippingType
            .TransportType = Doc.TransportType
            If Doc.TransportType = "4" Then
                .TransportOtherCaption = Doc.TransportText.Trim
            End If
            .CarNumber = Doc.CarNumber
            .ShippingCostsSumm = Doc.TransportCost
            .ShippingAddressStart = Doc.StartAddress
            .ShippingAddressEnd = Doc.EndAddress
            .ShippingCostsType = Doc.TransportCostPayer
            .SubmittPerson = Doc.ReceptionInfo
            .ReceiverPerson = Doc.ReceiverInfo
            .Comment = Doc.Comment
            .BuyerTaxCode = Doc.BuyerTIN
            .BuyerName = Doc.BuyerName
            ' Copies ShippingAddressEnd from the line above, so it must stay after that
            ' assignment.
            .BuyerBusinessAddress = .ShippingAddressEnd
            .DriverID = Doc.DriverTIN
            .DriverPerson = Doc.DriverName

            ' Unlike CreateMTIncome, there is no cache lookup or null check here. The Partner
            ' object is built straight from the selected code.
            Dim Partner As New Partner(Main.BOS, DD_Partner.Code)
            .PartnerCode = Partner.PartCode
            .PartnerName = Partner.Caption
            .VATType = If(Partner.VATPayer, "2", "3")
            ' Smart logic
            Dim PartAcc As String = Main.BOS.Params.CreditForMTAcc
            If Not String.IsNullOrWhiteSpace(PartAcc) Then
                .PartnerSyntAcc = PartAcc
            End If
            ' The variance account from the parameters becomes the transit account, but only when
            ' it is set.
            Dim trAcc As String = Main.BOS.Params.VarianceAcc
            If Not String.IsNullOrWhiteSpace(trAcc) Then
                .TransitSyntAcc = trAcc
            End If

            Try
                For Each goodsRow As RSWayBillGoodsRow In GoodsList
                    If String.IsNullOrWhiteSpace(goodsRow.InternalItemCode) Then
                        Throw New ASException(String.Format(QuataVik.Core.Resources.FieldIsEmpty, QuataVik.Core.Resources.InternalCode))
                    End If
                    ' AddMTToRetListFromMapping returns False only when the internal code is not
                    ' found in the materials cache. The messages are built the same way as in the
                    ' income path.
                    If Not AddMTToRetListFromMapping(DocMTReturnToSupplierGE, goodsRow, Partner.PartID, NewItemsCount) Then
                        If String.IsNullOrWhiteSpace(goodsRow.BarCode) Then
                            If goodsRow.UnitText Is Nothing OrElse String.IsNullOrWhiteSpace(goodsRow.UnitText) Then
                                ' Adds the unit-empty message only when UnitId is zero or less and
                                ' not 99, before the barcode-empty message is appended.
                                If goodsRow.UnitId <> 99 AndAlso goodsRow.UnitId <= 0 Then
                                    ErrMessage = String.Format(QuataVik.Core.Resources.FieldIsEmpty, QuataVik.Accountant.BusinessObjects.Resources.Resources.QntUnit)
                                End If
                                ErrMessage = ErrMessage & " " & String.Format(QuataVik.Core.Resources.FieldIsEmpty, QuataVik.Core.Resources.BarCode)
                            Else
                                ErrMessage = String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.ValueDoesNotExistInTheListWithName,
                                                           QuataVik.Accountant.BusinessObjects.Resources.Resources.QntUnit,
                                                           If(goodsRow.UnitText Is Nothing, "", goodsRow.UnitText.Trim),
                                                           QuataVik.Core.Resources.MeasureUnits)
                            End If
                        Else
                            If goodsRow.BarCode.Trim.Length > 20 Then
                                ErrMessage = String.Format(QuataVik.Core.Resources.FieldLengthExceeded, QuataVik.Core.Resources.BarCode, goodsRow.BarCode.Trim, 20)
                            Else
                                ErrMessage = String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.MaterialNotExist, goodsRow.BarCode.Trim)
                            End If
                        End If
                    End If
                Next
                .MaxRowId = NewItemsCount
                CalcMTRetToSupSummVAT(DocMTReturnToSupplierGE)
            Catch ex As Exception
                ErrMessage = ex.Message
            End Try
        End With

        ' Storing is always tried as a posted document first. On failure the transaction is rolled
        ' back and the document is stored as a draft. If that also fails, it is rolled back and
        ' reported.
        If String.IsNullOrWhiteSpace(ErrMessage) AndAlso DocMTReturnToSupplierGE IsNot Nothing Then
            Try
                Main.BOS.BeginTrans()
                DocMTReturnToSupplierGE.Store(New StoreRequest() With {.IsImported = True, .DocLogComment = QuataVik.Core.GE.Resources.ImportedFromRSGE})
                Main.BOS.CommitTrans()
                Message = String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.DocumentSuccessfullyCreated, QuataVik.Accountant.BusinessObjects.Resources.Resources.DocMTReturnToSupplier)
            Catch ex As Exception
                Main.BOS.RollBackTrans()
                Try
                    Main.BOS.BeginTrans()
                    DocMTReturnToSupplierGE.Store(New StoreRequest() With {.IsImported = True, .MakeDraft = True, .DocLogComment = QuataVik.Core.GE.Resources.ImportedFromRSGE})
                    Main.BOS.CommitTrans()
                    Message = String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.DocSavedInDraftMode, QuataVik.Accountant.BusinessObjects.Resources.Resources.DocMTReturnToSupplier)
                Catch ex2 As Exception
                    Main.BOS.RollBackTrans()
                    Settings.ErrorHandler(ex2)
                End Try
            End Try
            If Not String.IsNullOrWhiteSpace(Message) Then
                Dim Descr As String = Main.BOS.CS.GetDocumentDescription(DocMTReturnToSupplierGE, DocumentDescriptionMode.TypeNum) & " [" & Date.Now & "]"
                ShowDocumentNotification(QuataVik.Core.GE.Resources.ReceivedWayBill, Message, Descr, DocMTReturnToSupplierGE.DocISN.ToString)
                modDocumentWindow.GetDocumentWindow(DocMTReturnToSupplierGE).Show()
            End If
        Else
            QuataVik.Core.UI.MessageBox.Show(ErrMessage, QuataVik.Accountant.BusinessObjects.Resources.Resources.ProgramName, MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub


    ''' <summary>
    ''' Shows a toast whose history entry is in the Document category. It carries the given
    ''' identifier, which the callers set to the new document's DocISN, so the history item refers
    ''' to the created document.
    ''' </summary>
    Private Sub ShowDocumentNotification(ByVal captionText As String, ByVal text As String, ByVal description As String, ByVal id As String)
        Dim tnvm As ToastNotificationViewModel = New ToastNotificationViewModel()
        tnvm.Caption = captionText
        tnvm.HistoryItem = New HistoryItem(HistoryItem.ItemCategory.Document)
        tnvm.Image = SettingsHelper.CreateCoreImageUri("accept_48.png")
        tnvm.Text = text

        With tnvm.HistoryItem
            .Type = 1
            .Id = id
            .Description = description
            .Details = description
            .Icon = "table_16.png"

        End With

        Settings.HostingEnvironment.ShowNotificationAsync(tnvm)
    End Sub

    ''' <summary>
    ''' Builds one income specification row from a mapped good and always adds it to the document,
    ''' taking the next row ID even when the material is not found. In that case the row has an
    ''' empty code and ID -1, and the function returns False. It returns True only for a material
    ''' found in the cache.
    ''' </summary>
    Private Function AddMTToListFromMapping(ByVal mtIncomeDoc As MTIncomeGE, ByVal goodRow As RSWayBillGoodsRow, ByVal partID As Integer, ByRef maxRowID As Integer) As Boolean
        AddMTToListFromMapping = False
        Dim MTIncomeSpecificationRow As New MTIncome.MTIncomeSpecificationRow(Doc)
        With MTIncomeSpecificationRow
            Dim MT As MaterialsCacheRow
            MT = Main.BOS.Cache.Materials.GetMaterialByCode(goodRow.InternalItemCode)

            If MT IsNot Nothing Then
                ' Checked before any use of the coefficient, so the division below never gets a
                ' zero divisor. The error is caught by CreateMTIncome's row loop.
                If goodRow.Coeff = Decimal.Zero Then
                    Throw New ASException(String.Format(QuataVik.Core.Resources.FieldIsEmpty, QuataVik.Core.Resources.Coefficient))
                End If
                ' Writes the row's chosen material and coefficient back to the partner mapping
                ' before the document is built. A failure here throws out of this function.
                UpdateInternalItemCodeAndCoeff(goodRow, partID)
                .MTCode = MT.MTCode
                .MTID = MT.MTID
                Dim qntUnitRow As QntUnitsRow
                qntUnitRow = Main.BOS.Cache.QntUnits.GetQntUnitByCode(MT.Unit)
                If qntUnitRow IsNot Nothing Then
                    .UnitFraction = qntUnitRow.Fraction
                    .UnitBrief = qntUnitRow.Brief
                End If
                ' Uses the material's own account when it has one, and falls back to the account
                ' from the options.
                If Not String.IsNullOrWhiteSpace(MT.SyntAcc) Then
                    .SyntAcc = MT.SyntAcc
                Else
                    .SyntAcc = Main.BOS.CS.GetMTAccountFromOptions()
                End If

                .MTName = MT.Caption
                ' Waybill quantities are converted into internal units. For example, 10 units with
                ' coefficient 12 at price 60 become quantity 120 at cost 5. The summa stays 600,
                ' the waybill amount, so the totals still match.
                .Quantity = (goodRow.Quantity * goodRow.Coeff).RoundAs(4)
                ' A row carries VAT when its VAT type text equals the CostWithInVAT resource
                ' string.
                .VAT = goodRow.VATType = QuataVik.Core.Resources.CostWithInVAT
                .Cost = (goodRow.Price / goodRow.Coeff).RoundAs(4)

                .InitialCost = .Cost

                .Summa = goodRow.Amount
                AddMTToListFromMapping = True
            Else
                .MTCode = ""
                .MTID = -1
            End If
            .RowID = maxRowID
            maxRowID += 1
        End With
        mtIncomeDoc.MTList.Add(MTIncomeSpecificationRow)
    End Function

    ''' <summary>
    ''' Builds one return specification row. The function returns False, with an empty code and ID
    ''' -1, when the material is not found. Unlike the income version, it checks the material's own
    ''' coefficient, takes the unit from the row's internal unit, and copies quantity and price
    ''' unscaled, rounded to four places. It sets the row's storage from DD_Storage.
    ''' </summary>
    Private Function AddMTToRetListFromMapping(ByVal mtReturnToSupplierDoc As MTReturnToSupplierGE, ByVal wayBillGoodRow As RSWayBillGoodsRow, ByVal partID As Integer, ByRef maxRowID As Integer) As Boolean
        AddMTToRetListFromMapping = False
        Dim MTRetToSupSpecificationRow As New MTReturnToSupplierGE.MTRetToSupSpecificationRow(Doc)
        With MTRetToSupSpecificationRow
            Dim MT As MaterialsCacheRow
            MT = Main.BOS.Cache.Materials.GetMaterialByCode(wayBillGoodRow.InternalItemCode)

            If MT IsNot Nothing Then
                ' A zero coefficient on the material stops the build. CreateReturnToSupplier
                ' catches this as the error message.
                If MT.Coeff = Decimal.Zero Then
                    Throw New ASException(String.Format(QuataVik.Core.Resources.FieldIsEmpty, QuataVik.Core.Resources.Coefficient))
                End If

                UpdateInternalItemCodeAndCoeff(wayBillGoodRow, partID)
                .Storage = DD_Storage.Code
                .MTCode = MT.MTCode
                .MTID = MT.MTID
                Dim qntUnitRow As QntUnitsRow
                qntUnitRow = Main.BOS.Cache.QntUnits.GetQntUnitByCode(wayBillGoodRow.InternalItemUnit)
                If qntUnitRow IsNot Nothing Then
                    .UnitFraction = qntUnitRow.Fraction
                    .UnitBrief = qntUnitRow.Brief
                End If
                .MTName = MT.Caption
                .Quantity = (wayBillGoodRow.Quantity) _
                    .RoundAs(4)
                .VAT = wayBillGoodRow.VATType = QuataVik.Core.Resources.CostWithInVAT
                ' The price is kept as on the waybill, rounded to four decimals, and the summa is
                ' the waybill amount.
                .Price = (wayBillGoodRow.Price).RoundAs(4)
                .Summa = wayBillGoodRow.Amount
                AddMTToRetListFromMapping = True
            Else
                .MTCode = ""
                .MTID = -1
            End If
            .RowID = maxRowID
            maxRowID += 1
        End With
        mtReturnToSupplierDoc.MTList.Add(MTRetToSupSpecificationRow)
    End Function

    ''' <summary>
    ''' Adds each VAT-flagged row's VAT, computed from its Summa, to SummVAT. It does this only when
    ''' the document's VAT type is "1" or "2"; any other type leaves SummVAT unchanged.
    ''' </summary>
    Private Sub CalcSummVAT(ByVal mtIncomeDoc As MTIncomeGE)
        If mtIncomeDoc.VATType.Inlist({"1", "2"}) Then
            For Each eachMTIncomeRow As MTIncome.MTIncomeSpecificationRow In mtIncomeDoc.MTList
                If eachMTIncomeRow.VAT Then
                    mtIncomeDoc.SummVAT += Main.BOS.CS.CalcVATAmountByType(eachMTIncomeRow.Summa, mtIncomeDoc.VATType, 2)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Same VAT summing as CalcSummVAT, applied to the return-to-supplier rows.
    ''' </summary>
    Private Sub CalcMTRetToSupSummVAT(ByVal mtReturnToSupplierDoc As MTReturnToSupplierGE)
        If mtReturnToSupplierDoc.VATType.Inlist({"1", "2"}) Then
            For Each eachMTMTRetToSupRow As MTReturnToSupplierGE.MTRetToSupSpecificationRow In mtReturnToSupplierDoc.MTList
                If eachMTMTRetToSupRow.VAT Then
                    mtReturnToSupplierDoc.SummVAT += Main.BOS.CS.CalcVATAmountByType(eachMTMTRetToSupRow.Summa, mtReturnToSupplierDoc.VATType, 2)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Looks up the partner mapping for this row's barcode and unit. If the mapped item or
    ''' coefficient differs from the row, it rewrites the mapping with the row's coefficient and
    ''' internal item ID. The other fields are passed back unchanged from the existing mapping,
    ''' along with its TS value. When nothing differs, no write happens.
    ''' </summary>
    Private Sub UpdateInternalItemCodeAndCoeff(ByVal goodRow As RSWayBillGoodsRow, ByVal partID As Integer)
        Dim eachQuntUnitCode As String = modDocumentWindow.GetUnitCodeByUnitIDOrText(mQntUnitsRowList, goodRow.UnitId, goodRow.UnitText)
        Dim eachPartsMT As PartnerMTRow = Main.BOS.CS.GetMTFromMapping(partID, goodRow.BarCode, eachQuntUnitCode)


        If eachPartsMT.ItemID <> goodRow.InternalItemID OrElse eachPartsMT.Coeff <> goodRow.Coeff Then
            ' The edit runs in its own transaction. On failure it is rolled back and the exception
            ' is rethrown, so the create paths turn it into an error message and BeforeStore
            ' refuses the store.
            Try
                Main.BOS.BeginTrans()
                partItemsProvider.Edit(partID, partID, "1", String.Empty,
                                       eachPartsMT.PartItemCode, eachPartsMT.PartItemCode, goodRow.Name,
                                       eachPartsMT.PartItemUnit, eachPartsMT.PartItemUnit,
                                       eachPartsMT.PartItemUnitID, eachPartsMT.PartItemUnitName,
                                       eachPartsMT.PartItemUnitName,
                                       goodRow.Coeff, goodRow.InternalItemID, eachPartsMT.TS)
                Main.BOS.CommitTrans()
            Catch ex As Exception
                Main.BOS.RollBackTrans()
                Throw ex
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Before the base window stores the waybill, this writes each row's mapping choice back to the
    ''' partner directory. The first failure stops the loop and returns False. If the selected
    ''' partner code does not resolve, no mappings are touched and True is returned.
    ''' </summary>
    Protected Overrides Function BeforeStore(ByVal sr As StoreRequest) As Boolean
        Dim res As Boolean = True
        Dim partnerRow As PartnersCacheRow
        partnerRow = Main.BOS.Cache.Partners.GetPartnerByCode(DD_Partner.Code)
        If partnerRow IsNot Nothing Then
            Dim iPartID As Integer = partnerRow.PartID
            Try
                For Each goodRow As RSWayBillGoodsRow In GoodsList
                    UpdateInternalItemCodeAndCoeff(goodRow, iPartID)
                Next
            Catch ex As Exception
                res = False
                Settings.ErrorHandler(ex)
            End Try
        End If
        Return res
    End Function


End Class
