' Builds financial reports into spreadsheet workbooks. An invoice register is filled through Excel
' automation, and balance-sheet and numbered forms are filled in a DevExpress spreadsheet window.
' Each report exports a stored print template to a temporary file, opens it, and writes into cells
' found through the workbook's defined names, so those names are the contract between template
' layout and code. Amounts come from documents read through FinReports, from BalanceForm rows, or
' from a FormulaEngine registered on BOS and asked for one value per cell or name over a date
' window. DialogForFinRepA1 collects period, divisor, precision and template, and its Invoke
' routes the chosen command to the matching fill routine.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Reports
Imports QuataVik.Accountant.BusinessObjects.Reports.FinReports
Imports QuataVik.Accountant.WPFClient.DirectoriesInner
Imports QuataVik.Core.UI
Imports System.ComponentModel
Imports DevExpress.Spreadsheet
Imports System.IO
Imports System.Windows
Imports System.Windows.Input
Imports Microsoft.Office.Interop
Imports QuataVik.Core
Imports QuataVik.Core.Directories
Imports QuataVik.Core.DBCache
Imports Resources = QuataVik.Accountant.BusinessObjects.Resources.Resources

''' <summary>
''' Members are Friend or Private, so from elsewhere in the assembly the report routines are reached
''' only through ShowInvList and DialogForFinRepA1.Invoke.
''' </summary>
Friend Module modFinReports
    ''' <summary>
    ''' Asks for a period, a minimum amount, a divisor and a rounding level, then fills two tables
    ''' in an Excel workbook opened from print template 110: issued invoices, then received
    ''' invoices. Issued rows are filtered one document at a time. Received rows from documents and
    ''' fixed-asset entries are pooled, merged and filtered by Compress, and only then written. On
    ''' success Excel is left open and visible for the user. On failure the workbooks are closed,
    ''' Excel quits, and the error goes to the shared error handler instead of to the caller.
    ''' </summary>
    Friend Sub ShowInvList()
        ' ParametersDialogValidation checks for the name "InvList": it reads the plain
        ' DateBegin/DateEnd keys and applies no same-year rule to this dialog.
        Dim dialog As New DialogWindow(Nothing) With {
            .Caption = Resources.TemplatesInvList,
            .Name = "InvList",
            .HelpId = "Accounting_Reports_FinancialReports"
        }
        Dim group As DevExpress.Xpf.LayoutControl.LayoutGroup = dialog.AddHorizontalLayoutGroup(Nothing, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, "")
        dialog.AddStoreValuesButton(group)
        ' The keys given to the Add calls ("DateBegin", "DateEnd", "MinSum", "Div", "RndLvl" and
        ' the two checkboxes) are the ones read back through dialog.Value below, so renaming one
        ' means changing both places.
        Dim DC_DateBegin As DateEditControl = dialog.AddDateControl(group, "DateBegin", Core.Resources.ReportPeriod, False, True, True)
        DC_DateBegin.EditValue = Core.UI.Settings.HostingEnvironment.DateBegin
        Dim DC_DateEnd As DateEditControl = dialog.AddDateControl(group, "DateEnd", "", False, True, True)
        DC_DateEnd.EditValue = Core.UI.Settings.HostingEnvironment.DateEnd
        dialog.AddSpecialDateButton(group, DC_DateBegin, DC_DateEnd)
        dialog.AddLine()
        ' MinSum is compared with each row's amount before the Div division, so it is entered in
        ' full units whatever divisor is chosen.
        dialog.AddNumericControl("MinSum", Resources.MinSumma, 16, 2, False, False, True, True)
        Dim NC_Div As DevExpress.Xpf.Editors.PopupCalcEdit = DirectCast(dialog.AddNumericControl("Div", Resources.QntUnit, 16, 0, True, False, True, True), DevExpress.Xpf.Editors.PopupCalcEdit)
        ' A divisor of 1 leaves amounts unscaled. Every amount and VAT figure written to either
        ' table is divided by this value, so 0 raises a division error that ends the report in the
        ' Catch.
        NC_Div.Value = 1
        Dim SE_RndLvl As DevExpress.Xpf.Editors.BaseEdit = DirectCast(dialog.AddSpinEdit("RndLvl", Core.Resources.DegreeOfRound, 0D, 2D, 50.0, True), DevExpress.Xpf.Editors.BaseEdit)
        ' RndLvl starts at 0. It is passed to RoundAs both for the written amounts and for the
        ' MinSum comparison.
        SE_RndLvl.EditValue = 0
        dialog.AddBooleanControl("ShowInvoiceWithZeroVAT", Resources.ShowInvoiceWithZeroVAT, True)
        dialog.AddBooleanControl("ShowInvoiceWithoutVAT", Resources.ShowInvoiceWithoutVAT, True)
        AddHandler dialog.WindowValidation, AddressOf ParametersDialogValidation
        If dialog.ShowDialog() Then
            ' Declared outside the Try so the Catch can close and quit the instance started here.
            Dim ExcelApp As Excel.Application = Nothing
            Try
                ExcelApp = New Excel.Application()
                Dim xlsSheet As Excel.Worksheet
                Dim Tbl1FirstRow, Tbl2FirstRow As Integer
                ' FinReports supplies the issued-document, received-document and fixed-asset lists
                ' for the period, plus the GetInvNumBalRem lookup used for fixed assets.
                Dim FinRep As New FinReports(BOS)
                Dim IncludeDoc As Boolean
                Dim VATType As String
                Dim CurExChng, CourseCount As Decimal
                Dim DocSumm, VATSumm As Decimal
                Dim DateBegin As Date = DirectCast(dialog.Value("DateBegin"), Date)
                Dim DateEnd As Date = DirectCast(dialog.Value("DateEnd"), Date)
                Dim Div As Decimal = DirectCast(dialog.Value("Div"), Decimal)
                Dim MinSumm As Decimal = DirectCast(dialog.Value("MinSum"), Decimal)
                ' The spin value comes back boxed as Decimal, so it is unboxed as Decimal first
                ' and then narrowed to Integer.
                Dim RndLvl As Integer = CInt(DirectCast(dialog.Value("RndLvl"), Decimal))
                Dim ShowWithoutVAT As Boolean = DirectCast(dialog.Value("ShowInvoiceWithoutVAT"), Boolean)
                Dim ShowWithZeroVAT As Boolean = DirectCast(dialog.Value("ShowInvoiceWithZeroVAT"), Boolean)
                Mouse.OverrideCursor = Cursors.Wait
                ' Alerts are turned off and copy mode is cleared before the row copying below.
                ' Alerts are switched back on at the end of a successful run.
                ExcelApp.DisplayAlerts = False
                ExcelApp.CutCopyMode = CType(0, Excel.XlCutCopyMode)

                ' The temp name embeds both dates with their slashes removed, so each period gets
                ' its own file name. The xsd file is looked for in the same folder.
                Dim TempFileName As String = SettingsHelper.GetTempFileNameByPrephix("InvList_" & Replace(DateExtension.FormatDDMMYY(DateBegin), "/", "") & "_" & Replace(DateExtension.FormatDDMMYY(DateEnd), "/", ""), ".tmp")
                Dim t As New TemplatesDataProvider(BOS, 0, "D")
                Dim TP As PrintTemplate = BOS.Cache.Templates("D").GetReportDefaultPrintTemplate(110)
                ' A missing report template stops the whole report with PrintTemplateNotFound,
                ' which ends in the Catch below.
                If TP Is Nothing Then
                    Throw New ASException(Core.Resources.PrintTemplateNotFound)
                End If
                t.ExportToFile(TP.Name, TempFileName)
                ' Invoice2.xsd is written beside the workbook from template 111 only when it is
                ' not already there, so a copy left by an earlier run is reused rather than
                ' overwritten.
                Dim XsdFileName As String = Path.Combine(Path.GetDirectoryName(TempFileName), "Invoice2.xsd")
                If Not File.Exists(XsdFileName) Then
                    TP = BOS.Cache.Templates("D").GetReportDefaultPrintTemplate(111)
                    If TP Is Nothing Then
                        Throw New ASException(Core.Resources.PrintTemplateNotFound & "(XSD)")
                    End If
                    t.ExportToFile(TP.Name, XsdFileName)
                End If
                ' The workbook is opened read-only, and every later write targets this one named
                ' worksheet, so the template must contain a sheet with exactly that name.
                xlsSheet = CType(ExcelApp.Workbooks.Open(TempFileName, ReadOnly:=True).Worksheets("QUATAVIK"), Excel.Worksheet)

                Dim InvList As List(Of InvListGridRow)
                Dim InvListItem As InvListGridRow
                Dim BuyTaxCode As String
                Dim ReceivedInvList As List(Of InvListGridRow)
                Dim ReceivedItem As InvListGridRow
                Dim IncomeType As String

                With xlsSheet
                    ' Header cells are addressed by defined names in the template, so the template
                    ' layout can change without code changes as long as the names stay.
                    .Range("AccConstCompanyName").Value = BOS.CoreParams.CompanyName
                    .Range("AccConstTaxCode").Value = BOS.Params.TaxCode
                    .Range("AccConstManagerName").Value = BOS.Params.ManagerName
                    .Range("AccConstAcctntName").Value = BOS.Params.ChiefAccountantName
                    ' The year of DateEnd is spread one digit per cell: year 1987 gives "1", "9",
                    ' "8", "7".
                    Dim sYear As String = CStr(DateEnd.Year)
                    .Range("Year1").Value = Mid(sYear, 1, 1)
                    .Range("Year2").Value = Mid(sYear, 2, 1)
                    .Range("Year3").Value = Mid(sYear, 3, 1)
                    .Range("Year4").Value = Mid(sYear, 4, 1)
                    Dim MonthBegin As String = CStr(DateBegin.Month)
                    Dim MonthEnd As String = CStr(DateEnd.Month)
                    ' A single-month period fills the two month digits and clears Qtr. A span
                    ' whose month numbers differ by 2 and that starts in month 1, 4, 7 or 10 sets
                    ' Qtr to 1 to 4. Anything else leaves Qtr blank, including a
                    ' November-to-January period whose difference is negative. Only month numbers
                    ' are compared, not years. July gives "0" and "7", November gives "1" and "1",
                    ' January to March gives Qtr "1". In the quarter and other branches the month
                    ' cells keep whatever the template has.
                    If MonthBegin = MonthEnd Then
                        If Len(MonthBegin) = 1 Then
                            .Range("Month1").Value = "0"
                            .Range("Month2").Value = MonthBegin
                        Else
                            .Range("Month1").Value = Mid(MonthBegin, 1, 1)
                            .Range("Month2").Value = Mid(MonthBegin, 2, 1)
                        End If
                        .Range("Qtr").Value = ""
                    ElseIf CInt(MonthEnd) - CInt(MonthBegin) = 2 Then
                        Select Case MonthBegin
                            Case "1"
                                .Range("Qtr").Value = "1"
                            Case "4"
                                .Range("Qtr").Value = "2"
                            Case "7"
                                .Range("Qtr").Value = "3"
                            Case "10"
                                .Range("Qtr").Value = "4"
                            Case Else
                                .Range("Qtr").Value = ""
                        End Select
                    Else
                        .Range("Qtr").Value = ""
                    End If
                End With

                ' Issued invoices: each document's amounts are converted at its stored rate,
                ' filtered by VAT type, ExpType and the minimum net amount, then scaled by Div.
                InvList = New List(Of InvListGridRow)
                For Each Doc As InvListDocs In FinRep.GetInvListDocs(DateBegin, DateEnd)
                    IncludeDoc = False
                    ' Kept in a variable because the BuyPassportN fallback below reads it after
                    ' this With block ends.
                    Dim DocBody As New DocumentBodyReader(Doc.Body)
                    With DocBody
                        ' Amounts are converted as value * CurExChng / CourseCount and passed to
                        ' RoundAs with 2. A total of 100 at rate 400 per 1 unit gives 40000. A
                        ' zero CourseCount raises a division error, which ends the whole report in
                        ' the Catch.
                        CurExChng = .GetDecimal("CurExChng")
                        CourseCount = .GetDecimal("CourseCount")
                        VATType = Doc.VATType
                        VATSumm = DecimalExtension.RoundAs(.GetDecimal("SummVAT") * CurExChng / CourseCount, 2)
                        BuyTaxCode = .GetString("BuyTaxCode")
                        DocSumm = DecimalExtension.RoundAs(Doc.Summ * CurExChng / CourseCount, 2)
                    End With
                    ' Types "1" and "2" pass this check unconditionally. "3" and "4" pass only
                    ' when their matching checkbox was ticked. Any other value, including blank,
                    ' drops the document.
                    Select Case VATType
                        Case "1", "2"
                            IncludeDoc = True
                        Case "3"
                            If ShowWithoutVAT Then
                                IncludeDoc = True
                            End If
                        Case "4"
                            If ShowWithZeroVAT Then
                                IncludeDoc = True
                            End If
                    End Select
                    If IncludeDoc Then
                        ' Only documents with a blank ExpType or ExpType "2" are listed.
                        If String.IsNullOrWhiteSpace(Doc.ExpType) OrElse Doc.ExpType = "2" Then
                            ' The threshold is tested on the net amount before Div is applied.
                            ' With DocSumm 120000, VATSumm 20000, RndLvl 0 and MinSum 50000, the
                            ' net 100000 passes; with Div 1000 the row then shows 100 and 20.
                            If DecimalExtension.RoundAs(DocSumm - VATSumm, RndLvl) >= MinSumm Then
                                InvListItem = New InvListGridRow()
                                With InvListItem
                                    ' Missing values fall back: the caption to PartName, the buyer
                                    ' tax code to the BuyPassportN body field, and the invoice
                                    ' number to DocNum. A cell ends up blank, and is later painted
                                    ' red, only when both sources are empty.
                                    If String.IsNullOrWhiteSpace(Doc.FullCaption) Then
                                        .FullCaption = Doc.PartName
                                    Else
                                        .FullCaption = Doc.FullCaption
                                    End If
                                    .TaxCode = If(String.IsNullOrWhiteSpace(BuyTaxCode), DocBody.GetString("BuyPassportN"), BuyTaxCode)
                                    If Not String.IsNullOrWhiteSpace(Doc.InvNum) Then
                                        .InvNum = Doc.InvNum
                                    Else
                                        .InvNum = Doc.DocNum
                                    End If
                                    .InvDate = Doc.Date
                                    .Summ = DecimalExtension.RoundAs((DocSumm - VATSumm) / Div, RndLvl)
                                    .SummVAT = DecimalExtension.RoundAs(VATSumm / Div, RndLvl)
                                End With
                                InvList.Add(InvListItem)
                            End If
                        End If
                    End If
                Next

                ' Rows are grown from the single template row named Tbl1FrstRow. For every item
                ' but the last, that row is copied and the copy inserted in its place, which
                ' pushes the named row down one. Writes go to the fixed start row plus i. With 3
                ' items, copies land at rows F and F+1, and the original named row, now at F+2,
                ' takes the last item. With no items the template row is left unfilled.
                With xlsSheet
                    Tbl1FirstRow = .Range("Tbl1FrstRow").Row
                    For i As Integer = 0 To InvList.Count - 1
                        If i <> InvList.Count - 1 Then
                            .Range("Tbl1FrstRow").Rows.Copy()
                            .Range("Tbl1FrstRow").Rows.Insert()
                        End If
                        ' Row numbers are written as text, counting from 1.
                        .Cells(Tbl1FirstRow + i, .Range("Tbl1RowNum").Column).Value = CStr(i + 1)
                        .Cells(Tbl1FirstRow + i, .Range("Tbl1PartName").Column).Value = InvList(i).FullCaption
                        ' Red fill marks a blank caption, tax code or invoice number, or a missing
                        ' date, so the user can see which rows need completing.
                        If String.IsNullOrWhiteSpace(InvList(i).FullCaption) Then
                            .Range(.Cells(Tbl1FirstRow + i, .Range("Tbl1PartName").Column), .Cells(Tbl1FirstRow + i, .Range("Tbl1PartName").Column)).Interior.Color = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red)
                        End If
                        .Cells(Tbl1FirstRow + i, .Range("Tbl1TaxCode").Column).Value = InvList(i).TaxCode
                        If String.IsNullOrWhiteSpace(InvList(i).TaxCode) Then
                            .Range(.Cells(Tbl1FirstRow + i, .Range("Tbl1TaxCode").Column), .Cells(Tbl1FirstRow + i, .Range("Tbl1TaxCode").Column)).Interior.Color = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red)
                        End If
                        .Cells(Tbl1FirstRow + i, .Range("Tbl1InvNum").Column).Value = InvList(i).InvNum
                        If String.IsNullOrWhiteSpace(InvList(i).InvNum) Then
                            .Range(.Cells(Tbl1FirstRow + i, .Range("Tbl1InvNum").Column), .Cells(Tbl1FirstRow + i, .Range("Tbl1InvNum").Column)).Interior.Color = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red)
                        End If
                        If InvList(i).InvDate.HasValue Then
                            .Cells(Tbl1FirstRow + i, .Range("Tbl1InvDate").Column).Value = InvList(i).InvDate
                        Else
                            .Range(.Cells(Tbl1FirstRow + i, .Range("Tbl1InvDate").Column), .Cells(Tbl1FirstRow + i, .Range("Tbl1InvDate").Column)).Interior.Color = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red)
                        End If
                        .Cells(Tbl1FirstRow + i, .Range("Tbl1Sum").Column).Value = InvList(i).Summ
                        .Cells(Tbl1FirstRow + i, .Range("Tbl1SumVAT").Column).Value = InvList(i).SummVAT
                    Next
                End With

                ' Received invoices are gathered into one list, documents first and fixed-asset
                ' entries second. Compress then merges, filters and sorts that list before
                ' anything is written.
                ReceivedInvList = New List(Of InvListGridRow)
                For Each Doc As InvListDocs In FinRep.GetReceivedInvListDocs(DateBegin, DateEnd)
                    IncludeDoc = False
                    ' The reader is used only inside this With block, so it needs no variable.
                    With New DocumentBodyReader(Doc.Body)
                        CurExChng = .GetDecimal("CurExChng")
                        CourseCount = .GetDecimal("CourseCount")
                        VATType = Doc.VATType
                        ' When the document has no VAT type, the income type is taken from the
                        ' first non-blank of MTIncomeType, QWIncomeType and RecivedType. Only "1"
                        ' sets the VAT type. Any other value leaves it blank, and the Select below
                        ' then skips the document.
                        If String.IsNullOrWhiteSpace(VATType) Then
                            IncomeType = .GetString("MTIncomeType")
                            If String.IsNullOrWhiteSpace(IncomeType) Then
                                IncomeType = .GetString("QWIncomeType")
                            End If
                            If String.IsNullOrWhiteSpace(IncomeType) Then
                                IncomeType = .GetString("RecivedType")
                            End If
                            If IncomeType.Trim() = "1" Then
                                VATType = "1"
                            End If
                        End If
                        ' Type "1": VAT is the stored SummVAT or, when that is 0,
                        ' CalcVATAmountByType on the document total, converted like the total. The
                        ' row's Summ is the converted full total, set after the Select.
                        Select Case VATType
                            Case "1"
                                IncludeDoc = True
                                If .GetDecimal("SummVAT") = 0 Then
                                    VATSumm = DecimalExtension.RoundAs(BOS.CS.CalcVATAmountByType(Doc.Summ, VATType, 2) * CurExChng / CourseCount, 2)
                                Else
                                    VATSumm = DecimalExtension.RoundAs(.GetDecimal("SummVAT") * CurExChng / CourseCount, 2)
                                End If
                            ' Type "2": VAT is worked out in document currency and taken off the
                            ' total before conversion, so Summ holds the net amount. If
                            ' CalcVATAmountByType returned 200 on a total of 1200 at rate 400 per
                            ' 1, Summ would be 400000 and SummVAT 80000.
                            Case "2"
                                IncludeDoc = True
                                If .GetDecimal("SummVAT") = 0 Then
                                    VATSumm = BOS.CS.CalcVATAmountByType(Doc.Summ, VATType, 2)
                                Else
                                    VATSumm = .GetDecimal("SummVAT")
                                End If
                                DocSumm = DecimalExtension.RoundAs((Doc.Summ - VATSumm) * CurExChng / CourseCount, 2)
                                VATSumm = DecimalExtension.RoundAs(VATSumm * CurExChng / CourseCount, 2)
                            Case "3"
                                If ShowWithoutVAT Then
                                    IncludeDoc = True
                                    VATSumm = 0
                                End If
                            Case "4"
                                If ShowWithZeroVAT Then
                                    IncludeDoc = True
                                    VATSumm = 0
                                End If
                        End Select
                    End With
                    ' Every type except "2" stores the converted full document total as Summ; type
                    ' "2" already set its net figure above.
                    If VATType <> "2" Then
                        DocSumm = DecimalExtension.RoundAs(Doc.Summ * CurExChng / CourseCount, 2)
                    End If
                    If IncludeDoc Then
                        ' No minimum-amount test is made here. It is applied later in Compress, to
                        ' merged totals.
                        If String.IsNullOrWhiteSpace(Doc.ExpType) OrElse Doc.ExpType = "2" Then
                            ReceivedItem = New InvListGridRow()
                            With ReceivedItem
                                If String.IsNullOrWhiteSpace(Doc.FullCaption) Then
                                    .FullCaption = Doc.PartName
                                Else
                                    .FullCaption = Doc.FullCaption
                                End If
                                ' Unlike the issued list, tax code, number and date come straight
                                ' from the document with no fallback, so blanks stay blank and are
                                ' flagged red.
                                .TaxCode = Doc.TaxCode
                                .InvNum = Doc.InvNum
                                .InvDate = Doc.InvDate
                                .Summ = DocSumm
                                .SummVAT = VATSumm
                            End With
                            ReceivedInvList.Add(ReceivedItem)
                        End If
                    End If
                Next

                ' Fixed-asset receipts join the same list. Their amount is GetInvNumBalRem for the
                ' item at its DateIn, taken as-is with no currency step. Types "1" and "2" compute
                ' VAT on it with CalcVATAmountByType, and type "2" then subtracts that VAT to
                ' leave the net amount.
                For Each FA As ReceivedFA In FinRep.GetReceivedFAList(DateBegin, DateEnd)
                    IncludeDoc = False
                    DocSumm = FinRep.GetInvNumBalRem(FA.InvNumId, FA.DateIn)
                    VATType = FA.VatType
                    Select Case VATType
                        Case "1", "2"
                            IncludeDoc = True
                            VATSumm = BOS.CS.CalcVATAmountByType(DocSumm, VATType, 2)
                            If VATType = "2" Then
                                DocSumm = DecimalExtension.RoundAs(DocSumm - VATSumm, 2)
                            End If
                        Case "3"
                            If ShowWithoutVAT Then
                                IncludeDoc = True
                                VATSumm = 0
                            End If
                        Case "4"
                            If ShowWithZeroVAT Then
                                IncludeDoc = True
                                VATSumm = 0
                            End If
                    End Select
                    If IncludeDoc Then
                        If String.IsNullOrWhiteSpace(FA.ExpType) OrElse FA.ExpType = "2" Then
                            ReceivedItem = New InvListGridRow()
                            With ReceivedItem
                                ' The caption falls back to Caption when FullCaption is blank.
                                .FullCaption = If(String.IsNullOrWhiteSpace(FA.FullCaption), FA.Caption, FA.FullCaption)
                                .TaxCode = FA.TaxCode
                                .InvNum = FA.InvN
                                .InvDate = FA.InvDate
                                .Summ = DocSumm
                                .SummVAT = VATSumm
                            End With
                            ReceivedInvList.Add(ReceivedItem)
                        End If
                    End If
                Next

                ' Filled by Compress through its ByRef parameters, so they must start at zero.
                Dim TotalSumm As Decimal = 0
                Dim TotalSummVAT As Decimal = 0
                ' Compress returns a new list. Replacing the reference means only merged, filtered
                ' and date-sorted rows are written below.
                ReceivedInvList = Compress(ReceivedInvList, RndLvl, Div, MinSumm, TotalSumm, TotalSummVAT)

                With xlsSheet
                    ' Read only now, after table 1 has inserted its rows, so the row number
                    ' already reflects that shift. A value read before table 1 was filled would
                    ' point at a row that has since moved.
                    Tbl2FirstRow = .Range("Tbl2FrstRow").Row
                    For i As Integer = 0 To ReceivedInvList.Count - 1
                        If i <> ReceivedInvList.Count - 1 Then
                            .Range("Tbl2FrstRow").Rows.Copy()
                            .Range("Tbl2FrstRow").Rows.Insert()
                        End If
                        .Cells(Tbl2FirstRow + i, .Range("Tbl2RowNum").Column).Value = CStr(i + 1)
                        .Cells(Tbl2FirstRow + i, .Range("Tbl2PartName").Column).Value = ReceivedInvList(i).FullCaption
                        If String.IsNullOrWhiteSpace(ReceivedInvList(i).FullCaption) Then
                            .Range(.Cells(Tbl2FirstRow + i, .Range("Tbl2PartName").Column), .Cells(Tbl2FirstRow + i, .Range("Tbl2PartName").Column)).Interior.Color = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red)
                        End If
                        .Cells(Tbl2FirstRow + i, .Range("Tbl2TaxCode").Column).Value = ReceivedInvList(i).TaxCode
                        If String.IsNullOrWhiteSpace(ReceivedInvList(i).TaxCode) Then
                            .Range(.Cells(Tbl2FirstRow + i, .Range("Tbl2TaxCode").Column), .Cells(Tbl2FirstRow + i, .Range("Tbl2TaxCode").Column)).Interior.Color = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red)
                        End If
                        .Cells(Tbl2FirstRow + i, .Range("Tbl2InvNum").Column).Value = ReceivedInvList(i).InvNum
                        If String.IsNullOrWhiteSpace(ReceivedInvList(i).InvNum) Then
                            .Range(.Cells(Tbl2FirstRow + i, .Range("Tbl2InvNum").Column), .Cells(Tbl2FirstRow + i, .Range("Tbl2InvNum").Column)).Interior.Color = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red)
                        End If
                        ' A received invoice dated outside the report period is still written but
                        ' painted yellow. A missing date is painted red and the cell stays empty.
                        If Not ReceivedInvList(i).InvDate.HasValue Then
                            .Range(.Cells(Tbl2FirstRow + i, .Range("Tbl2InvDate").Column), .Cells(Tbl2FirstRow + i, .Range("Tbl2InvDate").Column)).Interior.Color = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red)
                        Else
                            .Cells(Tbl2FirstRow + i, .Range("Tbl2InvDate").Column).Value = ReceivedInvList(i).InvDate.Value
                            If ReceivedInvList(i).InvDate.Value < DateBegin OrElse ReceivedInvList(i).InvDate.Value > DateEnd Then
                                .Range(.Cells(Tbl2FirstRow + i, .Range("Tbl2InvDate").Column), .Cells(Tbl2FirstRow + i, .Range("Tbl2InvDate").Column)).Interior.Color = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Yellow)
                            End If
                        End If
                        .Cells(Tbl2FirstRow + i, .Range("Tbl2Sum").Column).Value = ReceivedInvList(i).Summ
                        .Cells(Tbl2FirstRow + i, .Range("Tbl2SumVAT").Column).Value = ReceivedInvList(i).SummVAT
                    Next
                End With

                ' On success Excel is handed to the user: alerts back on, window maximized,
                ' application made visible. The workbook stays open, and nothing is saved here.
                ExcelApp.DisplayAlerts = True
                ExcelApp.ActiveWindow.WindowState = Excel.XlWindowState.xlMaximized
                ExcelApp.CutCopyMode = Excel.XlCutCopyMode.xlCopy
                Mouse.OverrideCursor = Nothing
                ExcelApp.Visible = True

            Catch ex As Exception
                ' The cursor is reset first. Alerts are then turned off so that closing the edited
                ' workbooks raises no save prompt before Excel quits.
                Mouse.OverrideCursor = Nothing
                If ExcelApp IsNot Nothing Then
                    ExcelApp.DisplayAlerts = False
                    ExcelApp.Workbooks.Close()
                    ExcelApp.Quit()
                End If
                QuataVik.Core.UI.Settings.ErrorHandler(ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Shared period check for ShowInvList and the FinReps dialog. The "FinReps" dialog names its
    ''' date controls CurDateBegin and CurDateEnd, hence the "Cur" prefix; other dialogs use plain
    ''' DateBegin and DateEnd. After ValidateWrongPeriod, the FinRepAAH and FinReps dialogs also
    ''' require both dates to fall in one calendar year, so a period running from December into
    ''' January is refused with ValidateWrongPeriodYear.
    ''' </summary>
    Private Sub ParametersDialogValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
        Dim DateBegin As Date = DirectCast(dialog.Value(If(dialog.Name = "FinReps", "Cur", "") & "DateBegin"), Date)
        Dim DateEnd As Date = DirectCast(dialog.Value(If(dialog.Name = "FinReps", "Cur", "") & "DateEnd"), Date)
        QuataVik.Core.UI.Settings.ValidateWrongPeriod(DateBegin, DateEnd, False)
        If dialog.Name = "FinRepAAH" OrElse dialog.Name = "FinReps" Then
            If DateBegin.Year <> DateEnd.Year Then
                Throw New ASException(Resources.ValidateWrongPeriodYear)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Merges received rows that share tax code, invoice number and date, drops rows below MinSumm,
    ''' scales the rest by Div, adds them to the ByRef totals and returns them sorted by date. The
    ''' input list is changed in place: merged rows are removed and their amounts added into the
    ''' earlier row. A row missing any of the three key fields is never merged and never absorbs
    ''' another, because a match needs equal non-blank values and a date on both rows.
    ''' </summary>
    Private Function Compress(ByVal ReceivedInvList As List(Of InvListGridRow), ByVal RndLvl As Integer, ByVal Div As Decimal, ByVal MinSumm As Decimal, ByRef TotalSumm As Decimal, ByRef TotalSummVAT As Decimal) As List(Of InvListGridRow)
        Dim NewInvList As New List(Of InvListGridRow)
        Dim Merged As Boolean
        ' The For bound is fixed when the loop starts, so after removals i can pass the end of the
        ' shortened list; the Exit For stops the loop there.
        For i As Integer = 0 To ReceivedInvList.Count - 1
            If i >= ReceivedInvList.Count Then Exit For
            If Not String.IsNullOrWhiteSpace(ReceivedInvList(i).TaxCode) AndAlso Not String.IsNullOrWhiteSpace(ReceivedInvList(i).InvNum) AndAlso ReceivedInvList(i).InvDate.HasValue Then
                Merged = False
                For j As Integer = 0 To i - 1
                    ' Only earlier rows are searched, and the first match wins, so each duplicate
                    ' folds into the first row with its key. Rows A(300) and B(200) with the same
                    ' key give A(500), and B is removed.
                    If ReceivedInvList(j).TaxCode = ReceivedInvList(i).TaxCode AndAlso ReceivedInvList(j).InvNum = ReceivedInvList(i).InvNum AndAlso ReceivedInvList(j).InvDate = ReceivedInvList(i).InvDate Then
                        ReceivedInvList(j).Summ += ReceivedInvList(i).Summ
                        ReceivedInvList(j).SummVAT += ReceivedInvList(i).SummVAT
                        Merged = True
                        Exit For
                    End If
                Next
                If Merged Then
                    ' Stepping i back by one makes the loop examine the row that slid into
                    ' position i after the removal, instead of skipping it.
                    ReceivedInvList.RemoveAt(i)
                    i -= 1
                End If
            End If
        Next

        For Each Row As InvListGridRow In ReceivedInvList
            ' The threshold is checked on the merged, undivided amount after RoundAs with RndLvl,
            ' so two parts of one invoice that are each below MinSumm can pass together. Only rows
            ' that pass are divided by Div and added to the totals.
            If DecimalExtension.RoundAs(Row.Summ, RndLvl) >= MinSumm Then
                Row.Summ = DecimalExtension.RoundAs(Row.Summ / Div, RndLvl)
                Row.SummVAT = DecimalExtension.RoundAs(Row.SummVAT / Div, RndLvl)
                NewInvList.Add(Row)
                TotalSumm += Row.Summ
                TotalSummVAT += Row.SummVAT
            End If
        Next

        ' OrderBy is stable, so rows with equal dates keep their order, and rows with no date sort
        ' before all dated rows.
        Return NewInvList.OrderBy(Function(x) x.InvDate).ToList()
    End Function

    ''' <summary>
    ''' Fills a balance-sheet template from BalanceForm in the DevExpress spreadsheet window. The
    ''' first pass over the defined names writes the header values and finds the code column, the
    ''' previous and current value columns, and the sheet they are on. The second pass relies on
    ''' those positions to write each section's rows. Failures are rethrown as ASException, and the
    ''' window is shown only when filling succeeded.
    ''' </summary>
    Private Sub BalancePreviewExcel(ByVal DateFirst As Date, ByVal DateLast As Date, ByVal TemplateName As String, ByVal RoundRate As Double, ByVal Precision As Integer)
        Mouse.OverrideCursor = Cursors.Wait
        Dim DataFormat As String = GetExcelNumberFormatByPrecision(Precision)

        ' BalanceForm is built from the period, RoundRate and Precision. Its properties supply
        ' both the header texts and the section rows read below.
        Dim BP As New BalanceForm(BOS, DateFirst, DateLast, CDec(RoundRate), Precision)

        Dim Wb As New QuataVik.Core.UI.AsSpreadSheet()

        Try
            Dim TempFileName As String = SettingsHelper.GetTempFileNameByPrephix("FinBal_" & Replace(DateExtension.FormatDDMMYY(DateFirst), "/", "") & "_" & Replace(DateExtension.FormatDDMMYY(DateLast), "/", ""), ".tmp")
            Dim t As TemplatesDataProvider = New TemplatesDataProvider(BOS, 0, "D")
            t.ExportToFile(TemplateName, TempFileName)
            Wb.LoadFile(TempFileName)
            Wb.Caption = Resources.FinacialReport1

            Dim nCodeColumn As Integer = 0, nBalanceColumn As Integer = 0, nTotalColumn As Integer = 0
            ' Starts as the first sheet and is replaced by the sheet holding ColCode when that
            ' name is present. Column indexes stay 0 if their names are missing.
            Dim ws As Worksheet = Wb.GetSpreadSheetControl.Document.Worksheets(0)
            For Each Name As DefinedName In Wb.GetSpreadSheetControl.Document.DefinedNames
                Select Case Name.Name

                    Case "_PERIOD"
                        Name.Range.Value = BP.DocDateToSymbol
                    Case "_COMPANYNAME"
                        Name.Range.Value = BP.CompanyName
                    Case "_STATEREGISTR"
                        Name.Range.Value = BP.RegNum
                    Case "_TAXCODE"
                        Name.Range.Value = BP.TaxCode
                    Case "_UNIT"
                        Name.Range.Value = BP.RoundRateName
                    Case "_COMPANYADDR"
                        Name.Range.Value = BP.Address
                    Case "_PHONE"
                        Name.Range.Value = BP.Phone
                    Case "_BUSADDRESS"
                        Name.Range.Value = BP.BusAddress
                    Case "_MANAGERNAME"
                        Name.Range.Value = BP.ManagerName
                    Case "_CHIEFACCTNT"
                        Name.Range.Value = BP.AccountantName

                    Case "ColCode"
                        nCodeColumn = Name.Range.LeftColumnIndex
                        ws = Wb.GetSpreadSheetControl.Document.DefinedNames.GetDefinedName("ColCode").Range.Worksheet
                    Case "PreviousData"
                        nBalanceColumn = Name.Range.LeftColumnIndex
                    Case "ReportData"
                        nTotalColumn = Name.Range.LeftColumnIndex

                End Select
            Next

            For Each Name As DefinedName In Wb.GetSpreadSheetControl.Document.DefinedNames
                Select Case Name.Name

                    ' Each section name marks the first row of its block, and the block is taken
                    ' to span as many rows as its BindingList holds: Assets1 at row 10 with 5
                    ' entries covers rows 10 to 14. Each row's code cell selects the BalanceRow
                    ' with the same RowCode, whose two remainder strings go to the previous and
                    ' current columns. Rows with a blank code, or a code with no match, are left
                    ' untouched but still use up a position.
                    Case "Assets1", "Assets2", "Capital", "Liabilities1", "Liabilities2"
                        Dim BR As System.ComponentModel.BindingList(Of BalanceForm.BalanceRow) = Nothing
                        Dim Row As Integer = Name.Range.TopRowIndex
                        If Name.Name = "Assets1" Then
                            BR = BP.Assets1
                        ElseIf Name.Name = "Assets2" Then
                            BR = BP.Assets2
                        ElseIf Name.Name = "Capital" Then
                            BR = BP.Capital
                        ElseIf Name.Name = "Liabilities1" Then
                            BR = BP.Liabilities1
                        ElseIf Name.Name = "Liabilities2" Then
                            BR = BP.Liabilities2
                        End If

                        If Not IsNothing(BR) AndAlso BR.Count > 0 Then
                            For i As Integer = Row To BR.Count + Row - 1

                                Dim sCode As String = ws.Cells(i, nCodeColumn).Value.ToString
                                If Not String.IsNullOrWhiteSpace(sCode) Then
                                    Dim row_list As IEnumerable(Of BalanceForm.BalanceRow) = BR.Where(Function(aa) aa.RowCode = sCode).Select(Function(aa) aa)
                                    If row_list.Count > 0 AndAlso Not IsNothing(row_list(0)) Then

                                        ws.Cells(i, nBalanceColumn).NumberFormat = DataFormat
                                        ws.Cells(i, nTotalColumn).NumberFormat = DataFormat

                                        ' Remainders are strings. Non-empty ones pass through CDbl
                                        ' so the cell holds a number; empty ones leave the cell as
                                        ' empty text.
                                        If row_list(0).LastYearRemainder <> "" Then
                                            ws.Cells(i, nBalanceColumn).Value = CDbl(row_list(0).LastYearRemainder)
                                        Else
                                            ws.Cells(i, nBalanceColumn).Value = ""
                                        End If
                                        If row_list(0).CurrentYearRemainder <> "" Then
                                            ws.Cells(i, nTotalColumn).Value = CDbl(row_list(0).CurrentYearRemainder)
                                        Else
                                            ws.Cells(i, nTotalColumn).Value = ""
                                        End If

                                    End If
                                End If
                            Next
                        End If
                    ' Total and balance rows receive only the number format; no values are written
                    ' to them here.
                    Case "TotalAssets1", "TotalAssets2", "TotalCapital", "TotalLiabilities1", "TotalLiabilities2", "AssetsBalance", "LiabilitiesBalance", "CapitalAndLiabilitiesBalance", "LastRow"
                        Dim Row As Integer = Name.Range.TopRowIndex
                        ws.Cells(Row, nBalanceColumn).NumberFormat = DataFormat
                        ws.Cells(Row, nTotalColumn).NumberFormat = DataFormat

                End Select
            Next

            Mouse.OverrideCursor = Nothing

        Catch ex As Exception
            Mouse.OverrideCursor = Nothing
            ' Rethrown with the caught exception's message and its inner exception.
            Throw New ASException(ex.Message, ex.InnerException)
        End Try

        ' Outside the Try, so it runs only when filling finished without an exception.
        Wb.Show(True)

    End Sub

    ''' <summary>
    ''' Balance-sheet variant driven by formulas named in the template instead of BalanceForm rows.
    ''' The FormulaEngine is registered on BOS before any name is evaluated. A name P_x evaluates
    ''' formula x on the single day DateFirst, and C_x on DateLast. Invoke passes the previous year
    ''' end as DateFirst and the chosen year end as DateLast, so these are the two balance dates. A
    ''' nonzero result is divided by RoundRate, rounded with RoundAs at Precision and right-aligned;
    ''' a zero result leaves the cell empty.
    ''' </summary>
    Private Sub BalancePreviewExcelInt(ByVal DateFirst As Date, ByVal DateLast As Date, ByVal TemplateName As String, ByVal RoundRate As Double, ByVal Precision As Integer)
        Mouse.OverrideCursor = Cursors.Wait

        Dim DataFormat As String = GetExcelNumberFormatByPrecision(Precision)

        Dim Wb As New AsSpreadSheet()

        ' Declared outside the Try so the Catch can include the most recently read formula name in
        ' its message.
        Dim sFormula As String = ""

        Dim fr As FormulaEngine = New FormulaEngine(BOS, DateFirst, DateLast, CDec(RoundRate), Precision)
        BOS.SetFormulaEngine(fr)

        Try
            Dim TempFileName As String = SettingsHelper.GetTempFileNameByPrephix("FinBal_" & Replace(DateExtension.FormatDDMMYY(DateFirst), "/", "") & "_" & Replace(DateExtension.FormatDDMMYY(DateLast), "/", ""), ".tmp")
            Dim t As TemplatesDataProvider = New TemplatesDataProvider(BOS, 0, "D")
            t.ExportToFile(TemplateName, TempFileName)
            Wb.LoadFile(TempFileName)
            Wb.Caption = Resources.FinacialReport1
            Dim workbook_active As IWorkbook = Wb.GetSpreadSheetControl.Document

            For Each Name As DefinedName In workbook_active.DefinedNames
                Select Case Name.Name

                    Case "_DATE1"
                        ' Dates pass through FormatDDMMYY text and back through CDate before being
                        ' stored in the cell.
                        Name.Range.Value = CDate(DateExtension.FormatDDMMYY(DateFirst))
                    Case "_DATE2"
                        Name.Range.Value = CDate(DateExtension.FormatDDMMYY(DateLast))
                    Case "_COMPANYNAME"
                        Name.Range.Value = BOS.CoreParams.CompanyName
                    Case "_STATEREGISTR"
                        Name.Range.Value = BOS.Params.StateRegister
                    Case "_TAXCODE"
                        Name.Range.Value = BOS.Params.TaxCode
                    Case "_UNIT"
                        Name.Range.Value = DecimalExtension.STOC(fr.RoundRate, Resources.Dram, Resources.Luma, True, True)
                    Case "_COMPANYADDR"
                        Name.Range.Value = BOS.Params.CompanyAddress
                    Case "_PHONE"
                        Name.Range.Value = BOS.Params.Phone
                    Case "_BUSADDRESS"
                        Name.Range.Value = BOS.Params.CompanyBusAddr
                    Case "_MANAGERNAME"
                        Name.Range.Value = BOS.Params.ManagerName
                    Case "_CHIEFACCTNT"
                        Name.Range.Value = BOS.Params.ChiefAccountantName
                    Case Else
                        ' Everything after the two-character prefix, trimmed, is the formula text,
                        ' so a name P_abc evaluates "abc" on DateFirst. A prefix with nothing
                        ' after it is skipped.
                        If Left(Name.Name, 2) = "P_" OrElse Left(Name.Name, 2) = "C_" Then
                            sFormula = Mid(Name.Name, 3).Trim
                            If Not String.IsNullOrWhiteSpace(sFormula) Then
                                Dim Summ As Double
                                If Left(Name.Name, 2) = "P_" Then
                                    Summ = fr.f(sFormula, DateFirst, DateFirst)
                                Else
                                    Summ = fr.f(sFormula, DateLast, DateLast)
                                End If

                                If Summ <> 0 Then
                                    ' A result of 1234567 with RoundRate 1000 becomes 1234.567
                                    ' before RoundAs with Precision. Precision 1 also selects the
                                    ' one-decimal format.
                                    Name.Range.Value = DecimalExtension.RoundAs(CDec(Summ / RoundRate), Precision)
                                    Name.Range.NumberFormat = DataFormat
                                    Name.Range.Alignment.Horizontal = SpreadsheetHorizontalAlignment.Right
                                Else
                                    Name.Range.Value = ""
                                End If
                            End If
                        Else
                            ' TOTAL_ names get only the number format; no value is written to
                            ' them.
                            If Name.Name.StartsWith("TOTAL_") Then Name.Range.NumberFormat = DataFormat
                        End If

                End Select
            Next

            Mouse.OverrideCursor = Nothing

        Catch ex As Exception

            Mouse.OverrideCursor = Nothing
            ' When a formula name has been read, its text is put in front of the message so the
            ' template entry can be found.
            If sFormula <> "" Then
                Throw New ASException(Core.Resources.Formula & " " & sFormula & ". " & ex.Message, ex.InnerException)
            Else
                Throw New ASException(ex.Message, ex.InnerException)
            End If

        End Try

        Wb.Show(True)

    End Sub

    ''' <summary>
    ''' Fills a template whose defined names encode both a date window and a formula: the prefix
    ''' selects the window, and the rest of the name is the formula handed to the FormulaEngine. A
    ''' formula that throws blanks only its own cell. Its text is collected and reported in one
    ''' message after the loop, while any other failure aborts the report as ASException.
    ''' </summary>
    Private Sub ShowFinForm2ExcelInt(ByVal DateFirst As Date, ByVal DateLast As Date, ByVal TemplateName As String, ByVal RoundRate As Double, ByVal Precision As Integer)
        Dim FR_DateBegin, FR_DateEnd As Date
        Dim ErrorFormulas As String = ""
        Mouse.OverrideCursor = Cursors.Wait
        Dim DataFormat As String = GetExcelNumberFormatByPrecision(Precision)

        Dim Wb As New AsSpreadSheet()
        Try
            Dim TempFileName As String = SettingsHelper.GetTempFileNameByPrephix("Form02_" & Replace(DateExtension.FormatDDMMYY(DateFirst), "/", "") & "_" & Replace(DateExtension.FormatDDMMYY(DateLast), "/", ""), ".tmp")
            Dim t As TemplatesDataProvider = New TemplatesDataProvider(BOS, 0, "D")
            t.ExportToFile(TemplateName, TempFileName)
            Wb.LoadFile(TempFileName)

            ' Date windows, traced for a period from 1 April to 30 June of year Y: PY runs from 1
            ' January to 30 June of Y-1, CY from 1 January to 30 June of Y, and PrY from 1 April
            ' to 30 June of Y-1.
            Dim PY_DateBegin As Date = DateSerial(Year(DateFirst) - 1, 1, 1)
            Dim PY_DateEnd As Date = DateLast.AddYears(-1)
            Dim CY_DateBegin As Date = DateSerial(Year(DateFirst), 1, 1)
            Dim CY_DateEnd As Date = DateLast
            Dim PrY_DateBegin As Date = DateFirst.AddYears(-1)
            Dim PrY_DateEnd As Date = DateLast.AddYears(-1)

            Dim wb2 As IWorkbook = Wb.GetSpreadSheetControl.Document
            Dim fr As FormulaEngine = New FormulaEngine(BOS, DateFirst, DateLast, CDec(RoundRate), Precision)
            BOS.SetFormulaEngine(fr)

            For Each Name As DefinedName In wb2.DefinedNames
                Select Case Name.Name
                    Case "_DATE1"
                        Name.Range.Value = CDate(DateExtension.FormatDDMMYY(DateFirst))
                    Case "_DATE2"
                        Name.Range.Value = CDate(DateExtension.FormatDDMMYY(DateLast))
                    Case "_COMPANYNAME"
                        Name.Range.Value = BOS.CoreParams.CompanyName
                    Case "_STATEREGISTR"
                        Name.Range.Value = BOS.Params.StateRegister
                    Case "_TAXCODE"
                        Name.Range.Value = BOS.Params.TaxCode
                    Case "_UNIT"
                        Name.Range.Value = DecimalExtension.STOC(fr.RoundRate, Resources.Dram, Resources.Luma, True, True)
                    Case "_COMPANYADDR"
                        Name.Range.Value = BOS.Params.CompanyAddress
                    Case "_PHONE"
                        Name.Range.Value = BOS.Params.Phone
                    Case "_BUSADDRESS"
                        Name.Range.Value = BOS.Params.CompanyBusAddr
                    Case "_MANAGERNAME"
                        Name.Range.Value = BOS.Params.ManagerName
                    Case "_CHIEFACCTNT"
                        Name.Range.Value = BOS.Params.ChiefAccountantName

                    Case Else

                        Dim sFormula As String = ""

                        ' With the same period: P_ is the day before DateFirst (31 March of Y),
                        ' and C_ is DateLast. TP_ is PrY and TC_ the report period. TPY_ is PY and
                        ' TCY_ is CY. PYE_ is 30 June of Y-1, and PYS_ is 31 December of Y-2. CYS_
                        ' is 31 December of Y-1, and CYE_ is 30 June of Y. The two-character
                        ' prefixes are tested first; none of the longer prefixes starts with them,
                        ' so no name is caught by the wrong branch.
                        If Left(Name.Name, 2) = "P_" OrElse Left(Name.Name, 2) = "C_" Then
                            sFormula = Mid(Name.Name, 3).Trim
                            If Left(Name.Name, 2) = "P_" Then
                                FR_DateBegin = DateFirst.AddDays(-1)
                                FR_DateEnd = FR_DateBegin
                            ElseIf Left(Name.Name, 2) = "C_" Then
                                FR_DateBegin = DateLast
                                FR_DateEnd = FR_DateBegin
                            End If
                        ElseIf Left(Name.Name, 3) = "TP_" OrElse Left(Name.Name, 3) = "TC_" Then
                            sFormula = Mid(Name.Name, 4).Trim
                            If Left(Name.Name, 3) = "TP_" Then
                                FR_DateBegin = PrY_DateBegin
                                FR_DateEnd = PrY_DateEnd
                            ElseIf Left(Name.Name, 3) = "TC_" Then
                                FR_DateBegin = DateFirst
                                FR_DateEnd = DateLast
                            End If
                        ElseIf Left(Name.Name, 4) = "TPY_" OrElse Left(Name.Name, 4) = "TCY_" Then
                            sFormula = Mid(Name.Name, 5).Trim
                            If Left(Name.Name, 4) = "TPY_" Then
                                FR_DateBegin = PY_DateBegin
                                FR_DateEnd = PY_DateEnd
                            ElseIf Left(Name.Name, 4) = "TCY_" Then
                                FR_DateBegin = CY_DateBegin
                                FR_DateEnd = CY_DateEnd
                            End If
                        ElseIf Left(Name.Name, 4) = "PYE_" OrElse Left(Name.Name, 4) = "PYS_" Then
                            sFormula = Mid(Name.Name, 5).Trim
                            If Left(Name.Name, 4) = "PYE_" Then
                                FR_DateBegin = PY_DateEnd
                                FR_DateEnd = PY_DateEnd
                            ElseIf Left(Name.Name, 4) = "PYS_" Then
                                FR_DateBegin = PY_DateBegin.AddDays(-1)
                                FR_DateEnd = FR_DateBegin
                            End If
                        ElseIf Left(Name.Name, 4) = "CYS_" OrElse Left(Name.Name, 4) = "CYE_" Then
                            sFormula = Mid(Name.Name, 5).Trim
                            If Left(Name.Name, 4) = "CYS_" Then
                                FR_DateBegin = CY_DateBegin.AddDays(-1)
                                FR_DateEnd = FR_DateBegin
                            ElseIf Left(Name.Name, 4) = "CYE_" Then
                                FR_DateBegin = CY_DateEnd
                                FR_DateEnd = FR_DateBegin
                            End If
                        End If

                        ' A name with no recognised prefix leaves sFormula empty. It then either
                        ' gets the TOTAL_ number format or is left alone.
                        If sFormula <> "" Then

                            Try
                                Dim Summ As Double = fr.f(sFormula, FR_DateBegin, FR_DateEnd)
                                If Summ <> 0 Then
                                    Name.Range.Value = DecimalExtension.RoundAs(CDec(Summ / RoundRate), Precision)
                                    Name.Range.NumberFormat = DataFormat
                                Else
                                    Name.Range.Value = ""
                                End If
                            Catch exformula As Exception
                                Name.Range.Value = ""
                                ErrorFormulas = ErrorFormulas & "," & sFormula
                            End Try
                        Else
                            If Name.Name.StartsWith("TOTAL_") Then Name.Range.NumberFormat = DataFormat
                        End If
                End Select
            Next

            Mouse.OverrideCursor = Nothing
            If ErrorFormulas <> "" Then
                ' The collected list starts with a comma, which Mid(ErrorFormulas, 2) removes, so
                ' ",X,Y" becomes "X,Y".
                ErrorFormulas = Resources.FormulaCalculate & " " & Mid(ErrorFormulas, 2) & "."
                QuataVik.Core.UI.MessageBox.Show(ErrorFormulas, Core.Resources.ErrorWord, MessageBoxButton.OK, MessageBoxImage.Error)
            End If
        Catch ex As Exception

            Mouse.OverrideCursor = Nothing
            Throw New ASException(ex.Message, ex.InnerException)
        End Try
        ' Only the first worksheet has its gridlines hidden, and only after a successful fill.
        Wb.GetSpreadSheetControl.Document.Worksheets(0).ActiveView.ShowGridlines = False
        Wb.Show(True)
    End Sub

    ''' <summary>
    ''' Fills a grid-shaped form. Each row carries a code in the ColCode column, each data column
    ''' carries a sub-code in row RowCode, and each unlocked cell gets the formula "03/" + row code
    ''' + sub-code. The previous-year block is walked row by row, and each row also fills its twin
    ''' RowsDiff rows below in the current block, using current-period dates. Locked cells are
    ''' skipped, so the template's cell protection decides which cells receive numbers.
    ''' </summary>
    Private Sub ShowFinForm3Excel(ByVal DateFirst As Date, ByVal DateLast As Date, ByVal TemplateName As String, ByVal RoundRate As Double, ByVal Precision As Integer)
        Mouse.OverrideCursor = Cursors.Wait
        Dim DataFormat As String = GetExcelNumberFormatByPrecision(Precision)
        Dim Wb As New AsSpreadSheet()
        Try
            Dim TempFileName As String = SettingsHelper.GetTempFileNameByPrephix("Form03_" & Replace(DateExtension.FormatDDMMYY(DateFirst), "/", "") & "_" & Replace(DateExtension.FormatDDMMYY(DateLast), "/", ""), ".tmp")
            Dim t As TemplatesDataProvider = New TemplatesDataProvider(BOS, 0, "D")
            t.ExportToFile(TemplateName, TempFileName)
            Wb.LoadFile(TempFileName)
            Wb.Caption = Resources.Form03

            Dim wb2 As IWorkbook = Wb.GetSpreadSheetControl.Document
            Dim ColCode As Integer = wb2.DefinedNames.GetDefinedName("ColCode").Range.LeftColumnIndex
            Dim ws As Worksheet = wb2.DefinedNames.GetDefinedName("ColCode").Range.Worksheet
            Dim Col1, ColLast As Integer
            ' If reading Col1 throws, the underscore variant _Col1 is read instead; ColLast is
            ' resolved the same way.
            Try
                Col1 = wb2.DefinedNames.GetDefinedName("Col1").Range.LeftColumnIndex
            Catch ex As Exception
                Col1 = wb2.DefinedNames.GetDefinedName("_Col1").Range.LeftColumnIndex
            End Try
            Try
                ColLast = wb2.DefinedNames.GetDefinedName("ColLast").Range.LeftColumnIndex
            Catch ex As Exception
                ColLast = wb2.DefinedNames.GetDefinedName("_ColLast").Range.LeftColumnIndex
            End Try

            Dim RowCode As Integer = wb2.DefinedNames.GetDefinedName("RowCode").Range.TopRowIndex
            Dim PrevDataFirstRow As Integer = wb2.DefinedNames.GetDefinedName("PrevDataFirstRow").Range.TopRowIndex
            Dim PrevDataLastRow As Integer = wb2.DefinedNames.GetDefinedName("PrevDataLastRow").Range.TopRowIndex
            Dim CurrentDataFirstRow As Integer = wb2.DefinedNames.GetDefinedName("CurrentDataFirstRow").Range.TopRowIndex

            ' Offset from a previous-block row to its current-block twin. With PrevDataFirstRow 10
            ' and CurrentDataFirstRow 25 it is 15, so row 12 pairs with row 27. Both blocks
            ' therefore need the same row layout.
            Dim RowsDiff As Integer = CurrentDataFirstRow - PrevDataFirstRow

            Dim i, j As Integer
            Dim FormulaEngine = New FormulaEngine(BOS, DateFirst, DateLast, CDec(RoundRate), Precision)
            BOS.SetFormulaEngine(FormulaEngine)

            ' The previous-year window is the report period moved back one year, with the same
            ' start and end days in year Y-1.
            Dim PY_DateBegin As Date = DateFirst.AddYears(-1)
            Dim PY_DateEnd As Date = DateLast.AddYears(-1)

            For Each Name As DefinedName In wb2.DefinedNames
                Select Case Name.Name
                    Case "_DATE1"
                        Name.Range.Value = CDate(DateExtension.FormatDDMMYY(DateFirst))
                    Case "_DATE2"
                        Name.Range.Value = DateExtension.DateToSymbol(DateLast, False, True)
                    Case "_COMPANYNAME"
                        Name.Range.Value = BOS.CoreParams.CompanyName
                    Case "_STATEREGISTR"
                        Name.Range.Value = BOS.Params.StateRegister
                    Case "_TAXCODE"
                        Name.Range.Value = BOS.Params.TaxCode
                    Case "_UNIT"
                        Name.Range.Value = DecimalExtension.STOC(FormulaEngine.RoundRate, Resources.Dram, Resources.Luma, True, True)
                    Case "_COMPANYADDR"
                        Name.Range.Value = BOS.Params.CompanyAddress
                    Case "_PHONE"
                        Name.Range.Value = BOS.Params.Phone
                    Case "_BUSADDRESS"
                        Name.Range.Value = BOS.Params.CompanyBusAddr
                    Case "_MANAGERNAME"
                        Name.Range.Value = BOS.Params.ManagerName
                    Case "_CHIEFACCTNT"
                        Name.Range.Value = BOS.Params.ChiefAccountantName
                End Select

            Next

            wb2.Worksheets.ActiveWorksheet = ws

            For i = PrevDataFirstRow To PrevDataLastRow
                Dim sCode As String = ws.Cells(i, ColCode).Value.ToString
                ' Row codes get one leading zero and are cut to their last three characters: "12"
                ' gives "012", "123" stays "123", and "5" gives only "05".
                If Not String.IsNullOrWhiteSpace(sCode) Then sCode = Right("0" + sCode, 3)
                For j = Col1 To ColLast
                    If Not String.IsNullOrWhiteSpace(sCode) AndAlso Not ws.Cells(i, j).Protection.Locked Then
                        ' Sub-codes get a zero on both sides and keep their last three characters:
                        ' header "1" gives "010", "12" gives "120". With row code "012", the
                        ' formula is "03/012010".
                        Dim sSubCode As String = Right("0" + ws.Cells(RowCode, j).Value.ToString + "0", 3)
                        ws.Cells(i, j).NumberFormat = DataFormat
                        ws.Cells(i + RowsDiff, j).NumberFormat = DataFormat
                        Try
                            Dim Summ As Double
                            ' The first row of each block is read on its start date alone; every
                            ' other row covers the whole window.
                            If i = PrevDataFirstRow Then
                                Summ = FormulaEngine.f("03/" + sCode + sSubCode, PY_DateBegin, PY_DateBegin)
                            Else
                                Summ = FormulaEngine.f("03/" + sCode + sSubCode, PY_DateBegin, PY_DateEnd)
                            End If
                            If Summ <> 0 Then
                                ' Values are divided by RoundRate but not rounded; the number
                                ' format set above controls the decimals shown.
                                ws.Cells(i, j).Value = Summ / RoundRate
                            Else
                                ws.Cells(i, j).Value = ""
                            End If
                        Catch ex As Exception
                            ws.Cells(i, j).Value = ""
                        End Try
                        Try
                            Dim Summ As Double
                            If i = PrevDataFirstRow Then
                                Summ = FormulaEngine.f("03/" + sCode + sSubCode, DateFirst, DateFirst)
                            Else
                                Summ = FormulaEngine.f("03/" + sCode + sSubCode, DateFirst, DateLast)
                            End If
                            If Summ <> 0 Then
                                ws.Cells(i + RowsDiff, j).Value = Summ / RoundRate
                            Else
                                ws.Cells(i + RowsDiff, j).Value = ""
                            End If
                        Catch ex As Exception
                            ws.Cells(i + RowsDiff, j).Value = ""
                        End Try

                    End If
                Next
            Next
            Mouse.OverrideCursor = Nothing
        Catch ex As Exception

            Mouse.OverrideCursor = Nothing
            Throw New ASException(ex.Message, ex.InnerException)
        End Try

        ' Gridlines are hidden on every sheet, after filling succeeded.
        For Ws As Integer = 0 To Wb.GetSpreadSheetControl.Document.Worksheets.Count - 1
            Wb.GetSpreadSheetControl.Document.Worksheets(Ws).ActiveView.ShowGridlines = False
        Next

        Wb.Show(True)
    End Sub

    ''' <summary>
    ''' Uses the same grid and code scheme as ShowFinForm3Excel, but the previous and current blocks
    ''' are walked separately, each between its own first and last named rows, so the two blocks
    ''' need not line up row for row. The previous block uses the report period moved back a year;
    ''' the current block uses the report period itself. The first row of each block is read on its
    ''' start date only. DialogForFinRepA1 runs this routine for command 123.
    ''' </summary>
    Private Sub ShowFinForm3ExcelForPublicSectorAndGE(ByVal DateFirst As Date, ByVal DateLast As Date, ByVal TemplateName As String, ByVal RoundRate As Double, ByVal Precision As Integer)
        Mouse.OverrideCursor = Cursors.Wait
        Dim DataFormat As String = GetExcelNumberFormatByPrecision(Precision)
        Dim Wb As New AsSpreadSheet()
        Try
            Dim TempFileName As String = SettingsHelper.GetTempFileNameByPrephix("Form03_" & Replace(DateExtension.FormatDDMMYY(DateFirst), "/", "") & "_" & Replace(DateExtension.FormatDDMMYY(DateLast), "/", ""), ".tmp")
            Dim t As TemplatesDataProvider = New TemplatesDataProvider(BOS, 0, "D")
            t.ExportToFile(TemplateName, TempFileName)
            Wb.LoadFile(TempFileName)
            Wb.Caption = Resources.Form03

            Dim wb2 As IWorkbook = Wb.GetSpreadSheetControl.Document
            Dim ColCode As Integer = wb2.DefinedNames.GetDefinedName("ColCode").Range.LeftColumnIndex
            Dim ws As Worksheet = wb2.DefinedNames.GetDefinedName("ColCode").Range.Worksheet
            Dim Col1, ColLast As Integer
            Try
                Col1 = wb2.DefinedNames.GetDefinedName("Col1").Range.LeftColumnIndex
            Catch ex As Exception
                Col1 = wb2.DefinedNames.GetDefinedName("_Col1").Range.LeftColumnIndex
            End Try
            Try
                ColLast = wb2.DefinedNames.GetDefinedName("ColLast").Range.LeftColumnIndex
            Catch ex As Exception
                ColLast = wb2.DefinedNames.GetDefinedName("_ColLast").Range.LeftColumnIndex
            End Try

            Dim RowCode As Integer = wb2.DefinedNames.GetDefinedName("RowCode").Range.TopRowIndex
            Dim PrevDataFirstRow As Integer = wb2.DefinedNames.GetDefinedName("PrevDataFirstRow").Range.TopRowIndex
            Dim PrevDataLastRow As Integer = wb2.DefinedNames.GetDefinedName("PrevDataLastRow").Range.TopRowIndex
            Dim CurrentDataFirstRow As Integer = wb2.DefinedNames.GetDefinedName("CurrentDataFirstRow").Range.TopRowIndex
            ' This routine also needs CurrentDataLastRow; a template without that name fails here
            ' and the report aborts.
            Dim CurrentDataLastRow As Integer = wb2.DefinedNames.GetDefinedName("CurrentDataLastRow").Range.TopRowIndex

            Dim i, j As Integer
            Dim FormulaEngine = New FormulaEngine(BOS, DateFirst, DateLast, CDec(RoundRate), Precision)
            BOS.SetFormulaEngine(FormulaEngine)

            Dim PY_DateBegin As Date = DateFirst.AddYears(-1)
            Dim PY_DateEnd As Date = DateLast.AddYears(-1)

            For Each Name As DefinedName In wb2.DefinedNames
                Select Case Name.Name
                    Case "_DATE1"
                        Name.Range.Value = CDate(DateExtension.FormatDDMMYY(DateFirst))
                    Case "_DATE2"
                        Name.Range.Value = DateExtension.DateToSymbol(DateLast, False, True)
                    Case "_COMPANYNAME"
                        Name.Range.Value = BOS.CoreParams.CompanyName
                    Case "_STATEREGISTR"
                        Name.Range.Value = BOS.Params.StateRegister
                    Case "_TAXCODE"
                        Name.Range.Value = BOS.Params.TaxCode
                    Case "_UNIT"
                        Name.Range.Value = DecimalExtension.STOC(FormulaEngine.RoundRate, Resources.Dram, Resources.Luma, True, True)
                    Case "_COMPANYADDR"
                        Name.Range.Value = BOS.Params.CompanyAddress
                    Case "_PHONE"
                        Name.Range.Value = BOS.Params.Phone
                    Case "_BUSADDRESS"
                        Name.Range.Value = BOS.Params.CompanyBusAddr
                    Case "_MANAGERNAME"
                        Name.Range.Value = BOS.Params.ManagerName
                    Case "_CHIEFACCTNT"
                        Name.Range.Value = BOS.Params.ChiefAccountantName
                End Select

            Next

            wb2.Worksheets.ActiveWorksheet = ws

            For i = PrevDataFirstRow To PrevDataLastRow
                Dim sCode As String = ws.Cells(i, ColCode).Value.ToString
                If Not String.IsNullOrWhiteSpace(sCode) Then sCode = Right("0" + sCode, 3)
                For j = Col1 To ColLast
                    If Not String.IsNullOrWhiteSpace(sCode) AndAlso Not ws.Cells(i, j).Protection.Locked Then
                        Dim sSubCode As String = Right("0" + ws.Cells(RowCode, j).Value.ToString + "0", 3)
                        ws.Cells(i, j).NumberFormat = DataFormat
                        Try
                            Dim Summ As Double
                            If i = PrevDataFirstRow Then
                                Summ = FormulaEngine.f("03/" + sCode + sSubCode, PY_DateBegin, PY_DateBegin)
                            Else
                                Summ = FormulaEngine.f("03/" + sCode + sSubCode, PY_DateBegin, PY_DateEnd)
                            End If
                            If Summ <> 0 Then
                                ws.Cells(i, j).Value = Summ / RoundRate
                            Else
                                ws.Cells(i, j).Value = ""
                            End If
                        Catch ex As Exception
                            ws.Cells(i, j).Value = ""
                        End Try

                    End If
                Next
            Next

            ' The current block follows the same code rules, with DateFirst alone for its first
            ' row and DateFirst to DateLast for the rest.
            For i = CurrentDataFirstRow To CurrentDataLastRow
                Dim sCode As String = ws.Cells(i, ColCode).Value.ToString
                If Not String.IsNullOrWhiteSpace(sCode) Then sCode = Right("0" + sCode, 3)
                For j = Col1 To ColLast
                    If Not String.IsNullOrWhiteSpace(sCode) AndAlso Not ws.Cells(i, j).Protection.Locked Then
                        Dim sSubCode As String = Right("0" + ws.Cells(RowCode, j).Value.ToString + "0", 3)
                        ws.Cells(i, j).NumberFormat = DataFormat
                        Try
                            Dim Summ As Double
                            If i = CurrentDataFirstRow Then
                                Summ = FormulaEngine.f("03/" + sCode + sSubCode, DateFirst, DateFirst)
                            Else
                                Summ = FormulaEngine.f("03/" + sCode + sSubCode, DateFirst, DateLast)
                            End If
                            If Summ <> 0 Then
                                ws.Cells(i, j).Value = Summ / RoundRate
                            Else
                                ws.Cells(i, j).Value = ""
                            End If
                        Catch ex As Exception
                            ws.Cells(i, j).Value = ""
                        End Try

                    End If
                Next
            Next

            Mouse.OverrideCursor = Nothing
        Catch ex As Exception

            Mouse.OverrideCursor = Nothing
            Throw New ASException(ex.Message, ex.InnerException)
        End Try

        For Ws As Integer = 0 To Wb.GetSpreadSheetControl.Document.Worksheets.Count - 1
            Wb.GetSpreadSheetControl.Document.Worksheets(Ws).ActiveView.ShowGridlines = False
        Next

        Wb.Show(True)
    End Sub

    ''' <summary>
    ''' Fills two blocks: the first over the previous-year period, the second over the report
    ''' period. The second block is located by names ending in "Cur" and may be on another sheet.
    ''' Each unlocked cell gets the formula "04/" plus the padded row code. The column plays no part
    ''' in it, so every unlocked cell in a row gets the same formula and window. The row two above
    ''' each block's last named row is read on the start date only; all other rows cover the whole
    ''' window.
    ''' </summary>
    Private Sub ShowFinForm4Excel(ByVal DateFirst As Date, ByVal DateLast As Date, ByVal TemplateName As String, ByVal RoundRate As Double, ByVal Precision As Integer)
        Mouse.OverrideCursor = Cursors.Wait
        Dim DataFormat As String = GetExcelNumberFormatByPrecision(Precision)
        Dim Wb As New AsSpreadSheet()
        Try
            Dim TempFileName As String = SettingsHelper.GetTempFileNameByPrephix("Form04_" & Replace(DateExtension.FormatDDMMYY(DateFirst), "/", "") & "_" & Replace(DateExtension.FormatDDMMYY(DateLast), "/", ""), ".tmp")
            Dim t As TemplatesDataProvider = New TemplatesDataProvider(BOS, 0, "D")
            t.ExportToFile(TemplateName, TempFileName)
            Wb.LoadFile(TempFileName)
            Wb.Caption = Resources.Form04

            Dim wb2 As IWorkbook = Wb.GetSpreadSheetControl.Document
            Dim ColCode As Integer = wb2.DefinedNames.GetDefinedName("ColCode").Range.LeftColumnIndex
            Dim ws As Worksheet = wb2.DefinedNames.GetDefinedName("ColCode").Range.Worksheet
            Dim Col1, ColLast As Integer
            Try
                Col1 = wb2.DefinedNames.GetDefinedName("Col1").Range.LeftColumnIndex
            Catch ex As Exception
                Col1 = wb2.DefinedNames.GetDefinedName("_Col1").Range.LeftColumnIndex
            End Try
            ' ColLast and RowLast have no underscore fallback, unlike Col1 and Row1, so a template
            ' must define them under these exact names.
            ColLast = wb2.DefinedNames.GetDefinedName("ColLast").Range.LeftColumnIndex
            Dim Row1, RowLast As Integer
            Try
                Row1 = wb2.DefinedNames.GetDefinedName("Row1").Range.TopRowIndex
            Catch ex As Exception
                Row1 = wb2.DefinedNames.GetDefinedName("_Row1").Range.TopRowIndex
            End Try
            RowLast = wb2.DefinedNames.GetDefinedName("RowLast").Range.TopRowIndex

            Dim i, j As Integer
            Dim FormulaEngine = New FormulaEngine(BOS, DateFirst, DateLast, CDec(RoundRate), Precision)

            BOS.SetFormulaEngine(FormulaEngine)

            For Each Name As DefinedName In wb2.DefinedNames
                Select Case Name.Name
                    Case "_DATE1"
                        Name.Range.Value = CDate(DateExtension.FormatDDMMYY(DateFirst))
                    Case "_DATE2"
                        Name.Range.Value = DateExtension.DateToSymbol(DateLast, False, True)
                    Case "_COMPANYNAME"
                        Name.Range.Value = BOS.CoreParams.CompanyName
                    Case "_STATEREGISTR"
                        Name.Range.Value = BOS.Params.StateRegister
                    Case "_TAXCODE"
                        Name.Range.Value = BOS.Params.TaxCode
                    Case "_UNIT"
                        Name.Range.Value = DecimalExtension.STOC(FormulaEngine.RoundRate, Resources.Dram, Resources.Luma, True, True)
                    Case "_COMPANYADDR"
                        Name.Range.Value = BOS.Params.CompanyAddress
                    Case "_PHONE"
                        Name.Range.Value = BOS.Params.Phone
                    Case "_BUSADDRESS"
                        Name.Range.Value = BOS.Params.CompanyBusAddr
                    Case "_MANAGERNAME"
                        Name.Range.Value = BOS.Params.ManagerName
                    Case "_CHIEFACCTNT"
                        Name.Range.Value = BOS.Params.ChiefAccountantName
                End Select

            Next

            wb2.Worksheets.ActiveWorksheet = ws

            Dim PrY_DateBegin As Date = DateFirst.AddYears(-1)
            Dim PrY_DateEnd As Date = DateLast.AddYears(-1)

            For i = Row1 To RowLast
                Dim sCode As String = ws.Cells(i, ColCode).Value.ToString
                If Not String.IsNullOrWhiteSpace(sCode) Then sCode = Right("0" + sCode, 3)

                For j = Col1 To ColLast
                    If Not String.IsNullOrWhiteSpace(sCode) AndAlso Not ws.Cells(i, j).Protection.Locked Then
                        ' The prefixed code is rebuilt from the cell for every column, so
                        ' overwriting sCode does not compound across columns: code "7" gives
                        ' "04/07" each time.
                        sCode = "04/" + Right("0" + ws.Cells(i, ColCode).Value.ToString, 3)
                        ws.Cells(i, j).NumberFormat = DataFormat
                        Try
                            Dim Summ As Double
                            ' With RowLast at row 40, only row 38 is read on the single day
                            ' PrY_DateBegin; the other rows use the full prior-year window.
                            If i = RowLast - 2 Then
                                Summ = FormulaEngine.f(sCode, PrY_DateBegin, PrY_DateBegin)

                            Else
                                Summ = FormulaEngine.f(sCode, PrY_DateBegin, PrY_DateEnd)
                            End If
                            If Summ <> 0 Then
                                ws.Cells(i, j).Value = Summ / RoundRate
                            Else
                                ws.Cells(i, j).Value = ""
                            End If
                        Catch ex As Exception
                            ws.Cells(i, j).Value = ""
                        End Try

                    End If
                Next
            Next

            Dim ColCodeCur As Integer = wb2.DefinedNames.GetDefinedName("ColCodeCur").Range.LeftColumnIndex
            Dim Col1Cur As Integer = wb2.DefinedNames.GetDefinedName("Col1Cur").Range.LeftColumnIndex
            Dim ColLastCur As Integer = wb2.DefinedNames.GetDefinedName("ColLastCur").Range.LeftColumnIndex
            ' The second block's sheet is taken from Col1Cur and made active before it is filled.
            ws = wb2.DefinedNames.GetDefinedName("Col1Cur").Range.Worksheet
            Dim Row1Cur As Integer = wb2.DefinedNames.GetDefinedName("Row1Cur").Range.TopRowIndex
            Dim RowLastCur As Integer = wb2.DefinedNames.GetDefinedName("RowLastCur").Range.TopRowIndex

            wb2.Worksheets.ActiveWorksheet = ws

            ' The PrY variables are reused here to hold the report period itself for the second
            ' block.
            PrY_DateBegin = DateFirst
            PrY_DateEnd = DateLast

            For i = Row1Cur To RowLastCur
                Dim sCode As String = ws.Cells(i, ColCodeCur).Value.ToString
                If Not String.IsNullOrWhiteSpace(sCode) Then sCode = Right("0" + sCode, 3)
                For j = Col1Cur To ColLastCur
                    If Not String.IsNullOrWhiteSpace(sCode) AndAlso Not ws.Cells(i, j).Protection.Locked Then
                        sCode = "04/" + Right("0" + ws.Cells(i, ColCodeCur).Value.ToString, 3)
                        ws.Cells(i, j).NumberFormat = DataFormat
                        Try
                            Dim Summ As Double
                            If i = RowLastCur - 2 Then
                                Summ = FormulaEngine.f(sCode, PrY_DateBegin, PrY_DateBegin)
                            Else
                                Summ = FormulaEngine.f(sCode, PrY_DateBegin, PrY_DateEnd)
                            End If
                            If Summ <> 0 Then
                                ws.Cells(i, j).Value = Summ / RoundRate
                            Else
                                ws.Cells(i, j).Value = ""
                            End If
                        Catch ex As Exception
                            ws.Cells(i, j).Value = ""
                        End Try

                    End If
                Next
            Next

            Mouse.OverrideCursor = Nothing
        Catch ex As Exception

            Mouse.OverrideCursor = Nothing
            Throw New ASException(ex.Message, ex.InnerException)
        End Try
        For Ws As Integer = 0 To Wb.GetSpreadSheetControl.Document.Worksheets.Count - 1
            Wb.GetSpreadSheetControl.Document.Worksheets(Ws).ActiveView.ShowGridlines = False
        Next
        Wb.Show(True)
    End Sub

    ''' <summary>
    ''' Maps Precision to an Excel number format. 1 and 2 give that many decimals; any other value
    ''' gives whole numbers. Positive values carry trailing padding the width of ")" so they line up
    ''' with negatives, which appear red in parentheses: -1234.5 at precision 1 shows as (1,234.5).
    ''' </summary>
    Private Function GetExcelNumberFormatByPrecision(ByVal Precision As Integer) As String
        Select Case Precision
            Case 1
                Return "#,##0.0_);[Red](#,##0.0)"
            Case 2
                Return "#,##0.00_);[Red](#,##0.00)"
            Case Else
                Return "#,##0_);[Red](#,##0)"
        End Select
    End Function

    ''' <summary>
    ''' Parameter dialog for commands 121 to 124. Init builds the controls and picks the template;
    ''' Invoke shows the dialog and calls the matching fill routine. The previous-period controls
    ''' are read-only: the EditValueChanged handlers recompute them from the current-period
    ''' controls.
    ''' </summary>
    Friend Class DialogForFinRepA1
        Inherits DialogWindow
        ''' <summary>
        ''' WithEvents is needed for the Handles clauses below. The previous-period controls only
        ''' receive values, so they are plain fields.
        ''' </summary>
        Private WithEvents DC_CurYearEnd As DateEditControl
        Private WithEvents DC_CurDateBegin As DateEditControl
        Private WithEvents DC_CurDateEnd As DateEditControl
        Private DC_PrvYearEnd As DateEditControl
        Private DC_PrvDateBegin As DateEditControl
        Private DC_PrvDateEnd As DateEditControl
        ''' <summary>
        ''' Set only when more than one template matches. Invoke reads its Code only when no single
        ''' template name was stored.
        ''' </summary>
        Private DD_PrintTemplate As DropDownControl = Nothing
        Public Sub New()
            MyBase.New(Nothing)
        End Sub

        ''' <summary>
        ''' Builds the layout for Command. Command 121 shows a year-end date and a derived previous
        ''' year end. Every other command shows a current period, a derived previous period and the
        ''' same-year validation. An unknown command still gets that layout, but then throws when no
        ''' template variant matches it.
        ''' </summary>
        Private Sub Init(ByVal Command As Short)
            HelpId = "Accounting_Reports_FinancialReports"
            Dim group As DevExpress.Xpf.LayoutControl.LayoutGroup = AddHorizontalLayoutGroup(Nothing, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, "")

            Select Case Command
                Case 121
                    ' No WindowValidation handler is attached under this name.
                    Name = "BalanceSheet"
                    AddStoreValuesButton(group)

                    DC_CurYearEnd = AddDateControl(group, "CurYearEnd", Core.Resources.EndOfYear, False, True, True)
                    DC_PrvYearEnd = AddDateControl("PrvYearEnd", Core.Resources.EndOfLastYear, False, True, True)
                    AddSpecialDateButton(group, DC_CurYearEnd, Nothing)
                    DC_PrvYearEnd.IsReadOnly = True
                    ' Set after DC_PrvYearEnd exists, so when the change handler copies into that
                    ' control, the field is already assigned.
                    DC_CurYearEnd.EditValue = Core.UI.Settings.HostingEnvironment.DateEnd

                Case Else
                    ' The name "FinReps" makes ParametersDialogValidation read
                    ' CurDateBegin/CurDateEnd and require both dates in one calendar year.
                    Name = "FinReps"

                    AddStoreValuesButton(group)

                    DC_CurDateBegin = AddDateControl(group, "CurDateBegin", Core.Resources.ReportPeriod, False, True, True)
                    DC_CurDateEnd = AddDateControl(group, "CurDateEnd", "", False, True, True)
                    AddSpecialDateButton(group, DC_CurDateBegin, DC_CurDateEnd)

                    group = AddHorizontalLayoutGroup(Nothing, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, "")
                    DC_PrvDateBegin = AddDateControl(group, "PrvDateBegin", BusinessObjects.Resources.Resources.PreviousReportPeriod, False, True, True)
                    DC_PrvDateEnd = AddDateControl(group, "PrvDateEnd", "", False, True, True)
                    DC_PrvDateBegin.IsReadOnly = True
                    DC_PrvDateEnd.IsReadOnly = True
                    ' Assigned after both previous-period controls exist, for the same reason as
                    ' the year-end case above.
                    DC_CurDateBegin.EditValue = Core.UI.Settings.HostingEnvironment.DateBegin
                    DC_CurDateEnd.EditValue = Core.UI.Settings.HostingEnvironment.DateEnd

                    AddHandler WindowValidation, AddressOf modFinReports.ParametersDialogValidation
            End Select

            AddLine()
            Dim NC_Div As DevExpress.Xpf.Editors.PopupCalcEdit = DirectCast(AddNumericControl("RoundRate", BusinessObjects.Resources.Resources.QntUnit, 16, 0, True, False, True, True), DevExpress.Xpf.Editors.PopupCalcEdit)
            ' The default divisor is 1000 under the Armenia localization and 1 elsewhere. Invoke
            ' passes it to the fill routines as RoundRate.
            NC_Div.Value = If(SettingsHelper.Localization = Localizations.Armenia, 1000, 1)
            Dim SE_RndLvl As DevExpress.Xpf.Editors.SpinEdit = DirectCast(AddSpinEdit("RndLvl", Core.Resources.DegreeOfRound, 0D, 2D, 50.0, True), DevExpress.Xpf.Editors.SpinEdit)
            ' Default precision 1, which selects the one-decimal number format.
            SE_RndLvl.Value = 1

            Dim sTmp As String = ""
            Dim TP As List(Of PrintTemplate)
            Dim VariantCode As Byte
            ' Command picks the caption and the template variant: 121 maps to variant 100, while
            ' 122 to 124 use their own number.
            Select Case Command
                Case 121
                    Caption = BusinessObjects.Resources.Resources.FinacialReport1
                    VariantCode = 100
                Case 122
                    Caption = BusinessObjects.Resources.Resources.Form02
                    VariantCode = 122
                Case 123
                    Caption = BusinessObjects.Resources.Resources.Form03
                    VariantCode = 123
                Case 124
                    Caption = BusinessObjects.Resources.Resources.Form04
                    VariantCode = 124
                Case Else
                    Throw New ASException(Core.Resources.PrintTemplateNotFound)
            End Select
            TP = BOS.Cache.Templates("D").GetReportPrintTemplates(VariantCode, "", ".xls")
            ' With exactly one .xls template, its name is stored directly. With several, the user
            ' picks from a dropdown preset to the first one, and the stored name stays empty so
            ' Invoke falls back to the dropdown.
            If TP.Count = 0 Then
                Throw New ASException(Core.Resources.PrintTemplateNotFound)
            ElseIf TP.Count = 1 Then
                sTmp = TP(0).Name
            Else
                DD_PrintTemplate = AddDropDownControl("PrintTemplate", Core.Resources.PrintTemplate, New DirectoriesInner.PrintTemplatesDataView(VariantCode), True, False, False, True, -1)
                DD_PrintTemplate.InnerCodeEdit.Width = 150
                DD_PrintTemplate.InnerCodeEdit.EditValue = TP(0).Name
            End If
            Properties.Add("TemplateCode", sTmp)

        End Sub

        ''' <summary>
        ''' Runs Init, shows the dialog and, when it is confirmed, passes the chosen values to the
        ''' fill routine for Command. For 121, PrvYearEnd becomes DateFirst and CurYearEnd becomes
        ''' DateLast; the Armenia localization uses BalanceForm rows, and every other localization
        ''' uses named formulas. Any exception, whether from Init or from a fill routine, comes out
        ''' as ASException carrying the caught message and its inner exception.
        ''' </summary>
        Friend Sub Invoke(ByVal Command As Short)
            Try
                Init(Command)
                If ShowDialog() Then
                    Dim TemplateName As String = DirectCast(Properties("TemplateCode"), String)
                    ' An empty stored name means several templates matched, so the dropdown's
                    ' selected code is used.
                    If String.IsNullOrWhiteSpace(TemplateName) Then TemplateName = DD_PrintTemplate.Code

                    If Command = 121 Then
                        If SettingsHelper.Localization = Localizations.Armenia Then
                            ' RoundRate is read as Decimal and widened to the Double parameter;
                            ' RndLvl becomes the Precision argument.
                            BalancePreviewExcel(CDate(Value("PrvYearEnd")), CDate(Value("CurYearEnd")), TemplateName, CDec(Value("RoundRate")), CInt(Value("RndLvl")))
                        Else
                            BalancePreviewExcelInt(CDate(Value("PrvYearEnd")), CDate(Value("CurYearEnd")), TemplateName, CDec(Value("RoundRate")), CInt(Value("RndLvl")))
                        End If
                    ElseIf Command = 122 Then
                        ShowFinForm2ExcelInt(CDate(Value("CurDateBegin")), CDate(Value("CurDateEnd")), TemplateName, CDec(Value("RoundRate")), CInt(Value("RndLvl")))
                    ElseIf Command = 123 Then
                        ShowFinForm3ExcelForPublicSectorAndGE(CDate(Value("CurDateBegin")), CDate(Value("CurDateEnd")), TemplateName, CDec(Value("RoundRate")), CInt(Value("RndLvl")))
                    ElseIf Command = 124 Then
                        ShowFinForm4Excel(CDate(Value("CurDateBegin")), CDate(Value("CurDateEnd")), TemplateName, CDec(Value("RoundRate")), CInt(Value("RndLvl")))
                    End If
                End If

            Catch ex As Exception
                Throw New ASException(ex.Message, ex.InnerException)
            End Try
        End Sub

        Private Sub DC_CurYearEnd_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DC_CurYearEnd.EditValueChanged
            If DC_CurYearEnd.EditValue.HasValue Then
                ' The previous year end is 31 December of the year before the chosen date: 30 June
                ' of year Y gives 31 December of Y-1. Clearing the current date clears it too.
                DC_PrvYearEnd.EditValue = DateSerial(DC_CurYearEnd.EditValue.Value.Year, 1, 1).AddDays(-1)
            Else
                DC_PrvYearEnd.EditValue = DC_CurYearEnd.EditValue
            End If
        End Sub

        Private Sub DC_CurDateBegin_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DC_CurDateBegin.EditValueChanged
            If DC_CurDateBegin.EditValue.HasValue Then
                ' Shifts the start back one year. AddYears clamps 29 February, so 29 February of a
                ' leap year Y gives 28 February of Y-1. Clearing the current start clears it too.
                DC_PrvDateBegin.EditValue = DC_CurDateBegin.EditValue.Value.AddYears(-1)
            Else
                DC_PrvDateBegin.EditValue = DC_CurDateBegin.EditValue
            End If
        End Sub

        Private Sub DC_CurDateEnd_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DC_CurDateEnd.EditValueChanged
            If DC_CurDateEnd.EditValue.HasValue Then
                ' The same one-year shift for the period end, so the read-only previous period
                ' follows the current one.
                DC_PrvDateEnd.EditValue = DC_CurDateEnd.EditValue.Value.AddYears(-1)
            Else
                DC_PrvDateEnd.EditValue = DC_CurDateEnd.EditValue
            End If
        End Sub

    End Class

End Module
