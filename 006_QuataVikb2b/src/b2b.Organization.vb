Imports System.Runtime.InteropServices
Imports System.Xml.Serialization

<Guid("F1F7E55F-3A3D-4AB3-ADA8-AE08BC488BB1")> _
<ClassInterface(ClassInterfaceType.AutoDual)> _
<ComVisible(True)> _
<XmlRoot()> _
Public Class Organization
	''' <summary>
	''' Կազմակերպության լրիվ անվանումը
	''' </summary>
	<XmlElement()> _
	Public Property FullName As String

	''' <summary>
	''' Կազմակերպության ՀՎՀՀ կոդը
	''' </summary>
	<XmlElement()> _
	Public Property TaxCode As String

	''' <summary>
	''' Կազմակերպության իրավաբանական գտնվելու վայրի նկարագիր
	''' </summary>
	<XmlElement()> _
	Public Property LegalAddress() As Address

	''' <summary>
	''' Կազմակերպության փաստացի գտնվելու վայրի նկարագիր
	''' </summary>
	<XmlElement()> _
	Public Property BusinessAddress() As Address

	''' <summary>
	''' Կազմակերպության փոստային հասցեն
	''' </summary>
	<XmlElement()> _
	Public Property MailAddress() As String

	''' <summary>
	''' Կազմակերպության նկարագրությունը
	''' </summary>
	<XmlElement()> _
	Public Property Description() As String

	''' <summary>
	''' ԱԱՀ վճարող
	''' </summary>
	<XmlElement()> _
	Public Property IsVATPayer As Boolean


	Public Property LegalStatusShort As String = ""
	''' <summary>
	''' Վճարման ժամկետի ավարտի ամսաթիվը
	''' </summary>
	<XmlElement()> _
	Public Property LastValidDate As Date

	''' <summary>
	''' Կազմակերպության կարգավիճակը
	''' </summary>
	<XmlElement()> _
	Public Property State As Integer

	''' <summary>
	''' Կազմակերպության աշխատակազմի ղեկավարի նկարագիր
	''' </summary>
	<XmlElement()> _
	Public Property Manager() As Person

	''' <summary>
	''' Կազմակերպության աշխատակազմի հաշվապահի նկարագիր
	''' </summary>
	<XmlElement()> _
	Public Property Accountant() As Person

	''' <summary>
	''' Կազմակերպության գործընկերների հաշիվների ցանկը
	''' </summary>
	<XmlArray()> _
	Public Property Accounts As Account()

	''' <summary>
	''' Creates the nested Address and Person objects, so they are never Nothing after default
	''' construction. Accounts is Nothing, and LegalStatusShort keeps its initializer value.
	''' </summary>
	Public Sub New()
		FullName = String.Empty
		TaxCode = String.Empty
		MailAddress = String.Empty
		Description = String.Empty
		LegalAddress = New Address
		BusinessAddress = New Address
		Manager = New Person
		Accountant = New Person
		Accounts = Nothing
	End Sub

	''' <summary>
	'''Կանչվում է միայն b2b ինտերֆեյսի կողմից
	''' </summary>
	Friend Sub New(ByVal org As QuataVik.b2b.b2b.Organization)
		Me.FullName = org.FullName
		Me.TaxCode = org.TaxCode
		Me.MailAddress = org.MailAddress
		Me.Description = org.Description
		' Sets LegalStatusShort; an unknown status leaves the initial value in place.
		DecodeLegalStatus(org.LegalStatus)
		Me.IsVATPayer = org.IsVATPayer
		Me.LastValidDate = org.LastValidDate
		Me.State = CInt(org.State)

		Me.LegalAddress = New Address(org.LegalAddress)
		' When the source has no business address or its Id is 0, BusinessAddress refers to
		' the same Address object as LegalAddress. Changing a property through one of them
		' therefore changes the other.
		If org.BusinessAddress Is Nothing OrElse org.BusinessAddress.Id = 0 Then
			Me.BusinessAddress = Me.LegalAddress
		Else
			Me.BusinessAddress = New Address(org.BusinessAddress)
		End If
		Me.Manager = New Person(org.Manager)
		Me.Accountant = New Person(org.Accountant)
		' Accounts is not filled from the source and stays Nothing.
		Accounts = Nothing
	End Sub

	''' <summary>
	'''Կանչվում է միայն b2bSubscriber ինտերֆեյսի կողմից
	''' </summary>
	Friend Sub New(ByVal org As QuataVik.b2b.b2bSubscriber.Organization)
		' Uses the same mapping as the b2b constructor, including the shared-address rule.
		Me.FullName = org.FullName
		Me.TaxCode = org.TaxCode
		Me.MailAddress = org.MailAddress
		Me.Description = org.Description
		DecodeLegalStatus(org.LegalStatus)
		Me.IsVATPayer = org.IsVATPayer
		Me.LastValidDate = org.LastValidDate
		Me.State = CInt(org.State)

		Me.LegalAddress = New Address(org.LegalAddress)
		If org.BusinessAddress Is Nothing OrElse org.BusinessAddress.Id = 0 Then
			Me.BusinessAddress = Me.LegalAddress
		Else
			Me.BusinessAddress = New Address(org.BusinessAddress)
		End If
		Me.Manager = New Person(org.Manager)
		Me.Accountant = New Person(org.Accountant)
		Accounts = Nothing
	End Sub
	''' <summary>
	''' Maps the legal-status number to its short label. Some statuses share a label: AO and LLC
	''' both give ՍՊԸ, and JSC and OJSC both give ԲԲԸ. A value with no matching case leaves
	''' LegalStatusShort unchanged.
	''' </summary>
	Private Sub DecodeLegalStatus(ByVal LegalStatus As Integer)
		Select Case LegalStatus
			Case OrganizationLegalStatus.AO
				LegalStatusShort = "ՍՊԸ"
			Case OrganizationLegalStatus.LLC
				LegalStatusShort = "ՍՊԸ"
			Case OrganizationLegalStatus.JSC
				LegalStatusShort = "ԲԲԸ"
			Case OrganizationLegalStatus.CJSC
				LegalStatusShort = "ՓԲԸ"
			Case OrganizationLegalStatus.OJSC
				LegalStatusShort = "ԲԲԸ"
			Case OrganizationLegalStatus.CMY
				LegalStatusShort = "ԼՊԸ"
			Case OrganizationLegalStatus.Private
				LegalStatusShort = "ԱՁ"
			Case OrganizationLegalStatus.PrivateLLC
				LegalStatusShort = "ԱԸՁ"
			Case OrganizationLegalStatus.CO
				LegalStatusShort = "ԼԸ"
			Case OrganizationLegalStatus.CC
				LegalStatusShort = "ԿԸ"
			Case OrganizationLegalStatus.CSMO
				LegalStatusShort = "ՊՈԱԿ"
			Case OrganizationLegalStatus.SSMO
				LegalStatusShort = "ՀՈԱԿ"
			Case OrganizationLegalStatus.SMO
				LegalStatusShort = "ՈԱԿ"
		End Select
	End Sub
End Class
