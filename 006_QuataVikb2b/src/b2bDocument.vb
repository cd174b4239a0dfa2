' Abstract base for the exchanged document types, holding the identity, number and total that
' every type shares, plus helpers for yyyy-MM-dd dates. XmlSerializer reads the NumberSpecified
' and TotalAmountSpecified properties, so a blank Number and a zero TotalAmount are left out of
' the XML. Id is kept as a Guid and exposed as text for XML. Saving always serializes the runtime
' type, so a subclass's own elements are written.
Imports System
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml.Serialization

<Guid("30B95862-8D01-41F1-801A-F7ED901F4482")>
<ComVisible(True)>
<ClassInterface(ClassInterfaceType.AutoDual)>
Public MustInherit Class b2bDocument

#Region " Properties "

  Protected Friend Const [Namespace] As String = "http://www.quatavik.am/b2b/"

  ''' <summary>
  ''' Name of the concrete class, which is also the element name that b2bDocCollection and
  ''' b2bDocManager use for it.
  ''' </summary>
  <XmlIgnore()>
  Public ReadOnly Property TypeName As String
    Get
      Return Me.GetType().Name
    End Get
  End Property

  <XmlAttribute>
  Public Property Version As String
  <XmlElement()>
  Public Property Number As String = ""
  <XmlIgnore>
  <ComVisible(False)>
  Public ReadOnly Property NumberSpecified As Boolean
    Get
      Return Not String.IsNullOrWhiteSpace(Number)
    End Get
  End Property

  ''' <summary>
  ''' Each new instance gets a fresh random Guid; deserialization replaces it through the Id setter.
  ''' </summary>
  Private _Id As Guid = Guid.NewGuid()

  <XmlIgnore()>
  <ComVisible(False)>
  Public Property IdAsGuid As Guid
    Get
      Return _Id
    End Get
    Set(ByVal value As Guid)
      _Id = Value
    End Set
  End Property
  <XmlElement()>
  Public Property Id As String
    Get
      Return _Id.ToString()
    End Get
    Set(ByVal value As String)
      ' Guid.Parse throws on text that is not a Guid, so a malformed Id element makes
      ' deserialization fail.
      _Id = Guid.Parse(value)
    End Set
  End Property

  Private mTotalAmount As Decimal = 0
  <XmlElement()>
  Public Property TotalAmount() As <MarshalAs(UnmanagedType.Currency)> Decimal
    Get
      Return mTotalAmount
    End Get
    Set(<MarshalAs(UnmanagedType.Currency)> ByVal value As Decimal)
      mTotalAmount = value
    End Set
  End Property

  <XmlIgnore()>
  <ComVisible(False)>
  Public ReadOnly Property TotalAmountSpecified As Boolean
    Get
      ' A total of exactly 0 is treated as absent and is not written.
      Return Me.TotalAmount <> 0
    End Get
  End Property

  <XmlIgnore()>
  Public Property ModifiedDate() As DateTime

  <XmlIgnore()>
  Public Property ExistAttachment() As Boolean

#End Region

#Region " Friend Methods "

  ''' <summary>
  ''' The year is padded to four digits and the month and day to two, giving a fixed ten-character
  ''' yyyy-MM-dd string.
  ''' </summary>
  Protected Friend Shared Function FormatYYYYMMDD(ByVal Value As DateTime) As String
    Return Format(Value.Year, "0000") & "-" & Format(Value.Month, "00") & "-" & Format(Value.Day, "00")
  End Function

  ''' <summary>
  ''' Blank input returns EmptyDate. Otherwise digits are read at fixed offsets 0–3, 5–6 and 8–9, so
  ''' the separators are not checked and any text after index 9 is ignored. Input shorter than ten
  ''' characters throws from Substring.
  ''' </summary>
  Protected Friend Shared Function YYYYMMDDToDate(ByVal source As String) As DateTime
    If String.IsNullOrWhiteSpace(source) Then
      Return b2bDocument.EmptyDate
    End If
    Dim year As Integer = CInt(source.Substring(0, 4))
    Dim month As Integer = CInt(source.Substring(5, 2))
    Dim day As Integer = CInt(source.Substring(8, 2))
    Return New DateTime(year, month, day)
  End Function

  Public MustOverride Function SenderId() As Integer
  Public MustOverride Function ReceiverId() As Integer
  Public MustOverride Function Comment() As String

#End Region

#Region " Public Methods "

  Protected Sub New()
  End Sub

  Friend Sub Serialiaze(ByVal stream As Stream)
    ' Uses the runtime type rather than b2bDocument, so the subclass's element name and members
    ' are serialized.
    Dim ser As New XmlSerializer(Me.GetType())
    ser.Serialize(stream, Me)
  End Sub

  Public Sub SaveToFile(ByVal filename As String)
    Using sr As New FileStream(filename, FileMode.Create)
      Me.Serialiaze(sr)
    End Using
  End Sub

  Public Function SaveToString() As String
    Dim result As String = ""
    Using sw As New StringWriter()
      Dim ser As New XmlSerializer(Me.GetType())
      ser.Serialize(sw, Me)
      result = sw.ToString()
    End Using

    Return result

  End Function

#End Region

#Region " Constants "

  ''' <summary>
  ''' Value returned by YYYYMMDDToDate for blank input.
  ''' </summary>
  Public Const EmptyDate As DateTime = #1/1/1900#

#End Region

End Class
