Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Reports
Imports QuataVik.Core
Imports QuataVik.Core.UI

Namespace Reports
    ''' <summary>
    ''' The employees the wage operations work on: those not dismissed as of the wage calculation
    ''' date, with department, position and contract. From a row the employee card, the
    ''' calculation sheet and the wage entries open, and the selected employees' salary or taxes
    ''' by payments are calculated.
    ''' </summary>
    Public Class WEmplListOperDataView
        Inherits DataView(Of WEmplListOperRow, BusinessObjectsServer)

        ''' <summary>
        ''' The three parameters registered here are read back by the properties below under the
        ''' same key strings, and ApplyParametersToDataProvider copies them onto the provider. A
        ''' renamed key must change in all three places.
        ''' </summary>
        Public Sub New()
            DataProvider = New WEmplListOperDataProvider(Main.BOS)
            ' "2" is the list of employees not dismissed, as of the wage calculation date.
            AddParameter("EmplListType", BusinessObjects.Resources.Resources.WgEmplListType, "2")
            ' The list date starts at the current wage calculation date. It uses the same
            ' dd/MM/yyyy format as the DateOn and DateOff columns.
            AddParameter("EmplListDate", Core.Resources.DateWord, Main.BOS.Params.WgCalcDate, "dd/MM/yyyy")
            AddParameter("ContractType", BusinessObjects.Resources.Resources.WagesContractType, "")

            With Columns
                .Add("EmplTabCode", BusinessObjects.Resources.Resources.TabelNum)
                .Add("EmployeeName", Core.Resources.Name)
                .Add("DepartmentCode", BusinessObjects.Resources.Resources.Department)
                .Add("Department", Core.Resources.Name)
                .Add("Position", Core.Resources.Position)
                .Add("Profession", BusinessObjects.Resources.Resources.Profession)
                .Add("ContractTypeCaption", BusinessObjects.Resources.Resources.WagesContractType)
                With .Add("DateOn", BusinessObjects.Resources.Resources.EmplDateOn)
                    .Format = "dd/MM/yyyy"
                End With
                With .Add("DateOff", BusinessObjects.Resources.Resources.EmplDateOff)
                    .Format = "dd/MM/yyyy"
                End With
                .Add("SettlementAccount", Core.Resources.SettlementAccount)
                .Add("WGSyntAcc", BusinessObjects.Resources.Resources.EmplSalaryFundAccount)
                .Add("SocCardNum", BusinessObjects.Resources.Resources.IDNumber)
            End With
        End Sub

        Public Overrides Function Caption() As String
            ' A view without an extension name in its schema gets the fixed resource caption. An
            ' extended view shows the caption its schema carries instead.
            If String.IsNullOrWhiteSpace(DataProvider.Schema.DataViewExtensionName) Then
                Return BusinessObjects.Resources.Resources.WgOperEmployeeList
            Else
                Return DataProvider.Schema.Caption
            End If
        End Function

        ''' <summary>
        ''' Name, HelpID and DataViewGroup return constant identifiers. Unlike Caption, they do not
        ''' vary with the schema.
        ''' </summary>
        Public Overrides ReadOnly Property Name As String
            Get
                Return "WGEmployeeListOper"
            End Get
        End Property

        Public Overrides ReadOnly Property HelpID As String
            Get
                Return "Salary_Operations_EmployeeList"
            End Get
        End Property

        Public Overrides ReadOnly Property DataViewGroup As String
            Get
                Return "EmployeesOperations"
            End Get
        End Property

        ''' <summary>
        ''' These properties are thin wrappers over the parameter collection, so a value set here is
        ''' what ApplyParametersToDataProvider later sends to the provider.
        ''' </summary>
        Public Property EmplListType As String
            Get
                Return Parameters("EmplListType").Value
            End Get
            Set(value As String)
                Parameters("EmplListType").Value = value
            End Set
        End Property

        Public Property EmplListDate As Date?
            Get
                Return Parameters("EmplListDate").Value
            End Get
            Set(value As Date?)
                Parameters("EmplListDate").Value = value
            End Set
        End Property

        Public Property ContractType As String
            Get
                Return Parameters("ContractType").Value
            End Get
            Set(value As String)
                Parameters("ContractType").Value = value
            End Set
        End Property

        Protected Overrides Sub ApplyParametersToDataProvider()
            ' The cast relies on the constructor having set a WEmplListOperDataProvider. Any other
            ' provider type makes CType throw InvalidCastException.
            Dim DP = CType(DataProvider, WEmplListOperDataProvider)
            DP.EmplListType = EmplListType
            DP.EmplListDate = EmplListDate
            DP.ContractType = ContractType
        End Sub

        Protected Overrides Function GetDefaultFunction() As String
            ' This key matches the one registered for the employee card in InitContextFunctions,
            ' so the default row action opens the card.
            Return "OpenEmployee"
        End Function

        Protected Overrides Sub InitContextFunctions()
            ' Context functions are rebuilt against the current panel. With no panel or no focused
            ' row, none are added.
            If Main.CurrentViewPanel Is Nothing Then Exit Sub
            With Main.CurrentViewPanel
                If IsNothing(.FocusedRow) Then Exit Sub
                ' Each function is added only when the user has access to its salary command. The
                ' employee card check alone passes True here, and myFuncOpenEmployee repeats it
                ' with False.
                If Main.BOS.UserAccess(SubSystemTypes.SalarySS, NavigationBarCommands.Employees, True) Then
                    .AddContextFunction("ContextFunctions", "OpenEmployee", Core.Resources.Employees, AddressOf myFuncOpenEmployee)
                End If
                If Main.BOS.UserAccess(SubSystemTypes.SalarySS, NavigationBarCommands.WG_CalculationSheet) Then
                    .AddContextFunction("ContextFunctions", "WgRepCalcSheet", BusinessObjects.Resources.Resources.WgRepRList, AddressOf myFuncShowCalcSheet)
                End If
                If Main.BOS.UserAccess(SubSystemTypes.SalarySS, NavigationBarCommands.WGEntries) Then
                    .AddContextFunction("ContextFunctions", "WgRepWGEntries", BusinessObjects.Resources.Resources.WgRepEntries, AddressOf myFuncShowEntries)
                End If
                If Main.BOS.UserAccess(SubSystemTypes.SalarySS, NavigationBarCommands.WG_CalcSalary) Then
                    .AddContextFunction("ContextFunctions", "WgOperCalcSalary", BusinessObjects.Resources.Resources.WgOperCalcSalary, AddressOf myFuncCalcSalary)
                End If
                If Main.BOS.UserAccess(SubSystemTypes.SalarySS, NavigationBarCommands.WG_CalcWGTaxByPayments) Then
                    .AddContextFunction("ContextFunctions", "WgOperCalcTaxesByPayments", BusinessObjects.Resources.Resources.WgOperCalcTaxesByPayments, AddressOf myFuncCalcTaxesByPayments)
                End If
            End With
        End Sub

        ''' <summary>
        ''' The selected employees' IDs; the focused one when nothing is selected.
        ''' </summary>
        Private Function SelectedEmployees() As List(Of Integer)
            Dim result As New List(Of Integer)
            ' Example: with three rows selected, all three IDs are returned. With none selected
            ' and no focused row, the list is empty and every caller exits.
            If Not Main.CurrentViewPanel.GetSelectedAny Then
                Dim row As WEmplListOperRow = Main.CurrentViewPanel.FocusedRow
                If Not IsNothing(row) Then result.Add(row.EmplID)
            Else
                For Each row In Main.CurrentViewPanel.GetSelectedRows(Of WEmplListOperRow)
                    result.Add(row.EmplID)
                Next
            End If
            Return result
        End Function

        Private Sub myFuncOpenEmployee()
            Dim row As WEmplListOperRow = Main.CurrentViewPanel.FocusedRow
            If IsNothing(row) Then Exit Sub
            ' The card is loaded by the row's EmplID. Show receives the negation of the False
            ' access check, so a user who fails that check gets True.
            Dim win = New Directories.EmployeeDocumentWindow With {.Doc = New BusinessObjects.Employee(Main.BOS, row.EmplID)}
            win.Show(Not Main.BOS.UserAccess(SubSystemTypes.SalarySS, NavigationBarCommands.Employees, False))
        End Sub

        Private Sub myFuncShowCalcSheet()
            Dim employees = SelectedEmployees()
            If employees.Count = 0 Then Exit Sub
            ' The calculation sheet is dated at the wage calculation date and shows hours, for
            ' every selected employee at once.
            Dim viewer = New CalcSheetReportViewer(employees) With {.RepDate = Main.BOS.Params.WgCalcDate.Value, .ShowHours = True}
            viewer.Show(True)
        End Sub

        Private Sub myFuncShowEntries()
            Dim employees = SelectedEmployees()
            If employees.Count = 0 Then Exit Sub
            Dim calcDate As Date = Main.BOS.Params.WgCalcDate.Value
            ' Start and end are both the calculation date, so the entries view covers that single
            ' day. Operations in it depend on a separate access check.
            Dim entries As New WEntriesDataView(employees) With {.StartDate = calcDate, .EndDate = calcDate, .AllowOperation = Main.BOS.UserAccess(SubSystemTypes.SalarySS, NavigationBarCommands.WGEntries, False)}
            entries.Show(True)
        End Sub

        ''' <summary>
        ''' The wage calculation (or the taxes by payments) of the selected employees runs in one
        ''' transaction, rolled back whole when it fails.
        ''' </summary>
        Private Sub RunWageOperation(operation As Action(Of BusinessObjects.Engines.WGEngine, List(Of Integer)))
            Dim employees = SelectedEmployees()
            If employees.Count = 0 Then Exit Sub
            Try
                ' The engine is created after BeginTrans, so its construction and the operation
                ' both run inside the transaction. A failure in either one, or in CommitTrans,
                ' reaches the Catch block.
                Main.BOS.BeginTrans()
                operation(New BusinessObjects.Engines.WGEngine(Main.BOS), employees)
                Main.BOS.CommitTrans()
            Catch ex As Exception
                ' The rollback runs before the error handler, and the exception is not rethrown,
                ' so the context function returns normally after a failure.
                Main.BOS.RollBackTrans()
                Settings.ErrorHandler(ex)
            End Try
        End Sub

        Private Sub myFuncCalcSalary()
            ' This only adapts CalcSalary to the shared signature. Employee selection and
            ' transaction handling come from RunWageOperation.
            RunWageOperation(Sub(engine, employees) engine.CalcSalary(employees))
        End Sub

        Private Sub myFuncCalcTaxesByPayments()
            ' The calculation date is read when the lambda runs, inside the open transaction, not
            ' when the context function is registered.
            RunWageOperation(Sub(engine, employees) engine.CalcIncomeTaxByPayments(employees, Main.BOS.Params.WgCalcDate.Value))
        End Sub

    End Class
End Namespace
