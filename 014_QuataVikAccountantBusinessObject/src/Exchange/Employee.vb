' Represents one employee record that is exchanged as a serialized data contract, and moves it
' into the business layer's employee object. The constructor and OnDeserialized give string and
' list members starting values. The attributes on each property mark required members, element
' order and validator settings. Import copies each mapped value into a new
' BusinessObjects.Employee, adds fee and hold rows, extension data and a decoded image, stores the
' employee and then imports attachments against it. The older Edit path instead loads an existing
' employee by Code and overwrites only the fields that carry a value.
Option Strict On
Imports System.Xml.Serialization
Imports System.Runtime.InteropServices
Imports QuataVik.Core
Imports QuataVik.Core.Exchange

Namespace Exchange

    ''' <summary>
    ''' The fixed Guid gives the class a stable COM identity. AutoDual builds a COM interface from
    ''' the public members in declaration order, so adding, removing or reordering public members
    ''' changes that interface for COM callers.
    ''' </summary>
    <ComVisible(True), Guid("66F50820-D013-421A-A89F-DCD24405829F"), ClassInterface(ClassInterfaceType.AutoDual)>
    <System.Runtime.Serialization.DataContract(Namespace:="http://www.quatavik.am/Accountant/6.0")>
    Public Class Employee : Inherits ExchangeBase

        ''' <summary>
        ''' Every string property starts as an empty string and the two social flags start as False,
        ''' so an object built with New, for example from COM, has no Nothing strings. Nullable
        ''' dates stay Nothing, Resident and IncomeTax default to False, and EmplFeeHolds, Extension
        ''' and Attachments stay Nothing. DataContractSerializer does not run this constructor when
        ''' it deserializes, so string members absent from the payload arrive as Nothing instead.
        ''' </summary>
        Public Sub New()
            Code = ""
            FullName = ""
            WGContract = ""
            InOrderNumber = ""
            OffOrderNumber = ""
            Department = ""
            Position = ""
            Profession = ""
            Gender = ""
            SocCardNumber = ""
            Phone = ""
            MobilePhone = ""
            Email = ""
            IDDocType = ""
            Passport = ""
            GivenBy = ""
            Nationality = ""
            OtherDocumentNumber = ""
            DepositAcc = ""
            SalaryAccount = ""
            EmployeeSocial = False
            EmployerSocial = False
            Region1 = ""
            Commune1 = ""
            City1 = ""
            Street1 = ""
            Country2 = ""
            Region2 = ""
            Commune2 = ""
            City2 = ""
            Street2 = ""
            AddressLine1 = ""
            PostalNumber = ""
            EmployeeLanguages = ""
            Education = ""
            Institute = ""
            EduCertificateNumber = ""
            MilitaryService = ""
            FamilyMember1 = ""
            FamilyMemberFullName1 = ""
            FamilyMember2 = ""
            FamilyMemberFullName2 = ""
            FamilyMember3 = ""
            FamilyMemberFullName3 = ""
            FamilyMember4 = ""
            FamilyMemberFullName4 = ""
            MaritalStatus = ""
            PartnerCode = ""
            Image = ""
        End Sub

        ''' <summary>
        ''' Members marked IsRequired:=True must be present in incoming data or
        ''' DataContractSerializer rejects the payload. These are Code, FullName, WGContract,
        ''' Department, Resident, IncomeTax, IsRegisteredInSameStay and StayPlace. The Order values
        ''' fix the element sequence, and gaps in the numbering such as 33-34, 41, 43-44, 46-47, 68
        ''' and 72-73 are allowed.
        ''' </summary>
        <System.Runtime.Serialization.DataMember(IsRequired:=True, Order:=0)>
        <StringValidator(12, True, TrimMode.All)>
        Public Property Code As String

        <System.Runtime.Serialization.DataMember(IsRequired:=True, Order:=1)>
        <StringValidator(50, True, TrimMode.All)>
        Public Property FullName As String

        ''' <summary>
        ''' Dates are Nullable, so a missing element deserializes as Nothing and Import passes
        ''' Nothing through rather than a default date.
        ''' </summary>
        <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=2)>
        <DateValidator(False)> Public Property Birthday As Nullable(Of Date)

        <System.Runtime.Serialization.DataMember(IsRequired:=True, Order:=3)>
        <StringValidator(1, True, TrimMode.All)>
        Public Property WGContract As String

        <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=4)>
        <DateValidator(False)> Public Property DateOn As Nullable(Of Date)

        <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=5)>
        <StringValidator(16, False, TrimMode.All)>
        Public Property InOrderNumber As String

        <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=6)>
        <DateValidator(False)> Public Property DateOff As Nullable(Of Date)

        <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=7)>
        <StringValidator(16, False, TrimMode.All)>
        Public Property OffOrderNumber As String

        <System.Runtime.Serialization.DataMember(IsRequired:=True, Order:=8)>
        <StringValidator(3, True, TrimMode.All)>
        Public Property Department As String

        <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=9)>
        <StringValidator(3, False, TrimMode.All)>
        Public Property Position As String

        <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=10)>
        <StringValidator(4, False, TrimMode.All)>
        Public Property Profession As String

        <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=11)>
        <StringValidator(1, False, TrimMode.All)>
        Public Property Gender As String

        <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=12)>
        <StringValidator(11, False, TrimMode.All)>
        Public Property SocCardNumber As String

        <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=13)>
        <StringValidator(50, False, TrimMode.All)>
        Public Property Phone As String

        <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=14)>
        <StringValidator(50, False, TrimMode.All)>
        Public Property MobilePhone As String

        <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=15)>
        <StringValidator(129, False, TrimMode.All)>
        Public Property Email As String

        <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=16)>
        <StringValidator(1, False, TrimMode.All)>
        Public Property IDDocType As String

        <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=17)>
        <StringValidator(25, False, TrimMode.All)>
        Public Property Passport As String

        <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=18)>
        <DateValidator(False)> Public Property GivenDate As Nullable(Of Date)

        <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=19)>
        <StringValidator(3, False, TrimMode.All)>
        Public Property GivenBy As String

        <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=20)>
        <StringValidator(50, False, TrimMode.All)>
        Public Property Nationality As String

        <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=21)>
        <StringValidator(25, False, TrimMode.All)>
        Public Property OtherDocumentNumber As String

        <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=22)>
        <StringValidator(22, False, TrimMode.All)>
        Public Property DepositAcc As String

        ''' <summary>
        ''' Resident and IncomeTax are required, so the payload must state them explicitly. Optional
        ''' Boolean members such as EmployeeSocial simply come out False when omitted.
        ''' </summary>
        <System.Runtime.Serialization.DataMember(IsRequired:=True, Order:=23)>
        Public Property Resident As Boolean

        <System.Runtime.Serialization.DataMember(IsRequired:=True, Order:=24)>
        Public Property IncomeTax As Boolean

        <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=25)>
        <StringValidator(12, False, TrimMode.All)>
        Public Property SalaryAccount As String

        <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=26)>
        Public Property EmployeeSocial As Boolean

        <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=27)>
        Public Property EmployerSocial As Boolean

        <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=28)>
        Public Property RegistrationPlace As Boolean

        <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=29)>
        <StringValidator(7, False, TrimMode.All)>
        Public Property Region1 As String

        <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=30)>
        <StringValidator(7, False, TrimMode.All)>
        Public Property Commune1 As String

        <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=31)>
        <StringValidator(50, False, TrimMode.All)>
        Public Property City1 As String

        <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=32)>
        <StringValidator(50, False, TrimMode.All)>
        Public Property Street1 As String

        <System.Runtime.Serialization.DataMember(IsRequired:=True, Order:=35)>
        Public Property IsRegisteredInSameStay As Boolean

        <System.Runtime.Serialization.DataMember(IsRequired:=True, Order:=36)>
        Public Property StayPlace As Boolean

        <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=37)>
        <StringValidator(3, False, TrimMode.All)>
        Public Property Country2 As String

        <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=38)>
        <StringValidator(7, False, TrimMode.All)>
        Public Property Region2 As String

        <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=39)>
        <StringValidator(7, False, TrimMode.All)>
        Public Property Commune2 As String

        <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=40)>
        <StringValidator(50, False, TrimMode.All)>
        Public Property City2 As String

        <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=42)>
        <StringValidator(50, False, TrimMode.All)>
        Public Property Street2 As String

        <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=45)>
        <StringValidator(50, False, TrimMode.All)>
        Public Property AddressLine1 As String

        <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=48)>
        <StringValidator(15, False, TrimMode.All)>
        Public Property PostalNumber As String

        <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=49)>
        <StringValidator(200, False, TrimMode.All)>
        Public Property EmployeeLanguages As String

        <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=50)>
        <StringValidator(200, False, TrimMode.All)>
        Public Property Education As String

        <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=51)>
        <StringValidator(200, False, TrimMode.All)>
        Public Property Institute As String

        <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=52)>
        <DateValidator(False)> Public Property EduBeginDate As Nullable(Of Date)

        <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=53)>
        <DateValidator(False)> Public Property EduEndDate As Nullable(Of Date)

        <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=54)>
        <StringValidator(200, False, TrimMode.All)>
        Public Property EduCertificateNumber As String

        <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=55)>
        <StringValidator(200, False, TrimMode.All)>
        Public Property MilitaryService As String

        <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=56)>
        <DateValidator(False)> Public Property MilitaryServiceBeginDate As Nullable(Of Date)

        <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=57)>
        <DateValidator(False)> Public Property MilitaryServiceEndDate As Nullable(Of Date)

        <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=58)>
        <StringValidator(1, False, TrimMode.All)>
        Public Property FamilyMember1 As String

        <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=59)>
        <StringValidator(50, False, TrimMode.All)>
        Public Property FamilyMemberFullName1 As String

        <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=60)>
        <StringValidator(1, False, TrimMode.All)>
        Public Property FamilyMember2 As String

        <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=61)>
        <StringValidator(50, False, TrimMode.All)>
        Public Property FamilyMemberFullName2 As String

        <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=62)>
        <StringValidator(1, False, TrimMode.All)>
        Public Property FamilyMember3 As String

        <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=63)>
        <StringValidator(50, False, TrimMode.All)>
        Public Property FamilyMemberFullName3 As String

        <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=64)>
        <StringValidator(1, False, TrimMode.All)>
        Public Property FamilyMember4 As String

        <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=65)>
        <StringValidator(50, False, TrimMode.All)>
        Public Property FamilyMemberFullName4 As String

        <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=66)>
        <StringValidator(200, False, TrimMode.All)>
        Public Property MaritalStatus As String



        <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=67)>
        <DateValidator(False)> Public Property DatePositionStart As Nullable(Of Date)

        <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=69)>
        <StringValidator(12, False, TrimMode.All)>
        Public Property PartnerCode As String

        ''' <summary>
        ''' EmployerPerc and EmployerSumm are non-nullable Decimals, so an omitted value reaches
        ''' Import as 0 and is written to the business object as zero.
        ''' </summary>
        <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=70)>
        <NumberValidator(5, 2, False, False)>
        Public Property EmployerPerc As Decimal

        <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=71)>
        <NumberValidator(16, 2, False, False)>
        Public Property EmployerSumm As Decimal




        ''' <summary>
        ''' EmitDefaultValue:=False leaves the element out of the output when the list is Nothing.
        ''' With the OnDeserialized handler below, a deserialized object always ends up with a list,
        ''' possibly empty. An object created with New keeps Nothing until a caller sets the list.
        ''' </summary>
        <System.Runtime.Serialization.DataMember(IsRequired:=False, EmitDefaultValue:=False, Order:=74)>
        Public Property EmplFeeHolds() As List(Of EmployeeFeeHold)

        ''' <summary>
        ''' Runs after DataContractSerializer has filled the object. The constructor is skipped
        ''' during deserialization, so this is where a missing EmplFeeHolds element becomes an empty
        ''' list, and Import's loop then sees zero items.
        ''' </summary>
        <System.Runtime.Serialization.OnDeserialized()> Private Sub OnDeserialized(context As System.Runtime.Serialization.StreamingContext)
            If Me.EmplFeeHolds Is Nothing Then
                Me.EmplFeeHolds = New List(Of EmployeeFeeHold)
            End If
        End Sub

        ''' <summary>
        ''' Holds raw XML nodes that are handed on to the business object's extension only when it
        ''' has one. Otherwise Import ignores this member.
        ''' </summary>
        <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=75)>
        Public Property Extension() As System.Xml.XmlNode()

        ''' <summary>
        ''' Holds Base64 text of the employee image. The constructor sets it to an empty string,
        ''' which Import treats as no image.
        ''' </summary>
        <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=76)>
        Public Property Image As String

        ''' <summary>
        ''' Order 1000 keeps attachments as the last element, after all other members.
        ''' </summary>
        <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=1000)>
        Public Property Attachments() As Attachment()

        <ComVisible(False)>
        Public Overrides Sub Import(ByVal BOS As BusinessObjectsServerBase, ByVal mode As ImportMode)
            ' Validation runs before any business object is created, so it sees the raw exchange
            ' values and runs before anything is built or stored.
            DoAttributeValidations(False)

            ' CType requires the server passed in to actually be a BusinessObjectsServer. Any
            ' other BusinessObjectsServerBase subtype raises InvalidCastException here.
            Dim e As New BusinessObjects.Employee(CType(BOS, BusinessObjectsServer))
            With e
                ' Names differ between the two sides: Gender goes to Sex, GivenDate to GiveDate,
                ' RegistrationPlace to RegPlace and IsRegisteredInSameStay to RegSameStay. A
                ' renamed exchange property must be remapped here by hand. Unlike Edit, every
                ' value is copied, blanks included.
                .EmployeeCode = Code
                .Caption = FullName
                .Birthday = Birthday
                .WgContractCode = WGContract
                .DateOn = DateOn
                .DateOff = DateOff
                .InOrderNum = InOrderNumber
                .OffOrderNum = OffOrderNumber
                .DepartmentCode = Department
                .PositionCode = Position
                .DatePositionStart = DatePositionStart
                .ProfessionCode = Profession
                .Sex = Gender
                .SocCardNum = SocCardNumber
                .Phone = Phone
                .MobilePhone = MobilePhone
                .Email = Email
                .IDDocType = IDDocType
                .Passport = Passport
                .GiveDate = GivenDate
                .GivenBy = GivenBy
                .Nationality = Nationality
                .OtherDocNum = OtherDocumentNumber
                .DepositAcc = DepositAcc
                .Resident = Resident
                .IncomeTax = IncomeTax
                .EmployeeSocial = EmployeeSocial
                .EmployerSocial = EmployerSocial
                .SalaryAcc = SalaryAccount
                .PartnerCode = PartnerCode
                .EmployerPerc = EmployerPerc
                .EmployerSumm = EmployerSumm
                .RegPlace = RegistrationPlace
                .Region1 = Region1
                .Commune1 = Commune1
                .City1 = City1
                .Street1 = Street1
                .RegSameStay = IsRegisteredInSameStay
                .StayPlace = StayPlace
                .Country2 = Country2
                .Region2 = Region2
                .Commune2 = Commune2
                .City2 = City2
                .Street2 = Street2
                .AddressLine1 = AddressLine1
                .PostalNumber = PostalNumber
                .EmployeeLanguages = EmployeeLanguages
                .Education = Education
                .Institute = Institute
                .EduBeginDate = EduBeginDate
                .EduEndDate = EduEndDate
                .EduCertificateNumber = EduCertificateNumber
                .MilitaryService = MilitaryService
                .MilitaryServiceBeginDate = MilitaryServiceBeginDate
                .MilitaryServiceEndDate = MilitaryServiceEndDate
                .FamilyMember1 = FamilyMember1
                .FamilyMemberFullName1 = FamilyMemberFullName1
                .FamilyMember2 = FamilyMember2
                .FamilyMemberFullName2 = FamilyMemberFullName2
                .FamilyMember3 = FamilyMember3
                .FamilyMemberFullName3 = FamilyMemberFullName3
                .FamilyMember4 = FamilyMember4
                .FamilyMemberFullName4 = FamilyMemberFullName4
                .MaritalStatus = MaritalStatus

                ' Only the first fee or hold row is marked as the default. With three items the
                ' flags come out True, False, False, so list order decides which row is the
                ' default. When the list is Nothing, as for an object built with New, no rows are
                ' added.
                If EmplFeeHolds IsNot Nothing Then
                    Dim IsDefault As Boolean = True
                    For Each item As Exchange.EmployeeFeeHold In Me.EmplFeeHolds
                        ' Each row is constructed with the employee it belongs to and is then
                        ' added to that same employee's EmplFeesHolds collection.
                        Dim obj As New BusinessObjects.Employee.EmplFeeHold(e)
                        obj.OrderDate = item.OrderDate
                        obj.Code = item.Code
                        obj.Caption = item.Caption
                        obj.Summa = item.Summa
                        obj.IsDefault = IsDefault

                        IsDefault = False

                        .EmplFeesHolds.Add(obj)
                    Next
                End If

                ' Extension data is copied only when the business object reports that it has an
                ' extension. Otherwise the Extension property is dropped without notice.
                If .HasExtension() Then
                    .Extension.FromExchange(Me.Extension, False)
                End If
                ' A blank or whitespace image leaves Img untouched. Non-blank text must be valid
                ' Base64, because Convert.FromBase64String throws FormatException otherwise, and
                ' this happens before Store runs.
                If Not String.IsNullOrWhiteSpace(Image) Then
                    .Img = Convert.FromBase64String(Image)
                End If
                ' Storing is flagged as an import. Attachments are handled only after this, using
                ' the employee's DocISN, so they are imported against the object as it stands
                ' after Store.
                .Store(New StoreRequest() With {.IsImported = True})

                Dim attMngr As New Attachments.AttachmentsManager(BOS)
                attMngr.Import(.DocISN, Attachments)
            End With
        End Sub

