' Shows employees, limited to a department when one is given, as a list and as a drop-down keyed
' by employee code. Adding and editing open an EmployeeDocumentWindow on an Employee object, and
' the code and name it ends with are passed back to the caller. Both actions are enabled only for
' users who have rights to the employee list. Validate turns a typed value into the stored code
' and name through GetRowByValue.
Imports QuataVik.Core.UI

Namespace Directories
Public Class EmployeesDataView
    Inherits DataView(Of BusinessObjects.Directories.EmployeesCacheRow, BusinessObjects.BusinessObjectsServer)

    Public Sub New(Optional ShortMode As Boolean = True, Optional Department As String = "", Optional applyDefaultDataViewDefinition As Boolean = True)
        ' The department filter is fixed for the life of this view, because no property here
        ' changes it later.
        DataProvider = New BusinessObjects.DropDownDataProviders.EmployeesDataProvider(BOS, Department)
        ' This is read once, when the view is built, and it controls both adding and editing.
        mAllowOperationWithAdditionButtons = BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.SalarySS, BusinessObjects.NavigationBarCommands.Employees, False)
        With Columns
            .Add("EmployeeCode", BusinessObjects.Resources.Resources.TabelNum)
            .Add("Caption", Core.Resources.FIO)
            .Add("Department", BusinessObjects.Resources.Resources.Department)
            .Add("Position", Core.Resources.Position)
            ' ShortMode keeps only the four identifying columns. Full mode adds dates, shown day
            ' first, along with personal and payroll details.
            If Not ShortMode Then
                .Add("DatePositionStart", BusinessObjects.Resources.Resources.PositionStartDate).Format = "dd/MM/yyyy"
                .Add("SocCardNum", BusinessObjects.Resources.Resources.IDNumber)
                .Add("WgContractCaption", BusinessObjects.Resources.Resources.WagesContractType)
                .Add("DateOn", BusinessObjects.Resources.Resources.EmplDateOn).Format = "dd/MM/yyyy"
                .Add("DateOff", BusinessObjects.Resources.Resources.EmplDateOff).Format = "dd/MM/yyyy"
                .Add("Birthday", Core.Resources.DateOfBirth).Format = "dd/MM/yyyy"
                .Add("SexCaption", Core.Resources.Sex)
                .Add("Phone", Core.Resources.Phone)
                .Add("Passport", BusinessObjects.Resources.Resources.DocumentNum)
                .Add("DepositAcc", BusinessObjects.Resources.Resources.EmplDepositAccount)
                .Add("Profession", BusinessObjects.Resources.Resources.Profession)
                .Add("Resident", BusinessObjects.Resources.Resources.EmplResident)
                .Add("IncomeTax", BusinessObjects.Resources.Resources.EmplIncomeTax)
                .Add("SalaryAcc", BusinessObjects.Resources.Resources.EmplSalaryFundAccount)
                .Add("PartnerCode", Core.Resources.Partner)
                .Add("PartnerName", Core.Resources.PartnerName)
            End If
        End With

        ' This runs after all the columns have been added, and passing False skips it.
        If applyDefaultDataViewDefinition Then Me.ApplyDefaultDataViewDefinition()
    End Sub


    Public Overrides Function Caption() As String
        ' A view extension named in the schema supplies its own caption. Otherwise the standard
        ' employees title is used.
        If String.IsNullOrWhiteSpace(DataProvider.Schema.DataViewExtensionName) Then
            Return Core.Resources.Employees
        Else
            Return DataProvider.Schema.Caption
        End If
    End Function

    Public Overrides ReadOnly Property Name As String
        Get
            Return "EmployeesList"
        End Get
    End Property

    Public Overrides ReadOnly Property DataViewGroup As String
        Get
            Return "EmployeesList"
        End Get
    End Property

    Public Overrides ReadOnly Property HelpID As String
        Get
            Return "Salary_Lists_Employees"
        End Get
    End Property


    Protected Overrides Sub BeforeLoadData(dvp As DataViewPanel)
        With dvp
            ' Sorting by employee code in ascending order is only a default, so a sort the user
            ' has already set is kept.
            If Not .IsSorted Then
                .ColumnSortOrder("EmployeeCode") = DevExpress.Data.ColumnSortOrder.Ascending
            End If
        End With
    End Sub


    Protected Overrides ReadOnly Property DropDownSupported As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides Function ValueMemberLength() As Short
        Return 12
    End Function

    Protected Overrides Function ValueMember(Index As Integer) As String
        Return Data(Index).EmployeeCode
    End Function

    Protected Overrides Function CommentMember(Index As Integer) As String
        Return Data(Index).Caption
    End Function

    Protected Overrides ReadOnly Property AddNewSupported As Boolean
        Get
            Return True
        End Get
    End Property

    Private mAllowOperationWithAdditionButtons As Boolean
    Protected Overrides ReadOnly Property AddNewEnabled As Boolean
        Get
            Return mAllowOperationWithAdditionButtons
        End Get
    End Property

    Protected Overrides ReadOnly Property EditSupported As Boolean
        Get
            Return True
        End Get
    End Property
    Protected Overrides ReadOnly Property EditEnabled As Boolean
        Get
            Return mAllowOperationWithAdditionButtons
        End Get
    End Property

    Protected Overrides Function AddNew(ByRef Value As String, ByRef Comment As String, Owner As Windows.Window, Top As Double, Left As Double) As Boolean
        ' The window works on a new Employee. The saved code and name are only returned when the
        ' window is confirmed.
        With New EmployeeDocumentWindow
            .Doc = New BusinessObjects.Employee(BOS)
            .Owner = Owner
            .Top = Top
            .Left = Left
            If .ShowDialog Then
                AddNew = True
                Value = .Doc.EmployeeCode
                Comment = .Doc.Caption
            Else
                AddNew = False
            End If
        End With
    End Function
    Protected Overrides Function Edit(ByRef Value As String, ByRef Comment As String, Owner As Windows.Window, Top As Double, Left As Double) As Boolean
        With New EmployeeDocumentWindow
            ' The employee is loaded by the current code. After saving, Value is rewritten from
            ' the document, so the caller gets the code the employee ends up with.
            .Doc = New BusinessObjects.Employee(BOS, Value)
            .Owner = Owner
            .Top = Top
            .Left = Left
            If .ShowDialog Then
                Edit = True
                Value = .Doc.EmployeeCode
                Comment = .Doc.Caption
            Else
                Edit = False
            End If
        End With
    End Function
    Protected Overrides Function Validate(Value As String, ByRef Comment As String, ByRef RealValue As String) As Boolean
        Dim row = GetRowByValue(Value)
        ' An unknown value fails validation and leaves Comment and RealValue unchanged.
        If row Is Nothing Then Return False
        Comment = row.Caption
        ' RealValue receives the code as it is stored in the row, not the text that was typed.
        RealValue = row.EmployeeCode
        Return True
    End Function
End Class
End Namespace
