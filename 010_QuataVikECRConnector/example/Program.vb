Imports QuataVik.ECRConnector
Imports QuataVik.ECRConnector.Utilities

''' <summary>
''' Does a caller's part with the cash register client ECR, on the register stand-in (stubs/ECRSimulator) started here
''' on 127.0.0.1 and a free port, which prints its documents on the console: logs a cashier in, prints a receipt, a
''' return of one of its items, a prepayment receipt, the last receipt again, gets a receipt by number, puts cash in,
''' prints an X report, sets header and footer and logs out, writing each answer.
''' </summary>
Module Program
    ''' <summary>
    ''' The register and the client are both built with this password.
    ''' </summary>
    Private Const Password As String = "ecr-password"
    ''' <summary>
    ''' This id and the PIN below match the cashier added to the register in Main, so the login
    ''' further down uses that cashier.
    ''' </summary>
    Private Const CashierId As Integer = 3
    Private Const CashierPin As String = "4321"

    Sub Main()
        ' The Using block disposes the register when Main ends, after the logout.
        Using register As New Global.ECRSimulator.CashRegister(Password) With {.Paper = Console.Out}
            ' The cashier is given departments 1 and 2, the two departments added next and the
            ' ones the items below are sold in.
            register.Cashiers.Add(New Global.ECRSimulator.Cashier With {.Id = CashierId, .Name = "Anna", .Pin = CashierPin, .Deps = {1, 2}})
            register.Departments.Add(New Global.ECRSimulator.Department With {.Id = 1, .Name = "Grocery", .Type = 1})
            register.Departments.Add(New Global.ECRSimulator.Department With {.Id = 2, .Name = "Household", .Type = 1})

            ' The port is read from the register after it is constructed, so the client connects
            ' to the port that instance uses.
            Dim ecr As New ECR("127.0.0.1", register.Port, Password)
            ecr.Connect()
            Dim list = ecr.GetOperatorsAndDeps()
            Console.WriteLine("> cashiers: {0}; departments: {1}", String.Join(", ", list.c.Select(Function(c) c.id & " " & c.name)), String.Join(", ", list.d.Select(Function(d) d.id & " " & d.name)))

            ecr.OperatorLogin(CashierId, CashierPin)
            Console.WriteLine("> cashier {0} logged in", CashierId)

            ecr.AddItemToList(NewItem(1, 2, 450, "101", "Bread"))
            ecr.AddItemToList(NewItem(1, 1.5D, 3200, "102", "Cheese"))
            ecr.AddItemToList(NewItem(2, 1, 1800, "201", "Soap"))
            ' The item lines add up to 2 x 450 + 1.5 x 3200 + 1 x 1800 = 7500. The result is cast
            ' to PrintReceiptResponse to read its number, fiscal data, CRN, total and change.
            Dim sold = CType(ecr.PrintReceipt(PrintMode.Product, Nothing, 10000), PrintReceiptResponse)
            Console.WriteLine("> receipt {0}, fiscal {1}, CRN {2}: total {3}, change {4}", sold.rseq, sold.fiscal, sold.crn, sold.total, sold.change)
            ' The item list is cleared once the receipt has printed.
            ecr.ClearList()

            ' The return request is filled from the sale's CRN and receipt number, so it refers to
            ' that receipt.
            Dim request = CType(ecr.PrintReturnReceiptRequest(), PrintReturnReceiptRequest)
            request.crn = sold.crn
            request.returnTicketId = sold.rseq
            request.returnItemList = New List(Of ReturnItem) From {New ReturnItem With {.rpid = 2, .quantity = 1}}
            Dim returned = CType(ecr.PrintReturnReceipt(request), PrintReceiptResponse)
            Console.WriteLine("> return receipt {0}: total {1}", returned.rseq, returned.total)

            Dim prepaid = CType(ecr.PrintPrePaymentReceipt(5000), PrintReceiptResponse)
            Console.WriteLine("> prepayment receipt {0}: total {1}, change {2}", prepaid.rseq, prepaid.total, prepaid.change)

            ecr.PrintLastReceipt()
            Console.WriteLine("> last receipt printed again")

            ' The receipt number is passed as a string, so rseq is converted with CStr. The sale's
            ' CRN goes with it.
            Dim receipt = ecr.GetReceipt(CStr(sold.rseq), sold.crn)
            Console.WriteLine("> receipt {0}: cashier {1}, total {2}, cash {3}, card {4}, lines: {5}", sold.rseq, receipt.cid, receipt.ta, receipt.cash, receipt.card,
                              String.Join("; ", receipt.totals.Select(Function(t) t.rpid & " " & t.gn & " " & t.qty & " x " & t.p & " = " & t.t)))

            ecr.PrintCashInOut(20000, True, CashierId, "Float")
            Console.WriteLine("> cash in 20000")

            ' The same date is given as both start and end. The report type is passed by name.
            ecr.PrintFiscalReport(Today, Today, reportType:=FiscalReportTypes.X)
            Console.WriteLine("> X report printed")

            ecr.SetupHeaderAndFooter(New List(Of HeaderFooter) From {New HeaderFooter With {.align = HeaderFooter.ALIGNMENT_CENTER, .fsize = HeaderFooter.FONT_SIZE_MEDIUM, .text = "Corner shop"}},
                                     New List(Of HeaderFooter) From {New HeaderFooter With {.align = HeaderFooter.ALIGNMENT_CENTER, .fsize = HeaderFooter.FONT_SIZE_SMALL, .text = "Thank you"}})
            Console.WriteLine("> header and footer set")

            ' The logout's return value is written as it comes.
            Console.WriteLine("> logged out: {0}", ecr.OperatorLogout())
        End Using
    End Sub

    ''' <summary>
    ''' Every item gets the unit "pc". Only the department, quantity, price, code and name vary.
    ''' </summary>
    Private Function NewItem(dep As Integer, qty As Decimal, price As Decimal, code As String, name As String) As Item
        Return New Item With {.dep = dep, .qty = qty, .price = price, .productCode = code, .productName = name, .unit = "pc"}
    End Function
End Module
