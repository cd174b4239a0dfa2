Imports QuataVik.Core
Imports QuataVik.Core.Exchange


Namespace Exchange
    ''' <summary>
    ''' Exchange record for a material group, with the same Code, Name and Parent fields and
    ''' validator lengths as PartnerType, but stored through the material group provider.
    ''' </summary>
    <Runtime.Serialization.DataContract(Namespace:="http://www.quatavik.am/Accountant/6.0")> Public Class MaterGrp
        Inherits ExchangeBase
#Region "Properties"
        <Runtime.Serialization.DataMemberAttribute(IsRequired:=True, Order:=0)>
        <StringValidator(5)> _
        Public Property [Code] As String = String.Empty
        <Runtime.Serialization.DataMemberAttribute(IsRequired:=True, Order:=1)>
        <StringValidator(50)> _
        Public Property [Name] As String = String.Empty
        <Runtime.Serialization.DataMemberAttribute(IsRequired:=False, Order:=2)>
        <StringValidator(5, False)> _
        Public Property [Parent] As String = String.Empty
#End Region
#Region "Methods"
        ''' <summary>
        ''' Validates with False and then adds the group in one call, the same pattern as
        ''' PartnerType.Import.
        ''' </summary>
        Public Overrides Sub Import(ByVal BOS As BusinessObjectsServerBase, ByVal mode As Core.Exchange.ImportMode)
            Me.DoAttributeValidations(False)
            ' Only code, name and parent are stored; the parent code is not checked against
            ' existing groups here.
            DirectCast(BOS, BusinessObjectsServer).Data().GetMTGroupDataProvider("", True).Add(Me.Code, Me.Name, Me.Parent)
        End Sub
#End Region
    End Class
    ''' <summary>
    ''' Exchange record for an FADepartment entry, made of a code, a name, an optional employee code
    ''' and two expense accounts.
    ''' </summary>
    <Runtime.Serialization.DataContract(Namespace:="http://www.quatavik.am/Accountant/6.0")> Public Class FADepartment
        Inherits ExchangeBase
#Region "Properties"
        <Runtime.Serialization.DataMemberAttribute(IsRequired:=True, Order:=0)>
        <StringValidator(3)> _
        Public Property [Code] As String = String.Empty
        <Runtime.Serialization.DataMemberAttribute(IsRequired:=True, Order:=1)>
        <StringValidator(50)> _
        Public Property [Name] As String = String.Empty
        <Runtime.Serialization.DataMemberAttribute(IsRequired:=False, Order:=2)>
        <StringValidator(12, False)> _
        Public Property [EmployeeCode] As String = String.Empty
        <Runtime.Serialization.DataMemberAttribute(IsRequired:=False, Order:=3)>
        <StringValidator(12, False)> _
        Public Property [ExpenseAccount] As String = String.Empty
        ''' <summary>
        ''' ExpenseQWAccount must be present as an element because IsRequired is True, unlike
        ''' ExpenseAccount. Both account codes go to Add unchanged.
        ''' </summary>
        <Runtime.Serialization.DataMemberAttribute(IsRequired:=True, Order:=4)>
        <StringValidator(12, False)> _
        Public Property [ExpenseQWAccount] As String = String.Empty

#End Region
#Region "Methods"
        Public Overrides Sub Import(ByVal BOS As BusinessObjectsServerBase, ByVal mode As Core.Exchange.ImportMode)
            Me.DoAttributeValidations(False)
            ' The provider is constructed directly from the server with False, rather than
            ' obtained through Data() as in the other Import methods.
            Dim FADepartment As New Directories.FADepartmentsDataProvider(DirectCast(BOS, BusinessObjectsServer), False)
            ' Passed to Add as -1 when EmployeeCode is blank or whitespace.
            Dim EmployeeID As Integer = -1
            If Not String.IsNullOrWhiteSpace(Me.EmployeeCode) Then
                ' The employee is resolved only when a code is given; its ID then replaces the -1.
                Dim employeeItem As New BusinessObjects.Employee(DirectCast(BOS, BusinessObjectsServer), Me.EmployeeCode)
                EmployeeID = employeeItem.EmployeeID
            End If
            ' Add receives the resolved employee ID or -1, ExpenseAccount, a fixed True, and
            ' ExpenseQWAccount, in that order after code and name.
            FADepartment.Add(Me.Code, Me.Name, EmployeeID, Me.ExpenseAccount, True, Me.ExpenseQWAccount)

        End Sub
#End Region
    End Class
End Namespace
