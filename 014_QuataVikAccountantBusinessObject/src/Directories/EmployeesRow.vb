' Holds one employee record in memory as a row object built on a schema, with a property for each
' field and no logic between them. Setters store what they are given without checks or conversion,
' and no property updates another. The row gets its schema only through the constructor, and Clone
' passes that same schema object to the copy. Matched compares a boxed 32-bit integer key with
' EmployeeID, which lets code working through IMatchedUpdateKey find this row by that value. Text
' fields start as "", nullable dates start with no value, PartnerID starts at -1 and Participation
' starts at "0".
Imports QuataVik.Core

Namespace Directories
	''' <summary>
	''' Row of IC_Employees
	''' </summary>
    Public Class EmployeesRow : Inherits ExtendableRow : Implements IMatchedUpdateKey

        ''' <summary>
        ''' The schema is passed unchanged to ExtendableRow, and this class keeps no copy of it.
        ''' Clone reads it back through Me.Schema, so a row and its clones hold the same schema
        ''' object.
        ''' </summary>
        Public Sub New(ByVal schema As QuataVik.Core.MetaData.ExtendableRowSchema)
            MyBase.New(schema)
        End Sub

		''' <summary>
		''' EmployeeID starts at 0, and nothing here assigns it a value. Matched compares keys
		''' against this value, so changing it changes which key the row answers to.
		''' </summary>
		Private _EmployeeID As Int32
		Public Property EmployeeID() As Int32
			Get
				EmployeeID = _EmployeeID
			End Get
			Set(ByVal Value As Int32)
				_EmployeeID = Value
			End Set
		End Property

		''' <summary>
		''' Text fields start as "", so reading one that was never set gives an empty string and not
		''' Nothing. The setter still accepts Nothing, and a field set that way reads back as
		''' Nothing.
		''' </summary>
		Private _EmployeeCode As String = ""
		Public Property EmployeeCode() As String
			Get
				EmployeeCode = _EmployeeCode
			End Get
			Set(ByVal Value As String)
				_EmployeeCode = Value
			End Set
		End Property

		''' <summary>
		''' Caption sits next to EmployeeCode, but the two are separate fields, and nothing here
		''' builds one from the other.
		''' </summary>
		Private _Caption As String = ""
		Public Property Caption() As String
			Get
				Caption = _Caption
			End Get
			Set(ByVal Value As String)
				_Caption = Value
			End Set
		End Property

		''' <summary>
		''' A Nullable(Of DateTime) starts with HasValue = False, so code reading Birthday must
		''' check HasValue before it uses .Value. Calling .Value on an empty date throws
		''' InvalidOperationException.
		''' </summary>
		Private _Birthday As Nullable(Of DateTime)
		Public Property Birthday() As Nullable(Of DateTime)
			Get
				Birthday = _Birthday
			End Get
			Set(ByVal Value As Nullable(Of DateTime))
				_Birthday = Value
			End Set
		End Property

		''' <summary>
		''' The code and its caption are separate strings. Setting WgContractCode does not look up
		''' or clear WgContractCaption, so whoever sets one must keep the other consistent.
		''' </summary>
		Private _WgContractCode As String = ""
		Public Property WgContractCode() As String
			Get
				WgContractCode = _WgContractCode
			End Get
			Set(ByVal Value As String)
				_WgContractCode = Value
			End Set
		End Property

		Private _WgContractCaption As String = ""
		Public Property WgContractCaption() As String
			Get
				WgContractCaption = _WgContractCaption
			End Get
			Set(ByVal Value As String)
				_WgContractCaption = Value
			End Set
		End Property

		''' <summary>
		''' DateOn starts empty and is stored exactly as given, time of day included.
		''' </summary>
		Private _DateOn As Nullable(Of DateTime)
		Public Property DateOn() As Nullable(Of DateTime)
			Get
				DateOn = _DateOn
			End Get
			Set(ByVal Value As Nullable(Of DateTime))
				_DateOn = Value
			End Set
		End Property

		''' <summary>
		''' DateOff is not checked against DateOn. A row can hold a DateOff earlier than DateOn, or
		''' a DateOff with no DateOn, so any code that needs the two in order must check this
		''' itself.
		''' </summary>
		Private _DateOff As Nullable(Of DateTime)
		Public Property DateOff() As Nullable(Of DateTime)
			Get
				DateOff = _DateOff
			End Get
			Set(ByVal Value As Nullable(Of DateTime))
				_DateOff = Value
			End Set
		End Property

		''' <summary>
		''' InOrderNum and OffOrderNum are plain strings. They are not tied to DateOn or DateOff,
		''' and nothing here requires one when the matching date is set.
		''' </summary>
		Private _InOrderNum As String = ""
		Public Property InOrderNum() As String
			Get
				InOrderNum = _InOrderNum
			End Get
			Set(ByVal Value As String)
				_InOrderNum = Value
			End Set
		End Property

		Private _OffOrderNum As String = ""
		Public Property OffOrderNum() As String
			Get
				OffOrderNum = _OffOrderNum
			End Get
			Set(ByVal Value As String)
				_OffOrderNum = Value
			End Set
		End Property

		''' <summary>
		''' DepartmentCode and Department form another code-and-text pair. The same holds for
		''' PositionCode and Position below: each is stored separately and is never filled from its
		''' partner.
		''' </summary>
		Private _DepartmentCode As String = ""
		Public Property DepartmentCode() As String
			Get
				DepartmentCode = _DepartmentCode
			End Get
			Set(ByVal Value As String)
				_DepartmentCode = Value
			End Set
		End Property

		Private _Department As String = ""
		Public Property Department() As String
			Get
				Department = _Department
			End Get
			Set(ByVal Value As String)
				_Department = Value
			End Set
		End Property

		Private _PositionCode As String = ""
		Public Property PositionCode() As String
			Get
				PositionCode = _PositionCode
			End Get
			Set(ByVal Value As String)
				_PositionCode = Value
			End Set
		End Property

		Private _Position As String = ""
		Public Property Position() As String
			Get
				Position = _Position
			End Get
			Set(ByVal Value As String)
				_Position = Value
			End Set
		End Property

		''' <summary>
		''' DatePositionStart is not checked against DateOn or DateOff. It starts empty, like every
		''' nullable date in this class.
		''' </summary>
		Private _DatePositionStart As Nullable(Of DateTime)
		Public Property DatePositionStart() As Nullable(Of DateTime)
			Get
				DatePositionStart = _DatePositionStart
			End Get
			Set(ByVal Value As Nullable(Of DateTime))
				_DatePositionStart = Value
			End Set
		End Property

		''' <summary>
		''' Sex is kept as a free string, not as an enum or a Boolean. SexCaption is stored beside
		''' it and does not follow it, so the two can disagree.
		''' </summary>
		Private _Sex As String = ""
		Public Property Sex() As String
			Get
				Sex = _Sex
			End Get
			Set(ByVal Value As String)
				_Sex = Value
			End Set
		End Property

		Private _SexCaption As String = ""
		Public Property SexCaption() As String
			Get
				SexCaption = _SexCaption
			End Get
			Set(ByVal Value As String)
				_SexCaption = Value
			End Set
		End Property

		''' <summary>
		''' Phone, MobilePhone and Email are stored as given, with no format or length check.
		''' </summary>
		Private _Phone As String = ""
		Public Property Phone() As String
			Get
				Phone = _Phone
			End Get
			Set(ByVal Value As String)
				_Phone = Value
			End Set
		End Property

		Private _MobilePhone As String = ""
		Public Property MobilePhone() As String
			Get
				MobilePhone = _MobilePhone
			End Get
			Set(ByVal Value As String)
				_MobilePhone = Value
			End Set
		End Property

		Private _Email As String = ""
		Public Property Email() As String
			Get
				Email = _Email
			End Get
			Set(ByVal Value As String)
				_Email = Value
			End Set
		End Property

		''' <summary>
		''' IDDocType, Passport, GiveDate, GivenBy and OtherDocNum are separate fields. Nothing here
		''' makes the others required once IDDocType is set.
		''' </summary>
		Private _IDDocType As String = ""
		Public Property IDDocType() As String
			Get
				IDDocType = _IDDocType
			End Get
			Set(ByVal Value As String)
				_IDDocType = Value
			End Set
		End Property

		Private _Passport As String = ""
		Public Property Passport() As String
			Get
				Passport = _Passport
			End Get
			Set(ByVal Value As String)
				_Passport = Value
			End Set
		End Property

		''' <summary>
		''' GiveDate starts empty, and nothing compares it with Birthday or any other date.
		''' </summary>
		Private _GiveDate As Nullable(Of DateTime)
		Public Property GiveDate() As Nullable(Of DateTime)
			Get
				GiveDate = _GiveDate
			End Get
			Set(ByVal Value As Nullable(Of DateTime))
				_GiveDate = Value
			End Set
		End Property

		Private _GivenBy As String = ""
		Public Property GivenBy() As String
			Get
				GivenBy = _GivenBy
			End Get
			Set(ByVal Value As String)
				_GivenBy = Value
			End Set
		End Property

		Private _Nationality As String = ""
		Public Property Nationality() As String
			Get
				Nationality = _Nationality
			End Get
			Set(ByVal Value As String)
				_Nationality = Value
			End Set
		End Property

		Private _OtherDocNum As String = ""
		Public Property OtherDocNum() As String
			Get
				OtherDocNum = _OtherDocNum
			End Get
			Set(ByVal Value As String)
				_OtherDocNum = Value
			End Set
		End Property

		''' <summary>
		''' DepositAcc is plain text, just like SalaryAcc further down. Nothing here checks a format
		''' or ties the two together.
		''' </summary>
		Private _DepositAcc As String = ""
		Public Property DepositAcc() As String
			Get
				DepositAcc = _DepositAcc
			End Get
			Set(ByVal Value As String)
				_DepositAcc = Value
			End Set
		End Property

		''' <summary>
		''' ProfessionCode and Profession are another code-and-text pair that is not kept in sync
		''' here.
		''' </summary>
		Private _ProfessionCode As String = ""
		Public Property ProfessionCode() As String
			Get
				ProfessionCode = _ProfessionCode
			End Get
			Set(ByVal Value As String)
				_ProfessionCode = Value
			End Set
		End Property

		Private _Profession As String = ""
		Public Property Profession() As String
			Get
				Profession = _Profession
			End Get
			Set(ByVal Value As String)
				_Profession = Value
			End Set
		End Property

		''' <summary>
		''' Resident and the three flags after it start as False. A Boolean cannot hold "not set",
		''' so a new row reads as False for each flag until it is assigned.
		''' </summary>
		Private _Resident As Boolean
		Public Property Resident() As Boolean
			Get
				Resident = _Resident
			End Get
			Set(ByVal Value As Boolean)
				_Resident = Value
			End Set
		End Property

		Private _IncomeTax As Boolean
		Public Property IncomeTax() As Boolean
			Get
				IncomeTax = _IncomeTax
			End Get
			Set(ByVal Value As Boolean)
				_IncomeTax = Value
			End Set
		End Property

		Private _EmployeeSocial As Boolean
		Public Property EmployeeSocial() As Boolean
			Get
				EmployeeSocial = _EmployeeSocial
			End Get
			Set(ByVal Value As Boolean)
				_EmployeeSocial = Value
			End Set
		End Property

		Private _EmployerSocial As Boolean
		Public Property EmployerSocial() As Boolean
			Get
				EmployerSocial = _EmployerSocial
			End Get
			Set(ByVal Value As Boolean)
				_EmployerSocial = Value
			End Set
		End Property

		Private _SalaryAcc As String = ""
		Public Property SalaryAcc() As String
			Get
				SalaryAcc = _SalaryAcc
			End Get
			Set(ByVal Value As String)
				_SalaryAcc = Value
			End Set
		End Property

		''' <summary>
		''' PartnerCode, PartnerName and PartnerID describe the same partner in three separate
		''' fields. Setting any one of them leaves the other two unchanged.
		''' </summary>
		Private _PartnerCode As String = ""
		Public Property PartnerCode() As String
			Get
				PartnerCode = _PartnerCode
			End Get
			Set(ByVal Value As String)
				_PartnerCode = Value
			End Set
		End Property

		Private _PartnerName As String = ""
		Public Property PartnerName() As String
			Get
				PartnerName = _PartnerName
			End Get
			Set(ByVal Value As String)
				_PartnerName = Value
			End Set
		End Property

		''' <summary>
		''' PartnerID starts at -1, while EmployeeID starts at 0. For example, a new row reads
		''' PartnerID = -1 before anything is assigned. Clone copies this field, so a copy keeps
		''' whatever value the source holds.
		''' </summary>
		Private _PartnerID As Int32 = -1
		Public Property PartnerID() As Int32
			Get
				PartnerID = _PartnerID
			End Get
			Set(ByVal Value As Int32)
				_PartnerID = Value
			End Set
		End Property

		''' <summary>
		''' TradeUnionPerc is a Decimal starting at 0, with no range check. A value such as 150 or
		''' -5 is stored as given.
		''' </summary>
		Private _TradeUnionPerc As Decimal = 0
		Public Property TradeUnionPerc() As Decimal
			Get
				TradeUnionPerc = _TradeUnionPerc
			End Get
			Set(ByVal Value As Decimal)
				_TradeUnionPerc = Value
			End Set
		End Property

		''' <summary>
		''' Participation is a String whose default is the text "0", not the number 0. Code that
		''' treats it as a number has to parse it and handle text that does not parse.
		''' </summary>
		Private _Participation As String = "0"
		Public Property Participation() As String
			Get
				Participation = _Participation
			End Get
			Set(ByVal Value As String)
				_Participation = Value
			End Set
		End Property

		''' <summary>
		''' EmployerPerc and EmployerSumm are independent Decimals starting at 0. Neither is worked
		''' out from the other in this class.
		''' </summary>
		Private _EmployerPerc As Decimal = 0
		Public Property EmployerPerc() As Decimal
			Get
				EmployerPerc = _EmployerPerc
			End Get
			Set(ByVal Value As Decimal)
				_EmployerPerc = Value
			End Set
		End Property

		Private _EmployerSumm As Decimal = 0
		Public Property EmployerSumm() As Decimal
			Get
				EmployerSumm = _EmployerSumm
			End Get
			Set(ByVal Value As Decimal)
				_EmployerSumm = Value
			End Set
		End Property

		''' <summary>
		''' SocCardNum is plain text with no format check.
		''' </summary>
		Private _SocCardNum As String = ""
		Public Property SocCardNum() As String
			Get
				SocCardNum = _SocCardNum
			End Get
			Set(ByVal Value As String)
				_SocCardNum = Value
			End Set
		End Property

        ''' <summary>
        ''' RegPlace is a Boolean flag stored separately from the Region1 through Apartment1 fields.
        ''' Leaving it False does not clear those fields.
        ''' </summary>
        Private _RegPlace As Boolean
        Public Property RegPlace() As Boolean
            Get
                RegPlace = _RegPlace
            End Get
            Set(ByVal Value As Boolean)
                _RegPlace = Value
            End Set
        End Property

        ''' <summary>
        ''' The fields ending in 1 form one address set: Region1, Commune1, City1, Street1, House1
        ''' and Apartment1. The fields ending in 2 form a second set, which also has Country2 and
        ''' Locality; those two have no counterpart in set 1.
        ''' </summary>
        Private _Region1 As String = ""
		Public Property Region1() As String
			Get
				Region1 = _Region1
			End Get
			Set(ByVal Value As String)
				_Region1 = Value
			End Set
		End Property

		Private _Commune1 As String = ""
		Public Property Commune1() As String
			Get
				Commune1 = _Commune1
			End Get
			Set(ByVal Value As String)
				_Commune1 = Value
			End Set
		End Property

		Private _City1 As String = ""
		Public Property City1() As String
			Get
				City1 = _City1
			End Get
			Set(ByVal Value As String)
				_City1 = Value
			End Set
		End Property

		Private _Street1 As String = ""
		Public Property Street1() As String
			Get
				Street1 = _Street1
			End Get
			Set(ByVal Value As String)
				_Street1 = Value
			End Set
		End Property

		Private _House1 As String = ""
		Public Property House1() As String
			Get
				House1 = _House1
			End Get
			Set(ByVal Value As String)
				_House1 = Value
			End Set
		End Property

		Private _Apartment1 As String = ""
		Public Property Apartment1() As String
			Get
				Apartment1 = _Apartment1
			End Get
			Set(ByVal Value As String)
				_Apartment1 = Value
			End Set
		End Property

        ''' <summary>
        ''' RegSameStay is only stored. Setting it to True does not copy the set 1 fields into the
        ''' set 2 fields or clear them.
        ''' </summary>
        Private _RegSameStay As Boolean
        Public Property RegSameStay() As Boolean
            Get
                RegSameStay = _RegSameStay
            End Get
            Set(ByVal Value As Boolean)
                _RegSameStay = Value
            End Set
        End Property

        ''' <summary>
        ''' StayPlace is a Boolean like RegPlace, and it has no effect on the set 2 address fields.
        ''' </summary>
        Private _StayPlace As Boolean
        Public Property StayPlace() As Boolean
            Get
                StayPlace = _StayPlace
            End Get
            Set(ByVal Value As Boolean)
                _StayPlace = Value
            End Set
        End Property

        ''' <summary>
        ''' Country2 opens the second address set and starts as "", like the rest of that set.
        ''' </summary>
        Private _Country2 As String = ""
		Public Property Country2() As String
			Get
				Country2 = _Country2
			End Get
			Set(ByVal Value As String)
				_Country2 = Value
			End Set
		End Property

		Private _Region2 As String = ""
		Public Property Region2() As String
			Get
				Region2 = _Region2
			End Get
			Set(ByVal Value As String)
				_Region2 = Value
			End Set
		End Property

		Private _Commune2 As String = ""
		Public Property Commune2() As String
			Get
				Commune2 = _Commune2
			End Get
			Set(ByVal Value As String)
				_Commune2 = Value
			End Set
		End Property

		Private _City2 As String = ""
		Public Property City2() As String
			Get
				City2 = _City2
			End Get
			Set(ByVal Value As String)
				_City2 = Value
			End Set
		End Property

		''' <summary>
		''' Locality belongs with City2 in the second address set, but the two are stored
		''' separately.
		''' </summary>
		Private _Locality As String = ""
		Public Property Locality() As String
			Get
				Locality = _Locality
			End Get
			Set(ByVal Value As String)
				_Locality = Value
			End Set
		End Property

		Private _Street2 As String = ""
		Public Property Street2() As String
			Get
				Street2 = _Street2
			End Get
			Set(ByVal Value As String)
				_Street2 = Value
			End Set
		End Property

		Private _House2 As String = ""
		Public Property House2() As String
			Get
				House2 = _House2
			End Get
			Set(ByVal Value As String)
				_House2 = Value
			End Set
		End Property

		Private _Apartment2 As String = ""
		Public Property Apartment2() As String
			Get
				Apartment2 = _Apartment2
			End Get
			Set(ByVal Value As String)
				_Apartment2 = Value
			End Set
		End Property

		''' <summary>
		''' AddressLine1 to AddressLine3 and PostalNumber are free text. They are not assembled from
		''' the structured address fields above, and those fields are not filled from them.
		''' </summary>
		Private _AddressLine1 As String = ""
		Public Property AddressLine1() As String
			Get
				AddressLine1 = _AddressLine1
			End Get
			Set(ByVal Value As String)
				_AddressLine1 = Value
			End Set
		End Property

		Private _AddressLine2 As String = ""
		Public Property AddressLine2() As String
			Get
				AddressLine2 = _AddressLine2
			End Get
			Set(ByVal Value As String)
				_AddressLine2 = Value
			End Set
		End Property

		Private _AddressLine3 As String = ""
		Public Property AddressLine3() As String
			Get
				AddressLine3 = _AddressLine3
			End Get
			Set(ByVal Value As String)
				_AddressLine3 = Value
			End Set
		End Property

		Private _PostalNumber As String = ""
		Public Property PostalNumber() As String
			Get
				PostalNumber = _PostalNumber
			End Get
			Set(ByVal Value As String)
				_PostalNumber = Value
			End Set
		End Property

		''' <summary>
		''' EmployeeLanguages holds all languages in one string. Splitting it or choosing a
		''' separator is left to the callers.
		''' </summary>
		Private _EmployeeLanguages As String = ""
		Public Property EmployeeLanguages() As String
			Get
				EmployeeLanguages = _EmployeeLanguages
			End Get
			Set(ByVal Value As String)
				_EmployeeLanguages = Value
			End Set
		End Property

		''' <summary>
		''' Education, Institute and EduCertificateNumber are free text that goes with the two
		''' education dates that follow.
		''' </summary>
		Private _Education As String = ""
		Public Property Education() As String
			Get
				Education = _Education
			End Get
			Set(ByVal Value As String)
				_Education = Value
			End Set
		End Property

		Private _Institute As String = ""
		Public Property Institute() As String
			Get
				Institute = _Institute
			End Get
			Set(ByVal Value As String)
				_Institute = Value
			End Set
		End Property

		''' <summary>
		''' EduBeginDate and EduEndDate are not checked against each other, so an end date before
		''' the start date is kept as is.
		''' </summary>
		Private _EduBeginDate As Nullable(Of DateTime)
		Public Property EduBeginDate() As Nullable(Of DateTime)
			Get
				EduBeginDate = _EduBeginDate
			End Get
			Set(ByVal Value As Nullable(Of DateTime))
				_EduBeginDate = Value
			End Set
		End Property

		Private _EduEndDate As Nullable(Of DateTime)
		Public Property EduEndDate() As Nullable(Of DateTime)
			Get
				EduEndDate = _EduEndDate
			End Get
			Set(ByVal Value As Nullable(Of DateTime))
				_EduEndDate = Value
			End Set
		End Property

		Private _EduCertificateNumber As String = ""
		Public Property EduCertificateNumber() As String
			Get
				EduCertificateNumber = _EduCertificateNumber
			End Get
			Set(ByVal Value As String)
				_EduCertificateNumber = Value
			End Set
		End Property

		''' <summary>
		''' MilitaryService is free text. Its begin and end dates are nullable and, as with the
		''' education dates, are never compared with each other.
		''' </summary>
		Private _MilitaryService As String = ""
		Public Property MilitaryService() As String
			Get
				MilitaryService = _MilitaryService
			End Get
			Set(ByVal Value As String)
				_MilitaryService = Value
			End Set
		End Property

		Private _MilitaryServiceBeginDate As Nullable(Of DateTime)
		Public Property MilitaryServiceBeginDate() As Nullable(Of DateTime)
			Get
				MilitaryServiceBeginDate = _MilitaryServiceBeginDate
			End Get
			Set(ByVal Value As Nullable(Of DateTime))
				_MilitaryServiceBeginDate = Value
			End Set
		End Property

		Private _MilitaryServiceEndDate As Nullable(Of DateTime)
		Public Property MilitaryServiceEndDate() As Nullable(Of DateTime)
			Get
				MilitaryServiceEndDate = _MilitaryServiceEndDate
			End Get
			Set(ByVal Value As Nullable(Of DateTime))
				_MilitaryServiceEndDate = Value
			End Set
		End Property

		''' <summary>
		''' Family data uses four fixed pairs, each a relation field plus a full-name field. A fifth
		''' member has no place in this row unless more properties are added, and Clone must then
		''' list them too.
		''' </summary>
		Private _FamilyMember1 As String = ""
		Public Property FamilyMember1() As String
			Get
				FamilyMember1 = _FamilyMember1
			End Get
			Set(ByVal Value As String)
				_FamilyMember1 = Value
			End Set
		End Property

		Private _FamilyMemberFullName1 As String = ""
		Public Property FamilyMemberFullName1() As String
			Get
				FamilyMemberFullName1 = _FamilyMemberFullName1
			End Get
			Set(ByVal Value As String)
				_FamilyMemberFullName1 = Value
			End Set
		End Property

		Private _FamilyMember2 As String = ""
		Public Property FamilyMember2() As String
			Get
				FamilyMember2 = _FamilyMember2
			End Get
			Set(ByVal Value As String)
				_FamilyMember2 = Value
			End Set
		End Property

		Private _FamilyMemberFullName2 As String = ""
		Public Property FamilyMemberFullName2() As String
			Get
				FamilyMemberFullName2 = _FamilyMemberFullName2
			End Get
			Set(ByVal Value As String)
				_FamilyMemberFullName2 = Value
			End Set
		End Property

		Private _FamilyMember3 As String = ""
		Public Property FamilyMember3() As String
			Get
				FamilyMember3 = _FamilyMember3
			End Get
			Set(ByVal Value As String)
				_FamilyMember3 = Value
			End Set
		End Property

		Private _FamilyMemberFullName3 As String = ""
		Public Property FamilyMemberFullName3() As String
			Get
				FamilyMemberFullName3 = _FamilyMemberFullName3
			End Get
			Set(ByVal Value As String)
				_FamilyMemberFullName3 = Value
			End Set
		End Property

		Private _FamilyMember4 As String = ""
		Public Property FamilyMember4() As String
			Get
				FamilyMember4 = _FamilyMember4
			End Get
			Set(ByVal Value As String)
				_FamilyMember4 = Value
			End Set
		End Property

		Private _FamilyMemberFullName4 As String = ""
		Public Property FamilyMemberFullName4() As String
			Get
				FamilyMemberFullName4 = _FamilyMemberFullName4
			End Get
			Set(ByVal Value As String)
				_FamilyMemberFullName4 = Value
			End Set
		End Property

		''' <summary>
		''' UserName and ChangeDate are plain properties. Nothing in this class fills them in when
		''' another property changes, so callers set them.
		''' </summary>
		Private _UserName As String = ""
		Public Property UserName() As String
			Get
				UserName = _UserName
			End Get
			Set(ByVal Value As String)
				_UserName = Value
			End Set
		End Property

		''' <summary>
		''' ChangeDate is declared as Nullable(Of Date), which in Visual Basic is the same type as
		''' Nullable(Of DateTime) used by the other dates.
		''' </summary>
		Private _ChangeDate As Nullable(Of Date)
		Public Property ChangeDate() As Nullable(Of Date)
			Get
				ChangeDate = _ChangeDate
			End Get
			Set(ByVal Value As Nullable(Of Date))
				_ChangeDate = Value
			End Set
		End Property

		''' <summary>
		''' Body is kept as one string with no structure checked here.
		''' </summary>
		Private _Body As String = ""
		Public Property Body() As String
			Get
				Body = _Body
			End Get
			Set(ByVal Value As String)
				_Body = Value
			End Set
		End Property

        ''' <summary>
        ''' Image holds a byte array reference and starts as Nothing. The setter stores the
        ''' reference it is given without copying the bytes, so later changes to that array show
        ''' through this property.
        ''' </summary>
        Private _Image() As Byte = Nothing
		Public Property Image() As Byte()
			Get
				Image = _Image
			End Get
			Set(ByVal Value() As Byte)
				_Image = Value
			End Set
		End Property

		''' <summary>
		''' ImageExists is a separate flag. Setting Image does not update it, and setting it does
		''' not load or clear Image, so a row can report ImageExists = True while Image is Nothing,
		''' or the reverse.
		''' </summary>
		Private _ImageExists As Boolean = False
		Public Property ImageExists() As Boolean
			Get
				ImageExists = _ImageExists
			End Get
			Set(ByVal Value As Boolean)
				_ImageExists = Value
			End Set
        End Property

        ''' <summary>
        ''' Matched reports whether the key equals EmployeeID. It is called through
        ''' IMatchedUpdateKey by code that holds only an Object key.
        ''' </summary>
        Public Function Matched(ByVal key As Object) As Boolean Implements IMatchedUpdateKey.Matched
            ' DirectCast needs the boxed value to be exactly Int32. For example, a boxed 42
            ' against EmployeeID 42 returns True, and a boxed 7 returns False. A boxed 42L or the
            ' string "42" throws InvalidCastException instead of returning False.
            Return DirectCast(key, Int32) = EmployeeID
        End Function

        ''' <summary>
        ''' Copies the row field by field into a new instance built on the same schema object.
        ''' Properties that are not listed here keep the defaults a new row starts with, so a string
        ''' comes back as "" and PartnerID as -1 unless it is listed. Add any property that must
        ''' survive a copy to this initializer.
        ''' </summary>
        Public Overloads Function Clone() As EmployeesRow
            ' Every property is copied by assignment, so the strings, nullable dates, Booleans and
            ' Decimals in the copy are independent values. Image copies only the array reference,
            ' so both rows point to the same byte array. State held by the ExtendableRow base,
            ' other than the schema passed to the constructor, is not copied by this method.
            Return New EmployeesRow(Me.Schema) With {.EmployeeID = Me.EmployeeID,
            .EmployeeCode = Me.EmployeeCode,
			.Caption = Me.Caption,
			.DepartmentCode = Me.DepartmentCode,
			.Department = Me.Department,
			.PositionCode = Me.PositionCode,
			.Position = Me.Position,
			.DatePositionStart = Me.DatePositionStart,
			.WgContractCode = Me.WgContractCode,
			.WgContractCaption = Me.WgContractCaption,
			.DateOn = Me.DateOn,
			.DateOff = Me.DateOff,
			.Birthday = Me.Birthday,
			.Sex = Me.Sex,
			.SexCaption = Me.SexCaption,
			.Phone = Me.Phone,
			.MobilePhone = Me.MobilePhone,
			.Email = Me.Email,
			.IDDocType = Me.IDDocType,
			.Passport = Me.Passport,
			.GiveDate = Me.GiveDate,
			.GivenBy = Me.GivenBy,
			.Nationality = Me.Nationality,
			.DepositAcc = Me.DepositAcc,
			.ProfessionCode = Me.ProfessionCode,
			.Profession = Me.Profession,
			.Resident = Me.Resident,
			.IncomeTax = Me.IncomeTax,
			.EmployeeSocial = Me.EmployeeSocial,
			.EmployerSocial = Me.EmployerSocial,
			.SalaryAcc = Me.SalaryAcc,
			.PartnerCode = Me.PartnerCode,
			.PartnerID = Me.PartnerID,
			.PartnerName = Me.PartnerName,
			.SocCardNum = Me.SocCardNum,
			.TradeUnionPerc = Me.TradeUnionPerc,
			.Participation = Me.Participation,
			.EmployerPerc = Me.EmployerPerc,
			.EmployerSumm = Me.EmployerSumm,
			.InOrderNum = Me.InOrderNum,
			.OffOrderNum = Me.OffOrderNum,
			.OtherDocNum = Me.OtherDocNum,
			.RegPlace = Me.RegPlace,
			.Region1 = Me.Region1,
			.Commune1 = Me.Commune1,
			.City1 = Me.City1,
			.Street1 = Me.Street1,
			.House1 = Me.House1,
			.Apartment1 = Me.Apartment1,
			.RegSameStay = Me.RegSameStay,
			.StayPlace = Me.StayPlace,
			.Country2 = Me.Country2,
			.Region2 = Me.Region2,
			.Commune2 = Me.Commune2,
			.City2 = Me.City2,
			.Locality = Me.Locality,
			.Street2 = Me.Street2,
			.House2 = Me.House2,
			.Apartment2 = Me.Apartment2,
			.AddressLine1 = Me.AddressLine1,
			.AddressLine2 = Me.AddressLine2,
			.AddressLine3 = Me.AddressLine3,
            .PostalNumber = Me.PostalNumber,
            .EmployeeLanguages = Me.EmployeeLanguages,
            .Education = Me.Education,
            .Institute = Me.Institute,
            .EduBeginDate = Me.EduBeginDate,
            .EduEndDate = Me.EduEndDate,
            .EduCertificateNumber = Me.EduCertificateNumber,
            .MilitaryService = Me.MilitaryService,
            .MilitaryServiceBeginDate = Me.MilitaryServiceBeginDate,
            .MilitaryServiceEndDate = Me.MilitaryServiceEndDate,
            .FamilyMember1 = Me.FamilyMember1,
            .FamilyMemberFullName1 = Me.FamilyMemberFullName1,
            .FamilyMember2 = Me.FamilyMember2,
            .FamilyMemberFullName2 = Me.FamilyMemberFullName2,
            .FamilyMember3 = Me.FamilyMember3,
            .FamilyMemberFullName3 = Me.FamilyMemberFullName3,
            .FamilyMember4 = Me.FamilyMember4,
            .FamilyMemberFullName4 = Me.FamilyMemberFullName4,
            .UserName = Me.UserName,
            .ChangeDate = Me.ChangeDate,
			.Body = Me.Body,
			.Image = Me.Image,
			.ImageExists = Me.ImageExists}
        End Function
    End Class
End Namespace
