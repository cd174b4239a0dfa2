' Builds outgoing waybill and e-invoice objects from the program's sale invoice and stock move
' documents. The public waybill methods either create a new WayBill (Id 0, status 1 or 2) or
' update a loaded one in place. Each first copies header fields through a private Inner routine,
' then builds goods with a GetNewGoodsList routine that merges rows sharing a code. Corrections
' flag every existing good with status -1 and append freshly built goods. All paths read shared
' state from myBOS: company tax code and name, naming and coding options, the national currency
' code, and the material, service and unit caches.
Imports System.Collections.Generic
Imports System.Drawing

Imports QuataVik.Core
Imports QuataVik.Core.GE
Imports QuataVik.Core.GE.eWayBills

Partial Public Class CommonServices
    Inherits QuataVik.Core.CommonServicesBase

    ''' <summary>
    ''' Creates a fresh waybill for a sale invoice. Id 0 marks it as new, and IsAlsoClose picks
    ''' status 2 instead of 1. Header fields are copied before the goods list is built, and the
    ''' built list becomes Goods. With IncludeServices False, rows whose ItemType is "2" are
    ''' dropped.
    ''' </summary>
    Public Function SerializeOneWayBill(ByVal Doc As MTInvoiceRetailGE, ByVal IsAlsoClose As Boolean, Optional ByVal IncludeServices As Boolean = False) As QuataVik.Core.GE.eWayBills.WayBill

        Dim result As New QuataVik.Core.GE.eWayBills.WayBill
        With result
            .Status = If(IsAlsoClose, 2, 1)
            .Id = 0
        End With

        ' The header copy can write to Doc.BuyerTaxCode, so the caller's document may change as a
        ' side effect.
        InnerSerializeOneWayBill(result, Doc)

        result.Goods = GetNewGoodsListForWayBill(Doc, IncludeServices)

        Return result
    End Function

    ''' <summary>
    ''' Updates an already loaded waybill in place from the document's current state. Header fields
    ''' guarded by blank checks (buyer, driver, type, transport type, cost payer) keep their earlier
    ''' values when the document field is now blank. Existing goods are not removed: each is flagged
    ''' with status -1, and the rebuilt goods, each with Id 0 and status 1, are appended after them.
    ''' The list then holds old and new entries side by side.
    ''' </summary>
    Public Sub CorrectWayBill(ByVal eWayBill As QuataVik.Core.GE.eWayBills.WayBill, ByVal Doc As MTInvoiceRetailGE, Optional ByVal IncludeServices As Boolean = False)


        InnerSerializeOneWayBill(eWayBill, Doc)

        Dim eGoodsForDelete As List(Of QuataVik.Core.GE.eWayBills.Good)
        ' The -1 flag must be set before the new goods are appended; reversing the order would
        ' flag the new goods too.
        For Each eGood As Good In eWayBill.Goods
            eGood.Status = -1
        Next

        ' The list holds the freshly built goods that are appended next, each with status 1.
        eGoodsForDelete = GetNewGoodsListForWayBill(Doc, IncludeServices)

        For Each eGood As Good In eGoodsForDelete
            eWayBill.Goods.Add(eGood)
        Next

    End Sub

    ''' <summary>
    ''' Copies header fields from a sale invoice onto a waybill, and serves both the create and the
    ''' correct paths. For ShippingType "1" with a blank buyer tax code, it writes the company tax
    ''' code back into Doc.BuyerTaxCode. The buyer block below then picks that code up. CShort
    ''' throws when ShippingType or TransportType holds non-numeric text.
    ''' </summary>
    Private Sub InnerSerializeOneWayBill(ByVal eWayBill As QuataVik.Core.GE.eWayBills.WayBill, ByVal Doc As MTInvoiceRetailGE)

        With eWayBill
            If Not String.IsNullOrWhiteSpace(Doc.ShippingType) Then
                ' ShippingType is stored as text, and a non-blank value becomes the numeric
                ' waybill type; for example "3" becomes 3.
                .Type = CShort(Doc.ShippingType)

                ' This must come before the buyer block below, which fills buyer fields only when
                ' a tax code is present.
                If String.IsNullOrWhiteSpace(Doc.BuyerTaxCode) AndAlso (Doc.ShippingType = "1") Then
                    Doc.BuyerTaxCode = myBOS.Params.TaxCode
                End If

            End If
            If Not String.IsNullOrWhiteSpace(Doc.BuyerTaxCode) Then
                .BuyerTIN = Doc.BuyerTaxCode
                .BuyerName = Doc.BuyerName
                ' CheckBuyerTIN is the inverse of the foreign flag, so a domestic buyer gets True.
                .CheckBuyerTIN = Not Doc.BuyerForeign
            End If

            .StartAddress = Doc.ShippingAddressStart

            ' For shipping type "3" the end address is left untouched, so a corrected waybill
            ' keeps its earlier end address.
            If Not Doc.ShippingType = "3" Then
                .EndAddress = Doc.ShippingAddressEnd
            End If

            If Not String.IsNullOrWhiteSpace(Doc.DriverID) Then
                .DriverTIN = Doc.DriverID
                .DriverName = Doc.DriverPerson
                .CheckDriverTIN = Not Doc.DriverForeign
            End If

            .CarNumber = Doc.CarNumber

            If Not String.IsNullOrWhiteSpace(Doc.TransportType) Then
                .TransportType = CShort(Doc.TransportType)
                ' Only transport type 4 carries free text; for other types TransportText is not
                ' assigned here.
                If .TransportType = 4 Then
                    .TransportText = Doc.TransportOtherCaption
                End If
            End If

            ' Cost, reception, receiver and comment are copied unconditionally, so blank or zero
            ' document values overwrite earlier ones on correction.
            .TransportCost = Doc.ShippingCostsSumm

            If Not String.IsNullOrWhiteSpace(Doc.ShippingCostsType) Then
                ' ShippingCostsType "1" maps to payer 2, and any other non-blank value maps to 1.
                ' A blank value leaves the payer as it was.
                .TransportCostPayer = If(Doc.ShippingCostsType = "1", 2, 1)
            End If

            .ReceptionInfo = Doc.SubmittPerson
            .ReceiverInfo = Doc.ReceiverPerson

            .Comment = Doc.Comment
        End With

    End Sub

    ''' <summary>
    ''' Builds a waybill for a stock move. Type and TransportCostPayer are fixed at 1 rather than
    ''' read from the document. Status follows IsAlsoClose as for invoices: 2 when closing,
    ''' otherwise 1. Goods come from the move rows with quantities only; no price, amount or VAT
    ''' type is set.
    ''' </summary>
    Public Function SerializeOneWayBillForMTMove(ByVal Doc As MTMoveGE, ByVal IsAlsoClose As Boolean) As QuataVik.Core.GE.eWayBills.WayBill
        Dim result As New QuataVik.Core.GE.eWayBills.WayBill
        With result
            .Status = If(IsAlsoClose, 2, 1)
            .Id = 0
            .Type = 1
            .TransportCostPayer = 1
        End With

        InnerSerializeOneWayBillForMTMove(result, Doc)

        result.Goods = GetNewGoodsListForMTMoveWayBill(Doc)

        Return result
    End Function

    ''' <summary>
    ''' Follows the same in-place pattern as CorrectWayBill: rewrite the header, flag every existing
    ''' good with status -1, then append the rebuilt goods. Type and TransportCostPayer are not
    ''' touched here, so they keep the values the loaded waybill already had.
    ''' </summary>
    Public Sub CorrectWayBillForMTMove(ByVal eWayBill As QuataVik.Core.GE.eWayBills.WayBill, ByVal Doc As MTMoveGE)


        InnerSerializeOneWayBillForMTMove(eWayBill, Doc)

        Dim eGoodsForDelete As List(Of QuataVik.Core.GE.eWayBills.Good)
        For Each eGood As Good In eWayBill.Goods
            eGood.Status = -1
        Next

        eGoodsForDelete = GetNewGoodsListForMTMoveWayBill(Doc)

        For Each eGood As Good In eGoodsForDelete
            eWayBill.Goods.Add(eGood)
        Next

    End Sub

    ''' <summary>
    ''' When a driver ID is present, the company's own tax code goes into BuyerTIN with checking on,
    ''' alongside the driver fields. Without a driver ID, neither buyer nor driver fields are
    ''' written. Unlike the invoice path, EndAddress is always copied, and there is no shipping type
    ''' or cost payer logic.
    ''' </summary>
    Private Sub InnerSerializeOneWayBillForMTMove(ByVal eWayBill As QuataVik.Core.GE.eWayBills.WayBill, ByVal Doc As MTMoveGE)
        With eWayBill
            .StartAddress = Doc.ShippingAddressStart
            .EndAddress = Doc.ShippingAddressEnd

            If Not String.IsNullOrWhiteSpace(Doc.DriverID) Then
                .BuyerTIN = myBOS.Params.TaxCode
                .CheckBuyerTIN = True

                .DriverTIN = Doc.DriverID
                .DriverName = Doc.DriverPerson
                .CheckDriverTIN = Not Doc.DriverForeign
            End If

            .CarNumber = Doc.CarNumber

            If Not String.IsNullOrWhiteSpace(Doc.TransportType) Then
                .TransportType = CShort(Doc.TransportType)
                If .TransportType = 4 Then
                    .TransportText = Doc.TransportOtherCaption
                End If
            End If

            .TransportCost = Doc.ShippingCostsSumm

            .ReceptionInfo = Doc.SubmittPerson
            .ReceiverInfo = Doc.ReceiverPerson

            .Comment = Doc.Comment
        End With
    End Sub

    ''' <summary>
    ''' Turns invoice specification rows into waybill goods, one Good per distinct ItemCode. The
    ''' first row with a code creates the Good and decides its name, price, VAT type, barcode and
    ''' unit. Later rows with that code only add their Quantity and recompute Amount from the stored
    ''' Price. For example, rows with code A, quantity 2 and quantity 3, at price 5, give one Good
    ''' with quantity 5 and Amount 25.00.
    ''' </summary>
    Private Function GetNewGoodsListForWayBill(ByVal MTInvoiceDoc As MTInvoiceGE, ByVal IncludeServices As Boolean) As List(Of QuataVik.Core.GE.eWayBills.Good)
        Dim result As New List(Of Good)
        For Each MTInvoiceRow As MTInvoiceRetail.MTInvoiceSpecificationRow In MTInvoiceDoc.MTList
            ' Rows of ItemType "2" are skipped unless IncludeServices is True.
            If (MTInvoiceRow.ItemType = "2") AndAlso (IncludeServices = False) Then Continue For

            Dim newGoodRow As Good = Nothing
            ' Linear search over the goods built so far, so the cost grows with the number of
            ' distinct codes.
            newGoodRow = result.Find(Function(tmpGoodRow As Good) (tmpGoodRow.Code = MTInvoiceRow.ItemCode))
            If newGoodRow Is Nothing Then
                newGoodRow = New Good
                newGoodRow.Id = 0
                newGoodRow.Code = MTInvoiceRow.ItemCode
                ' The full name is used only for ItemType "1" rows when RSGEExportAsMaterialNames
                ' is "2"; every other row uses ItemName.
                If (MTInvoiceRow.ItemType = "1") AndAlso (myBOS.Params.RSGEExportAsMaterialNames = "2") Then
                    newGoodRow.Name = MTInvoiceRow.FullName
                Else
                    newGoodRow.Name = MTInvoiceRow.ItemName
                End If

                newGoodRow.Quantity = MTInvoiceRow.Quantity
                ' For ShippingType "1" no price or amount is set here, so both keep the Good's
                ' defaults.
                If MTInvoiceDoc.ShippingType <> "1" Then
                    If (MTInvoiceDoc.CurrCode = myBOS.NCC) Then
                        newGoodRow.Price = MTInvoiceRow.Price
                        newGoodRow.Amount = MTInvoiceRow.Summa
                    Else
                        ' Foreign currency is converted as Price × rate ÷ base and rounded to 4
                        ' places. Amount is then recomputed from that price rather than taken from
                        ' Summa. For example, price 10 at rate 2.7, base 1, gives 27.0000, and
                        ' quantity 3 gives an amount of 81.00.
                        newGoodRow.Price = (MTInvoiceRow.Price * MTInvoiceDoc.CurrExChngRate / MTInvoiceDoc.CurrExChngBase).RoundAs(4)
                        newGoodRow.Amount = (newGoodRow.Price * newGoodRow.Quantity).RoundAs(2)
                    End If
                End If

                newGoodRow.ExciseId = 0

                ' The document's VAT type decides first: "4" gives 1 and "3" gives 2. Otherwise
                ' the row's VAT flag decides, with True giving 0 and False giving 2.
                newGoodRow.VATType = If(MTInvoiceDoc.VATType = "4", 1, If(MTInvoiceDoc.VATType = "3", 2, If(MTInvoiceRow.VAT, 0, 2)))
                newGoodRow.Status = 1

                Dim tmpQntUnitRow As Directories.QntUnitsRow = Nothing
                If MTInvoiceRow.ItemType = "1" Then
                    Dim tmpMaterialCacheRow As Directories.MaterialsCacheRow = myBOS.Cache.Materials.GetMaterialByID(MTInvoiceRow.MTID, True)
                    If tmpMaterialCacheRow IsNot Nothing Then
                        ' The material code is sent as barcode when RSGEExportAsMaterialCodes is
                        ' "1" or the material has no barcode; otherwise the real barcode is sent.
                        ' If the cache lookup returns nothing, barcode and unit stay unset for
                        ' this good.
                        If (myBOS.Params.RSGEExportAsMaterialCodes = "1") OrElse String.IsNullOrWhiteSpace(tmpMaterialCacheRow.BarCode) Then
                            newGoodRow.BarCode = tmpMaterialCacheRow.MTCode
                        Else
                            newGoodRow.BarCode = tmpMaterialCacheRow.BarCode
                        End If

                        tmpQntUnitRow = myBOS.Cache.QntUnits.GetQntUnitByCode(tmpMaterialCacheRow.Unit, True)
                        ' A unit row with UnitID 0 counts as missing. The good then falls back to
                        ' the shared other-unit id, with the row's unit brief as its text.
                        If (tmpQntUnitRow IsNot Nothing) AndAlso (tmpQntUnitRow.UnitID <> 0) Then
                            newGoodRow.UnitId = tmpQntUnitRow.UnitID
                            newGoodRow.UnitText = tmpQntUnitRow.Caption
                        Else
                            newGoodRow.UnitId = QuataVik.Core.GE.Common.GEConst.gOtherUnitID
                            newGoodRow.UnitText = MTInvoiceRow.UnitBrief
                        End If
                    End If
                ElseIf MTInvoiceRow.ItemType = "2" Then
                    ' Service rows follow the same barcode and unit rules as materials, using the
                    ' service cache and ServCode.
                    Dim tmpServiceCacheRow As Directories.ServicesCacheRow = myBOS.Cache.Services.GetServiceByID(MTInvoiceRow.ServID, True)
                    If tmpServiceCacheRow IsNot Nothing Then
                        If (myBOS.Params.RSGEExportAsMaterialCodes = "1") OrElse String.IsNullOrWhiteSpace(tmpServiceCacheRow.BarCode) Then
                            newGoodRow.BarCode = tmpServiceCacheRow.ServCode
                        Else
                            newGoodRow.BarCode = tmpServiceCacheRow.BarCode
                        End If

                        tmpQntUnitRow = myBOS.Cache.QntUnits.GetQntUnitByCode(tmpServiceCacheRow.Unit, True)
                        If (tmpQntUnitRow IsNot Nothing) AndAlso (tmpQntUnitRow.UnitID <> 0) Then
                            newGoodRow.UnitId = tmpQntUnitRow.UnitID
                            newGoodRow.UnitText = tmpQntUnitRow.Caption
                        Else
                            newGoodRow.UnitId = QuataVik.Core.GE.Common.GEConst.gOtherUnitID
                            newGoodRow.UnitText = MTInvoiceRow.UnitBrief
                        End If
                    End If
                Else
                    ' Rows that are neither material nor service carry InvNumCode as barcode.
                    ' Their unit is found by comparing the row's trimmed unit brief with each
                    ' cached unit's brief. The first match wins and its code is looked up; with no
                    ' match, the other-unit fallback applies.
                    newGoodRow.BarCode = MTInvoiceRow.InvNumCode
                    Dim QntUnitsDict As Dictionary(Of String, String) = myBOS.Cache.QntUnits.GetCodeBriefDictionary()
                    For Each kvp As KeyValuePair(Of String, String) In QntUnitsDict
                        If kvp.Value.Trim = MTInvoiceRow.UnitBrief.Trim Then
                            tmpQntUnitRow = myBOS.Cache.QntUnits.GetQntUnitByCode(kvp.Key, True)
                            Exit For
                        End If
                    Next

                    If (tmpQntUnitRow IsNot Nothing) AndAlso (tmpQntUnitRow.UnitID <> 0) Then
                        newGoodRow.UnitId = tmpQntUnitRow.UnitID
                        newGoodRow.UnitText = tmpQntUnitRow.Caption
                    Else
                        newGoodRow.UnitId = QuataVik.Core.GE.Common.GEConst.gOtherUnitID
                        newGoodRow.UnitText = MTInvoiceRow.UnitBrief
                    End If
                End If

                result.Add(newGoodRow)

            Else
                ' Merged rows reuse the first row's Price. In the national-currency case, Amount
                ' becomes Price × total quantity rather than the sum of the Summa values. With
                ' ShippingType "1" Price was never set, so Amount is computed from the default
                ' price.
                newGoodRow.Quantity += MTInvoiceRow.Quantity
                newGoodRow.Amount = (newGoodRow.Price * newGoodRow.Quantity).RoundAs(2)
            End If

        Next

        Return result
    End Function

    ''' <summary>
    ''' Applies the same goods-building rules as the overload above to the retail invoice type that
    ''' SerializeOneWayBill and CorrectWayBill pass in. Keep both in step when changing either.
    ''' </summary>
    Private Function GetNewGoodsListForWayBill(ByVal MTInvoiceRetailDoc As MTInvoiceRetailGE, ByVal IncludeServices As Boolean) As List(Of QuataVik.Core.GE.eWayBills.Good)
        Dim result As New List(Of Good)
        For Each MTInvoiceRetailRow As MTInvoiceRetail.MTInvoiceSpecificationRow In MTInvoiceRetailDoc.MTList
            If (MTInvoiceRetailRow.ItemType = "2") AndAlso (IncludeServices = False) Then Continue For

            Dim newGoodRow As Good = Nothing
            newGoodRow = result.Find(Function(tmpGoodRow As Good) (tmpGoodRow.Code = MTInvoiceRetailRow.ItemCode))
            If newGoodRow Is Nothing Then
                newGoodRow = New Good
                newGoodRow.Id = 0
                newGoodRow.Code = MTInvoiceRetailRow.ItemCode
                If (MTInvoiceRetailRow.ItemType = "1") AndAlso (myBOS.Params.RSGEExportAsMaterialNames = "2") Then
                    newGoodRow.Name = MTInvoiceRetailRow.FullName
                Else
                    newGoodRow.Name = MTInvoiceRetailRow.ItemName
                End If

                newGoodRow.Quantity = MTInvoiceRetailRow.Quantity
                If MTInvoiceRetailDoc.ShippingType <> "1" Then
                    If (MTInvoiceRetailDoc.CurrCode = myBOS.NCC) Then
                        newGoodRow.Price = MTInvoiceRetailRow.Price
                        newGoodRow.Amount = MTInvoiceRetailRow.Summa
                    Else
                        ' Example: price 150 at rate 270, base 100, gives 405.0000, and quantity 2
                        ' gives 810.00.
                        newGoodRow.Price = (MTInvoiceRetailRow.Price * MTInvoiceRetailDoc.CurrExChngRate / MTInvoiceRetailDoc.CurrExChngBase).RoundAs(4)
                        newGoodRow.Amount = (newGoodRow.Price * newGoodRow.Quantity).RoundAs(2)
                    End If
                End If

                newGoodRow.ExciseId = 0

                ' Uses the same document-first VAT mapping as the other invoice overload.
                newGoodRow.VATType = If(MTInvoiceRetailDoc.VATType = "4", 1, If(MTInvoiceRetailDoc.VATType = "3", 2, If(MTInvoiceRetailRow.VAT, 0, 2)))
                newGoodRow.Status = 1

                Dim tmpQntUnitRow As Directories.QntUnitsRow = Nothing
                If MTInvoiceRetailRow.ItemType = "1" Then
                    Dim tmpMaterialCacheRow As Directories.MaterialsCacheRow = myBOS.Cache.Materials.GetMaterialByID(MTInvoiceRetailRow.MTID, True)
                    If tmpMaterialCacheRow IsNot Nothing Then
                        If (myBOS.Params.RSGEExportAsMaterialCodes = "1") OrElse String.IsNullOrWhiteSpace(tmpMaterialCacheRow.BarCode) Then
                            newGoodRow.BarCode = tmpMaterialCacheRow.MTCode
                        Else
                            newGoodRow.BarCode = tmpMaterialCacheRow.BarCode
                        End If

                        tmpQntUnitRow = myBOS.Cache.QntUnits.GetQntUnitByCode(tmpMaterialCacheRow.Unit, True)
                        If (tmpQntUnitRow IsNot Nothing) AndAlso (tmpQntUnitRow.UnitID <> 0) Then
                            newGoodRow.UnitId = tmpQntUnitRow.UnitID
                            newGoodRow.UnitText = tmpQntUnitRow.Caption
                        Else
                            newGoodRow.UnitId = QuataVik.Core.GE.Common.GEConst.gOtherUnitID
                            newGoodRow.UnitText = MTInvoiceRetailRow.UnitBrief
                        End If
                    End If
                ElseIf MTInvoiceRetailRow.ItemType = "2" Then
                    Dim tmpServiceCacheRow As Directories.ServicesCacheRow = myBOS.Cache.Services.GetServiceByID(MTInvoiceRetailRow.ServID, True)
                    If tmpServiceCacheRow IsNot Nothing Then
                        If (myBOS.Params.RSGEExportAsMaterialCodes = "1") OrElse String.IsNullOrWhiteSpace(tmpServiceCacheRow.BarCode) Then
                            newGoodRow.BarCode = tmpServiceCacheRow.ServCode
                        Else
                            newGoodRow.BarCode = tmpServiceCacheRow.BarCode
                        End If

                        tmpQntUnitRow = myBOS.Cache.QntUnits.GetQntUnitByCode(tmpServiceCacheRow.Unit, True)
                        If (tmpQntUnitRow IsNot Nothing) AndAlso (tmpQntUnitRow.UnitID <> 0) Then
                            newGoodRow.UnitId = tmpQntUnitRow.UnitID
                            newGoodRow.UnitText = tmpQntUnitRow.Caption
                        Else
                            newGoodRow.UnitId = QuataVik.Core.GE.Common.GEConst.gOtherUnitID
                            newGoodRow.UnitText = MTInvoiceRetailRow.UnitBrief
                        End If
                    End If
                Else
                    newGoodRow.BarCode = MTInvoiceRetailRow.InvNumCode
                    Dim QntUnitsDict As Dictionary(Of String, String) = myBOS.Cache.QntUnits.GetCodeBriefDictionary()
                    For Each kvp As KeyValuePair(Of String, String) In QntUnitsDict
                        If kvp.Value.Trim = MTInvoiceRetailRow.UnitBrief.Trim Then
                            tmpQntUnitRow = myBOS.Cache.QntUnits.GetQntUnitByCode(kvp.Key, True)
                            Exit For
                        End If
                    Next

                    If (tmpQntUnitRow IsNot Nothing) AndAlso (tmpQntUnitRow.UnitID <> 0) Then
                        newGoodRow.UnitId = tmpQntUnitRow.UnitID
                        newGoodRow.UnitText = tmpQntUnitRow.Caption
                    Else
                        newGoodRow.UnitId = QuataVik.Core.GE.Common.GEConst.gOtherUnitID
                        newGoodRow.UnitText = MTInvoiceRetailRow.UnitBrief
                    End If
                End If

                result.Add(newGoodRow)

            Else
                ' As in the other overload, the merged Amount is recomputed from the first row's
                ' Price, not summed from Summa.
                newGoodRow.Quantity += MTInvoiceRetailRow.Quantity
                newGoodRow.Amount = (newGoodRow.Price * newGoodRow.Quantity).RoundAs(2)
            End If

        Next

        Return result
    End Function

    ''' <summary>
    ''' Builds waybill goods for a stock move, one Good per distinct MTCode; repeated codes only add
    ''' quantity. Every row is treated as a material: the cache lookup by MTID supplies barcode and
    ''' unit. A missing cache row leaves the barcode unset and sends the other-unit id with the
    ''' row's unit brief. No price, amount, VAT type or excise value is set.
    ''' </summary>
    Private Function GetNewGoodsListForMTMoveWayBill(ByVal MTMoveDoc As MTMoveGE) As List(Of QuataVik.Core.GE.eWayBills.Good)
        Dim result As New List(Of Good)
        Dim newGoodRow As Good
        Dim MaterialCacheRow As Directories.MaterialsCacheRow
        Dim QntUnitRow As Directories.QntUnitsRow
        For Each MTMoveRow As MTMove.MTMoveSpecificationRow In MTMoveDoc.MTList
            newGoodRow = result.Find(Function(goodRow As Good) (goodRow.Code = MTMoveRow.MTCode))

            If newGoodRow Is Nothing Then
                newGoodRow = New Good
                newGoodRow.Id = 0

                MaterialCacheRow = myBOS.Cache.Materials.GetMaterialByID(MTMoveRow.MTID, True)
                newGoodRow.Code = MTMoveRow.MTCode
                ' Unlike the invoice builders, the full-name option applies to every move row,
                ' with no item type check.
                If (myBOS.Params.RSGEExportAsMaterialNames = "2") Then
                    newGoodRow.Name = MTMoveRow.FullName
                Else
                    newGoodRow.Name = MTMoveRow.MTName
                End If

                newGoodRow.Quantity = MTMoveRow.Quantity

                newGoodRow.Status = 1

                ' The reset is needed because QntUnitRow is declared outside the loop. Without it,
                ' a row whose material is missing from the cache would inherit the previous row's
                ' unit.
                QntUnitRow = Nothing
                If MaterialCacheRow IsNot Nothing Then
                    QntUnitRow = myBOS.Cache.QntUnits.GetQntUnitByCode(MaterialCacheRow.Unit, True)

                    If (myBOS.Params.RSGEExportAsMaterialCodes = "1") OrElse String.IsNullOrWhiteSpace(MaterialCacheRow.BarCode) Then
                        newGoodRow.BarCode = MaterialCacheRow.MTCode
                    Else
                        newGoodRow.BarCode = MaterialCacheRow.BarCode
                    End If
                End If


                If (QntUnitRow IsNot Nothing) AndAlso (QntUnitRow.UnitID <> 0) Then
                    newGoodRow.UnitId = QntUnitRow.UnitID
                    newGoodRow.UnitText = QntUnitRow.Caption
                Else
                    newGoodRow.UnitId = QuataVik.Core.GE.Common.GEConst.gOtherUnitID
                    newGoodRow.UnitText = MTMoveRow.UnitBrief
                End If

                result.Add(newGoodRow)

            Else
                newGoodRow.Quantity += MTMoveRow.Quantity
            End If
        Next

        Return result
    End Function


#Region "E-Invoicing"
    ''' <summary>
    ''' Builds a new e-invoice with status 0 and Id 0 from a retail invoice. The buyer comes from
    ''' the document, the seller name and tax code from company params, and the operation date from
    ''' DocDate. CorrectionID is set to 0, and CorrectionType is passed through as given. The
    ''' optional flags decide which specification rows become goods.
    ''' </summary>
    Public Function SerializeOneInvoice(ByVal Doc As MTInvoiceRetail, Optional ByVal IsAlsoAddMaterialsRows As Boolean = False, Optional ByVal InludeServices As Boolean = True, Optional ByVal CorrectionType As Integer = 0) As eInvoicing.Invoce
        Dim result As New eInvoicing.Invoce With {.Status = 0, .Id = 0}
        With result
            .BuyerTIN = Doc.BuyerTaxCode
            .BuyerName = Doc.BuyerName
            .SellerName = myBOS.CoreParams.CompanyName
            .SellerTIN = myBOS.Params.TaxCode
            .OperationDate = Doc.DocDate

            .Goods = GetNewGoodsListForInvoice(Doc, IsAlsoAddMaterialsRows, InludeServices)

            .CorrectionID = 0
            .CorrectionType = CorrectionType
        End With

        Return result
    End Function

    ''' <summary>
    ''' Unlike the waybill builders, rows are not merged by code: each qualifying row yields its own
    ''' Good. A row qualifies when it is a service and IncludeServices is True. When
    ''' IsAlsoAddMaterialsRows is True, every row qualifies, which brings in services even with
    ''' IncludeServices False.
    ''' </summary>
    Private Function GetNewGoodsListForInvoice(ByVal MTInvoiceDoc As MTInvoiceRetail, ByVal IsAlsoAddMaterialsRows As Boolean, ByVal IncludeServices As Boolean) As List(Of eInvoicing.Good)
        Dim result As New List(Of eInvoicing.Good)
        Dim newGoodRow As eInvoicing.Good
        Dim MaterialCacheRow As Directories.MaterialsCacheRow
        Dim QntUnitRow As Directories.QntUnitsRow
        For Each MTInvoiceRow As MTInvoiceRetail.MTInvoiceSpecificationRow In MTInvoiceDoc.MTList
            If ((MTInvoiceRow.ItemType = "2") AndAlso (IncludeServices)) OrElse (IsAlsoAddMaterialsRows) Then
                newGoodRow = New eInvoicing.Good
                newGoodRow.Id = 0
                If (MTInvoiceRow.ItemType = "1") AndAlso (myBOS.Params.RSGEExportAsMaterialNames = "2") Then
                    newGoodRow.Name = MTInvoiceRow.FullName
                Else
                    newGoodRow.Name = MTInvoiceRow.ItemName
                End If
                newGoodRow.Quantity = MTInvoiceRow.Quantity
                If MTInvoiceDoc.CurrCode = myBOS.NCC Then
                    newGoodRow.Amount = MTInvoiceRow.Summa
                Else
                    ' Here the row total Summa is converted directly and rounded to 2 places,
                    ' rather than the price. For example, Summa 100 at rate 270, base 100, gives
                    ' 270.00.
                    newGoodRow.Amount = (MTInvoiceRow.Summa * MTInvoiceDoc.CurrExChngRate / MTInvoiceDoc.CurrExChngBase).RoundAs(2)
                End If
                newGoodRow.ExciseId = 0

                ' -1 is the default VAT amount. It stays for VAT types other than "1", "2" and
                ' "4", and for types "1" and "2" when the amount is 0 or the row's VAT flag is
                ' False. Types "1" and "2" otherwise compute the amount through
                ' CalcVATAmountByType with the type code and 2, and type "4" forces 0.
                newGoodRow.VATAmount = -1
                If (MTInvoiceDoc.VATType = "1") OrElse (MTInvoiceDoc.VATType = "2") Then
                    If ((newGoodRow.Amount <> 0) AndAlso (MTInvoiceRow.VAT = True)) Then
                        newGoodRow.VATAmount = CalcVATAmountByType(newGoodRow.Amount, MTInvoiceDoc.VATType, 2)
                    End If
                ElseIf MTInvoiceDoc.VATType = "4" Then
                    newGoodRow.VATAmount = 0
                End If

                ' Services get a fixed unit caption. Material rows get a unit only when
                ' IsAlsoAddMaterialsRows is set, using the cached unit caption or else the row's
                ' unit brief. Rows of any other item type get no Unit.
                If MTInvoiceRow.ItemType = "2" Then
                    newGoodRow.Unit = "მომსახურება"
                ElseIf (IsAlsoAddMaterialsRows) AndAlso (MTInvoiceRow.ItemType = "1") Then
                    ' QntUnitRow is reset for each row since it lives outside the loop. A cache
                    ' miss leaves it Nothing, so the unit falls back to UnitBrief.
                    QntUnitRow = Nothing
                    MaterialCacheRow = myBOS.Cache.Materials.GetMaterialByID(MTInvoiceRow.MTID, True)
                    If MaterialCacheRow IsNot Nothing Then QntUnitRow = myBOS.Cache.QntUnits.GetQntUnitByCode(MaterialCacheRow.Unit, True)

                    If (QntUnitRow IsNot Nothing) AndAlso (QntUnitRow.UnitID <> 0) Then
                        newGoodRow.Unit = QntUnitRow.Caption
                    Else
                        newGoodRow.Unit = MTInvoiceRow.UnitBrief
                    End If
                End If

                result.Add(newGoodRow)
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Builds a new e-invoice header from a unit invoice document but takes its goods ready-made
    ''' from the caller. Goods receives the same list instance, so the caller's later changes to
    ''' that list show up in the invoice. Unlike SerializeOneInvoice, no correction fields are set
    ''' here.
    ''' </summary>
    Public Function SerializeOneInvoiceUnitGE(ByVal Doc As MTInvoiceUnitGE, ByVal Goods As List(Of eInvoicing.Good)) As eInvoicing.Invoce
        Dim result As New eInvoicing.Invoce With {.Status = 0, .Id = 0}
        With result
            .BuyerTIN = Doc.BuyerTaxCode
            .BuyerName = Doc.BuyerName
            .SellerName = myBOS.CoreParams.CompanyName
            .SellerTIN = myBOS.Params.TaxCode
            .OperationDate = Doc.DocDate

            .Goods = Goods
        End With

        Return result
    End Function

#End Region

End Class
