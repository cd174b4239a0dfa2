' Builds a salary report grid whose columns are partly fixed employee fields and partly
' "OP"-prefixed amount columns generated from two code-to-caption dictionaries fetched during
' construction. The constructor picks the data provider, registers the date and filter parameters,
' and lays out the columns. ShowDialog collects the parameter values, the typed properties read
' and write the named parameters, and ApplyParametersToDataProvider copies them onto the provider
' before loading. After loading, only the OP columns listed in the provider's DynamicColumns stay
' visible. A list of employee IDs passed to the constructor disables the department and employee
' filters in both the parameters and the dialog.
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Reports
Imports DevExpress.Xpf.LayoutControl
Imports QuataVik.Accountant.BusinessObjects.Resources
Imports QuataVik.Accountant.WPFClient.Directories

Namespace Reports
    Public Class WChessDataView
        Inherits DataView(Of WChessRow, BusinessObjectsServer)

        ''' <summary>
        ''' True whenever the constructor received a non-null list, even an empty one.
        ''' </summary>
        Private IsForSelectedEmployees As Boolean = False
        Private ListOfSelectedEmployeesID As List(Of Integer)

        ''' <summary>
        ''' Passing Nothing gives a report filtered by department and employee code; passing a list
        ''' hands the IDs to the provider and disables those two parameters through the last
        ''' AddParameter argument.
        ''' </summary>
        Public Sub New(Optional ByVal SelectedRows As List(Of Integer) = Nothing)
            ListOfSelectedEmployeesID = SelectedRows
            IsForSelectedEmployees = (SelectedRows IsNot Nothing)

            ' The provider is assigned here so that ApplyParametersToDataProvider and
            ' AfterLoadData can later cast it to WChessDataProvider.
            MyBase.DataProvider = BOS.Data.GetWChessDataProvider(ListOfSelectedEmployeesID)

            ' Both dates default to BOS.Params.WgCalcDate and display as dd/MM/yy.
            AddParameter("StartDate", QuataVik.Core.Resources.DatePeriodBegin, BOS.Params.WgCalcDate, "dd/MM/yy")
            AddParameter("EndDate", QuataVik.Core.Resources.DatePeriodEnd, BOS.Params.WgCalcDate, "dd/MM/yy")

            AddParameter("Department", BusinessObjects.Resources.Resources.Department, "", "", Not IsForSelectedEmployees)
            AddParameter("EmployeeCode", QuataVik.Core.Resources.Employee, "", "", Not IsForSelectedEmployees)

            ' Each key becomes a column name once trimmed and prefixed with "OP", so a key of "
            ' 951 " yields "OP951", and the value becomes the column caption.
            Dim DicFees As Dictionary(Of String, String) = BOS.CS.GetFeesHoldsForWChess("1")
            Dim DicHolds As Dictionary(Of String, String) = BOS.CS.GetFeesHoldsForWChess("2")

            With Columns
                .Add("Department", BusinessObjects.Resources.Resources.Department)
                .Add("EmplTabCode", BusinessObjects.Resources.Resources.TabelNum)
                .Add("EmployeeName", QuataVik.Core.Resources.Name)
                .Add("Position", QuataVik.Core.Resources.Position)
                .Add("SocCardNum", BusinessObjects.Resources.Resources.IDNumber)
                ' Added before the dictionary columns so it comes first; like every OP column,
                ' AfterLoadData may still hide it.
                .AddDynamic("OP" + "951".Trim(), BusinessObjects.Resources.Resources.WgInHand, "OP" + "951".Trim(), DataColumnType.Decimal).FooterSum = True

                For Each KVP As KeyValuePair(Of String, String) In DicFees
                    ' Keys are trimmed before building names, so padded codes give the same column
                    ' name as unpadded ones.
                    .AddDynamic("OP" + KVP.Key.Trim(), KVP.Value, "OP" + KVP.Key.Trim(), DataColumnType.Decimal).FooterSum = True
                Next

                .Add("TotalFees", BusinessObjects.Resources.Resources.WgTotalFees).FooterSum = True

                For Each KVP As KeyValuePair(Of String, String) In DicHolds
                    ' Code 971 is captioned with the PayedSalary resource instead of the caption
                    ' from the dictionary.
                    If KVP.Key.Trim() = "971" Then
                        .AddDynamic("OP" + KVP.Key.Trim(), BusinessObjects.Resources.Resources.PayedSalary, "OP" + KVP.Key.Trim(), DataColumnType.Decimal).FooterSum = True
                    Else
                        .AddDynamic("OP" + KVP.Key.Trim(), KVP.Value, "OP" + KVP.Key.Trim(), DataColumnType.Decimal).FooterSum = True
                    End If
                Next

                .Add("TotalHolds", BusinessObjects.Resources.Resources.WgTotalHolds).FooterSum = True

            End With
        End Sub

        ''' <summary>
        ''' The end date is moved to the last day of its month, so an EndDate in a leap-year
        ''' February shows day 29 whatever day was stored.
        ''' </summary>
        Public Overrides Function Caption() As String

            Caption = BusinessObjects.Resources.Resources.WgRepChess + " " + StartDate.FormatDDMMYY + " - " + DateSerial(Year(EndDate), Month(EndDate), DateTime.DaysInMonth(Year(EndDate), Month(EndDate))).FormatDDMMYY

        End Function

        Public Overrides Function CaptionToolTip() As String

            ' Applies the same month-end adjustment as Caption and fills the resource's two
            ' placeholders with the start and end dates.
            Return String.Format(BusinessObjects.Resources.Resources.WgRepChessItogiInPeriod, StartDate.FormatDDMMYY,
                DateSerial(Year(EndDate), Month(EndDate), DateTime.DaysInMonth(Year(EndDate), Month(EndDate))).FormatDDMMYY)

        End Function

        Public Overrides ReadOnly Property Name() As String
            Get
                Return "WChess"
            End Get
        End Property

        Public Overrides ReadOnly Property HelpID() As String
            Get
                Return "Salary_Reports_Chess"
            End Get
        End Property

        Public Overrides ReadOnly Property DialogSupported() As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' An employee code is turned into an ID through the employee cache; -1 is sent both for a
        ''' blank code and for a code the cache does not find, so the provider cannot tell these
        ''' apart.
        ''' </summary>
        Protected Overrides Sub ApplyParametersToDataProvider()
            With DirectCast(DataProvider, WChessDataProvider)
                .StartDate = StartDate
                .EndDate = EndDate
                .Department = Department

                If Not String.IsNullOrWhiteSpace(EmployeeCode) Then
                    Dim employeeRow As EmployeesCacheRow = Main.BOS.Cache.Employees.GetEmployeeByCode(EmployeeCode, True)
                    If employeeRow IsNot Nothing Then
                        .EmployeeID = employeeRow.EmployeeID
                    Else
                        .EmployeeID = -1
                    End If
                Else
                    .EmployeeID = -1
                End If
            End With
        End Sub

        ''' <summary>
        ''' Each property wraps the parameter of the same key registered in the constructor, so the
        ''' key strings must stay identical to those in AddParameter.
        ''' </summary>
        Public Property StartDate As Date
            Get
                Return Parameters("StartDate").Value
            End Get
            Set(ByVal Value As Date)
                Parameters("StartDate").Value = Value
            End Set
        End Property

        Public Property EndDate As Date
            Get
                Return Parameters("EndDate").Value
            End Get
            Set(ByVal Value As Date)
                Parameters("EndDate").Value = Value
            End Set
        End Property

        Public Property EmployeeCode As String
            Get
                Return Parameters("EmployeeCode").Value
            End Get
            Set(ByVal Value As String)
                Parameters("EmployeeCode").Value = Value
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

        ''' <summary>
        ''' Parameters change only when the user confirms; UseParamValues chooses between the
        ''' current parameter values and the WgCalcDate and empty-code defaults.
        ''' </summary>
        Protected Overrides Function ShowDialog(ByVal UseParamValues As Boolean, ByVal IsRefreshMode As Boolean) As Boolean
            Dim deptDataView As New CodeCaptionPairsDataView("DEPARTMENTS")
            Dim empDataView As New EmployeesDataView(True, "", True)

            Dim dlg As New DialogWindow
            dlg.Caption = BusinessObjects.Resources.Resources.WgRepChess
            dlg.Name = Name
            dlg.HelpId = HelpID

            Dim lgTopGroup As LayoutGroup = dlg.AddHorizontalLayoutGroup(Nothing, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group)
            ' The store-values button is offered only outside refresh mode.
            If Not IsRefreshMode Then dlg.AddStoreValuesButton(lgTopGroup)

            Dim edStartDate As DevExpress.Xpf.Editors.DateEdit = dlg.AddMonthYearControl(lgTopGroup, "StartDate", QuataVik.Core.Resources.DatePeriod, True)
            edStartDate.EditValue = IIf(UseParamValues, StartDate, BOS.Params.WgCalcDate)

            Dim edEndDate As DevExpress.Xpf.Editors.DateEdit = dlg.AddMonthYearControl(lgTopGroup, "EndDate", "", False)
            edEndDate.EditValue = IIf(UseParamValues, EndDate, BOS.Params.WgCalcDate)
            ' The filter drop-downs exist only when no employee list was given, matching the
            ' parameters disabled in the constructor.
            If Not IsForSelectedEmployees Then
                With dlg.AddDropDownControl("EmployeeCode", QuataVik.Core.Resources.Employee, empDataView,,, Not UseParamValues)
                    .Code = IIf(UseParamValues, EmployeeCode, String.Empty)
                End With

                With dlg.AddDropDownControl("Department", QuataVik.Accountant.BusinessObjects.Resources.Resources.Department, deptDataView)
                    .Code = IIf(UseParamValues, Department, String.Empty)
                End With
            End If
            ' The period check runs through the dialog's WindowValidation event before the dialog
            ' can close with confirmation.
            AddHandler dlg.WindowValidation, AddressOf ParametersDialogValidation

            If dlg.ShowDialog Then
                StartDate = dlg.Value("StartDate")
                EndDate = dlg.Value("EndDate")
                ' Department and employee are read back only when their drop-downs were created
                ' above.
                If Not IsForSelectedEmployees Then
                    Department = dlg.Value("Department")
                    EmployeeCode = dlg.Value("EmployeeCode")
                End If

                ShowDialog = True
            Else
                ShowDialog = False
            End If
        End Function

        ''' <summary>
        ''' Only columns whose names begin with "OP" are toggled; each is shown only if the loaded
        ''' provider listed it in DynamicColumns, and the fixed columns stay untouched.
        ''' </summary>
        Protected Overrides Sub AfterLoadData(ByVal dvp As DataViewPanel)
            Dim chessProvider As WChessDataProvider = DataProvider
            With dvp
                For Each it As DataViewColumn In Columns.ViewList
                    If Mid(it.Name, 1, 2) = "OP" Then
                        .ColumnVisible(it.Name) = chessProvider.DynamicColumns.Contains(it.Name)
                    End If
                Next
            End With
        End Sub

        Protected Overrides Sub BeforeLoadData(ByVal dvp As DataViewPanel)
            With dvp
                ' The default order of department then tab number is applied only when the panel
                ' has no sort yet, so a user's sort survives reloads.
                If Not .IsSorted Then
                    .ColumnSortOrder("Department") = DevExpress.Data.ColumnSortOrder.Ascending
                    .ColumnSortOrder("EmplTabCode") = DevExpress.Data.ColumnSortOrder.Ascending
                End If
            End With
        End Sub

        Private Sub ParametersDialogValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
            ' Passes the dialog's current start and end values to the shared period check.
            UI.Settings.ValidateWrongPeriod(dialog.Value("StartDate"), dialog.Value("EndDate"), True)
        End Sub

    End Class
End Namespace
