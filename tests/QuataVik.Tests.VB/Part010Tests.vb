Imports System.IO
Imports QuataVik.ECRConnector
Imports QuataVik.ECRConnector.Utilities
Imports Xunit

''' <summary>
''' The ECR jobs against the cash register stand-in (stubs/ECRSimulator) on 127.0.0.1 and a free port.
''' </summary>
Public Class Part010Tests
    Implements IDisposable

    ''' <summary>
    ''' The password the register is created with; Connected uses it by default, so a test passes
    ''' another value only to see the register refuse requests.
    ''' </summary>
    Private Const RegisterPassword As String = "ecr-password"
    ''' <summary>
    ''' xUnit creates a new class instance for each test, so each test gets its own register with
    ''' fresh receipt numbering, and Dispose closes it afterwards.
    ''' </summary>
    Private ReadOnly Register As New Global.ECRSimulator.CashRegister(RegisterPassword)

    ''' <summary>
    ''' Seeds cashier 3 with PIN 4321 and department 1 before any test connects; the cashier's Deps
    ''' holds department 1, which is also the department NewItem uses, so every item sold in these
    ''' tests falls in a department the cashier has.
    ''' </summary>
    Public Sub New()
        Register.Cashiers.Add(New Global.ECRSimulator.Cashier With {.Id = 3, .Name = "Cashier 3", .Pin = "4321", .Deps = {1}})
        Register.Departments.Add(New Global.ECRSimulator.Department With {.Id = 1, .Name = "Shop", .Type = 1})
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Register.Dispose()
    End Sub

    Private Function Connected(Optional password As String = RegisterPassword) As ECR
        Dim ecr As New ECR("127.0.0.1", Register.Port, password)
        ecr.Connect()
        Return ecr
    End Function

    ''' <summary>
    ''' Only quantity, price and name vary between items, so a receipt's total is the sum of qty ×
    ''' price.
    ''' </summary>
    Private Shared Function NewItem(qty As Decimal, price As Decimal, name As String) As Item
        Return New Item With {.dep = 1, .qty = qty, .price = price, .productCode = "001", .productName = name, .unit = "pc"}
    End Function

    <Fact>
    Public Sub GetOperatorsAndDeps_ListsTheRegistersCashiersAndDepartments()
        ' No operator login is made before this call.
        Dim response = Connected().GetOperatorsAndDeps()

        Dim cashier = Assert.Single(response.c)
        Assert.Equal(3, cashier.id)
        Assert.Equal("Cashier 3", cashier.name)
        Assert.Equal({1}, cashier.deps)
        Assert.Equal("Shop", Assert.Single(response.d).name)
    End Sub

    <Fact>
    Public Sub OperatorLogin_OpensASessionThatLogoutCloses()
        Dim ecr = Connected()
        ecr.OperatorLogin(3, "4321")

        Assert.True(ecr.OperatorLogout())
    End Sub

    <Fact>
    Public Sub PrintReceipt_TotalIsTheSumOfTheItems()
        Dim ecr = Connected()
        ecr.OperatorLogin(3, "4321")
        ecr.AddItemToList(NewItem(2, 150, "Bread"))
        ecr.AddItemToList(NewItem(1.5D, 200, "Cheese"))

        ' Nothing as the item list prints the items queued by AddItemToList. The total is 2 × 150
        ' + 1.5 × 200 = 600, paying 700 leaves 100 in change, and the first receipt is numbered 1.
        Dim response = CType(ecr.PrintReceipt(PrintMode.Product, Nothing, 700), PrintReceiptResponse)

        Assert.Equal(600, response.total)
        Assert.Equal(100, response.change)
        Assert.Equal(1, response.rseq)
    End Sub

    <Fact>
    Public Sub PrintReturnReceipt_ReturnsPartOfASoldReceipt()
        Dim ecr = Connected()
        ecr.OperatorLogin(3, "4321")
        ' 2 × 150 + 1 × 300 = 600, paid exactly; crn and rseq of this sale identify it for the
        ' return.
        Dim sold = CType(ecr.PrintReceipt(PrintMode.Product, New List(Of Item) From {NewItem(2, 150, "Bread"), NewItem(1, 300, "Cheese")}, 600), PrintReceiptResponse)
        Dim request = CType(ecr.PrintReturnReceiptRequest(), PrintReturnReceiptRequest)
        request.crn = sold.crn
        request.returnTicketId = sold.rseq
        ' The expected total of 150 is one unit of the first item sold (Bread at 150).
        request.returnItemList = New List(Of ReturnItem) From {New ReturnItem With {.rpid = 0, .quantity = 1}}
        request.cashAmountForReturn = 150

        Dim returned = CType(ecr.PrintReturnReceipt(request), PrintReceiptResponse)

        Assert.Equal(150, returned.total)
        ' The return receipt takes the sequence number that follows the sale.
        Assert.Equal(sold.rseq + 1, returned.rseq)
    End Sub

    <Fact>
    Public Sub PrintReceipt_RefusesAnUnderpaidReceipt()
        Dim ecr = Connected()
        ecr.OperatorLogin(3, "4321")

        ' 100 is paid against 2 × 150 = 300, and the register answers with error code 152.
        Dim ex = Assert.Throws(Of ECRException)(Sub() ecr.PrintReceipt(PrintMode.Product, New List(Of Item) From {NewItem(2, 150, "Bread")}, 100))
        Assert.Equal(152, ex.ErrCode)
    End Sub

    <Fact>
    Public Sub PrintPrePaymentReceipt_TotalIsThePaidAmount()
        Dim ecr = Connected()
        ecr.OperatorLogin(3, "4321")

        ' A prepayment carries no items: its total is the amount paid, so no change is due.
        Dim response = CType(ecr.PrintPrePaymentReceipt(5000), PrintReceiptResponse)

        Assert.Equal(5000, response.total)
        Assert.Equal(0, response.change)
    End Sub

    <Fact>
    Public Sub GetReceipt_ReadsASoldReceiptByNumber_AndRefusesAnUnknownNumber()
        Dim ecr = Connected()
        ecr.OperatorLogin(3, "4321")
        Dim sold = CType(ecr.PrintReceipt(PrintMode.Product, New List(Of Item) From {NewItem(2, 150, "Bread"), NewItem(1, 300, "Cheese")}, 600), PrintReceiptResponse)

        Dim receipt = ecr.GetReceipt(CStr(sold.rseq), sold.crn)

        ' ta is text with two decimals, so 600 reads as "600.00"; the names come back in the order
        ' the items were sold.
        Assert.Equal("600.00", receipt.ta)
        Assert.Equal({"Bread", "Cheese"}, receipt.totals.Select(Function(t) t.gn))
        ' rseq + 1 was never printed in this test, so the register answers with code 174.
        Assert.Equal(174, Assert.Throws(Of ECRException)(Sub() ecr.GetReceipt(CStr(sold.rseq + 1), sold.crn)).ErrCode)
    End Sub

    <Fact>
    Public Sub WrongPassword_RaisesECRException()
        ' Connect itself succeeds with the wrong password; the refusal (101) comes only on the
        ' first request, and again on login.
        Dim ecr = Connected("wrong-password")

        Dim ex = Assert.Throws(Of ECRException)(Sub() ecr.GetOperatorsAndDeps())
        Assert.Equal(101, ex.ErrCode)
        Assert.Equal(101, Assert.Throws(Of ECRException)(Sub() ecr.OperatorLogin(3, "4321")).ErrCode)
    End Sub

    <Fact>
    Public Sub PrintReceipt_RefusesAProductNameOverFiftyCharacters()
        Dim ecr = Connected()
        ecr.OperatorLogin(3, "4321")
        ' 51 characters; AddItemToList accepts the item, and the refusal comes only when the
        ' receipt is printed.
        ecr.AddItemToList(NewItem(1, 100, New String("x"c, 51)))

        Dim ex = Assert.Throws(Of ECRException)(Sub() ecr.PrintReceipt(PrintMode.Product, Nothing, 100))
        Assert.Equal(PRINT_RECEIPT_ERROR_EMPTY_NAME, ex.ErrCode)
    End Sub

    ' An image of ordinary size: its ciphered request is over 32767 bytes, within the two-byte length field.
    <Fact>
    Public Sub SetupHeaderLogo_OfAThirtyKilobyteImage_IsPrintedOnTheNextReceipt()
        ' A unique name keeps concurrent runs apart; the Finally block removes the file even when
        ' an assertion fails.
        Dim image = Path.Combine(Path.GetTempPath(), "Part010-" & Guid.NewGuid().ToString() & ".png")
        ' New Byte(29999) allocates 30000 bytes, the size the paper line reports.
        File.WriteAllBytes(image, New Byte(29999) {})
        Try
            Dim paper As New StringWriter()
            ' Routing the register's printout into a StringWriter lets the test read what was
            ' printed.
            Register.Paper = paper
            Dim ecr = Connected()
            ecr.OperatorLogin(3, "4321")

            ' Uploading the logo prints nothing by itself; the prepayment receipt of 100 is
            ' printed so the logo shows up on paper.
            ecr.setupHeaderLogo(image)
            ecr.PrintPrePaymentReceipt(100)

            Assert.Contains("[logo, 30000 bytes]", paper.ToString())
        Finally
            File.Delete(image)
        End Try
    End Sub
End Class
