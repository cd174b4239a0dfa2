' Builds a payroll totals report for a period, either for an employee or department picked in a
' dialog or for a fixed list of employee IDs given to the constructor. ShowDialog collects the
' period and, when no list was given, the employee and department, then writes them into the named
' report parameters. The EmployeeCode setter also turns the code into an employee ID.
' BeforeShowReport fetches the figures through Main.BOS.CS, sorts the rows and passes them to
' TotalReportViewer, which writes a four-column table of fee and hold lines, subtotals, paid and
' net amounts and a closing consistency check.
Imports QuataVik.Accountant.BusinessObjects
Imports DevExpress.Xpf.Grid
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports System.Windows
Imports QuataVik.Accountant.WPFClient.Directories
Imports DevExpress.Xpf.LayoutControl

Namespace Reports

    Public Class WTotalReportViewer

        Inherits AsReport
        ''' <summary>
        ''' Keys shared by AddParameter, the Parameters lookups in the properties and the dialog
        ''' control names; renaming one means renaming it in all three places.
        ''' </summary>
        Const PARAM_START_DATE As String = "StartDate"
        Const PARAM_END_DATE As String = "EndDate"
        Const PARAM_EMPLOYEECODE As String = "EmployeeCode"
        Const PARAM_DEPARTMENT As String = "Department"

        ''' <summary>
        ''' Employee ID resolved by the EmployeeCode setter; -1 is what GetWTotalReportSumms
        ''' receives when no code, or an unknown code, was entered. Only that setter refreshes it,
        ''' so writing the parameter value directly leaves it unchanged.
        ''' </summary>
        Private mEmployeeID As Integer = -1
        ''' <summary>
        ''' True whenever a list was passed, even an empty one; it drops the employee and department
        ''' fields from the dialog and turns off even/odd row styling.
        ''' </summary>
        Private IsForSelectedEmployees As Boolean = False
        Private ListOfSelectedEmployeesID As List(Of Integer)

        ''' <summary>
        ''' A Nothing list means the dialog-driven mode; any list, empty or not, switches to the
        ''' fixed-ID mode for the life of the object.
        ''' </summary>
        Public Sub New(Optional ListOfEmployeesID As List(Of Integer) = Nothing)

            ListOfSelectedEmployeesID = ListOfEmployeesID
            IsForSelectedEmployees = ListOfSelectedEmployeesID IsNot Nothing

            DialogSupported = True
            HelpId = "Salary_Reports_Totals"

            ' Both dates start at the wage calculation date and are shown with a two-digit year.
            AddParameter(PARAM_START_DATE, Core.Resources.DatePeriodBegin, Main.BOS.Params.WgCalcDate, "dd/MM/yy", True, Nothing)
            AddParameter(PARAM_END_DATE, Core.Resources.DatePeriodEnd, Main.BOS.Params.WgCalcDate, "dd/MM/yy", True, Nothing)
            ' The employee and department parameters get Not IsForSelectedEmployees as their fifth
            ' argument, so in list mode they are registered differently from the dialog-driven
            ' case.
            AddParameter(PARAM_EMPLOYEECODE, Core.Resources.Employee, "", "", Not IsForSelectedEmployees, Nothing)
            AddParameter(PARAM_DEPARTMENT, BusinessObjects.Resources.Resources.Department, "", "", Not IsForSelectedEmployees, Nothing)

        End Sub

#Region " Public properties "
        Public Property StartDate() As Date
            Get
                ' CDate converts the stored parameter object; a value that is not a date raises a
                ' conversion error here.
                Return CDate(Parameters(PARAM_START_DATE).Value)
            End Get
            Set(ByVal value As Date)
                Parameters(PARAM_START_DATE).Value = value
            End Set
        End Property
        Public Property EndDate() As Date
            Get
                Return CDate(Parameters(PARAM_END_DATE).Value)
            End Get
            Set(ByVal value As Date)
                Parameters(PARAM_END_DATE).Value = value
            End Set
        End Property
        Public Property EmployeeCode() As String
            Get
                Return CStr(Parameters(PARAM_EMPLOYEECODE).Value)
            End Get
            Set(ByVal value As String)
                ' The code is stored first and then looked up in the employee cache; blank,
                ' whitespace-only and not-found codes all leave mEmployeeID at -1.
                Parameters(PARAM_EMPLOYEECODE).Value = value
                If String.IsNullOrWhiteSpace(value) Then
                    mEmployeeID = -1
                Else
                    Dim oEmpCache As BusinessObjects.Directories.EmployeesCacheRow = Main.BOS.Cache.Employees.GetEmployeeByCode(value, True)
                    If oEmpCache IsNot Nothing Then
                        mEmployeeID = oEmpCache.EmployeeID
                    Else
                        mEmployeeID = -1
                    End If
                End If
            End Set
        End Property
        Public Property Department() As String
            Get
                Return CStr(Parameters(PARAM_DEPARTMENT).Value)
            End Get
            Set(ByVal value As String)
                Parameters(PARAM_DEPARTMENT).Value = value
            End Set
        End Property
        ''' <summary>
        ''' Fixed report name, also handed to the parameter dialog as its Name.
        ''' </summary>
        Public Overrides ReadOnly Property Name() As String
            Get
                Return "WTotalReport"
            End Get
        End Property
