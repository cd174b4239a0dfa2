' Supplies employees from the BOS.Cache employee list, filtered by the department value given at
' construction. Because it is updatable, it has two fill paths. FillData loads the whole list for
' mDepartment and returns the cache's TS, while FillUpdatedRows adds back only the one employee
' named by a key. ReloadRequired asks the employee cache whether the caller's cached byte array is
' stale.
#Region "Imports"
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core
Imports DevExpress.ComponentModel


#End Region

Namespace DropDownDataProviders

#Region "Сотрудники организации"
    Public Class EmployeesDataProvider
        Inherits UpdatableDataProviderBase(Of EmployeesCacheRow, BusinessObjectsServer)

        Private mDepartment As String

#Region " New "
        Sub New(ByVal BOS As BusinessObjectsServer, Optional Department As String = "")
            MyBase.New(BOS)
            mDepartment = Department
            Schema = BOS.Cache.Employees.mRowSchema
        End Sub
#End Region
#Region "Фиктивный EnsureTableAdapter"
        Public Overrides ReadOnly Property IsSSQLBased() As Boolean
            Get
                Return False
            End Get
        End Property
#End Region

#Region "Формирование списка сотрудников"
        ' Заполнение таблицы сотрудников
        Protected Overrides Sub FillData(ByVal callback As RowProcessedCallback, ByRef TS() As Byte)

            For Each Row As EmployeesCacheRow In BOS.Cache.Employees.GetList(mDepartment)
                AddRow(Row)
            Next
            TS = BOS.Cache.Employees.TS
        End Sub
        Protected Overrides Sub FillUpdatedRows(Key As Object)
            ' Key must be convertible to Integer. When the lookup returns Nothing, no row is added
            ' for that key.
            Dim Employee As EmployeesCacheRow = BOS.Cache.Employees.GetEmployeeByID(CType(Key, Integer), True)
            If Employee IsNot Nothing Then
                AddRow(Employee)
            End If
        End Sub

        Public Overrides Function ReloadRequired(CachedTS() As Byte) As Boolean
            Return BOS.Cache.Employees.ReloadRequired(CachedTS)
        End Function
#End Region

    End Class
#End Region

End Namespace
