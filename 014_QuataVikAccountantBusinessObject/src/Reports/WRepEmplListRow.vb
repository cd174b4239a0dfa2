' Holds one employee's report row, with personnel, document, contact and two address groups as
' plain properties, on top of an extendable row built from a schema. The constructor hands the
' schema to the base row and sets starting values. Matched lets a caller find the row for a given
' employee by comparing a WRepEmplListRowKey against EmplID. Callers must pass that nested key
' type to Matched, not another object.
Imports QuataVik.Core
Imports QuataVik.Core.MetaData
Imports System.Data.SqlClient

Namespace Reports
    Public Class WRepEmplListRow
        Inherits ExtendableRow
        Implements IMatchedUpdateKey

#Region "Public Class WRepEmplListRowKey"
        ''' <summary>
        ''' Key object accepted by Matched. Only EmplID takes part in the comparison, so any row
        ''' with the same EmplID matches the same key.
        ''' </summary>
        Public Class WRepEmplListRowKey
            Public Property EmplID As Integer
        End Class
#End Region

        ''' <summary>
        ''' The schema goes to the base row first, before any property is set. Date properties are
        ''' not touched here and stay Nothing until filled, and EmplID keeps its default of 0.
        ''' </summary>
        Sub New(ByVal schema As ExtendableRowSchema)
            MyBase.New(schema)
            '--
            ' Initialize string fields to empty values otherwise they would be nothing and that's not convenient
            '--
            DepartmentCode = ""
            Department = ""
            EmplTabCode = ""
            EmployeeName = ""
            PositionCode = ""
            Position = ""
            ContractTypeCaption = ""
            ContractTypeCode = ""
            SocCard = ""
            SettlAcc = ""
            WGSyntAcc = ""
            ProfessionCode = ""
            Profession = ""
            InOrderNum = ""
            OffOrderNum = ""
            Sex = ""
            SexCaption = ""
            Passport = ""
            GivenBy = ""
            Phone = ""
            MobilePhone = ""
            EMail = ""
            Region1 = ""
            Commune1 = ""
            City1 = ""
            Street1 = ""
            House1 = ""
            Apt1 = ""
            Country2 = ""
            Region2 = ""
            Commune2 = ""
            City2 = ""
            Street2 = ""
            House2 = ""
            Apt2 = ""
            OtherDocNum = ""
            ' Image starts as Nothing rather than an empty array, and ImageExists is set
            ' separately to False. Nothing in this class keeps the flag in step with Image, so
            ' code that fills one must update the other.
            Image = Nothing
            ImageExists = False
            Body = ""
        End Sub

#Region "Public Properties"

        Public Property [EmplID] As Integer

        Public Property [DepartmentCode] As String

        Public Property [Department] As String

        Public Property [EmplTabCode] As String

        Public Property [EmployeeName] As String

        Public Property [PositionCode] As String

        Public Property [Position] As String

        ''' <summary>
        ''' Nullable, so a missing date stays Nothing instead of defaulting to a minimum date value.
        ''' </summary>
        Public Property [DatePositionStart] As Nullable(Of System.DateTime)

        Public Property [ContractTypeCaption] As String

        Public Property [ContractTypeCode] As String

        Public Property [DateOn] As Nullable(Of System.DateTime)

        Public Property [DateOff] As Nullable(Of System.DateTime)

        Public Property [SocCard] As String

        Public Property [SettlAcc] As String

        Public Property [WGSyntAcc] As String

        Public Property [ProfessionCode] As String

        Public Property [Profession] As String

        Public Property [InOrderNum] As String

        Public Property [OffOrderNum] As String

        Public Property [Sex] As String

        Public Property [SexCaption] As String

        Public Property [BirthDay] As Nullable(Of System.DateTime)

        Public Property [Passport] As String

        Public Property [GiveDate] As Nullable(Of System.DateTime)

        Public Property [GivenBy] As String

        Public Property [Phone] As String

        Public Property [MobilePhone] As String

        Public Property [EMail] As String

        Public Property [Region1] As String

        Public Property [Commune1] As String

        Public Property [City1] As String

        Public Property [Street1] As String

        Public Property [House1] As String

        Public Property [Apt1] As String

        Public Property [Country2] As String

        Public Property [Region2] As String

        Public Property [Commune2] As String

        Public Property [City2] As String

        Public Property [Street2] As String

        Public Property [House2] As String

        Public Property [Apt2] As String

        Public Property [OtherDocNum] As String

        Public Property [Image] As Byte()

        Public Property [ImageExists] As Boolean

        Public Property [Body] As String

#End Region

        ''' <summary>
        ''' DirectCast throws InvalidCastException when key is another type. A Nothing key passes
        ''' the cast and then fails with NullReferenceException on k.EmplID. Example: a key with
        ''' EmplID 42 matches only a row whose EmplID is 42.
        ''' </summary>
        Public Function Matched(key As Object) As Boolean Implements IMatchedUpdateKey.Matched
            Dim k As WRepEmplListRowKey = DirectCast(key, WRepEmplListRowKey)
            Return (k.EmplID = Me.EmplID)
        End Function

    End Class

End Namespace
