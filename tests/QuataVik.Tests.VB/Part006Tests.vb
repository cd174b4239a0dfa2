Imports System.IO
Imports QuataVik.b2b
Imports Xunit

Public Class Part006Tests

    ''' <summary>
    ''' Builds a waybill with one goods line and one service line; the round-trip test expects
    ''' totals of 3500 (2500 plus 1000) and VAT of 416.67, since only the flour line carries VAT.
    ''' </summary>
    Private Shared Function MakeWayBill() As WayBill
        Dim wb As New WayBill() With {.Number = "WB-17", .TaxServiceNumber = "TS-0042"}
        wb.CreationDate = #3/5/2024#
        wb.DeliveryDate = #3/7/2024#
        wb.Supplier.ActorId = 11
        wb.Supplier.TIN = "02512345"
        wb.Supplier.LegalName = "Supplier LLC"
        wb.Buyer.ActorId = 22
        wb.Buyer.LegalName = "Buyer CJSC"
        wb.Lines.Add(New WayBillLine() With {.Name = "Flour", .Code = "F1", .Unit = "kg", .QTY = 10, .Price = 250, .AmountWithoutDiscount = 2500, .Amount = 2500, .VAT = 416.67D})
        wb.Lines.Add(New WayBillLine() With {.Name = "Delivery", .IsService = True, .QTY = 1, .Price = 1000, .AmountWithoutDiscount = 1000, .Amount = 1000})
        wb.RecalulateTotals()
        Return wb
    End Function

    ''' <summary>
    ''' One line of 4 at 500 gives the 2000 total checked after parsing; the buyer's AdditionalData
    ''' is what the test later reads back through Comment().
    ''' </summary>
    Private Shared Function MakePurchaseOrder() As PurchaseOrder
        Dim po As New PurchaseOrder() With {.Number = "PO-3"}
        po.CreationDate = #3/1/2024#
        po.Buyer.ActorId = 22
        po.Buyer.AdditionalData = "Call before delivery"
        po.Supplier.ActorId = 11
        po.Lines.Add(New POLine() With {.Name = "Sugar", .Code = "S2", .Unit = "kg", .QTY = 4, .Price = 500, .Amount = 2000})
        po.RecalulateTotals()
        Return po
    End Function

    ' The manager's job: a collection of two documents saved to an XML file reads back the same.
    <Fact>
    Public Sub SaveToFile_ThenParseFile_GivesBackBothDocuments()
        Dim docs As New b2bDocCollection()
        Dim wb = MakeWayBill()
        Dim po = MakePurchaseOrder()
        docs.Add(wb)
        docs.Add(po)
        ' A new Guid in the name keeps concurrent runs from sharing a file, and the Finally block
        ' deletes it even when an assertion fails.
        Dim fileName = Path.Combine(Path.GetTempPath(), "Part006-" & Guid.NewGuid().ToString() & ".xml")
        Try
            Dim manager As New b2bDocManager()
            manager.SaveToFile(docs, fileName)
            ' Two documents are wrapped in a Documents root, unlike the single-document case
            ' tested below.
            Assert.Contains("<Documents", File.ReadAllText(fileName))

            Dim back = manager.ParseFile(fileName)

            Assert.Equal(2, back.Count)
            ' Assert.IsType both checks the type and returns the cast document, and the indexes
            ' show that parsing keeps the saved order.
            Dim wb2 = Assert.IsType(Of WayBill)(back(0))
            Assert.Equal(wb.Id, wb2.Id)
            Assert.Equal("WB-17", wb2.Number)
            Assert.Equal("TS-0042", wb2.TaxServiceNumber)
            Assert.Equal(#3/5/2024#, wb2.CreationDate)
            Assert.Equal(#3/7/2024#, wb2.DeliveryDate)
            ' Sender and receiver ids are expected to come from the supplier's and buyer's
            ' ActorId, 11 and 22.
            Assert.Equal(11, wb2.SenderId())
            Assert.Equal(22, wb2.ReceiverId())
            Assert.Equal("02512345", wb2.Supplier.TIN)
            Assert.Equal("Buyer CJSC", wb2.Buyer.LegalName)
            Assert.Equal(3500D, wb2.TotalAmount)
            Assert.Equal(416.67D, wb2.TotalVAT)
            Assert.Equal(2, wb2.Lines.Count)
            Assert.Equal("Flour", wb2.Lines(0).Name)
            Assert.Equal(10D, wb2.Lines(0).QTY)
            Assert.Equal(2500D, wb2.Lines(0).Amount)
            Assert.True(wb2.Lines(1).IsService)

            Dim po2 = Assert.IsType(Of PurchaseOrder)(back(1))
            Assert.Equal(po.Id, po2.Id)
            Assert.Equal("PO-3", po2.Number)
            Assert.Equal(#3/1/2024#, po2.CreationDate)
            ' The buyer's AdditionalData is expected back through Comment().
            Assert.Equal("Call before delivery", po2.Comment())
            Assert.Equal(2000D, po2.TotalAmount)
            Assert.Equal("Sugar", Assert.Single(po2.Lines).Name)
            Assert.Equal(4D, po2.Lines(0).QTY)
        Finally
            File.Delete(fileName)
        End Try
    End Sub

    ' A single document is written under its own root, and parsing still hands back a collection.
    <Fact>
    Public Sub SaveToString_OneDocument_UsesItsOwnRootAndParsesIntoACollection()
        Dim docs As New b2bDocCollection()
        docs.Add(MakePurchaseOrder())
        Dim manager As New b2bDocManager()

        Dim xml = manager.SaveToString(docs)
        ' A single document gets no Documents wrapper, yet ParseString still returns a collection
        ' whose Documents holds exactly one entry.
        Assert.DoesNotContain("<Documents", xml)

        Dim back = manager.ParseString(xml)
        Assert.Equal("PO-3", Assert.IsType(Of PurchaseOrder)(Assert.Single(back.Documents)).Number)
    End Sub

    ' An unknown root element is refused with its name and place.
    <Fact>
    Public Sub ParseString_UnknownRoot_ThrowsWithNameAndPosition()
        ' With Language set to 2 the message is expected in English.
        Dim manager As New b2bDocManager() With {.Language = 2}
        Dim ex = Assert.Throws(Of InvalidOperationException)(Function() manager.ParseString("<?xml version=""1.0""?>" & vbLf & "  <Invoice />"))
        ' Position 4 is where the element name starts: two spaces and the opening bracket come
        ' before it on the line after the declaration.
        Assert.Equal("Unknown import element ""Invoice"". Line 2 position 4.", ex.Message)
    End Sub

End Class