#End Region

        ''' <summary>
        ''' The end of the range is moved to the last day of EndDate's month through DateSerial and
        ''' DaysInMonth, so any day in a 30-day month prints as day 30 while StartDate prints
        ''' unchanged.
        ''' </summary>
        Public Overrides Function Caption() As String
            Return Accountant.BusinessObjects.Resources.Resources.WgRepItogi & " " &
            StartDate.FormatDDMMYY & " - " &
            (DateSerial(Year(EndDate), Month(EndDate), Date.DaysInMonth(Year(EndDate), Month(EndDate)))).FormatDDMMYY
        End Function

        ''' <summary>
        ''' Clears the panel, gathers the data and renders it; returns False with a single message
        ''' line when the sorted report has no rows, otherwise True after TotalReportViewer has run.
        ''' </summary>
        Public Overrides Function BeforeShowReport() As Boolean

            With ReportPanel

                .ClearAll()
                Dim TotalRep As New BusinessObjects.Reports.WTotalReport
                If IsForSelectedEmployees Then
                    For Each empID In ListOfSelectedEmployeesID
                        ' Each selected ID is fetched into the same TotalRep with an empty
                        ' department, so all the calls write into one report object; an empty list
                        ' makes no call at all.
                        Main.BOS.CS.GetWTotalReportSumms(TotalRep, StartDate, EndDate, empID, "")
                    Next
                Else
                    Main.BOS.CS.GetWTotalReportSumms(TotalRep, StartDate, EndDate, mEmployeeID, Department)
                End If

                ' Sorting must come before TotalReportViewer, whose single pass decides where the
                ' subtotals go from the order in which row types arrive.
                Dim Comparer = New BusinessObjects.Reports.CompareWTotalReportRows
                TotalRep.WTotalReportRows.Sort(Comparer)
                ' The emptiness check runs after sorting and before any table definition is added,
                ' so an empty report shows only the message line.
                If TotalRep.WTotalReportRows.Count = 0 Then
                    ReportPanel.AddString(BusinessObjects.Resources.Resources.WgNoInform, AsRepRowStyle.StringRow, Nothing, 0D)
                    Return False
                End If

                ' Even/odd striping is used only in the dialog-driven mode.
                .EvenOddStyle = Not IsForSelectedEmployees
                TotalReportViewer(TotalRep, StartDate, EndDate)

            End With
            Return True
        End Function


        ''' <summary>
        ''' Walks the sorted rows once and writes them into FirstTable. Type 1 rows are fees, types
        ''' 2 and 3 are holds, and the first type 9 row writes the paid, prepaid and net lines and
        ''' ends the walk. Subtotals come from TotalRep's own totals, not from summing the printed
        ''' rows.
        ''' </summary>
        Private Sub TotalReportViewer(ByVal TotalRep As BusinessObjects.Reports.WTotalReport,
                                      ByVal BeginDate As Date,
                                      ByVal EndDate As Date)

            Dim i As Integer
            Dim NetSumm As Decimal
            Dim Row As New List(Of Object)
            Dim bExistMandPens As Boolean = False
            Dim CellList As List(Of AsRepRowCell)
            Dim cell As AsRepRowCell

            Dim bExistStampFee As Boolean = False
            Dim bWasFeeSums As Boolean = False
            Dim bWasHoldSums As Boolean = False
            Dim SpecialRow As New List(Of Object)

            ' The mandatory pension column is added to Totals2 only when the period ends on or
            ' after the configured pension system date.
            If EndDate >= Main.BOS.Params.WgDateOfPensionSystem.Value Then
                bExistMandPens = True
            End If

            ReportPanel.AddString("", AsRepRowStyle.StringRow, Nothing, 0D)

            ' Both table definitions are registered before any row names them in AddTableRow or
            ' AddTableSpanRow.
            Dim listCol As List(Of AsRepColumn) = GetListOfFirstTableRepColumns()
            ReportPanel.AddTableDefinition("FirstTable", listCol)
            listCol = GetListOfTotals2RepColumn(bExistMandPens, bExistStampFee)
            ReportPanel.AddTableDefinition("Totals2", listCol)

            CellList = New List(Of AsRepRowCell)
            cell = New AsRepRowCell
            cell.ColumnSpan = 3
            ' The heading spans the first three of FirstTable's four columns; CStr formats the
            ' dates with the current culture, not with the dd/MM/yy parameter format.
            cell.sValue = String.Format(Accountant.BusinessObjects.Resources.Resources.WgRepItogiInPeriod, CStr(BeginDate), CStr(EndDate))
            cell.Alignment = TextAlignment.Center
            cell.ValueStyle = AsRepColStyle.TextStyle
            cell.FontWeight = FontWeights.Bold
            CellList.Add(cell)

            Me.ReportPanel.AddTableSpanRow("FirstTable", CellList, AsRepRowStyle.TableRow, Nothing)

            ' A scope line is written only in dialog mode with no employee: all departments when
            ' the department is blank, or the department's code and caption when it is set.
            If String.IsNullOrWhiteSpace(EmployeeCode) AndAlso Not IsForSelectedEmployees Then
                Dim Caption As String = Accountant.BusinessObjects.Resources.Resources.RepWGItogiAllDeps
                If Not String.IsNullOrWhiteSpace(Department) Then
                    Caption = ""
                    ' When the department code is not found in the DEPARTMENTS cache the caption
                    ' stays blank and no scope row is written.
                    Dim row_ As BusinessObjects.Directories.CodeCaptionPairsRow = Main.BOS.Cache.CodeCaptionCache("DEPARTMENTS").GetRowByCode(Department, True)
                    If row_ IsNot Nothing Then
                        Caption = Accountant.BusinessObjects.Resources.Resources.Department & ": " & row_.Code & " - " & row_.Caption
                    End If
                End If
                If Not String.IsNullOrWhiteSpace(Caption) Then
                    CellList = New List(Of AsRepRowCell)
                    cell = New AsRepRowCell
                    cell.ColumnSpan = 4
                    cell.sValue = Caption
                    cell.Alignment = TextAlignment.Left
                    cell.ValueStyle = AsRepColStyle.TextStyle
                    CellList.Add(cell)

                    Me.ReportPanel.AddTableSpanRow("FirstTable", CellList, AsRepRowStyle.TableRow, Nothing)
                End If
            End If
            ' A single space is written, not an empty string, for the gap before the detail rows.
            ReportPanel.AddString(" ", AsRepRowStyle.StringRow, Nothing, 0D)

            For i = 0 To TotalRep.WTotalReportRows.Count - 1
                Dim TotalRepRow As BusinessObjects.Reports.WTotalReportRow = TotalRep.WTotalReportRows(i)

                ' The code is rewritten on the row object inside TotalRep itself, so later reads
                ' of that row see the changed code.
                If TotalRepRow.FeeHoldCode = "901" Then TotalRepRow.FeeHoldCode = ""

                ' Codes whose first three characters are 920, 921, 922 or 924 are cut to those
                ' three characters, so 9215 is shown as 921.
                If SettingsHelper.Inlist(Mid(TotalRepRow.FeeHoldCode, 1, 3), "920", "921", "922", "924") Then TotalRepRow.FeeHoldCode = Mid(TotalRepRow.FeeHoldCode, 1, 3)

                If TotalRepRow.FeeHoldType = "1" Then
                    Row = New List(Of Object)
                    Row.Add(TotalRepRow.FeeHoldCode)
                    Row.Add(TotalRepRow.FeeHoldCaption)
                    Row.Add(TotalRepRow.Summa)
                    ' The fourth column carries an asterisk only for codes 943 and 948 and is left
                    ' blank for every other fee.
                    If TotalRepRow.FeeHoldCode = "943" OrElse TotalRepRow.FeeHoldCode = "948" Then
                        Row.Add("*")
                    Else
                        Row.Add("")
                    End If

                    ReportPanel.AddTableRow("FirstTable", Row, Nothing)
                    bWasFeeSums = True

                ElseIf TotalRepRow.FeeHoldType = "2" OrElse TotalRepRow.FeeHoldType = "3" Then
                    ' Rows with codes 989 and 987 are held back and printed after the loop; each
                    ' one replaces the previous, so only the last one met is shown.
                    If TotalRepRow.FeeHoldCode = "989" OrElse TotalRepRow.FeeHoldCode = "987" Then
                        SpecialRow = New List(Of Object)
                        SpecialRow.Add(TotalRepRow.FeeHoldCode)
                        SpecialRow.Add(TotalRepRow.FeeHoldCaption)
                        SpecialRow.Add(TotalRepRow.Summa)
                        SpecialRow.Add("")
                        Continue For
                    End If

                    ' The fee subtotal appears once, just before the first hold row that follows
                    ' fee rows, and the flag is cleared so it is not repeated.
                    If bWasFeeSums Then
                        CellList = New List(Of AsRepRowCell)
                        cell = New AsRepRowCell
                        cell.sValue = ""
                        CellList.Add(cell)

                        cell = New BoldRepRowCell
                        cell.sValue = Accountant.BusinessObjects.Resources.Resources.WgTotalFees
                        CellList.Add(cell)

                        ' WithBorderRepRowCell draws a bottom rule under the subtotal amount; bold
                        ' is set separately because that class sets only the border.
                        cell = New WithBorderRepRowCell
                        cell.ValueStyle = AsRepColStyle.CurrencyStyle
                        cell.sValue = TotalRep.FeesSumm
                        cell.FontWeight = FontWeights.Bold
                        CellList.Add(cell)

                        cell = New AsRepRowCell
                        cell.sValue = ""
                        CellList.Add(cell)

                        Me.ReportPanel.AddTableSpanRow("FirstTable", CellList, AsRepRowStyle.TableRow, Nothing)
                        bWasFeeSums = False
                    End If

                    If TotalRepRow.FeeHoldCode = "906" OrElse TotalRepRow.FeeHoldCode = "989" Then
                        NetSumm += TotalRepRow.Summa
                    End If

                    ' Hold rows use the same four-column layout as fee rows, with a blank marker
                    ' column.
                    Row = New List(Of Object)
                    Row.Add(TotalRepRow.FeeHoldCode)
                    Row.Add(TotalRepRow.FeeHoldCaption)
                    Row.Add(TotalRepRow.Summa)
                    Row.Add("")

                    ReportPanel.AddTableRow("FirstTable", Row, Nothing)

                    bWasHoldSums = True

                ElseIf TotalRepRow.FeeHoldType = "9" Then
                    If bWasHoldSums Then

                        CellList = New List(Of AsRepRowCell)
                        cell = New AsRepRowCell
                        cell.sValue = ""
                        CellList.Add(cell)

                        cell = New BoldRepRowCell
                        cell.sValue = Accountant.BusinessObjects.Resources.Resources.WgTotalHolds
                        CellList.Add(cell)

                        cell = New WithBorderRepRowCell
                        cell.ValueStyle = AsRepColStyle.CurrencyStyle
                        cell.FontWeight = FontWeights.Bold
                        cell.sValue = TotalRep.HoldsSumm
                        CellList.Add(cell)

                        cell = New AsRepRowCell
                        cell.sValue = ""
                        CellList.Add(cell)

                        Me.ReportPanel.AddTableSpanRow("FirstTable", CellList, AsRepRowStyle.TableRow, Nothing)
                        bWasHoldSums = False
                    End If

                    ' The paid block, shown only when PayedSumm is not zero, begins with an empty
                    ' bordered row spanning the caption and amount columns as a separator line.
                    If TotalRep.PayedSumm <> 0 Then

                        CellList = New List(Of AsRepRowCell)
                        cell = New AsRepRowCell
                        cell.sValue = ""
                        CellList.Add(cell)

                        cell = New WithBorderRepRowCell
                        cell.ColumnSpan = 2
                        cell.sValue = ""
                        CellList.Add(cell)

                        cell = New AsRepRowCell
                        cell.sValue = ""
                        CellList.Add(cell)

                        Me.ReportPanel.AddTableSpanRow("FirstTable", CellList, AsRepRowStyle.TableRow, Nothing)

                        CellList = New List(Of AsRepRowCell)
                        cell = New BoldRepRowCell
                        cell.sValue = ""
                        CellList.Add(cell)

                        cell = New BoldRepRowCell
                        cell.sValue = Accountant.BusinessObjects.Resources.Resources.WgPayed 'Выплачено с учетом аванса
                        CellList.Add(cell)

                        cell = New BoldRepRowCell
                        cell.ValueStyle = AsRepColStyle.CurrencyStyle
                        cell.sValue = TotalRep.PayedSumm
                        CellList.Add(cell)

                        cell = New BoldRepRowCell
                        cell.sValue = ""
                        CellList.Add(cell)

                        Me.ReportPanel.AddTableSpanRow("FirstTable", CellList, AsRepRowStyle.TableRow, Nothing)

                        ' The prepayment line is nested in the paid block, so a prepaid amount is
                        ' not shown when PayedSumm is zero.
                        If TotalRep.PrePayedSumm <> 0 Then

                            CellList = New List(Of AsRepRowCell)
                            cell = New BoldRepRowCell
                            cell.sValue = ""
                            CellList.Add(cell)

                            cell = New BoldRepRowCell
                            cell.sValue = Accountant.BusinessObjects.Resources.Resources.Including & " " & Accountant.BusinessObjects.Resources.Resources.PrePayment.ToLower
                            CellList.Add(cell)

                            cell = New BoldRepRowCell
                            cell.ValueStyle = AsRepColStyle.CurrencyStyle
                            cell.sValue = TotalRep.PrePayedSumm
                            CellList.Add(cell)

                            cell = New BoldRepRowCell
                            cell.sValue = ""
                            CellList.Add(cell)

                            Me.ReportPanel.AddTableSpanRow("FirstTable", CellList, AsRepRowStyle.TableRow, Nothing)
                        End If

                    End If

                    ' A positive NetSumm prints as the amount still to be paid; a zero NetSumm
                    ' prints neither this line nor the debt line.
                    If TotalRep.NetSumm > 0 Then

                        CellList = New List(Of AsRepRowCell)
                        cell = New AsRepRowCell
                        cell.sValue = ""
                        CellList.Add(cell)

                        cell = New WithBorderRepRowCell
                        cell.ColumnSpan = 2
                        cell.sValue = ""
                        CellList.Add(cell)

                        cell = New AsRepRowCell
                        cell.sValue = ""
                        CellList.Add(cell)

                        Me.ReportPanel.AddTableSpanRow("FirstTable", CellList, AsRepRowStyle.TableRow, Nothing)

                        CellList = New List(Of AsRepRowCell)
                        cell = New BoldRepRowCell
                        cell.sValue = ""

                        CellList.Add(cell)
                        cell = New BoldRepRowCell
                        cell.sValue = Accountant.BusinessObjects.Resources.Resources.WgInHand 'Остаток к выплате
                        CellList.Add(cell)

                        cell = New BoldRepRowCell
                        cell.ValueStyle = AsRepColStyle.CurrencyStyle
                        cell.sValue = TotalRep.NetSumm
                        CellList.Add(cell)

                        cell = New BoldRepRowCell
                        cell.sValue = ""
                        CellList.Add(cell)

                        Me.ReportPanel.AddTableSpanRow("FirstTable", CellList, AsRepRowStyle.TableRow, Nothing)
                    End If

                    ' A negative NetSumm is printed as a debt with its sign removed and shown in
                    ' parentheses.
                    If TotalRep.NetSumm < 0 Then

                        CellList = New List(Of AsRepRowCell)
                        cell = New AsRepRowCell
                        cell.sValue = ""
                        CellList.Add(cell)

                        cell = New WithBorderRepRowCell
                        cell.ColumnSpan = 2
                        cell.sValue = ""
                        CellList.Add(cell)

                        cell = New AsRepRowCell
                        cell.sValue = ""
                        CellList.Add(cell)

                        Me.ReportPanel.AddTableSpanRow("FirstTable", CellList, AsRepRowStyle.TableRow, Nothing)

                        CellList = New List(Of AsRepRowCell)
                        cell = New BoldRepRowCell
                        cell.sValue = ""
                        CellList.Add(cell)
                        cell = New BoldRepRowCell
                        cell.sValue = Accountant.BusinessObjects.Resources.Resources.WgDebt 'Задолженность
                        CellList.Add(cell)

                        cell = New BoldRepRowCell
                        ' FormatNumber with two decimals and a leading zero turns a NetSumm of
                        ' -12.5 into "( 12.50 )"; the value is plain text here, not
                        ' currency-styled.
                        cell.sValue = "( " + FormatNumber(System.Math.Abs(TotalRep.NetSumm), 2, TriState.True, TriState.UseDefault, TriState.UseDefault) + " )"
                        CellList.Add(cell)
                        cell = New BoldRepRowCell
                        cell.sValue = ""
                        CellList.Add(cell)
                        Me.ReportPanel.AddTableSpanRow("FirstTable", CellList, AsRepRowStyle.TableRow, Nothing)
                    End If
                    ' Leaves the loop after the first type 9 row.
                    Exit For

                End If

            Next

            ' The held-back 987 or 989 row is written after a blank line, below everything else in
            ' the loop.
            If SpecialRow.Count > 0 Then
                ReportPanel.AddString("", AsRepRowStyle.StringRow, Nothing, 0D)
                ReportPanel.AddTableRow("FirstTable", SpecialRow, Nothing)
            End If


            ' Unless the report is flagged HasAsterisk, fees minus holds must equal net plus paid.
            ' With fees 1000, holds 200, paid 500 and net 300 both sides are 800 and nothing is
            ' added; with net 250 the right side is 750, so the warning is written.
            If Not TotalRep.HasAsterisk AndAlso TotalRep.FeesSumm - TotalRep.HoldsSumm <> TotalRep.NetSumm + TotalRep.PayedSumm Then

                ' The rule before the warning is a span row in Totals2 built by
                ' GetBorderCellsForLine; the warning text itself goes into FirstTable.
                Me.ReportPanel.AddTableSpanRow("Totals2", GetBorderCellsForLine, AsRepRowStyle.TableRow, Nothing)
                Me.ReportPanel.AddString(" ", AsRepRowStyle.StringRow, Nothing, 0D)
                CellList = New List(Of AsRepRowCell)
                cell = New AsRepRowCell
                cell.ColumnSpan = 3
                cell.sValue = Accountant.BusinessObjects.Resources.Resources.WgNoCalcPayroll
                cell.Alignment = TextAlignment.Center
                cell.ValueStyle = AsRepColStyle.TextStyle
                CellList.Add(cell)

                Me.ReportPanel.AddTableSpanRow("FirstTable", CellList, AsRepRowStyle.TableRow, Nothing)
            End If

            Me.ReportPanel.AddString(" ", AsRepRowStyle.StringRow, Nothing, 0D)
        End Sub

        ''' <summary>
        ''' Shows the parameter dialog. With UseParamValues the fields start from the current
        ''' parameters, otherwise from the wage calculation date and blank codes. On OK the values
        ''' are written back through the properties and True is returned; on cancel nothing changes.
        ''' </summary>
        Public Overrides Function ShowDialog(ByVal UseParamValues As Boolean, ByVal IsRefreshMode As Boolean) As Boolean

            Dim DialogWin As New DialogWindow()
            DialogWin.Caption = BusinessObjects.Resources.Resources.WgRepItogi
            DialogWin.Name = Name
            DialogWin.HelpId = HelpId

            Dim hGroup As DevExpress.Xpf.LayoutControl.LayoutGroup = DialogWin.AddHorizontalLayoutGroup(Nothing, DevExpress.Xpf.LayoutControl.LayoutGroupView.GroupBox)
            ' The store-values button is left out when the dialog is opened in refresh mode.
            If Not IsRefreshMode Then DialogWin.AddStoreValuesButton(hGroup)
            ' Both dates are month-year pickers whose names are the parameter keys, so
            ' DialogWin.Value can read them back under the same keys.
            Dim startdEdit As DevExpress.Xpf.Editors.DateEdit = DialogWin.AddMonthYearControl(hGroup, PARAM_START_DATE, Core.Resources.DatePeriod, True, True)
            startdEdit.EditValue = If(UseParamValues, StartDate, Main.BOS.Params().WgCalcDate)

            Dim enddEdit As DevExpress.Xpf.Editors.DateEdit = DialogWin.AddMonthYearControl(hGroup, PARAM_END_DATE, "", False, True)
            enddEdit.EditValue = If(UseParamValues, EndDate, Main.BOS.Params().WgCalcDate)


            ' In list mode the employee and department fields are never created, and the
            ' write-back below skips them as well.
            If Not IsForSelectedEmployees Then
                Dim empEdit As DropDownControl = DialogWin.AddDropDownControl(PARAM_EMPLOYEECODE, Core.Resources.Employee, New EmployeesDataView(True), False, False, Not UseParamValues, True)
                empEdit.Code = If(UseParamValues, EmployeeCode, String.Empty)

                Dim departmanEdit As DropDownControl = DialogWin.AddDropDownControl(PARAM_DEPARTMENT, BusinessObjects.Resources.Resources.Department, New CodeCaptionPairsDataView("DEPARTMENTS"), False, False, True, True)
                departmanEdit.Code = If(UseParamValues, Department, String.Empty)
            End If

            ' Period validation runs through ParametersDialogValidation while the dialog is open,
            ' before its values are accepted.
            AddHandler DialogWin.WindowValidation, AddressOf ParametersDialogValidation
            If DialogWin.ShowDialog() Then
                Me.StartDate = CDate(DialogWin.Value(PARAM_START_DATE))
                Me.EndDate = CDate(DialogWin.Value(PARAM_END_DATE))
                If Not IsForSelectedEmployees Then
                    Me.Department = CStr(DialogWin.Value(PARAM_DEPARTMENT))
                    ' EmployeeCode is assigned through its property so that its setter refreshes
                    ' mEmployeeID before the report is built.
                    Me.EmployeeCode = CStr(DialogWin.Value(PARAM_EMPLOYEECODE))
                End If
                Return True
            Else
                Return False
            End If

        End Function

        ''' <summary>
        ''' Cell whose constructor adds a bottom border, used for underlined subtotals and separator
        ''' lines.
        ''' </summary>
        Private Class WithBorderRepRowCell
            Inherits AsRepRowCell
            Public Sub New()
                MyBase.New()
                Borders.Add(BorderType.BottomBorder)
            End Sub
        End Class

        ''' <summary>
        ''' Cell that is bold from construction, used for the summary rows.
        ''' </summary>
        Private Class BoldRepRowCell
            Inherits AsRepRowCell
            Public Sub New()
                MyBase.New()
                FontWeight = FontWeights.Bold
            End Sub
        End Class
        ''' <summary>
        ''' Defines FirstTable as four untitled columns: a right-aligned code, a caption, a
        ''' right-aligned currency amount and a narrow left-aligned marker. Every row and span row
        ''' written to FirstTable follows this order.
        ''' </summary>
        Private Function GetListOfFirstTableRepColumns() As List(Of AsRepColumn)
            Dim lst As New List(Of AsRepColumn)
            Dim col As New AsRepColumn(50)
            col.Caption = ""
            col.ValuesStyle = AsRepColStyle.TextStyle
            col.DataAlignment = TextAlignment.Right
            lst.Add(col)

            col = New AsRepColumn(300)
            col.Caption = ""
            col.ValuesStyle = AsRepColStyle.TextStyle
            lst.Add(col)

            col = New AsRepColumn(160)
            col.Caption = ""
            col.ValuesStyle = AsRepColStyle.CurrencyStyle
            col.DataAlignment = TextAlignment.Right
            lst.Add(col)

            col = New AsRepColumn(15)
            col.Caption = ""
            col.ValuesStyle = AsRepColStyle.TextStyle
            col.DataAlignment = TextAlignment.Left
            lst.Add(col)

            Return lst

        End Function
        ''' <summary>
        ''' A single 1000-wide text column with no caption.
        ''' </summary>
        Private Function GetListOfTotals1RepColumn() As List(Of AsRepColumn)
            Dim lst As New List(Of AsRepColumn)
            Dim col As New AsRepColumn(1000)
            col.Caption = ""
            col.ValuesStyle = AsRepColStyle.TextStyle
            lst.Add(col)

            Return lst

        End Function
        ''' <summary>
        ''' Four base columns, with caption and amount widths different from FirstTable's, plus
        ''' optional pension and stamp-fee columns only when their flags are True.
        ''' </summary>
        Private Function GetListOfTotals2RepColumn(ByVal bExistMandPens As Boolean, ByVal bExistStampFee As Boolean) As List(Of AsRepColumn)
            Dim lst As New List(Of AsRepColumn)
            Dim col As New AsRepColumn(50)
            col.Caption = ""
            col.ValuesStyle = AsRepColStyle.TextStyle
            col.DataAlignment = TextAlignment.Right
            lst.Add(col)

            col = New AsRepColumn(250)
            col.Caption = ""
            col.ValuesStyle = AsRepColStyle.TextStyle
            lst.Add(col)

            col = New AsRepColumn(128)
            col.Caption = Accountant.BusinessObjects.Resources.Resources.WgIncomeSumm
            col.ValuesStyle = AsRepColStyle.CurrencyStyle
            col.CaptionAlignment = TextAlignment.Right
            lst.Add(col)

            ' This constructor overload takes the Fees resource as its first argument, shared by
            ' the tax, pension and stamp-fee columns.
            col = New AsRepColumn(Accountant.BusinessObjects.Resources.Resources.Fees, 128)
            col.Caption = Accountant.BusinessObjects.Resources.Resources.WgIncTaxSumm
            col.ValuesStyle = AsRepColStyle.CurrencyStyle
            col.CaptionAlignment = TextAlignment.Right
            lst.Add(col)

            If bExistMandPens Then
                col = New AsRepColumn(Accountant.BusinessObjects.Resources.Resources.Fees, 144)
                col.Caption = Accountant.BusinessObjects.Resources.Resources.MandatoryPension
                col.ValuesStyle = AsRepColStyle.CurrencyStyle
                col.CaptionAlignment = TextAlignment.Right
                lst.Add(col)
            End If

            If bExistStampFee Then
                col = New AsRepColumn(Accountant.BusinessObjects.Resources.Resources.Fees, 144)
                col.Caption = Accountant.BusinessObjects.Resources.Resources.StampFee
                col.ValuesStyle = AsRepColStyle.CurrencyStyle
                col.CaptionAlignment = TextAlignment.Right
                lst.Add(col)
            End If

            Return lst

        End Function

        ''' <summary>
        ''' Returns one blank cell spanning four columns with only a bottom border, which draws a
        ''' horizontal line across the table.
        ''' </summary>
        Private Function GetBorderCellsForLine() As List(Of AsRepRowCell)
            Dim CellList As New List(Of AsRepRowCell)
            Dim cell = New AsRepRowCell
            cell.ColumnSpan = 4
            cell.sValue = ""
            cell.Alignment = TextAlignment.Left
            cell.ValueStyle = AsRepColStyle.TextStyle
            ' A fresh Borders collection is assigned first, so the bottom border is the only one
            ' the cell has.
            cell.Borders = New System.Collections.ObjectModel.ObservableCollection(Of BorderType)
            cell.Borders.Add(BorderType.BottomBorder)
            CellList.Add(cell)

            Return CellList
        End Function

        ''' <summary>
        ''' Reads both dates from the dialog by their parameter keys and passes them to
        ''' Settings.ValidateWrongPeriod for the period check.
        ''' </summary>
        Private Sub ParametersDialogValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
            Settings.ValidateWrongPeriod(CDate(dialog.Value(PARAM_START_DATE)), CDate(dialog.Value(PARAM_END_DATE)))
        End Sub

    End Class
End Namespace
