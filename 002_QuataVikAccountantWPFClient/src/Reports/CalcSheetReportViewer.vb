' Builds a monthly calculation sheet report for each employee, listing fee and hold rows, received
' and spent totals and a closing balance. The constructor registers the report parameters, and the
' typed properties read and write them. ShowDialog fills those parameters from a dialog window.
' BeforeShowReport loads CalculationSheet objects for the month through BOS.CS, either for each ID
' in a supplied list or by the chosen employee and department, and passes them to
' CalculationSheet, which writes two tables per sheet to the report panel. mEmployeeID is assigned
' only in the EmployeeCode setter, so the employee code must be set through that property before
' the report is built.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Reports
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports System.Windows
Imports DevExpress.Xpf.Editors
Imports QuataVik.Core.UI.Pure
Imports DevExpress.Xpf.LayoutControl

Namespace Reports
    Public Class CalcSheetReportViewer
        Inherits AsReport

        ''' <summary>
        ''' Employee ID resolved from EmployeeCode; -1 when the code is blank or not found in the
        ''' employee cache. BeforeShowReport passes it to BOS.CS.GetCalcSheetRows only when no ID
        ''' list was given.
        ''' </summary>
        Private mEmployeeID As Int32 = -1
        ''' <summary>
        ''' Set once in the constructor from whether an ID list was passed. It switches the report
        ''' between list mode and employee/department filter mode, in data loading, in dialog layout
        ''' and in table styling.
        ''' </summary>
        Dim IsForSelectedEmployees As Boolean = False
        Dim ListOfSelectedEmployeesID As List(Of Int32)
        Public Property ShowDetailedCaption As Boolean = True
        ''' <summary>
        ''' When True, an empty result throws ASException with the no-information message instead of
        ''' printing that message on the panel and returning False.
        ''' </summary>
        Public Property RaiseError As Boolean = False
        ''' <summary>
        ''' Passing a list of employee IDs puts the report in list mode. The EmployeeCode and
        ''' Department parameters then get False as their fifth argument, and the dialog leaves out
        ''' their editors.
        ''' </summary>
        Sub New(Optional ListOfEmployeesID As List(Of Int32) = Nothing)
            ListOfSelectedEmployeesID = ListOfEmployeesID
            IsForSelectedEmployees = ListOfSelectedEmployeesID IsNot Nothing
            HelpId = "Salary_Reports_ComputationForm"
            Me.DialogSupported = True
            ' The month defaults to BOS.Params.WgCalcDate. Only its year and month are used later,
            ' because the day is replaced by 1 or by the month's last day.
            Me.AddParameter("RepDate", Core.Resources.DatePeriod, BOS.Params.WgCalcDate, "dd/MM/yy", True, Nothing)
            Me.AddParameter("EmployeeCode", Core.Resources.Employee, "", "", Not IsForSelectedEmployees, Nothing)
            Me.AddParameter("Department", BusinessObjects.Resources.Resources.Department, "", "", Not IsForSelectedEmployees, Nothing)
            Me.AddParameter("ShowHours", BusinessObjects.Resources.Resources.ShowHoursInRList, False, "", True, Nothing)
            Me.AddParameter("Extended", Core.Resources.Extended, False, "", True, Nothing)
        End Sub

        ''' <summary>
        ''' Typed wrappers over the Parameters collection. Each getter returns the stored parameter
        ''' value converted to the property type, so every parameter registered in the constructor
        ''' must exist under the same key.
        ''' </summary>
        Public Property RepDate As DateTime
            Get
                Return Parameters("RepDate").Value
            End Get
            Set(ByVal Value As DateTime)
                Parameters("RepDate").Value = Value
            End Set
        End Property

        Public Property EmployeeCode As String
            Get
                Return Parameters("EmployeeCode").Value
            End Get
            Set(ByVal value As String)
                Parameters("EmployeeCode").Value = value
                ' A blank or whitespace code clears the employee filter by resetting the ID to -1,
                ' without a cache lookup.
                If String.IsNullOrWhiteSpace(value) Then
                    mEmployeeID = -1
                    Exit Property
                End If
                ' Looks the code up in the employee cache. An unknown code also gives -1, so the
                ' report then runs as if no employee had been chosen, while the parameter still
                ' shows the typed code.
                Dim data As BusinessObjects.Directories.EmployeesCacheRow = BOS.Cache.Employees.GetEmployeeByCode(value, True)
                If data IsNot Nothing Then
                    mEmployeeID = data.EmployeeID
                Else
                    mEmployeeID = -1
                End If
            End Set
        End Property

        Public Property Department As String
            Get
                Return Parameters("Department").Value
            End Get
            Set(ByVal Value As String)
                Parameters("Department").Value = Value
            End Set
        End Property

        Public Property ShowHours As Boolean
            Get
                Return Parameters("ShowHours").Value
            End Get
            Set(ByVal Value As Boolean)
                Parameters("ShowHours").Value = Value
            End Set
        End Property

        Public Property Extended As Boolean
            Get
                Return Parameters("Extended").Value
            End Get
            Set(ByVal Value As Boolean)
                Parameters("Extended").Value = Value
            End Set
        End Property

        ''' <summary>
        ''' Fixed report name, also given to the dialog window as its Name in ShowDialog.
        ''' </summary>
        Public Overrides ReadOnly Property Name As String
            Get
                Return "CalculationSheet"
            End Get
        End Property

        ''' <summary>
        ''' The detailed caption spans the whole month of RepDate. For a RepDate in a 30-day month,
        ''' DateSerial is given day 30, so the caption runs from the month's first date to its 30th,
        ''' both formatted day/month/two-digit year.
        ''' </summary>
        Public Overrides Function Caption() As String
            If ShowDetailedCaption Then
                Return String.Format(BusinessObjects.Resources.Resources.WgRepRListInPeriod, RepDate.FormatDDMMYY(), DateSerial(RepDate.Year, RepDate.Month,
                                                                                                                    Date.DaysInMonth(RepDate.Year, RepDate.Month)).FormatDDMMYY())
            Else
                Return BusinessObjects.Resources.Resources.WgRepRList
            End If
        End Function

        ''' <summary>
        ''' Clears the panel, fills one list with calculation sheets for the first day of RepDate's
        ''' month, and renders them. It returns True after rendering or on cancel, and False when
        ''' nothing was found and RaiseError is off.
        ''' </summary>
        Public Overrides Function BeforeShowReport() As Boolean
            With ReportPanel()
                .ClearAll()

                Dim CalcularSheets As New List(Of BusinessObjects.Reports.CalculationSheet)
                ' Data is always requested for the first day of the month, whatever day RepDate
                ' holds.
                Dim Date1 As Date = DateSerial(RepDate.Year, RepDate.Month, 1)
                If IsForSelectedEmployees Then
                    For Each EmployeeID As Int32 In ListOfSelectedEmployeesID
                        ' Each call appends into the same CalcularSheets list, so several
                        ' employees give several sheets rendered in list order.
                        BOS.CS.GetCalcSheetRows(CalcularSheets, Date1, EmployeeID)
                        ' Cancellation is checked between employees and returns True without
                        ' rendering the sheets collected so far.
                        If Me.IsCanceled Then Return True
                    Next
                Else
                    ' Filter mode uses the resolved mEmployeeID together with the Department code;
                    ' both may be empty or -1.
                    BOS.CS.GetCalcSheetRows(CalcularSheets, Date1, mEmployeeID, Department)
                End If
                If (CalcularSheets.Count) = 0 Then
                    If RaiseError Then Throw New ASException(BusinessObjects.Resources.Resources.WgNoInform)
                    ReportPanel.AddString(BusinessObjects.Resources.Resources.WgNoInform)
                    Return False
                Else
                    ' Alternating row shading is turned off in list mode and on in filter mode.
                    .EvenOddStyle = Not IsForSelectedEmployees
                    CalculationSheet(CalcularSheets)
                End If
            End With
            Return True
        End Function

        ''' <summary>
        '''  tablax@ a tablay hashvi mej@
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub CalculationSheet(ByVal CalculationSheets As List(Of BusinessObjects.Reports.CalculationSheet))
            ' For each sheet, writes a heading table (company, month, department and employee) and
            ' a detail table of fee and hold rows. After the detail rows come a subtotal before
            ' the first 971 row, a total row, a 951 balance row, an optional mismatch warning,
            ' rows for codes 989 and 987, optional signature rows and a page break between sheets.
            Dim sTitle1, sTitle2 As String
            Dim TaxFreeHours As List(Of Object) = New List(Of Object)
            ' Column offset of 1 when the hours column is shown. Detail rows have 7 + Add cells:
            ' code, name, days, optional hours, fees, marker, holds, marker.
            Dim Add As Int16 = 0
            Dim CurRow As List(Of Object) = New List(Of Object)
            ' These two lists keep the last built row across detail rows. A new list is built only
            ' when the amount is nonzero, and a row is printed only under the same nonzero test.
            Dim MandPens As List(Of Object) = New List(Of Object)
            Dim StampFee As List(Of Object) = New List(Of Object)
            Dim SumRecieved As Decimal
            Dim SumSpent As Decimal
            Dim CashRemainOfLastMonth As Decimal

            If ShowHours Then
                Add = 1
            End If

            For Each CalculationSheet As BusinessObjects.Reports.CalculationSheet In CalculationSheets
                ' Per-sheet flag, so that the subtotal before the first 971 row appears once in
                ' each sheet.
                Dim firstRow As Boolean = True
                ' Rows for codes 989 and 987 are collected per sheet and printed after the balance
                ' row.
                TaxFreeHours = New List(Of Object)
                ' Table titles are built from the employee code, so each sheet's rows are added to
                ' that employee's own tables.
                sTitle1 = CalculationSheet.EmployeeCode & "Table1"
                ReportPanel.AddString("")
                ' The heading table has a single 2000-wide column, so each heading cell with
                ' ColumnSpan 1 fills the whole width.
                Dim TableCoulumnHeaders As List(Of AsRepColumn) = GetListOfHeaderRepColumn()
                ReportPanel.AddTableDefinition(sTitle1, TableCoulumnHeaders)
                Dim HeaderRow As List(Of AsRepRowCell) = New List(Of AsRepRowCell)
                Dim RowCell As New AsRepRowCell()
                RowCell.ColumnSpan = 1
                RowCell.sValue = BOS.CoreParams.CompanyName
                RowCell.Alignment = TextAlignment.Left
                RowCell.ValueStyle = AsRepColStyle.TextStyle
                HeaderRow.Add(RowCell)
                ReportPanel.AddTableSpanRow(sTitle1, HeaderRow, AsRepRowStyle.TableColumnsHeader)
                HeaderRow = New List(Of AsRepRowCell)
                RowCell = New AsRepRowCell()
                With RowCell
                    .ColumnSpan = 1
                    .sValue = BusinessObjects.Resources.Resources.WgRepRList & Core.Resources.ArmenianBut & RepDate.MonthName() & " " & Year(RepDate) & Core.Resources.DtocShortYear
                    .Alignment = TextAlignment.Left
                    .ValueStyle = AsRepColStyle.TextStyle
                End With
                HeaderRow.Add(RowCell)
                ReportPanel.AddTableSpanRow(sTitle1, HeaderRow, AsRepRowStyle.TableColumnsHeader)
                HeaderRow = New List(Of AsRepRowCell)
                RowCell = New AsRepRowCell()
                With RowCell
                    .ColumnSpan = 1
                    .sValue = BusinessObjects.Resources.Resources.Department & " " & CalculationSheet.Department & "; " & BusinessObjects.Resources.Resources.TabShort & " " & CalculationSheet.EmployeeCode & ";  " & CalculationSheet.EmployeeName & "  " & BusinessObjects.Resources.Resources.WgGetting
                    .Alignment = TextAlignment.Left
                    .ValueStyle = AsRepColStyle.TextStyle
                End With
                HeaderRow.Add(RowCell)
                ReportPanel.AddTableSpanRow(sTitle1, HeaderRow, AsRepRowStyle.TableColumnsHeader)
                ReportPanel.AddString("")
                sTitle2 = CalculationSheet.EmployeeCode & "Table2"
                ' The detail table has 7 or 8 columns, depending on ShowHours, and no top borders
                ' because forTotal is False.
                Dim TableCoulumns As List(Of AsRepColumn) = GetListOfRepColumns(False)
                ReportPanel.AddTableDefinition(sTitle2, TableCoulumns)
                ReportPanel.AddTableColumnsHeader(sTitle2)

                ' The totals are reset for each sheet, so amounts from one employee never carry
                ' into the next.
                SumRecieved = 0
                SumSpent = 0
                CashRemainOfLastMonth = 0
                For Each Row As BusinessObjects.Reports.CalculationSheetRow In CalculationSheet.CalculationSheetRows
                    ' The main rows are codes that do not start with 9, the listed 9xx codes, and
                    ' any code BOS.CS.SysFeeIsBenefit accepts. All other codes go to the Else
                    ' branch, which prints only selected codes and feeds the totals.
                    If Left(Row.FeeHoldCode, 1) <> "9" OrElse StringExtension.Inlist(Row.FeeHoldCode, "971", "973", "941", "942", "943", "945", "905", "944", "900") OrElse BOS.CS.SysFeeIsBenefit(Row.FeeHoldCode) Then
                        If Row.FeeHoldCode = "971" Then
                            ' Before the first 971 row, adds a subtotal row with the received and
                            ' spent sums accumulated so far. Its 7 cells match the detail columns
                            ' because the third cell spans days and hours when hours are shown.
                            If firstRow Then
                                firstRow = False
                                HeaderRow = New List(Of AsRepRowCell)
                                RowCell = New AsRepRowCell()
                                RowCell.sValue = ""
                                With RowCell
                                    .Borders.Add(BorderType.AllBorders)
                                    .Borders.Add(BorderType.TopBorder)
                                End With
                                HeaderRow.Add(RowCell)
                                RowCell = New AsRepRowCell()
                                RowCell.sValue = Core.Resources.Total & " " & BusinessObjects.Resources.Resources.FeeHoldShort
                                RowCell.FontWeight = FontWeights.Bold
                                With RowCell
                                    .Borders.Add(BorderType.AllBorders)
                                    .Borders.Add(BorderType.BottomBorder)
                                End With
                                HeaderRow.Add(RowCell)
                                RowCell = New AsRepRowCell()
                                With RowCell
                                    If ShowHours Then
                                        .ColumnSpan = 2
                                    Else
                                        .ColumnSpan = 1
                                    End If
                                    .sValue = ""
                                    .Borders.Add(BorderType.AllBorders)
                                    .Borders.Add(BorderType.TopBorder)
                                End With
                                HeaderRow.Add(RowCell)
                                RowCell = New AsRepRowCell()
                                With RowCell
                                    .sValue = SumRecieved
                                    .Borders.Add(BorderType.AllBorders)
                                    .Borders.Add(BorderType.TopBorder)
                                    .FontWeight = FontWeights.Bold
                                    .Alignment = TextAlignment.Right
                                    .ValueStyle = AsRepColStyle.CurrencyStyle
                                End With
                                HeaderRow.Add(RowCell)
                                RowCell = New AsRepRowCell()
                                With RowCell
                                    .sValue = ""
                                    .Borders.Add(BorderType.AllBorders)
                                    .Borders.Add(BorderType.TopBorder)
                                End With
                                HeaderRow.Add(RowCell)
                                RowCell = New AsRepRowCell()
                                With RowCell
                                    .sValue = SumSpent
                                    .Borders.Add(BorderType.AllBorders)
                                    .Borders.Add(BorderType.TopBorder)
                                    .FontWeight = FontWeights.Bold
                                    .Alignment = TextAlignment.Right
                                    .ValueStyle = AsRepColStyle.CurrencyStyle
                                End With
                                HeaderRow.Add(RowCell)
                                RowCell = New AsRepRowCell()
                                With RowCell
                                    .sValue = ""
                                    .Borders.Add(BorderType.AllBorders)
                                    .Borders.Add(BorderType.TopBorder)
                                End With
                                HeaderRow.Add(RowCell)
                                ReportPanel.AddTableSpanRow(sTitle2, HeaderRow, AsRepRowStyle.TableColumnsHeader)

                            End If
                        End If

                        ' Starts a detail row with code, caption and days. The day count is
                        ' rounded to a whole number with a leading digit, and a zero count is
                        ' shown as an empty cell, so 21.6 days print as 22.
                        CurRow = New List(Of Object)
                        CurRow.Add(Row.FeeHoldCode)
                        CurRow.Add(Row.FeeHoldCaption)
                        CurRow.Add(IIf(Row.Days <> 0, FormatNumber(Row.Days, 0, TriState.True, TriState.UseDefault, TriState.UseDefault), ""))
                        ' The hours cell is added only when the hours column exists, which keeps
                        ' each later cell at index offset by Add.
                        If ShowHours Then
                            If Row.Hours = 0 Then
                                CurRow.Add("")
                            Else
                                CurRow.Add(Row.Hours)
                            End If
                        End If
                        ' Rows with CalcDue False add to the totals. Hold-type rows (FeeHoldType
                        ' 2, or codes 971, 973 and 905) go to the holds column and SumSpent; the
                        ' rest go to the fees column and SumRecieved.
                        If Not Row.CalcDue Then
                            If Row.FeeHoldType = 2 OrElse StringExtension.Inlist(Row.FeeHoldCode, "971", "973", "905") Then
                                If Row.FeeHoldCode = "971" Then
                                    ' For 971 the caption also shows the row's FactDate. The
                                    ' caption is at index 1.
                                    CurRow(1) = Row.FeeHoldCaption & " " & Row.FactDate
                                End If
                                CurRow.Add("")
                                CurRow.Add("")
                                CurRow.Add(Row.SummaR)
                                CurRow.Add("")
                                SumSpent += Row.SummaR
                            Else
                                ' Fee amount at index 3 + Add, then an empty marker cell.
                                CurRow.Add(Row.SummaR)
                                CurRow.Add("")
                                ' For 942, 943 and 948 the holds column shows the income tax
                                ' amount with a * marker. Separate pension and stamp fee rows are
                                ' prepared when their amounts are nonzero; each has its amount in
                                ' the holds column.
                                If Row.FeeHoldCode = "942" OrElse Row.FeeHoldCode = "943" OrElse Row.FeeHoldCode = "948" Then
                                    CurRow.Add(Row.IncomeTaxSumm) 'gumarayin ev masnakan tvyal@
                                    CurRow.Add("*")
                                    If Row.SummMandPens <> 0 Then
                                        MandPens = New List(Of Object)
                                        MandPens.Add("")
                                        MandPens.Add(BusinessObjects.Resources.Resources.FHMandatoryPension)
                                        MandPens.Add("")
                                        If ShowHours Then MandPens.Add("")
                                        MandPens.Add("")
                                        MandPens.Add("")
                                        MandPens.Add(Row.SummMandPens)
                                        MandPens.Add("*")
                                    End If
                                    If Row.SummStampFee <> 0 Then
                                        StampFee = New List(Of Object)
                                        StampFee.Add("")
                                        StampFee.Add(BusinessObjects.Resources.Resources.StampFee)
                                        StampFee.Add("")
                                        If ShowHours Then StampFee.Add("")
                                        StampFee.Add("")
                                        StampFee.Add("")
                                        StampFee.Add(Row.SummStampFee)
                                        StampFee.Add("*")
                                    End If
                                Else
                                    CurRow.Add("")
                                    CurRow.Add("")
                                End If
                                ' Only rows with CalcDue False add to SumRecieved or SumSpent.
                                ' CalcDue rows are printed with a * marker but leave the totals
                                ' unchanged.
                                SumRecieved += Row.SummaR
                            End If
                        Else
                            ' CalcDue rows: two empty cells are added first, so the row already
                            ' has fees and fees-marker cells at 3 + Add and 4 + Add.
                            CurRow.Add("")
                            CurRow.Add("")
                            If Row.FeeHoldType = 2 Then
                                ' A hold type fills the holds column and its marker, giving the
                                ' full 7 + Add cells.
                                CurRow.Add(Row.SummaR)
                                CurRow.Add("*")
                            Else
                                ' Other types overwrite the two cells just added, putting the
                                ' amount in the fees column with a * marker, then fill the holds
                                ' pair below.
                                CurRow(3 + Add) = Row.SummaR
                                CurRow(4 + Add) = "*"
                                If Row.FeeHoldCode = "942" OrElse Row.FeeHoldCode = "943" OrElse Row.FeeHoldCode = "948" Then
                                    CurRow.Add(Row.IncomeTaxSumm) 'gumarayin ev masnakan tvyal@
                                    CurRow.Add("*")
                                    If Row.SummMandPens <> 0 Then
                                        MandPens = New List(Of Object)
                                        MandPens.Add("")
                                        MandPens.Add(BusinessObjects.Resources.Resources.FHMandatoryPension)
                                        MandPens.Add("")
                                        If ShowHours Then MandPens.Add("")
                                        MandPens.Add("")
                                        MandPens.Add("")
                                        MandPens.Add(Row.SummMandPens)
                                        MandPens.Add("*")
                                    End If
                                    If Row.SummStampFee <> 0 Then
                                        StampFee = New List(Of Object)
                                        StampFee.Add("")
                                        StampFee.Add(BusinessObjects.Resources.Resources.StampFee)
                                        StampFee.Add("")
                                        If ShowHours Then StampFee.Add("")
                                        StampFee.Add("")
                                        StampFee.Add("")
                                        StampFee.Add(Row.SummStampFee)
                                        StampFee.Add("*")
                                    End If
                                ElseIf Row.FeeHoldCode = "900" Then
                                    CurRow.Add("")
                                    CurRow.Add("")
                                    ' For 900 the extra row puts the taxable amount in the fees
                                    ' column with a marker, not in the holds column as for the
                                    ' pension rows above.
                                    If Row.SummMandPens <> 0 Then
                                        MandPens = New List(Of Object)
                                        MandPens.Add("")
                                        MandPens.Add(BusinessObjects.Resources.Resources.IncludTaxableSumm)
                                        MandPens.Add("")
                                        If ShowHours Then MandPens.Add("")
                                        MandPens.Add(Row.SummMandPens)
                                        MandPens.Add("*")
                                        MandPens.Add("")
                                        MandPens.Add("")
                                    End If
                                Else
                                    CurRow.Add("")
                                    CurRow.Add("")
                                End If
                            End If
                        End If
                        ' A 900 row with a zero amount is not printed, although its pension row
                        ' below can still appear.
                        If Row.FeeHoldCode <> "900" OrElse Row.SummaR <> 0 Then ' 900-i 0-i depqum chenq gcum
                            ReportPanel.AddTableRow(sTitle2, CurRow)
                        End If
                        ' Pension rows are printed only after 900, 942 and 943 rows, and stamp fee
                        ' rows only after 942 and 943, each only when the amount is nonzero, which
                        ' is also when the list was rebuilt for this row.
                        If Row.FeeHoldCode = "900" OrElse Row.FeeHoldCode = "942" OrElse Row.FeeHoldCode = "943" Then
                            If Row.SummMandPens <> 0 Then
                                ReportPanel.AddTableRow(sTitle2, MandPens)
                            End If
                        End If
                        If (Row.FeeHoldCode = "942" OrElse Row.FeeHoldCode = "943") AndAlso Row.SummStampFee <> 0 Then
                            ReportPanel.AddTableRow(sTitle2, StampFee)
                        End If
                    Else
                        ' Nonzero amounts for these codes are printed as holds rows with no
                        ' marker. 989 and 987 are set aside for later, and other codes in this
                        ' branch print nothing.
                        If StringExtension.Inlist(Row.FeeHoldCode, "904", "911", "902", "903", "906", "907") AndAlso Row.SummaR <> 0 Then
                            '0-ne paymanavorvac gumarnery jveni derum
                            CurRow = New List(Of Object)
                            CurRow.Add(Row.FeeHoldCode)
                            CurRow.Add(Row.FeeHoldCaption)
                            CurRow.Add(IIf(Row.Days <> 0, FormatNumber(Row.Days, 0, TriState.True, TriState.UseDefault, TriState.UseDefault), ""))
                            If ShowHours Then CurRow.Add("")
                            CurRow.Add("")
                            CurRow.Add("")
                            CurRow.Add(Row.SummaR)
                            CurRow.Add("")
                            ReportPanel.AddTableRow(sTitle2, CurRow)
                        ElseIf Row.FeeHoldCode = "989" Then
                            ' 989 and 987 both append to the same TaxFreeHours list, which is
                            ' printed as one table row per code.
                            TaxFreeHours.Add(Row.FeeHoldCode)
                            TaxFreeHours.Add(Row.FeeHoldCaption)
                            TaxFreeHours.Add(IIf(Row.Days <> 0, FormatNumber(Row.Days, 0, TriState.True, TriState.UseDefault, TriState.UseDefault), ""))
                            If ShowHours Then TaxFreeHours.Add("")
                            TaxFreeHours.Add("")
                            TaxFreeHours.Add("")
                            TaxFreeHours.Add(Row.SummaR)
                            TaxFreeHours.Add("")
                        ElseIf Row.FeeHoldCode = "987" Then
                            TaxFreeHours.Add(Row.FeeHoldCode)
                            TaxFreeHours.Add(Row.FeeHoldCaption)
                            TaxFreeHours.Add(IIf(Row.Days <> 0, FormatNumber(Row.Days, 0, TriState.True, TriState.UseDefault, TriState.UseDefault), ""))
                            If ShowHours Then TaxFreeHours.Add("")
                            TaxFreeHours.Add("")
                            TaxFreeHours.Add("")
                            TaxFreeHours.Add(Row.SummaR)
                            TaxFreeHours.Add("")
                        End If
                        ' Nonzero amounts for these codes add to SumSpent even though they fall
                        ' outside the main filter. 902 is printed above but not added here.
                        If Row.FeeHoldCode = "904" AndAlso Row.SummaR <> 0 Then
                            SumSpent += Row.SummaR
                        End If
                        If Row.FeeHoldCode = "911" AndAlso Row.SummaR <> 0 Then
                            SumSpent += Row.SummaR
                        End If
                        If Row.FeeHoldCode = "906" AndAlso Row.SummaR <> 0 Then
                            SumSpent += Row.SummaR
                        End If
                        If Row.FeeHoldCode = "907" AndAlso Row.SummaR <> 0 Then
                            SumSpent += Row.SummaR
                        End If
                        If Row.FeeHoldCode = "900" AndAlso Row.SummaR <> 0 Then
                            SumSpent += Row.SummaR
                        End If
                        If Row.FeeHoldCode = "903" AndAlso Row.SummaR <> 0 Then
                            SumSpent += Row.SummaR
                        End If
                        ' The 951 amounts are summed for comparison with received minus spent in
                        ' the balance row and the warning check.
                        If Row.FeeHoldCode = "951" Then
                            CashRemainOfLastMonth += Row.SummaR
                        End If
                    End If
                Next
                ' The total row uses the same 7-cell layout as the subtotal, with the final
                ' SumRecieved and SumSpent in the fees and holds columns.
                Dim RowCel As AsRepRowCell
                HeaderRow = New List(Of AsRepRowCell)
                RowCel = New AsRepRowCell()
                RowCel.sValue = ""
                With RowCel
                    .Borders.Add(BorderType.AllBorders)
                    .Borders.Add(BorderType.TopBorder)
                End With
                HeaderRow.Add(RowCel)
                RowCel = New AsRepRowCell()
                RowCel.sValue = Core.Resources.Total
                RowCel.FontWeight = FontWeights.Bold
                With RowCel
                    .Borders.Add(BorderType.AllBorders)
                    .Borders.Add(BorderType.TopBorder)
                End With
                HeaderRow.Add(RowCel)
                RowCel = New AsRepRowCell()
                With RowCel
                    If ShowHours Then
                        .ColumnSpan = 2
                    Else
                        .ColumnSpan = 1
                    End If
                    .sValue = ""
                    .Borders.Add(BorderType.AllBorders)
                    .Borders.Add(BorderType.TopBorder)
                End With
                HeaderRow.Add(RowCel)
                RowCel = New AsRepRowCell()
                With RowCel
                    .sValue = SumRecieved
                    .Borders.Add(BorderType.AllBorders)
                    .Borders.Add(BorderType.TopBorder)
                    .FontWeight = FontWeights.Bold
                    .Alignment = TextAlignment.Right
                    .ValueStyle = AsRepColStyle.CurrencyStyle
                End With
                HeaderRow.Add(RowCel)
                RowCel = New AsRepRowCell()
                With RowCel
                    .sValue = ""
                    .Borders.Add(BorderType.AllBorders)
                    .Borders.Add(BorderType.TopBorder)
                End With
                HeaderRow.Add(RowCel)
                RowCel = New AsRepRowCell()
                With RowCel
                    .sValue = SumSpent
                    .Borders.Add(BorderType.AllBorders)
                    .Borders.Add(BorderType.TopBorder)
                    .FontWeight = FontWeights.Bold
                    .Alignment = TextAlignment.Right
                    .ValueStyle = AsRepColStyle.CurrencyStyle
                End With
                HeaderRow.Add(RowCel)
                RowCel = New AsRepRowCell()
                With RowCel
                    .sValue = ""
                    .Borders.Add(BorderType.AllBorders)
                    .Borders.Add(BorderType.TopBorder)
                End With
                HeaderRow.Add(RowCel)
                ReportPanel.AddTableSpanRow(sTitle2, HeaderRow, AsRepRowStyle.TableColumnsHeader)

                ' The balance row is labelled 951. When received minus spent is zero or more, it
                ' shows the in-hand label with the 951 sum in the fees column. Otherwise it shows
                ' the debt label with the absolute 951 sum in the holds column.
                HeaderRow = New List(Of AsRepRowCell)
                RowCell = New AsRepRowCell()
                RowCell.sValue = "951"
                HeaderRow.Add(RowCell)
                RowCell = New AsRepRowCell()
                With RowCell
                    If SumRecieved - SumSpent >= 0 Then
                        .sValue = BusinessObjects.Resources.Resources.WgInHand
                    Else
                        .sValue = BusinessObjects.Resources.Resources.WgDebt
                    End If
                    .FontWeight = FontWeights.Bold
                End With
                HeaderRow.Add(RowCell)
                RowCell = New AsRepRowCell()
                With RowCell
                    If ShowHours Then
                        .ColumnSpan = 2
                    Else
                        .ColumnSpan = 1
                    End If
                    .sValue = ""
                End With
                HeaderRow.Add(RowCell)
                RowCell = New AsRepRowCell()
                With RowCell
                    .sValue = SumRecieved
                    ' The earlier assignment is replaced here, so this cell shows the 951 sum or
                    ' stays empty, never SumRecieved.
                    If SumRecieved - SumSpent >= 0 Then
                        .sValue = CashRemainOfLastMonth
                    Else
                        .sValue = ""
                    End If

                    .ValueStyle = AsRepColStyle.CurrencyStyle
                    .FontWeight = FontWeights.Bold
                End With
                HeaderRow.Add(RowCell)
                RowCell = New AsRepRowCell()
                With RowCell
                    .sValue = ""
                End With
                HeaderRow.Add(RowCell)
                RowCell = New AsRepRowCell()
                With RowCell
                    If SumRecieved - SumSpent >= 0 Then
                        .sValue = ""
                    Else
                        .sValue = Math.Abs(CashRemainOfLastMonth)
                    End If
                    .ValueStyle = AsRepColStyle.CurrencyStyle
                    .FontWeight = FontWeights.Bold
                End With
                HeaderRow.Add(RowCell)
                RowCell = New AsRepRowCell()
                With RowCell
                    .sValue = ""
                End With
                HeaderRow.Add(RowCell)

                ReportPanel.AddTableSpanRow(sTitle2, HeaderRow, AsRepRowStyle.TableColumnsHeader)

                ' Warns when the computed balance differs from the 951 sum. For example, received
                ' 150000 and spent 120000 give 30000; a 951 sum of 30000 adds no warning, while
                ' 25000 adds the ! line.
                If SumRecieved - SumSpent <> CashRemainOfLastMonth Then
                    ReportPanel.AddString("!" & BusinessObjects.Resources.Resources.WgNoCalcPayroll)
                End If
                If TaxFreeHours.Count > 0 Then
                    ReportPanel.AddString("")
                    ' The collected cells are split into chunks of 7 + Add, one table row per 989
                    ' or 987 entry, because each entry added exactly that many cells.
                    For i As Integer = 0 To TaxFreeHours.Count - 1 Step 7 + Add
                        ReportPanel.AddTableRow(sTitle2, TaxFreeHours.GetRange(i, 7 + Add))
                    Next
                End If

                ' Signature rows: the first cell spans the code, name, days and hours columns (3
                ' or 4), and the second spans the remaining 4, so each row covers the full table
                ' width.
                If Extended Then
                    Dim Added As Integer = 3
                    If ShowHours Then
                        Added = 4
                    End If
                    ReportPanel.AddString("")
                    HeaderRow = New List(Of AsRepRowCell)
                    RowCell = New AsRepRowCell()
                    With RowCell
                        .ColumnSpan = Added
                        .sValue = BOS.Params.ManagerPost
                    End With
                    HeaderRow.Add(RowCell)
                    RowCell = New AsRepRowCell()
                    With RowCell
                        .ColumnSpan = 4
                        .Alignment = TextAlignment.Left
                        .sValue = BOS.Params.ManagerName
                    End With
                    HeaderRow.Add(RowCell)
                    ReportPanel.AddTableSpanRow(sTitle2, HeaderRow, AsRepRowStyle.TableColumnsHeader)
                    ReportPanel.AddString("")
                    HeaderRow = New List(Of AsRepRowCell)
                    RowCell = New AsRepRowCell()
                    With RowCell
                        .ColumnSpan = Added
                        .sValue = BOS.Params.ChiefAccountantPost
                    End With
                    HeaderRow.Add(RowCell)
                    RowCell = New AsRepRowCell()
                    With RowCell
                        .ColumnSpan = 4
                        .Alignment = TextAlignment.Left
                        .sValue = BOS.Params.ChiefAccountantName
                    End With
                    HeaderRow.Add(RowCell)
                    ReportPanel.AddTableSpanRow(sTitle2, HeaderRow, AsRepRowStyle.TableColumnsHeader)
                    ReportPanel.AddString("")
                End If
                ' A page break follows every sheet except the last, found by comparing object
                ' references with the final list element.
                If CalculationSheet IsNot CalculationSheets(CalculationSheets.Count - 1) Then
                    ReportPanel.AddString("")
                    ReportPanel.AddPageBreak(sTitle2)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Builds the parameter dialog. UseParamValues chooses between the current parameter values
        ''' and the defaults: WgCalcDate, empty codes, hours shown and extended off. In refresh mode
        ''' the store-values button is left out. It returns False on cancel without changing any
        ''' parameter.
        ''' </summary>
        Public Overrides Function ShowDialog(UseParamValues As Boolean, IsRefreshMode As Boolean) As Boolean
            Dim dlgWindow = New UI.DialogWindow() With {.Caption = Me.Caption, .Name = Me.Name, .HelpId = HelpId}
            Dim layoutGroup = dlgWindow.AddHorizontalLayoutGroup()
            If Not IsRefreshMode Then dlgWindow.AddStoreValuesButton(layoutGroup)
            Dim dateInput = dlgWindow.AddMonthYearControl(layoutGroup, "RepDate", BusinessObjects.Resources.Resources.MonthYear, True, True)
            dateInput.EditValue = If(UseParamValues, RepDate, BOS.Params.WgCalcDate)
            ' In list mode the employee and department editors are not shown, and their values are
            ' not read back below.
            If Not IsForSelectedEmployees Then
                Dim fiedit = dlgWindow.AddDropDownControl("EmployeeCode", Core.Resources.Employee, New Directories.EmployeesDataView(True), Not UseParamValues, False, , True)
                fiedit.Code = If(UseParamValues, EmployeeCode, String.Empty)
                Dim _DepartmentAllEditor = dlgWindow.AddDropDownControl("Department", BusinessObjects.Resources.Resources.Department, New Directories.CodeCaptionPairsDataView("DEPARTMENTS"), , , True)
                _DepartmentAllEditor.Code = If(UseParamValues, Department, String.Empty)
            End If
            dlgWindow.AddLine()
            Dim ShowHoursTextCheckEditor As CheckEdit = dlgWindow.AddBooleanControl("ShowHours", BusinessObjects.Resources.Resources.ShowHoursInRList, True)
            ShowHoursTextCheckEditor.IsChecked = If(UseParamValues, ShowHours, True)

            Dim ExtendedCheckEditor As CheckEdit = dlgWindow.AddBooleanControl("Extended", Core.Resources.Extended, True)
            ExtendedCheckEditor.IsChecked = If(UseParamValues, Extended, False)

            If dlgWindow.ShowDialog() Then
                RepDate = dlgWindow.Value("RepDate")
                If Not IsForSelectedEmployees Then
                    ' EmployeeCode goes through its setter, which resolves mEmployeeID for the
                    ' next BeforeShowReport.
                    Department = dlgWindow.Value("Department")
                    EmployeeCode = dlgWindow.Value("EmployeeCode")
                End If
                ShowHours = dlgWindow.Value("ShowHours")
                Extended = dlgWindow.Value("Extended")
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Columns are code, name, days, optional hours, fees, a 15-wide marker, holds and another
        ''' marker, giving 7 or 8 columns. This count must match the cell counts built in
        ''' CalculationSheet and the chunk size used for rows 989 and 987.
        ''' </summary>
        Private Function GetListOfRepColumns(ByVal forTotal As Boolean) As List(Of AsRepColumn)
            Dim lResult As List(Of AsRepColumn)

            lResult = New List(Of AsRepColumn)
            Dim Col As AsRepColumn = New AsRepColumn(Core.Resources.Code, 50)
            With Col
                .ValuesStyle = AsRepColStyle.TextStyle
                .CaptionAlignment = TextAlignment.Left
                .DataAlignment = TextAlignment.Left
            End With
            lResult.Add(Col)
            Col = New AsRepColumn(Core.Resources.Name, 200)
            With Col
                .ValuesStyle = AsRepColStyle.TextStyle
                .CaptionAlignment = TextAlignment.Left
                .DataAlignment = TextAlignment.Left
            End With
            lResult.Add(Col)
            Col = New AsRepColumn(BusinessObjects.Resources.Resources.WgListEntryDay, 50)
            With Col
                .ValuesStyle = AsRepColStyle.TextStyle
                .CaptionAlignment = TextAlignment.Right
                .DataAlignment = TextAlignment.Right
            End With
            lResult.Add(Col)
            If ShowHours Then
                Col = New AsRepColumn(BusinessObjects.Resources.Resources.WgListEntryHour, 50)
                With Col
                    .ValuesStyle = AsRepColStyle.NumericStyle
                    .CaptionAlignment = TextAlignment.Right
                End With
                lResult.Add(Col)
            End If
            Col = New AsRepColumn(BusinessObjects.Resources.Resources.Fees, 160)
            With Col
                .ValuesStyle = AsRepColStyle.CurrencyStyle
                .CaptionAlignment = TextAlignment.Right
            End With
            lResult.Add(Col)
            Col = New AsRepColumn()
            With Col
                .Caption = ""
                .WidthD = 15
                .ValuesStyle = AsRepColStyle.TextStyle
            End With
            lResult.Add(Col)
            Col = New AsRepColumn(BusinessObjects.Resources.Resources.Holds, 160)
            With Col
                .ValuesStyle = AsRepColStyle.CurrencyStyle
                .CaptionAlignment = TextAlignment.Right
            End With
            lResult.Add(Col)
            Col = New AsRepColumn()
            With Col
                .Caption = ""
                .WidthD = 15
                .ValuesStyle = AsRepColStyle.TextStyle
            End With
            lResult.Add(Col)
            ' With forTotal set, every column gets a fresh collection holding only a top border
            ' for its data cells.
            If forTotal Then
                For Each Col In lResult
                    Col.DataBorders = New Collections.ObjectModel.ObservableCollection(Of BorderType)
                    Col.DataBorders.Add(BorderType.TopBorder)
                Next
            End If

            Return lResult
        End Function

        ''' <summary>
        ''' A single empty-caption column, 2000 wide, for the heading table, so spanning heading
        ''' text is not cut into detail columns.
        ''' </summary>
        Private Function GetListOfHeaderRepColumn() As List(Of AsRepColumn)
            Dim lResult As List(Of AsRepColumn)

            lResult = New List(Of AsRepColumn)
            Dim Col As AsRepColumn = New AsRepColumn(2000)
            With Col
                .Caption = ""
                .ValuesStyle = AsRepColStyle.TextStyle
                .DataAlignment = TextAlignment.Left
            End With
            lResult.Add(Col)

            Return lResult
        End Function
    End Class

End Namespace
