' Holds an ordered list of documents and serializes it as a Documents root, with each entry
' written under the element name of its concrete type. When the list holds exactly one document,
' both save methods write that document on its own, so its element becomes the root; b2bDocManager
' accepts either root when parsing.
Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml
Imports System.Xml.Serialization

<Guid("B1F14A16-1048-487B-868A-951E3327DAC8")>
<ComVisible(True)>
<ClassInterface(ClassInterfaceType.AutoDual)>
<XmlRoot([Namespace]:="http://www.quatavik.am/b2b/", ElementName:=b2bDocCollection.RootElement, IsNullable:=False)>
<XmlType([Namespace]:="http://www.quatavik.am/b2b/")>
Public Class b2bDocCollection

#Region " Properties "

  Friend Const RootElement As String = "Documents"

  ''' <summary>
  ''' Only instances of these four types can be serialized here; any other b2bDocument subclass
  ''' makes XmlSerializer fail.
  ''' </summary>
  <ComVisible(False)>
  <XmlElement("WayBill", GetType(WayBill))>
  <XmlElement("PurchaseOrder", GetType(PurchaseOrder))>
  <XmlElement("InvoiceForPayment", GetType(InvoiceForPayment))>
  <XmlElement("ReconciliationStatement", GetType(ReconciliationStatement))>
  Public Documents As New List(Of b2bDocument)

  Public ReadOnly Property Count() As Integer
    Get
      Return Documents.Count
    End Get
  End Property


  Default Public Property Item(index As Integer) As b2bDocument
    Get
      Return Documents(index)
    End Get
    Set(value As b2bDocument)
      Documents(index) = value
    End Set
  End Property

#End Region

#Region " Public Methods "

  Sub Add(ByVal document As b2bDocument)
    Documents.Add(document)
  End Sub

  Sub RemoveAt(ByVal index As Integer)
    Documents.RemoveAt(index)
  End Sub

  Sub Remove(ByVal document As b2bDocument)
    Documents.Remove(document)
  End Sub

  Friend Sub Serialiaze(ByVal stream As Stream)
    ' One document is written bare; zero or several are written inside the Documents root.
    If Me.Documents.Count = 1 Then
      Me.Documents(0).Serialiaze(stream)
      Return
    End If
    Dim ser As New XmlSerializer(Me.GetType())
    ser.Serialize(stream, Me)
  End Sub

  ''' <summary>
  ''' Follows the same single-document rule as Serialiaze, but returns the XML text instead.
  ''' </summary>
  Friend Function SaveToString() As String
    If Me.Documents.Count = 1 Then
      Return Me.Documents(0).SaveToString()
    End If

    Dim result As String = ""
    Using sw As New StringWriter()
      Dim ser As New XmlSerializer(Me.GetType())
      ser.Serialize(sw, Me)
      result = sw.ToString()
    End Using

    Return result

  End Function

#End Region

End Class
