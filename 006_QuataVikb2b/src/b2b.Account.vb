Imports System.Runtime.InteropServices
Imports System.Xml.Serialization
''' <summary>
''' Գործընկերոջ հաշվի նկարագիր, որը անհրաժեշտ է ստուգել ընկերության բաժանորդների բազայի փաստաթղթերը ելքագրելիս հաշվառման տվյալներում:
''' </summary>
<XmlRoot()> _
<Guid("E9BC2E3E-04FC-453C-AE7C-39B46B2A1B13")> _
<ComVisible(True)> _
<ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class Account
	''' <summary>
	''' Հաշվի համարը
	''' </summary>
	<XmlElement()> _
	Public Property Number() As String

	''' <summary>
	''' Հաշվի անվանումը
	''' </summary>
	<XmlElement()> _
	Public Property Name() As String

	''' <summary>
	''' Սահմանվում է, եթե բաժանորդի հաշվարկները վարելու հաշիվը հիմնական է
	''' </summary>
	<XmlElement()> _
	Public Property IsDefault() As Boolean

	''' <summary>
	''' Սահմանվում է, եթե տվյալ հաշիվը փակ է
	''' </summary>
	<XmlElement()> _
	Public Property IsClosed() As Boolean

	''' <summary>
	''' XmlSerializer and COM creation need a public parameterless constructor. Strings start
	''' empty.
	''' </summary>
	Public Sub New()
		Me.Number = ""
		Me.Name = ""
		Me.IsDefault = False
		Me.IsClosed = False
	End Sub

	''' <summary>
	'''Կանչվում է միայն b2b ինտերֆեյսի կողմից
	''' </summary>
	Friend Sub New(ByVal acc As b2b.Account)
		' Values are copied as they are, without trimming, so a Nothing Number or Name stays
		' Nothing.
		Me.Number = acc.Number
		Me.Name = acc.Name
		Me.IsDefault = acc.IsDefault
		Me.IsClosed = acc.IsClosed
	End Sub
End Class