#Region "Obsolete"

        ''' <summary>
        ''' Updates an existing employee instead of creating one. The business object is loaded by
        ''' Code, and most string members overwrite the stored value only when they are not blank,
        ''' so an empty or whitespace field keeps what is stored. WGContract, Department, Position,
        ''' DateOn, DateOff, EmplFeeHolds, Image and Attachments are not applied here. The date and
        ''' flag parameters arrive as text and hide the properties of the same names.
        ''' </summary>
        Public Overloads Sub Edit(ByVal BOS As BusinessObjectsServerBase, ByVal Birthday As String, ByVal IsTradeUnionPercent As String, ByVal GivenDate As String, ByVal RegistrationPlace As String, ByVal IsRegisteredInSameStay As String, ByVal StayPlace As String)
            ' Code is not checked for blanks. It selects which stored employee is loaded and
            ' edited.
            Dim e As New BusinessObjects.Employee(CType(BOS, BusinessObjectsServer), Code)
            If Not String.IsNullOrWhiteSpace(FullName) Then e.Caption = FullName
            If Not String.IsNullOrWhiteSpace(Profession) Then e.ProfessionCode = Profession
            If Not String.IsNullOrWhiteSpace(Gender) Then e.Sex = Gender
            ' tmpDate only receives TryParse's output. The value actually assigned comes from
            ' CDate, which parses the same text again.
            Dim tmpDate As DateTime

            ' Inside this method, Birthday means the string parameter, not the property. Text that
            ' is blank or does not parse, for example "abc", leaves the stored birthday unchanged.
            If Not String.IsNullOrWhiteSpace(Birthday) AndAlso DateTime.TryParse(Birthday, tmpDate) Then
                e.Birthday = CDate(Birthday)
            End If
            ' The value the employee actually holds, whether newly parsed or already stored, is
            ' copied back into the property. This keeps the exchange object in step with what will
            ' be saved, and it is what DoAttributeValidations later sees.
            Me.Birthday = e.Birthday

            If Not String.IsNullOrWhiteSpace(SalaryAccount) Then e.SalaryAcc = SalaryAccount
            If Not String.IsNullOrWhiteSpace(PartnerCode) Then e.PartnerCode = PartnerCode
            ' The two social flags are Booleans with no blank state, so they always overwrite the
            ' stored values, False included.
            e.EmployeeSocial = EmployeeSocial
            e.EmployerSocial = EmployerSocial
            If Not String.IsNullOrWhiteSpace(DepositAcc) Then e.DepositAcc = DepositAcc

            If Not String.IsNullOrWhiteSpace(SocCardNumber) Then e.SocCardNum = SocCardNumber
            If Not String.IsNullOrWhiteSpace(IDDocType) Then e.IDDocType = IDDocType
            If Not String.IsNullOrWhiteSpace(Passport) Then e.Passport = Passport
            ' Follows the same pattern as Birthday. GivenDate here is the string parameter, and
            ' only text that parses replaces the stored date before it is copied back into the
            ' property.
            If Not String.IsNullOrWhiteSpace(GivenDate) AndAlso DateTime.TryParse(GivenDate, tmpDate) Then
                e.GiveDate = CDate(GivenDate)
            End If
            Me.GivenDate = e.GiveDate
            If Not String.IsNullOrWhiteSpace(GivenBy) Then e.GivenBy = GivenBy
            If Not String.IsNullOrWhiteSpace(OtherDocumentNumber) Then e.OtherDocNum = OtherDocumentNumber
            If Not String.IsNullOrWhiteSpace(Phone) Then e.Phone = Phone
            If Not String.IsNullOrWhiteSpace(MobilePhone) Then e.MobilePhone = MobilePhone
            If Not String.IsNullOrWhiteSpace(Email) Then e.Email = Email

            Dim tmpBool As Boolean
            ' Boolean.TryParse accepts only "True" or "False" in any letter case, ignoring
            ' surrounding whitespace. Text such as "1" or "yes" is therefore ignored, the stored
            ' flag is kept, and it is copied back into the property below.
            If Not String.IsNullOrWhiteSpace(RegistrationPlace) AndAlso Boolean.TryParse(RegistrationPlace, tmpBool) Then
                e.RegPlace = CBool(RegistrationPlace)
            End If
            Me.RegistrationPlace = e.RegPlace

            If Not String.IsNullOrWhiteSpace(Region1) Then e.Region1 = Region1
            If Not String.IsNullOrWhiteSpace(Commune1) Then e.Commune1 = Commune1
            If Not String.IsNullOrWhiteSpace(City1) Then e.City1 = City1
            If Not String.IsNullOrWhiteSpace(Street1) Then e.Street1 = Street1

            ' Applies the same parse-then-copy-back pattern as RegistrationPlace, first to the
            ' registered-in-same-stay flag and then to the stay-place flag.
            If Not String.IsNullOrWhiteSpace(IsRegisteredInSameStay) AndAlso Boolean.TryParse(IsRegisteredInSameStay, tmpBool) Then
                e.RegSameStay = CBool(IsRegisteredInSameStay)
            End If
            Me.IsRegisteredInSameStay = e.RegSameStay
            If Not String.IsNullOrWhiteSpace(StayPlace) AndAlso Boolean.TryParse(StayPlace, tmpBool) Then
                e.StayPlace = CBool(StayPlace)
            End If
            Me.StayPlace = e.StayPlace
            ' The second address parts follow the blank-keeps-stored rule, including Country2,
            ' which is applied after the street here.
            If Not String.IsNullOrWhiteSpace(Region2) Then e.Region2 = Region2
            If Not String.IsNullOrWhiteSpace(Commune2) Then e.Commune2 = Commune2
            If Not String.IsNullOrWhiteSpace(City2) Then e.City2 = City2
            If Not String.IsNullOrWhiteSpace(Street2) Then e.Street2 = Street2
            If Not String.IsNullOrWhiteSpace(Country2) Then e.Country2 = Country2
            If Not String.IsNullOrWhiteSpace(AddressLine1) Then e.AddressLine1 = AddressLine1
            If Not String.IsNullOrWhiteSpace(PostalNumber) Then e.PostalNumber = PostalNumber

            ' Validation comes after the copy-backs, so it covers the dates and flags taken from
            ' the stored employee. It also comes before Store but after e has already been changed
            ' in memory.
            DoAttributeValidations(True)

            ' Store is flagged as an import, as in Import, but no attachments are processed on
            ' this path.
            e.Store(New StoreRequest() With {.IsImported = True})
        End Sub

#End Region

    End Class

End Namespace
