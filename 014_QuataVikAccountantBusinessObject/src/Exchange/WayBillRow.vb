' Holds one waybill reference for MTInvoiceUnitGE's WayBillList, carried as a data-contract,
' COM-visible record.
Imports QuataVik.Core
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization

Namespace Exchange
<System.Runtime.InteropServices.ComVisible(True)> _
<System.Runtime.InteropServices.Guid("729EEE81-A019-4B62-99D5-F3A72F5C3858")> _
<ClassInterface(ClassInterfaceType.AutoDual)> _
<DataContract([Namespace]:="http://www.vendor.example/Accountant/6.0")> _
Public Class WayBillRow
    ''' <summary>
    ''' Required. InitializeDocument parses it with New Guid, so it must be a valid GUID string.
    ''' </summary>
    <DataMember(IsRequired:=True, Order:=0)> <StringValidator(38, True, TrimMode.All)> Public Property ISN As String = System.String.Empty
End Class 'WayBillRow
End Namespace
