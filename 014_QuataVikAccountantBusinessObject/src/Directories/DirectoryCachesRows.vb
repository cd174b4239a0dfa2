' Holds read-only row objects for four directory caches: analytic groups, fixed-asset departments,
' fixed-asset types and employees. Each row receives all its values through a constructor and
' exposes them through read-only properties, so a cached row does not change after it is built;
' the one exception is the department row's short-life flag. Three of the classes implement
' IMatchedUpdateKey, so a cache can find a row by comparing a string key with its Code. Three
' classes inherit ExtendableRow and take a schema; their GetReferenceValue answers a fixed set of
' prefixed names itself and hands any other name, with the prefix cut off, to the base class Item
' member.
Imports QuataVik.Core

Namespace Directories


    ''' <summary>
    ''' Row for the analytic group directory. Unlike the other classes here it does not inherit
    ''' ExtendableRow and takes no schema, so its GetReferenceValue cannot fall back to extra
    ''' columns.
    ''' </summary>
    Public Class AnalyticGroup2CacheRow : Implements IMatchedUpdateKey
        ''' <summary>
        ''' The backing stores are private auto-implemented properties rather than plain fields.
        ''' They are assigned only in the constructor, which is what keeps the public read-only
        ''' properties stable once the row is cached.
        ''' </summary>
        Private Property mCode As String
        Private Property mCaption As String
        Private Property mCodeForTree As String
        Private Property mAccumulative As Boolean
        Private Property mPath As String
        Private Property mParentCode As String
        Private Property mParentCaption As String
        ''' <summary>
        ''' Byte array that is stored and returned as given; nothing in this class reads its
        ''' contents.
        ''' </summary>
        Private Property mTS As Byte()
        ''' <summary>
        ''' DirectCast throws InvalidCastException if the key is not a String, so callers must pass
        ''' string codes. The VB = operator treats Nothing as an empty string, so a Nothing key
        ''' matches a row whose Code is Nothing or empty. The result follows the project's Option
        ''' Compare setting.
        ''' </summary>
        Public Function Matched(ByVal key As Object) As Boolean Implements IMatchedUpdateKey.Matched
            Return (DirectCast(key, String) = Code)
        End Function

        Public ReadOnly Property Code() As String
            Get
                Return mCode
            End Get
        End Property
        Public ReadOnly Property Caption() As String
            Get
                Return mCaption
            End Get
        End Property
        Public ReadOnly Property CodeForTree() As String
            Get
                Return mCodeForTree
            End Get
        End Property
        Public ReadOnly Property Accumulative() As Boolean
            Get
                Return mAccumulative
            End Get
        End Property
        Public ReadOnly Property Path() As String
            Get
                Return mPath
            End Get
        End Property
        Public ReadOnly Property ParentCode() As String
            Get
                Return mParentCode
            End Get
        End Property
        Public ReadOnly Property ParentCaption() As String
            Get
                Return mParentCaption
            End Get
        End Property
        ''' <summary>
        ''' Returns the same array reference the constructor received, not a copy, so a caller that
        ''' writes into it changes the cached row's value.
        ''' </summary>
        Public ReadOnly Property TS() As Byte()
            Get
                Return mTS
            End Get
        End Property

        ''' <summary>
        ''' Assigns the arguments without checking them. Nothing values stay Nothing and appear that
        ''' way through the properties.
        ''' </summary>
        Public Sub New(ByVal code As String, ByVal caption As String, ByVal codeFortree As String, ByVal accumulative As Boolean, ByVal path As String, ByVal parentCode As String, ByVal parentCaption As String, ByVal ts() As Byte)
            mCode = code
            mCaption = caption
            mCodeForTree = codeFortree
            mAccumulative = accumulative
            mPath = path
            mParentCode = parentCode
            mParentCaption = parentCaption

            ' Stores the caller's array reference directly; see the TS property.
            mTS = ts
        End Sub
        ''' <summary>
        ''' Maps the two names this row supports to its properties. The comparison is an exact
        ''' string match in Select Case, so "analyticgroup2code" falls through to the default branch
        ''' unless Option Compare Text is in effect.
        ''' </summary>
        Public Function GetReferenceValue(ByVal name As String) As Object
            Select Case name
                Case "AnalyticGroup2Code"
                    Return Code
                Case "AnalyticGroup2Caption"
                    Return Caption
                ' An unknown name gives an empty string rather than an exception or Nothing.
                ' Callers therefore cannot tell an unsupported name from a real empty caption.
                Case Else
                    Return String.Empty
            End Select
        End Function
    End Class

    ''' <summary>
    ''' Row for the fixed-asset department directory. It carries two expense accounts and picks one
    ''' of them through ExpAcc, depending on a flag that only code in the same assembly can set.
    ''' Extra columns beyond the fixed ones come from the ExtendableRow schema.
    ''' </summary>
    Public Class FADepartmentsCacheRow : Inherits ExtendableRow : Implements IMatchedUpdateKey
        Private Property mCode As String
        Private Property mCaption As String
        Private Property mEmplID As Integer
        Private Property mEmplCode As String
        Private Property mExpAccFA As String
        Private Property mExpAccQW As String
        ''' <summary>
        ''' Starts False, and the constructor does not touch it, so a new row reports the FA account
        ''' from ExpAcc until IsShortLifeItems is set.
        ''' </summary>
        Private Property mIsShortLifeItem As Boolean = False
        ''' <summary>
        ''' Same key rule as the analytic group row: a non-string key throws InvalidCastException,
        ''' and Nothing matches an empty or Nothing Code.
        ''' </summary>
        Public Function Matched(ByVal key As Object) As Boolean Implements IMatchedUpdateKey.Matched
            Return (DirectCast(key, String) = Code)
        End Function

        Public ReadOnly Property Code() As String
            Get
                Return mCode
            End Get
        End Property
        Public ReadOnly Property Caption() As String
            Get
                Return mCaption
            End Get
        End Property
        Public ReadOnly Property EmplID() As Integer
            Get
                Return mEmplID
            End Get
        End Property
        Public ReadOnly Property EmplCode() As String
            Get
                Return mEmplCode
            End Get
        End Property
        Public ReadOnly Property ExpAccQW() As String
            Get
                Return mExpAccQW
            End Get
        End Property
        Public ReadOnly Property ExpAccFA() As String
            Get
                Return mExpAccFA
            End Get
        End Property
        ''' <summary>
        ''' Picks one of the two stored accounts from the flag. For example, with mExpAccFA = "A"
        ''' and mExpAccQW = "B", ExpAcc returns "A" on a new row and "B" after IsShortLifeItems is
        ''' set to True. The flag lives on the instance, so every holder of the same cached row sees
        ''' the last value written.
        ''' </summary>
        Public ReadOnly Property ExpAcc() As String
            Get
                Return If(mIsShortLifeItem, mExpAccQW, mExpAccFA)
            End Get
        End Property
        ''' <summary>
        ''' The only member that changes a row after construction. It is Friend and write-only, so
        ''' code outside the assembly cannot set it and no one can read it back except through
        ''' ExpAcc.
        ''' </summary>
        Friend WriteOnly Property IsShortLifeItems() As Boolean
            Set(ByVal value As Boolean)
                mIsShortLifeItem = value
            End Set
        End Property
        ''' <summary>
        ''' The employee ID and code are stored side by side, and nothing here checks that they
        ''' belong to the same employee.
        ''' </summary>
        Public Sub New(ByVal code As String, ByVal caption As String, ByVal emplID As Integer, ByVal emplCode As String, ByVal expAccFA As String, ByVal expAccQW As String, ByVal schema As MetaData.ExtendableRowSchema)
            ' The base constructor must be the first statement in a VB constructor; it receives
            ' the schema that the base Item member uses in the default branch of
            ' GetReferenceValue.
            MyBase.New(schema)
            mCode = code
            mCaption = caption
            mEmplID = emplID
            mEmplCode = emplCode
            mExpAccFA = expAccFA
            mExpAccQW = expAccQW
        End Sub

        ''' <summary>
        ''' Names with the FADep prefix that match a known field return that field directly. EmplID
        ''' and ExpAcc have no names here, so the default branch handles a request for them.
        ''' </summary>
        Public Overloads Function GetReferenceValue(ByVal name As String) As Object
            Select Case name
                Case "FADepCode"
                    Return Code
                Case "FADepCaption"
                    Return Caption
                Case "FADepEmplCode"
                    Return EmplCode
                Case "FADepExpAccFA"
                    Return ExpAccFA
                Case "FADepExpAccQW"
                    Return ExpAccQW
                Case Else
                    ' Drops the first five characters without checking that they really are
                    ' "FADep". For example, "FADepNote" asks the base for "Note", and "XXXXXNote"
                    ' asks for it too. A name shorter than five characters makes Substring throw
                    ' ArgumentOutOfRangeException, and a Nothing name throws
                    ' NullReferenceException.
                    Return MyBase.Item(name.Substring("FADep".Length))
            End Select
        End Function
    End Class

    ''' <summary>
    ''' Row for the fixed-asset type directory. It has a constructor that takes only a schema and
    ''' one that takes every value, and it exposes fixed values plus schema-driven extras through
    ''' GetReferenceValue.
    ''' </summary>
    Public Class FATypesCacheRow : Inherits ExtendableRow : Implements IMatchedUpdateKey
        ''' <summary>
        ''' The string fields start as empty strings, so a row built with the schema-only
        ''' constructor returns "" rather than Nothing from these properties. With that constructor
        ''' its Code is "", which Matched also accepts for a Nothing key.
        ''' </summary>
        Private mCode As String = ""
        Private mCodeForTree As String = ""
        Private mCaption As String = ""
        ''' <summary>
        ''' A Short defaults to 0, so a row built with the schema-only constructor reports a use
        ''' life of 0.
        ''' </summary>
        Private mUseLife As Short
        Private mBalAcc As String = ""
        Private mDepAcc As String = ""
        Private mFAGroup As String = ""
        Private mPath As String = ""
        Private mParent As String = ""
        ''' <summary>
        ''' Sets only the schema. Every fixed field keeps its initializer, and mTS stays Nothing
        ''' because it has no initializer.
        ''' </summary>
        Public Sub New(ByVal schema As MetaData.ExtendableRowSchema)
            MyBase.New(schema)
        End Sub
        ''' <summary>
        ''' Declared as a private auto-property, unlike the plain fields above, but it is used the
        ''' same way: it is set only in the full constructor and read only by TS.
        ''' </summary>
        Private Property mTS As Byte()
        ''' <summary>
        ''' Same key rule as the other matched rows: a non-string key throws InvalidCastException.
        ''' </summary>
        Public Function Matched(ByVal key As Object) As Boolean Implements IMatchedUpdateKey.Matched
            Return (DirectCast(key, String) = Code)
        End Function

        Public ReadOnly Property Code() As String
            Get
                Return mCode
            End Get
        End Property
        Public ReadOnly Property CodeForTree() As String
            Get
                Return mCodeForTree
            End Get
        End Property
        Public ReadOnly Property Caption() As String
            Get
                Return mCaption
            End Get
        End Property

        Public ReadOnly Property UseLife() As Short
            Get
                Return mUseLife
            End Get
        End Property

        Public ReadOnly Property BalAcc() As String
            Get
                Return mBalAcc
            End Get
        End Property
        Public ReadOnly Property DepAcc() As String
            Get
                Return mDepAcc
            End Get
        End Property
        Public ReadOnly Property FAGroup() As String
            Get
                Return mFAGroup
            End Get
        End Property

        Public ReadOnly Property Path() As String
            Get
                Return mPath
            End Get
        End Property
        Public ReadOnly Property Parent() As String
            Get
                Return mParent
            End Get
        End Property
        Public ReadOnly Property TS() As Byte()
            Get
                Return mTS
            End Get
        End Property
        ''' <summary>
        ''' The parameters have the same names as the properties, and VB names are case-insensitive,
        ''' so inside this constructor Code, Caption and the others refer to the parameters. That is
        ''' why mCode = Code copies the argument and does not read the property. Renaming a
        ''' parameter without renaming its use would make the line read the still-empty property
        ''' instead.
        ''' </summary>
        Public Sub New(ByVal Code As String, ByVal CodeForTree As String, ByVal Caption As String, ByVal UseLife As Short, ByVal BalAcc As String, ByVal DepAcc As String, ByVal FAGroup As String, ByVal Path As String, ByVal Parent As String, ByVal ts() As Byte, ByVal schema As MetaData.ExtendableRowSchema)
            MyBase.New(schema)
            mCode = Code
            mCodeForTree = CodeForTree
            mCaption = Caption
            mBalAcc = BalAcc
            mDepAcc = DepAcc
            ' The assignments are independent of one another, so their order here does not matter;
            ' UseLife being set after DepAcc has no effect.
            mUseLife = UseLife
            mFAGroup = FAGroup
            mPath = Path
            mParent = Parent
            ' Keeps the caller's array reference; the TS property hands back the same object.
            mTS = ts
        End Sub

        ''' <summary>
        ''' Answers six FAType-prefixed names directly. Code, Path, Parent and TS have no prefixed
        ''' name and go to the default branch.
        ''' </summary>
        Public Overloads Function GetReferenceValue(ByVal name As String) As Object
            Select Case name
                Case "FATypeCode"
                    Return Code
                Case "FATypeCaption"
                    Return Caption
                Case "FATypeBalAcc"
                    Return BalAcc
                Case "FATypeDepAcc"
                    Return DepAcc
                Case "FATypeUseLife"
                    ' UseLife is a Short and is returned boxed as Object, so callers that cast it
                    ' to Integer must unbox it as Short first or use a conversion function.
                    Return UseLife
                Case "FATypeFAGroup"
                    Return FAGroup
                Case Else
                    ' Cuts off the first six characters, the length of "FAType", without checking
                    ' them. For example, "FATypeNote" becomes "Note" for the base Item lookup.
                    ' Names shorter than six characters throw ArgumentOutOfRangeException.
                    Return MyBase.Item(name.Substring("FAType".Length))
            End Select
        End Function

    End Class

    ''' <summary>
    ''' Employee directory row. It does not implement IMatchedUpdateKey, so it cannot be matched by
    ''' key the way the other three rows can. It holds a large fixed set of personal, contract, tax,
    ''' address, education, military and family fields, all set by one positional constructor.
    ''' </summary>
    Public Class EmployeesCacheRow
        Inherits ExtendableRow

        ' Поля сущности
        Private mEmployeeID As Integer
        ''' <summary>
        ''' Every field below is assigned only in the constructor, and the properties only read
        ''' them, so the row's values are fixed once it is built.
        ''' </summary>
        Private mEmployeeCode As String
        Private mCaption As String
        ''' <summary>
        ''' Date? and Nullable(Of Date) are the same type, so both spellings used in this class
        ''' behave identically.
        ''' </summary>
        Private mBirthday As Date?
        Private mWgContractCode As String
        Private mWgContractCaption As String
        Private mDateOn As Nullable(Of Date)
        Private mDateOff As Nullable(Of Date)
        Private mInOrderNum As String
        Private mOffOrderNum As String
        Private mDepartmentCode As String
        Private mDepartment As String
        Private mPositionCode As String
        Private mPosition As String
        Private mDatePositionStart As Nullable(Of Date)
        Private mSex As String
        Private mSexCaption As String
        Private mPhone As String
        Private mMobilePhone As String
        Private mEmail As String
        Private mIDDocType As String
        Private mPassport As String
        Private mGiveDate As Nullable(Of Date)
        Private mGivenBy As String
        Private mNationality As String
        Private mOtherDocNum As String
        Private mDepositAcc As String
        Private mProfessionCode As String
        Private mProfession As String
        ''' <summary>
        ''' The Boolean flags default to False, but the constructor always assigns them, so their
        ''' values come from the caller.
        ''' </summary>
        Private mResident As Boolean
        Private mIncomeTax As Boolean
        Private mReducePension As Boolean
        Private mStampFee As String
        Private mSalaryAcc As String
        Private mPartnerCode As String
        Private mPartnerName As String
        Private mPartnerID As Integer
        ''' <summary>
        ''' Percentages and sums are stored as Decimal exactly as given; no scaling or rounding
        ''' happens in this class.
        ''' </summary>
        Private mTradeUnionPerc As Decimal
        Private mParticipation As String
        Private mEmployerPerc As Decimal
        Private mEmployerSumm As Decimal
        Private mEmployeeSocial As Boolean
        Private mEmployerSocial As Boolean
        Private mSocCardNum As String
        Private mRegPlace As Boolean
        Private mRegion1 As String
        Private mCommune1 As String
        Private mCity1 As String
        Private mStreet1 As String
        Private mHouse1 As String
        Private mApartment1 As String
        Private mRegSameStay As Boolean
        Private mStayPlace As Boolean
        Private mCountry2 As String
        Private mRegion2 As String
        Private mCommune2 As String
        Private mCity2 As String
        Private mLocality As String
        Private mStreet2 As String
        Private mHouse2 As String
        Private mApartment2 As String
        Private mAddressLine1 As String
        Private mAddressLine2 As String
        Private mAddressLine3 As String
        Private mPostalNumber As String
        Private mEmployeeLanguages As String
        Private mEducation As String
        Private mInstitute As String
        Private mEduBeginDate As Nullable(Of Date)
        Private mEduEndDate As Nullable(Of Date)
        Private mEduCertificateNumber As String
        Private mMilitaryService As String
        Private mMilitaryServiceBeginDate As Nullable(Of Date)
        Private mMilitaryServiceEndDate As Nullable(Of Date)
        Private mFamilyMember1 As String
        Private mFamilyMemberFullName1 As String
        Private mFamilyMember2 As String
        Private mFamilyMemberFullName2 As String
        Private mFamilyMember3 As String
        Private mFamilyMemberFullName3 As String
        Private mFamilyMember4 As String
        Private mFamilyMemberFullName4 As String
        ''' <summary>
        ''' A free-form string that is stored and returned unchanged.
        ''' </summary>
        Private mBody As String

        ' Вычисляемые свойства шапки
        Public ReadOnly Property EmployeeID() As Integer
            Get
                Return mEmployeeID
            End Get
        End Property
        Public ReadOnly Property EmployeeCode() As String
            Get
                Return mEmployeeCode
            End Get
        End Property
        Public ReadOnly Property Caption() As String
            Get
                Return mCaption
            End Get
        End Property
        Public ReadOnly Property Birthday() As Nullable(Of Date)
            Get
                ' Returns Nothing when no date was supplied, so callers must test HasValue before
                ' reading Value; the same holds for every nullable date property in this class.
                Return mBirthday
            End Get
        End Property
        Public ReadOnly Property WgContractCode() As String
            Get
                Return mWgContractCode
            End Get
        End Property
        Public ReadOnly Property WgContractCaption() As String
            Get
                Return mWgContractCaption
            End Get
        End Property
        Public ReadOnly Property DateOn() As Nullable(Of Date)
            Get
                Return mDateOn
            End Get
        End Property
        Public ReadOnly Property DateOff() As Nullable(Of Date)
            Get
                Return mDateOff
            End Get
        End Property
        Public ReadOnly Property InOrderNum() As String
            Get
                Return mInOrderNum
            End Get
        End Property
        Public ReadOnly Property OffOrderNum() As String
            Get
                Return mOffOrderNum
            End Get
        End Property
        Public ReadOnly Property DepartmentCode() As String
            Get
                Return mDepartmentCode
            End Get
        End Property
        Public ReadOnly Property Department() As String
            Get
                Return mDepartment
            End Get
        End Property
        Public ReadOnly Property PositionCode() As String
            Get
                Return mPositionCode
            End Get
        End Property
        Public ReadOnly Property Position() As String
            Get
                Return mPosition
            End Get
        End Property
        Public ReadOnly Property DatePositionStart() As Nullable(Of Date)
            Get
                Return mDatePositionStart
            End Get
        End Property
        Public ReadOnly Property Sex() As String
            Get
                Return mSex
            End Get
        End Property
        Public ReadOnly Property SexCaption() As String
            Get
                Return mSexCaption
            End Get
        End Property
        Public ReadOnly Property Phone() As String
            Get
                Return mPhone
            End Get
        End Property
        Public ReadOnly Property MobilePhone() As String
            Get
                Return mMobilePhone
            End Get
        End Property
        Public ReadOnly Property Email() As String
            Get
                Return mEmail
            End Get
        End Property
        Public ReadOnly Property IDDocType() As String
            Get
                Return mIDDocType
            End Get
        End Property
        Public ReadOnly Property Passport() As String
            Get
                Return mPassport
            End Get
        End Property
        Public ReadOnly Property GiveDate() As Nullable(Of Date)
            Get
                Return mGiveDate
            End Get
        End Property
        Public ReadOnly Property GivenBy() As String
            Get
                Return mGivenBy
            End Get
        End Property
        Public ReadOnly Property Nationality() As String
            Get
                Return mNationality
            End Get
        End Property
        Public ReadOnly Property OtherDocNum() As String
            Get
                Return mOtherDocNum
            End Get
        End Property
        Public ReadOnly Property DepositAcc() As String
            Get
                Return mDepositAcc
            End Get
        End Property
        Public ReadOnly Property ProfessionCode() As String
            Get
                Return mProfessionCode
            End Get
        End Property
        Public ReadOnly Property Profession() As String
            Get
                Return mProfession
            End Get
        End Property
        Public ReadOnly Property Resident() As Boolean
            Get
                Return mResident
            End Get
        End Property
        Public ReadOnly Property IncomeTax() As Boolean
            Get
                Return mIncomeTax
            End Get
        End Property
        Public ReadOnly Property ReducePension() As Boolean
            Get
                Return mReducePension
            End Get
        End Property
        Public ReadOnly Property StampFee() As String
            Get
                Return mStampFee
            End Get
        End Property
        Public ReadOnly Property SalaryAcc() As String
            Get
                Return mSalaryAcc
            End Get
        End Property
        Public ReadOnly Property PartnerCode() As String
            Get
                Return mPartnerCode
            End Get
        End Property
        Public ReadOnly Property PartnerName() As String
            Get
                Return mPartnerName
            End Get
        End Property
        ''' <summary>
        ''' Kept next to PartnerCode and PartnerName. The class does not check that the three agree.
        ''' </summary>
        Public ReadOnly Property PartnerID() As Integer
            Get
                Return mPartnerID
            End Get
        End Property
        Public ReadOnly Property TradeUnionPerc() As Decimal
            Get
                Return mTradeUnionPerc
            End Get
        End Property
        Public ReadOnly Property Participation() As String
            Get
                Return mParticipation
            End Get
        End Property
        Public ReadOnly Property EmployerPerc() As Decimal
            Get
                Return mEmployerPerc
            End Get
        End Property
        Public ReadOnly Property EmployerSumm() As Decimal
            Get
                Return mEmployerSumm
            End Get
        End Property
        Public ReadOnly Property EmployeeSocial() As Boolean
            Get
                Return mEmployeeSocial
            End Get
        End Property
        Public ReadOnly Property EmployerSocial() As Boolean
            Get
                Return mEmployerSocial
            End Get
        End Property
        Public ReadOnly Property SocCardNum() As String
            Get
                Return mSocCardNum
            End Get
        End Property
        ''' <summary>
        ''' The fields suffixed 1 and fields suffixed 2 form two separate address sets. RegSameStay
        ''' is only stored; nothing in this class copies the first set into the second when it is
        ''' True.
        ''' </summary>
        Public ReadOnly Property RegPlace() As Boolean
            Get
                Return mRegPlace
            End Get
        End Property
        Public ReadOnly Property Region1() As String
            Get
                Return mRegion1
            End Get
        End Property
        Public ReadOnly Property Commune1() As String
            Get
                Return mCommune1
            End Get
        End Property
        Public ReadOnly Property City1() As String
            Get
                Return mCity1
            End Get
        End Property
        Public ReadOnly Property Street1() As String
            Get
                Return mStreet1
            End Get
        End Property
        Public ReadOnly Property House1() As String
            Get
                Return mHouse1
            End Get
        End Property
        Public ReadOnly Property Apartment1() As String
            Get
                Return mApartment1
            End Get
        End Property
        Public ReadOnly Property RegSameStay() As Boolean
            Get
                Return mRegSameStay
            End Get
        End Property
        Public ReadOnly Property StayPlace() As Boolean
            Get
                Return mStayPlace
            End Get
        End Property
        Public ReadOnly Property Country2() As String
            Get
                Return mCountry2
            End Get
        End Property
        Public ReadOnly Property Region2() As String
            Get
                Return mRegion2
            End Get
        End Property
        Public ReadOnly Property Commune2() As String
            Get
                Return mCommune2
            End Get
        End Property
        Public ReadOnly Property City2() As String
            Get
                Return mCity2
            End Get
        End Property
        Public ReadOnly Property Locality() As String
            Get
                Return mLocality
            End Get
        End Property
        Public ReadOnly Property Street2() As String
            Get
                Return mStreet2
            End Get
        End Property
        Public ReadOnly Property House2() As String
            Get
                Return mHouse2
            End Get
        End Property
        Public ReadOnly Property Apartment2() As String
            Get
                Return mApartment2
            End Get
        End Property
        Public ReadOnly Property AddressLine1() As String
            Get
                Return mAddressLine1
            End Get
        End Property
        Public ReadOnly Property AddressLine2() As String
            Get
                Return mAddressLine2
            End Get
        End Property
        Public ReadOnly Property AddressLine3() As String
            Get
                Return mAddressLine3
            End Get
        End Property
        Public ReadOnly Property PostalNumber() As String
            Get
                Return mPostalNumber
            End Get
        End Property
        Public ReadOnly Property EmployeeLanguages() As String
            Get
                Return mEmployeeLanguages
            End Get
        End Property
        Public ReadOnly Property Education() As String
            Get
                Return mEducation
            End Get
        End Property
        Public ReadOnly Property Institute() As String
            Get
                Return mInstitute
            End Get
        End Property
        Public ReadOnly Property EduBeginDate() As Nullable(Of Date)
            Get
                Return mEduBeginDate
            End Get
        End Property
        Public ReadOnly Property EduEndDate() As Nullable(Of Date)
            Get
                Return mEduEndDate
            End Get
        End Property
        Public ReadOnly Property EduCertificateNumber() As String
            Get
                Return mEduCertificateNumber
            End Get
        End Property
        Public ReadOnly Property MilitaryService() As String
            Get
                Return mMilitaryService
            End Get
        End Property
        Public ReadOnly Property MilitaryServiceBeginDate() As Nullable(Of Date)
            Get
                Return mMilitaryServiceBeginDate
            End Get
        End Property
        Public ReadOnly Property MilitaryServiceEndDate() As Nullable(Of Date)
            Get
                Return mMilitaryServiceEndDate
            End Get
        End Property
        ''' <summary>
        ''' The family member entries come in four numbered pairs; a fixed number of slots, not a
        ''' list, so a fifth entry would need new fields, properties and constructor parameters.
        ''' </summary>
        Public ReadOnly Property FamilyMember1() As String
            Get
                Return mFamilyMember1
            End Get
        End Property
        Public ReadOnly Property FamilyMemberFullName1() As String
            Get
                Return mFamilyMemberFullName1
            End Get
        End Property
        Public ReadOnly Property FamilyMember2() As String
            Get
                Return mFamilyMember2
            End Get
        End Property
        Public ReadOnly Property FamilyMemberFullName2() As String
            Get
                Return mFamilyMemberFullName2
            End Get
        End Property

        Public ReadOnly Property FamilyMember3() As String
            Get
                Return mFamilyMember3
            End Get
        End Property
        Public ReadOnly Property FamilyMemberFullName3() As String
            Get
                Return mFamilyMemberFullName3
            End Get
        End Property

        Public ReadOnly Property FamilyMember4() As String
            Get
                Return mFamilyMember4
            End Get
        End Property
        Public ReadOnly Property FamilyMemberFullName4() As String
            Get
                Return mFamilyMemberFullName4
            End Get
        End Property
        ''' <summary>
        ''' Returns mBody unchanged.
        ''' </summary>
        Public ReadOnly Property Body() As String
            Get
                Return mBody
            End Get
        End Property

        ' Конструктор всех свойств документа
        Public Sub New(ByVal employeeID As Integer, ByVal employeeCode As String, ByVal caption As String, ByVal birthday As Date?, ByVal wgContractCode As String, ByVal wgContractCaption As String, ByVal dateOn As Date?, ByVal dateOff As Date?, ByVal inOrderNum As String, ByVal offOrderNum As String, ByVal departmentCode As String, ByVal department As String, ByVal positionCode As String, ByVal position As String, ByVal datePositionStart As Date?, ByVal sex As String, ByVal sexCaption As String, ByVal phone As String, ByVal mobilePhone As String, ByVal email As String, ByVal idDocType As String, ByVal passport As String, ByVal giveDate As Nullable(Of Date), ByVal givenBy As String, ByVal nationality As String, ByVal otherDocNum As String, ByVal depositAcc As String, ByVal professionCode As String, ByVal profession As String, ByVal resident As Boolean, ByVal incomeTax As Boolean, ByVal reducePension As Boolean, ByVal stampFee As String, ByVal salaryAcc As String, ByVal partnerCode As String, ByVal partnerName As String, ByVal partnerID As Integer, ByVal tradeUnionPerc As Decimal, ByVal participation As String, ByVal employerPerc As Decimal, ByVal employerSumm As Decimal, ByVal employeeSocial As Boolean, ByVal employerSocial As Boolean, ByVal socCardNum As String, ByVal regPlace As Boolean, ByVal region1 As String, ByVal commune1 As String, ByVal city1 As String, ByVal street1 As String, ByVal house1 As String, ByVal apartment1 As String, ByVal regSameStay As Boolean, ByVal stayPlace As Boolean, ByVal country2 As String, ByVal region2 As String, ByVal commune2 As String, ByVal city2 As String, ByVal locality As String, ByVal street2 As String, ByVal house2 As String, ByVal apartment2 As String, ByVal addressLine1 As String, ByVal addressLine2 As String, ByVal addressLine3 As String, ByVal postalNumber As String, ByVal employeeLanguages As String, ByVal education As String, ByVal institute As String, ByVal eduBeginDate As Nullable(Of Date), ByVal eduEndDate As Nullable(Of Date), ByVal eduCertificateNumber As String, ByVal militaryService As String, ByVal militaryServiceBeginDate As Nullable(Of Date), ByVal militaryServiceEndDate As Nullable(Of Date), ByVal familyMember1 As String, ByVal familyMemberFullName1 As String, ByVal familyMember2 As String, ByVal familyMemberFullName2 As String, ByVal familyMember3 As String, ByVal familyMemberFullName3 As String, ByVal familyMember4 As String, ByVal familyMemberFullName4 As String, ByVal body As String, ByVal schema As MetaData.ExtendableRowSchema)
            ' Every value is positional, and many neighbouring parameters share the String,
            ' Boolean or Date? type. Swapping two arguments at a call site still compiles and
            ' silently stores values in the wrong fields, so callers must keep the exact parameter
            ' order. The schema is the last parameter but is passed to the base first, as VB
            ' requires.
            MyBase.New(schema)
            ' The plain assignments copy each argument to its matching field with no validation or
            ' defaulting, so Nothing strings stay Nothing.
            mEmployeeID = employeeID
            mEmployeeCode = employeeCode
            mCaption = caption
            mBirthday = birthday
            mWgContractCode = wgContractCode
            mWgContractCaption = wgContractCaption
            mDateOn = dateOn
            mDateOff = dateOff
            mInOrderNum = inOrderNum
            mOffOrderNum = offOrderNum
            mDepartmentCode = departmentCode
            mDepartment = department
            mPositionCode = positionCode
            mPosition = position
            mDatePositionStart = datePositionStart
            mSex = sex
            mSexCaption = sexCaption
            mPhone = phone
            mMobilePhone = mobilePhone
            mEmail = email
            mIDDocType = idDocType
            mPassport = passport
            mGiveDate = giveDate
            mGivenBy = givenBy
            mNationality = nationality
            mOtherDocNum = otherDocNum
            mDepositAcc = depositAcc
            mProfessionCode = professionCode
            mProfession = profession
            mResident = resident
            mIncomeTax = incomeTax
            mReducePension = reducePension
            mStampFee = stampFee
            mSalaryAcc = salaryAcc
            mPartnerCode = partnerCode
            mPartnerName = partnerName
            mPartnerID = partnerID
            mTradeUnionPerc = tradeUnionPerc
            mParticipation = participation
            mEmployerPerc = employerPerc
            mEmployerSumm = employerSumm
            mEmployeeSocial = employeeSocial
            mEmployerSocial = employerSocial
            mSocCardNum = socCardNum
            mRegPlace = regPlace
            mRegion1 = region1
            mCommune1 = commune1
            mCity1 = city1
            mStreet1 = street1
            mHouse1 = house1
            mApartment1 = apartment1
            mRegSameStay = regSameStay
            mStayPlace = stayPlace
            mCountry2 = country2
            mRegion2 = region2
            mCommune2 = commune2
            mCity2 = city2
            mLocality = locality
            mStreet2 = street2
            mHouse2 = house2
            mApartment2 = apartment2
            mAddressLine1 = addressLine1
            mAddressLine2 = addressLine2
            mAddressLine3 = addressLine3
            mPostalNumber = postalNumber
            mEmployeeLanguages = employeeLanguages
            mEducation = education
            mInstitute = institute
            mEduBeginDate = eduBeginDate
            mEduEndDate = eduEndDate
            mEduCertificateNumber = eduCertificateNumber
            mMilitaryService = militaryService
            mMilitaryServiceBeginDate = militaryServiceBeginDate
            mMilitaryServiceEndDate = militaryServiceEndDate
            mFamilyMember1 = familyMember1
            mFamilyMemberFullName1 = familyMemberFullName1
            mFamilyMember2 = familyMember2
            mFamilyMemberFullName2 = familyMemberFullName2
            mFamilyMember3 = familyMember3
            mFamilyMemberFullName3 = familyMemberFullName3
            mFamilyMember4 = familyMember4
            mFamilyMemberFullName4 = familyMemberFullName4
            ' Completes the assignments; the constructor does no further processing.
            mBody = body
        End Sub

        ''' <summary>
        ''' Only eight Empl-prefixed names map to fixed properties. Birthday, the dates, tax flags
        ''' and addresses have no name here, so asking for them goes to the base class lookup.
        ''' </summary>
        Public Overloads Function GetReferenceValue(ByVal name As String) As Object
            Select Case name
                Case "EmplCode"
                    Return EmployeeCode
                Case "EmplCaption"
                    Return Caption
                Case "EmplDepartment"
                    Return Department
                Case "EmplPosition"
                    Return Position
                Case "EmplProfession"
                    Return Profession
                Case "EmplPhone"
                    Return Phone
                Case "EmplMobilePhone"
                    Return MobilePhone
                Case "EmplEmail"
                    Return Email
                Case Else
                    ' Drops the first four characters, the length of "Empl". For example,
                    ' "EmplBirthday" asks the base Item for "Birthday", which is looked up there
                    ' rather than read from this class's Birthday property. Names shorter than
                    ' four characters throw ArgumentOutOfRangeException.
                    Return MyBase.Item(name.Substring("Empl".Length))
            End Select
        End Function

    End Class

End Namespace
