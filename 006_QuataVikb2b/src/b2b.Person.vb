Imports System.Runtime.InteropServices
Imports System.Xml.Serialization
''' <summary>
'''Կազմակերպության անձի նկարագիր
''' </summary>
<Guid("7A02A193-1972-4118-A88B-63DDBF192385")> _
<ClassInterface(ClassInterfaceType.AutoDual)> _
<ComVisible(True)> _
<XmlRoot()> _
Public Class Person
	<XmlElement()> _
	Public Property Name() As String
	<XmlElement()> _
	Public Property Position() As String
	Public Sub New()
		Name = ""
		Position = ""
	End Sub
	''' <summary>
	'''Կանչվում է միայն b2b ինտերֆեյսի կողմից
	''' </summary>
	Friend Sub New(ByVal cnt As QuataVik.b2b.b2b.Contact)
		' A Nothing contact gives an empty Name and Position. Only these two fields are taken
		' from the contact.
		If cnt Is Nothing Then
			Name = ""
			Position = ""
		Else
			Name = cnt.Name
			Position = cnt.Position
		End If
	End Sub
	''' <summary>
	'''Կանչվում է միայն b2bSubscriber ինտերֆեյսի կողմից
	''' </summary>
	Friend Sub New(ByVal cnt As b2bSubscriber.Contact)
		' A b2bSubscriber contact gets the same Nothing handling.
		If cnt Is Nothing Then
			Name = ""
			Position = ""
		Else
			Name = cnt.Name
			Position = cnt.Position
		End If
	End Sub
End Class
