Imports System.Runtime.InteropServices
Imports System.Xml.Serialization
''' <summary>
'''Կազմակերպության հաճախորդի կոնտակտի նկարագիր
''' </summary>
<XmlRoot()> _
<Guid("A2E07CA0-C802-40DA-ABCF-5CE312244729")> _
<ComVisible(True)> _
<ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class Contact
	''' <summary>
	''' Կոնտակտի անունը:
	''' </summary>
	<XmlElement()> _
	Public Property Name() As String

	''' <summary>
	''' ՀՀ ֆիքս կտեղակալման հեռախոսահամարը:
	''' </summary>
	<XmlElement()> _
	Public Property PhoneNumber() As String

	''' <summary>
	''' Կոնտակտի դիրքը կազմակերպության մեջ:
	''' </summary>
	<XmlElement()> _
	Public Property Position() As String

	Public Sub New()
		Me.Name = ""
		Me.PhoneNumber = ""
		Me.Position = ""
	End Sub

	''' <summary>
	''' A missing source contact gives empty strings instead of an exception. Only the
	''' b2bSubscriber contact maps here; the b2b contact maps to Person.
	''' </summary>
	Friend Sub New(ByVal cnt As b2bSubscriber.Contact)
		If cnt Is Nothing Then
			Me.Name = ""
			Me.PhoneNumber = ""
			Me.Position = ""
		Else
			Me.Name = cnt.Name
			Me.PhoneNumber = cnt.PhoneNumber
			Me.Position = cnt.Position
		End If
	End Sub
End Class
