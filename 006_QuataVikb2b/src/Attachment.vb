Imports System.Runtime.InteropServices
Imports System.Xml.Serialization

''' <summary>
''' Attachment of a document or a product. Only Id, Description and FileName travel; the content
''' goes separately through the Upload and Download calls of b2bClient.
''' </summary>
<Guid("DA9CE00C-B3BC-4544-AC75-75D2B3A9DE54")> _
<ComVisible(True)> _
<ClassInterface(ClassInterfaceType.AutoDual)> _
<XmlRoot()> _
Public Class Attachment
    <XmlElement()> Public Property Id As Integer
    <XmlElement()> Public Property Description As String
    <XmlElement()> Public Property FileName As String

    Public Sub New()
        Id = 0
        Description = ""
        FileName = ""
    End Sub

    Friend Sub New(sourceAttachment As QuataVik.b2b.b2bSubscriber.Attachment)
        Id = sourceAttachment.Id
        Description = sourceAttachment.Description
        FileName = sourceAttachment.FileName
    End Sub
End Class
