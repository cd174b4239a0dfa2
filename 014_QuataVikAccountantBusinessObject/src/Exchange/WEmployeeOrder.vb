' Adds one fee or hold order to an employee. Import validates the properties, then loads the
' employee by EmployeeCode. It gets an orders provider scoped to that employee's ID and adds a row
' with FeeHoldCode, Amount and IsDefault.
Imports QuataVik.Core.Exchange
Namespace Exchange
    <Runtime.Serialization.DataContract(Namespace:="http://www.quatavik.am/Accountant/6.0")> Public Class WEmployeeOrder
        Inherits QuataVik.Core.Exchange.ExchangeBase
        Public Sub New()
            MyBase.New()
            Me.EmployeeCode = ""
            Me.FeeHoldCode = ""
        End Sub

#Region "Properties"
        <Runtime.Serialization.DataMemberAttribute(IsRequired:=True, Order:=0)>
        <StringValidator(12)> _
        Public Property [EmployeeCode] As String
        <Runtime.Serialization.DataMemberAttribute(IsRequired:=True, Order:=1)>
        <StringValidator(3)> _
        Public Property [FeeHoldCode] As String
        <Runtime.Serialization.DataMemberAttribute(IsRequired:=True, Order:=2)>
        <NumberValidator(16, 2)> _
        Public Property [Amount] As Decimal
        ''' <summary>
        ''' IsDefault is not required, so input may leave it out. It then stays False, and the order
        ''' is added as a non-default order.
        ''' </summary>
        <Runtime.Serialization.DataMemberAttribute(IsRequired:=False, Order:=4)>
        Public Property [IsDefault] As Boolean
#End Region
#Region "Methods"
        Public Overrides Sub Import(ByVal BOS As Core.BusinessObjectsServerBase, ByVal mode As Core.Exchange.ImportMode)
            Me.DoAttributeValidations(False)
            Dim em As New BusinessObjects.Employee(DirectCast(BOS, BusinessObjectsServer), Me.EmployeeCode)
            ' The "ONEEMPLOYEE" selector and the employee's ID limit the provider to that one
            ' employee's orders, so the Add below applies to em.
            Dim EmployeeOrders As Directories.EmployeeOrdersDataProvider = DirectCast(BOS, BusinessObjectsServer).Data().GetEmployeeOrdersDataProvider("ONEEMPLOYEE", em.EmployeeID, "", "", #1/1/2001#)
            EmployeeOrders.Add(em.EmployeeID, Me.FeeHoldCode, Me.Amount, Me.IsDefault, "")
        End Sub
#End Region
    End Class
End Namespace
