Imports System.Runtime.InteropServices
Imports System.Xml.Serialization

''' <summary>
''' Classifier code of products (CPA) from the service directory.
''' </summary>
<Guid("25F596CB-76D7-4663-9474-D19BF4B9ADCE")> _
<ComVisible(True)> _
<ClassInterface(ClassInterfaceType.AutoDual)> _
<XmlRoot()> _
Public Class CPA
    <XmlElement()> Public Property Code As String
    <XmlElement()> Public Property Name As String
    <XmlElement()> Public Property IsService As Boolean

    ''' <summary>
    ''' Parameterless constructor, which XmlSerializer and COM clients need, starts both text
    ''' properties as empty strings rather than Nothing.
    ''' </summary>
    Public Sub New()
        Code = ""
        Name = ""
        IsService = False
    End Sub

    ''' <summary>
    ''' Copies the three service fields one to one; sourceCPA must not be Nothing, or the first read
    ''' throws.
    ''' </summary>
    Friend Sub New(sourceCPA As QuataVik.b2b.b2b.CPA)
        Code = sourceCPA.Code
        Name = sourceCPA.Name
        IsService = sourceCPA.IsService
    End Sub
End Class
