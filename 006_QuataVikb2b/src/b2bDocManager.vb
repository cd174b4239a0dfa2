' Saves document collections to a file or string and loads them back from either. Parsing first
' reads only up to the first element to learn the root name, then picks the XmlSerializer for that
' root and deserializes the whole source from the start. A single document is wrapped in a new
' collection, so both parse methods always return a b2bDocCollection. Language is chosen from the
' UI culture and selects the language of error messages.
Imports System.IO
Imports System.Threading
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Runtime.InteropServices

<Guid("815CFE61-2F3C-46DB-9BF8-E3189942859C")>
<ComVisible(True)>
<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class b2bDocManager

  Public Sub New()

    ' The culture name is upper-cased before comparison, so hy-AM matches in any letter case: that
    ' culture gives Language 1, and every other culture gives 2.
    If Thread.CurrentThread.CurrentUICulture.Name.ToUpper() = "HY-AM" Then
      Me.Language = 1
    Else
      Me.Language = 2
    End If

  End Sub

  ''' <summary>
  ''' Public field, so a caller can change the message language after construction.
  ''' </summary>
  Public Language As Short

  ''' <summary>
  ''' Ստեղծում է նշված անունով փաստաթղթի ֆայլ փաստաթղթերի տրված կոլեկցիայի արժեքների հիման վրա
  ''' </summary>
  ''' <param name="docCollection"></param>
  ''' <param name="filename"></param>
  ''' <remarks></remarks>
  Public Sub SaveToFile(ByVal docCollection As b2bDocCollection, ByVal filename As String)

    Dim ser As New XmlSerializer(docCollection.GetType())

    ' FileMode.Create overwrites an existing file of the same name.
    Using fs As New FileStream(filename, FileMode.Create)
      docCollection.Serialiaze(fs)
    End Using

  End Sub

  ''' <summary>
  ''' Վերադարձնում է փաստաթղթերի տրված կոլեկցիայի տեքստային պատկերը որպես XML MEMO 
  ''' </summary>
  ''' <param name="docCollection"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function SaveToString(ByVal docCollection As b2bDocCollection) As String

    Return docCollection.SaveToString()

  End Function


  Public Function ParseFile(ByVal filename As String) As b2bDocCollection

    Return InnerParse(filename, True)

  End Function

  Public Function ParseString(ByVal source As String) As b2bDocCollection

    Return InnerParse(source, False)

  End Function

  ''' <summary>
  ''' Կարդում է փաստաթղթի թաղանթի (envelope) XML պատկերը և վերադարձնում փաստաթղթերի կոլեկցիա
  ''' </summary>
  ''' <param name="source">Կարող է փաստաթղթի XML տեքստն էլ պարունակել կամ դրա ֆայլային անունը</param>
  ''' <param name="fileMode"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Private Function InnerParse(ByVal source As String, ByVal fileMode As Boolean) As b2bDocCollection

    Dim line As Integer, pos As Integer
    Dim rootName As String = GetRootElementName(source, line, pos, fileMode)

    Dim ser As XmlSerializer

    Select Case rootName
      Case b2bDocCollection.RootElement
        ser = New XmlSerializer(GetType(b2bDocCollection))
      Case "PurchaseOrder"
        ser = New XmlSerializer(GetType(PurchaseOrder))
      Case "WayBill"
        ser = New XmlSerializer(GetType(WayBill))
      Case "InvoiceForPayment"
        ser = New XmlSerializer(GetType(InvoiceForPayment))
      Case "ReconciliationStatement"
        ser = New XmlSerializer(GetType(ReconciliationStatement))
      Case Else
        ' The message places the line at {0}, the position at {1} and the unknown name at {2}.
        Throw New InvalidOperationException(String.Format(getMessage(1), line, pos, rootName))
    End Select

    Dim deserializedObject As Object

    ' The source is opened a second time here, since GetRootElementName has already closed its own
    ' reader.
    If fileMode Then

      Using fs As New FileStream(source, System.IO.FileMode.Open, FileAccess.Read)
        deserializedObject = ser.Deserialize(fs)
      End Using

    Else

      Using sr As New StringReader(source)
        deserializedObject = ser.Deserialize(sr)
      End Using
    End If

    ' A Documents root is returned as deserialized; any other accepted root is a single document.
    If rootName = b2bDocCollection.RootElement Then
      Return DirectCast(deserializedObject, b2bDocCollection)
    Else
      Dim collection As New b2bDocCollection()
      collection.Add(DirectCast(deserializedObject, b2bDocument))
      Return collection
    End If

  End Function

  ''' <summary>
  ''' Returns the qualified name of the first element, so a prefixed root such as x:Documents does
  ''' not match any Case in InnerParse. The XmlResolver is cleared so that no external resources are
  ''' fetched. The loop stops at end of input or when the reader enters the error state.
  ''' </summary>
  Private Function GetRootElementName(ByVal Source As String, ByRef LineNumber As Integer, ByRef LinePosition As Integer, ByVal fileMode As Boolean) As String

    Dim result As String = ""

    Using ssr = If(fileMode, New XmlTextReader(Source), New XmlTextReader(New StringReader(Source)))
      ssr.WhitespaceHandling = WhitespaceHandling.None
      ssr.XmlResolver = Nothing

      ssr.Read()

      While Not ssr.EOF AndAlso (ssr.ReadState <> ReadState.Error)

        If ssr.NodeType = XmlNodeType.Element Then

          result = ssr.Name
          LineNumber = ssr.LineNumber
          LinePosition = ssr.LinePosition
          Exit While
        End If

        ssr.Read()
      End While
    End Using

    Return result
  End Function

  ''' <summary>
  ''' Ids without a message return an empty string.
  ''' </summary>
  Private Function getMessage(ByVal id As Short) As String

    Select Case id

      Case 1
        If Me.Language = 1 Then
          Return "Անհայտ ներմուծվող XML էլեմենտ` ""{2}"": " & "Տող {0} դիրք {1}:"
        Else
          Return "Unknown import element ""{2}"". Line {0} position {1}."
        End If

      Case Else
        Return ""
    End Select

  End Function

End Class
