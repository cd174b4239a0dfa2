' Holds a waybill fetched from the eWayBills service as a persistable business object. The loading
' constructor first runs the basic constructor, which sets the text fields to empty strings, Id to
' 0 and Goods to an empty list. It then fetches the waybill by Id, copies it through InnerLoad and
' marks the object as stored only when the service returned a waybill. InnerLoad maps the header
' fields and turns each service good into a goods row, resolving unit briefs through GetUnitBrief
' against the server's database connection.
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports QuataVik.Core.GE
Imports System.Text

Public Class RSWayBillDoc
    Inherits QuataVik.Core.PersistableObject


    ''' <summary>
    ''' The empty strings remain when no waybill is found. They also remain for ShippingType,
    ''' TransportCostPayer and TransportType when InnerLoad skips a Nothing value.
    ''' </summary>
    Public Sub New(ByVal BOS As QuataVik.Core.BusinessObjectsServerBase)
        MyBase.New(BOS)
        Me.ShippingType = ""
        Me.StartAddress = ""
        Me.EndAddress = ""
        Me.DriverTIN = ""
        Me.DriverName = ""
        Me.ReceptionInfo = ""
        Me.ReceiverInfo = ""
        Me.CarNumber = ""
        Me.WayBillNumber = ""
        Me.TransportCostPayer = ""
        Me.TransportType = ""
        Me.TransportText = ""
        Me.Comment = ""
        Me.BuyerTIN = ""
        Me.BuyerName = ""
        Me.SellerTIN = ""
        Me.SellerName = ""
        Me.Id = 0
        Goods = New List(Of RSWayBillGoodsRow)()
    End Sub

    ''' <summary>
    ''' Chaining to the basic constructor first means Goods already exists before InnerLoad adds
    ''' rows to it.
    ''' </summary>
    Public Sub New(ByVal BOS As QuataVik.Core.BusinessObjectsServerBase, IdentityCallBack As QuataVik.Core.GE.RSIdentityCallback, Id As Integer)
        Me.New(BOS)
        ' The Using block disposes the client even when LoadWayBillByID throws.
        Using RSClient As New QuataVik.Core.GE.eWayBillsClient(QuataVik.Core.GE.eWayBillsClientBufferSize.Small, IdentityCallBack)
            Dim wayBill As eWayBills.WayBill = RSClient.LoadWayBillByID(Id)
            ' When the service returns Nothing, the object keeps its defaults and StoredInDb is
            ' left as it was.
            If wayBill IsNot Nothing Then
                InnerLoad(wayBill)
                StoredInDb = True
            End If
        End Using
    End Sub

    ''' <summary>
    ''' The base class receives fixed answers here: no storing as a draft, log id 0, and not
    ''' document-based.
    ''' </summary>
    Public Overrides ReadOnly Property AllowStoreAsDraft() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property DirectoryLogID() As Byte
        Get
            Return 0
        End Get
    End Property

    Public Overrides ReadOnly Property DocBased() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Fields other than the three guarded ones are copied as they stand, so a Nothing from the
    ''' service replaces the empty default.
    ''' </summary>
    Private Sub InnerLoad(ByVal wayBill As eWayBills.WayBill)
        With wayBill
            Me.Id = .Id
            If .Type <> Nothing Then Me.ShippingType = .Type
            Me.CreateDate = .CreateDate
            Me.StartAddress = .StartAddress
            Me.EndAddress = .EndAddress
            Me.DriverTIN = .DriverTIN
            Me.DriverName = .DriverName
            Me.TransportCost = .TransportCost
            Me.ReceptionInfo = .ReceptionInfo
            Me.ReceiverInfo = .ReceiverInfo
            Me.DeliveryDate = .DeliveryDate
            Me.Status = .Status
            Me.ActivateDate = .ActivateDate
            Me.CarNumber = .CarNumber
            Me.WayBillNumber = .WayBillNumber
            Me.CloseDate = .CloseDate
            Me.BeginDate = .BeginDate
            Me.InvoiceId = .InvoiceId
            Me.IsConfirmed = .IsConfirmed
            Me.ConfirmationDate = .ConfirmationDate
            ' A service value equal to Buyer is stored as Suplier, and any other value that is not
            ' Nothing is stored as Buyer.
            If .TransportCostPayer <> Nothing Then Me.TransportCostPayer = If(.TransportCostPayer = Core.GE.Common.GEConst.TransportCostPayer.Buyer, Core.GE.Common.GEConst.TransportCostPayer.Suplier, Core.GE.Common.GEConst.TransportCostPayer.Buyer)
            If .TransportType <> Nothing Then Me.TransportType = .TransportType
            Me.TransportText = .TransportText
            Me.Comment = .Comment
            Me.BuyerTIN = .BuyerTIN
            Me.BuyerName = .BuyerName
            Me.SellerTIN = .SellerTIN
            Me.SellerName = .SellerName
            If (.Goods IsNot Nothing) Then
                Dim goodsRow As RSWayBillGoodsRow
                For Each good As eWayBills.Good In .Goods
                    goodsRow = New RSWayBillGoodsRow
                    With goodsRow
                        .Id = good.Id
                        .Code = good.Code
                        ' A row whose code is empty or whitespace uses the barcode as its code
                        ' instead.
                        If String.IsNullOrWhiteSpace(.Code) Then
                            .Code = good.BarCode
                        End If
                        .Name = good.Name
                        .UnitId = good.UnitId
                        ' Each good causes its own database query here unless its unit is the
                        ' "other" unit.
                        .UnitText = Me.GetUnitBrief(good.UnitId, good.UnitText)
                        .Quantity = good.Quantity
                        .Price = good.Price
                        .Amount = good.Amount
                        .BarCode = good.BarCode
                        .QuantityExt = good.QuantityExt
                        ' The service VAT type becomes resource text. Ordinary maps to
                        ' CostWithInVAT and Zero maps to CostZeroVAT. Any other value maps to
                        ' CostWithoutVAT.
                        If good.VATType = Core.GE.Common.GEConst.GoodVATType.Ordinary Then
                            .VATType = QuataVik.Core.Resources.CostWithInVAT
                        ElseIf good.VATType = Core.GE.Common.GEConst.GoodVATType.Zero Then
                            .VATType = QuataVik.Core.Resources.CostZeroVAT
                        Else
                            .VATType = QuataVik.Core.Resources.CostWithoutVAT
                        End If
                    End With
                    ' Rows are appended in the order the service lists the goods.
                    Me.Goods.Add(goodsRow)
                Next
            End If
        End With
    End Sub

    ''' <summary>
    ''' For any unit except gOtherUnitID, fBRIEF is looked up in QNTUNIT by unit id, and the first
    ''' row's value is returned. If the unit is the "other" unit or no row matches, the unitText
    ''' passed in is returned unchanged. The server's connection is used as it is and is not opened
    ''' here.
    ''' </summary>
    Public Overridable Function GetUnitBrief(ByVal unitId As Short, ByVal unitText As String) As String
        If unitId <> QuataVik.Core.GE.Common.GEConst.gOtherUnitID Then
            Using CM As New SqlCommand
                CM.Connection = Me.BOSBase.Connection
                CM.CommandText = " SELECT fBRIEF " & _
                                 " FROM QNTUNIT " & _
                                 " WHERE fUNITID = @UnitID "
                With CM.Parameters
                    ' The id is passed as a SmallInt parameter, matching the Short argument,
                    ' rather than being joined into the SQL text.
                    .Add("@UnitID", SqlDbType.SmallInt).Value = unitId
                End With
                Using DR As SqlDataReader = CM.ExecuteReader
                    With DR
                        If .Read() Then Return .GetString(.GetOrdinal("fBRIEF"))
                    End With
                End Using
            End Using
        End If
        Return unitText
    End Function

    Public Property Id() As Integer

    Public Property ShippingType() As String

    Public Property CreateDate() As Nullable(Of Date)

    Public Property StartAddress() As String

    Public Property EndAddress() As String

    Public Property DriverTIN() As String

    Public Property DriverName() As String

    Public Property TransportCost() As Decimal

    Public Property ReceptionInfo() As String

    Public Property ReceiverInfo() As String

    Public Property DeliveryDate() As Nullable(Of Date)

    Public Property Status() As Integer

    Public Property ActivateDate() As Nullable(Of Date)

    Public Property CarNumber() As String

    Public Property WayBillNumber() As String

    Public Property CloseDate() As Nullable(Of Date)

    Public Property BeginDate() As Nullable(Of Date)

    Public Property InvoiceId() As Integer

    Public Property IsConfirmed() As Boolean

    Public Property ConfirmationDate() As Nullable(Of Date)

    ''' <summary>
    ''' Holds the value already swapped by InnerLoad, not the service's own payer value.
    ''' </summary>
    Public Property TransportCostPayer() As String

    Public Property TransportType() As String

    Public Property TransportText() As String

    Public Property Comment() As String

    Public Property BuyerTIN() As String

    Public Property BuyerName() As String

    Public Property SellerTIN() As String

    Public Property SellerName() As String

    Public Property Goods() As System.Collections.Generic.List(Of RSWayBillGoodsRow)

End Class
