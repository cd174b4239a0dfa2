Imports System.Runtime.InteropServices
Imports System.Xml.Serialization

''' <summary>
''' Bank from the service directory. State holds the number of the service StateEnum, so a
''' closed bank has State 8.
''' </summary>
<Guid("C5D88526-CDE6-4CCA-9ED1-A43511DBE6A0")> _
<ComVisible(True)> _
<ClassInterface(ClassInterfaceType.AutoDual)> _
<XmlRoot()> _
Public Class Bank
    <XmlElement()> Public Property Code As String
    <XmlElement()> Public Property Name As String
    <XmlElement()> Public Property SWIFTCode As String
    <XmlElement()> Public Property State As Integer

    Public Sub New()
        Code = ""
        Name = ""
        SWIFTCode = ""
        State = 0
    End Sub

    Friend Sub New(sourceBank As QuataVik.b2b.b2b.Bank)
        Code = sourceBank.Code
        Name = sourceBank.Name
        SWIFTCode = sourceBank.SWIFTCode
        State = CInt(sourceBank.State)
    End Sub
End Class
