' Holds one report row of accounting entries: an employee, a fee or hold code with its flags,
' amounts, debit and credit accounts, entry and fact dates, day and hour counts, partner and
' analytic group columns, and user and record identifiers. Every property simply stores and
' returns its value with no checks, so callers fill the row field by field and read it back
' unchanged. The row extends ExtendableRow with a schema passed at construction. It answers
' IMatchedUpdateKey through Matched, which compares three of its values against a key object.
Imports QuataVik
Imports QuataVik.Core
Namespace Reports
Public Class WEntriesRow
	Inherits ExtendableRow
	Implements IMatchedUpdateKey

	''' <summary>
	''' Backing fields keep their type defaults until set: Nothing for strings, 0 for numbers, False
	''' for flags, Guid.Empty for the Guid fields and Date.MinValue for the dates, so a row that was
	''' never filled reads back those values.
	''' </summary>
	Private _Year As Integer
	Private _Month As String
	Private _Department As String
	Private _EmployeeCode As String
	Private _EmplID As Integer
	Private _EmployeeName As String
	Private _FeeHoldCode As String
	Private _FeeHoldName As String
	Private _SummaR As Decimal
	Private _Summ As Decimal
	Private _SummIncTax As Decimal
	Private _SummMandPens As Decimal
	Private _SummStampFee As Decimal
	Private _AccDb As String
	Private _AccCr As String
	Private _EntryDate As Date
	Private _FactDate As Date
	Private _GenDays As Decimal
	Private _Days As Decimal
	Private _GenHours As Decimal
	Private _Hours As Decimal
	Private _FHType As String
	Private _TabCode As String
	Private _Coeff As Decimal
	Private _PaidBy As String
	Private _FHVarrs As Boolean
	Private _FHIncomeTax As Boolean
	Private _FHMandPens As Boolean
	Private _FHEmployerPens As Boolean
	Private _FHCalcDue As Boolean
	Private _FHTradeunionDues As Boolean
	Private _FHIncomeType As String
	Private _FHReducedIncome As Boolean
	Private _FHAverageWages As String
	Private _FHEmployeeSocial As Boolean
	Private _FHEmployerSocial As Boolean
	Private _EmplRezidence As Boolean
	Private _EmplIncomeTax As Boolean
	Private _EmplEmployeeSocial As Boolean
	Private _EmplEmployerSocial As Boolean
	Private _EmplParticipation As String
	Private _EmplEmployerPercent As Decimal
	Private _EmplEmployerSumma As Decimal
	Private _OPISN As Guid
	Private _UserName As String
	Private _UserID As Short
	Private _Entries As Boolean
	Private _Base As Guid

	Public Property Year() As Integer
		Get
			Return _Year
		End Get
		Set(ByVal Value As Integer)
			_Year = Value
		End Set
	End Property
	Public Property Month() As String
		Get
			Return _Month
		End Get
		Set(ByVal Value As String)
			_Month = Value
		End Set
	End Property
	Public Property Department() As String
		Get
			Return _Department
		End Get
		Set(ByVal Value As String)
			_Department = Value
		End Set
	End Property
	Public Property EmployeeCode() As String
		Get
			Return _EmployeeCode
		End Get
		Set(ByVal Value As String)
			_EmployeeCode = Value
		End Set
	End Property
	''' <summary>
	''' One of the three values Matched compares, together with EntryDate and FeeHoldCode; changing
	''' it after the row is built changes which keys it matches.
	''' </summary>
	Public Property EmplID() As Integer
		Get
			Return _EmplID
		End Get
		Set(ByVal Value As Integer)
			_EmplID = Value
		End Set
	End Property
	Public Property EmployeeName() As String
		Get
			Return _EmployeeName
		End Get
		Set(ByVal Value As String)
			_EmployeeName = Value
		End Set
	End Property
	''' <summary>
	''' Third part of the match in Matched, compared with Visual Basic string equality, under which
	''' Nothing and an empty string count as equal.
	''' </summary>
	Public Property FeeHoldCode() As String
		Get
			Return _FeeHoldCode
		End Get
		Set(ByVal Value As String)
			_FeeHoldCode = Value
		End Set
	End Property
	Public Property FeeHoldName() As String
		Get
			Return _FeeHoldName
		End Get
		Set(ByVal Value As String)
			_FeeHoldName = Value
		End Set
	End Property
	Public Property SummaR() As Decimal
		Get
			Return _SummaR
		End Get
		Set(ByVal Value As Decimal)
			_SummaR = Value
		End Set
	End Property
	Public Property Summ() As Decimal
		Get
			Return _Summ
		End Get
		Set(ByVal Value As Decimal)
			_Summ = Value
		End Set
	End Property
	Public Property SummIncTax() As Decimal
		Get
			Return _SummIncTax
		End Get
		Set(ByVal Value As Decimal)
			_SummIncTax = Value
		End Set
	End Property
	Public Property SummMandPens() As Decimal
		Get
			Return _SummMandPens
		End Get
		Set(ByVal Value As Decimal)
			_SummMandPens = Value
		End Set
	End Property
	Public Property SummStampFee() As Decimal
		Get
			Return _SummStampFee
		End Get
		Set(ByVal Value As Decimal)
			_SummStampFee = Value
		End Set
	End Property
	Public Property AccDb() As String
		Get
			Return _AccDb
		End Get
		Set(ByVal Value As String)
			_AccDb = Value
		End Set
	End Property
	Public Property AccCr() As String
		Get
			Return _AccCr
		End Get
		Set(ByVal Value As String)
			_AccCr = Value
		End Set
	End Property
	''' <summary>
	''' Part of the match in Matched; Date equality includes the time of day, so a key that differs
	''' only in its time will not match this row.
	''' </summary>
	Public Property EntryDate() As Date
		Get
			Return _EntryDate
		End Get
		Set(ByVal Value As Date)
			_EntryDate = Value
		End Set
	End Property
	Public Property FactDate() As Date
		Get
			Return _FactDate
		End Get
		Set(ByVal Value As Date)
			_FactDate = Value
		End Set
	End Property
	Public Property GenDays() As Decimal
		Get
			Return _GenDays
		End Get
		Set(ByVal Value As Decimal)
			_GenDays = Value
		End Set
	End Property
	Public Property Days() As Decimal
		Get
			Return _Days
		End Get
		Set(ByVal Value As Decimal)
			_Days = Value
		End Set
	End Property
	Public Property GenHours() As Decimal
		Get
			Return _GenHours
		End Get
		Set(ByVal Value As Decimal)
			_GenHours = Value
		End Set
	End Property
	Public Property Hours() As Decimal
		Get
			Return _Hours
		End Get
		Set(ByVal Value As Decimal)
			_Hours = Value
		End Set
	End Property
	Public Property FHType() As String
		Get
			Return _FHType
		End Get
		Set(ByVal Value As String)
			_FHType = Value
		End Set
	End Property
	Public Property TabCode() As String
		Get
			Return _TabCode
		End Get
		Set(ByVal Value As String)
			_TabCode = Value
		End Set
	End Property
	Public Property Coeff() As Decimal
		Get
			Return _Coeff
		End Get
		Set(ByVal Value As Decimal)
			_Coeff = Value
		End Set
	End Property
	Public Property PaidBy() As String
		Get
			Return _PaidBy
		End Get
		Set(ByVal Value As String)
			_PaidBy = Value
		End Set
	End Property
	Public Property FHVarrs() As Boolean
		Get
			Return _FHVarrs
		End Get
		Set(ByVal Value As Boolean)
			_FHVarrs = Value
		End Set
	End Property
	Public Property FHIncomeTax() As Boolean
		Get
			Return _FHIncomeTax
		End Get
		Set(ByVal Value As Boolean)
			_FHIncomeTax = Value
		End Set
	End Property
	Public Property FHMandPens() As Boolean
		Get
			Return _FHMandPens
		End Get
		Set(ByVal Value As Boolean)
			_FHMandPens = Value
		End Set
	End Property
	Public Property FHEmployerPens() As Boolean
		Get
			Return _FHEmployerPens
		End Get
		Set(ByVal Value As Boolean)
			_FHEmployerPens = Value
		End Set
	End Property
	Public Property FHCalcDue() As Boolean
		Get
			Return _FHCalcDue
		End Get
		Set(ByVal Value As Boolean)
			_FHCalcDue = Value
		End Set
	End Property
	Public Property FHTradeunionDues() As Boolean
		Get
			Return _FHTradeunionDues
		End Get
		Set(ByVal Value As Boolean)
			_FHTradeunionDues = Value
		End Set
	End Property
	Public Property FHIncomeType() As String
		Get
			Return _FHIncomeType
		End Get
		Set(ByVal Value As String)
			_FHIncomeType = Value
		End Set
	End Property
	Public Property FHReducedIncome() As Boolean
		Get
			Return _FHReducedIncome
		End Get
		Set(ByVal Value As Boolean)
			_FHReducedIncome = Value
		End Set
	End Property
	Public Property FHAverageWages() As String
		Get
			Return _FHAverageWages
		End Get
		Set(ByVal Value As String)
			_FHAverageWages = Value
		End Set
	End Property
	Public Property FHEmployeeSocial() As Boolean
		Get
			Return _FHEmployeeSocial
		End Get
		Set(ByVal Value As Boolean)
			_FHEmployeeSocial = Value
		End Set
	End Property
	Public Property FHEmployerSocial() As Boolean
		Get
			Return _FHEmployerSocial
		End Get
		Set(ByVal Value As Boolean)
			_FHEmployerSocial = Value
		End Set
	End Property
	Public Property EmplRezidence() As Boolean
		Get
			Return _EmplRezidence
		End Get
		Set(ByVal Value As Boolean)
			_EmplRezidence = Value
		End Set
	End Property
	Public Property EmplIncomeTax() As Boolean
		Get
			Return _EmplIncomeTax
		End Get
		Set(ByVal Value As Boolean)
			_EmplIncomeTax = Value
		End Set
	End Property
	Public Property EmplEmployeeSocial() As Boolean
		Get
			Return _EmplEmployeeSocial
		End Get
		Set(ByVal Value As Boolean)
			_EmplEmployeeSocial = Value
		End Set
	End Property
	Public Property EmplEmployerSocial() As Boolean
		Get
			Return _EmplEmployerSocial
		End Get
		Set(ByVal Value As Boolean)
			_EmplEmployerSocial = Value
		End Set
	End Property
	Public Property EmplParticipation() As String
		Get
			Return _EmplParticipation
		End Get
		Set(ByVal Value As String)
			_EmplParticipation = Value
		End Set
	End Property
	Public Property EmplEmployerPercent() As Decimal
		Get
			Return _EmplEmployerPercent
		End Get
		Set(ByVal Value As Decimal)
			_EmplEmployerPercent = Value
		End Set
	End Property
	Public Property EmplEmployerSumma() As Decimal
		Get
			Return _EmplEmployerSumma
		End Get
		Set(ByVal Value As Decimal)
			_EmplEmployerSumma = Value
		End Set
	End Property

	''' <summary>
	''' Unlike the string fields above, which start as Nothing, these auto-properties start as empty
	''' strings and the IDs as -1, so an unset partner reads back "" and -1 rather than Nothing and
	''' 0.
	''' </summary>
	Public Property PartnerCode() As String = ""
	Public Property PartnerName() As String = ""
	Public Property PartnerID() As Integer = -1
	Public Property PartnerCodeCor() As String = ""
	Public Property PartnerNameCor() As String = ""
	Public Property PartnerIDCor() As Integer = -1
	Public Property AnGroup1() As String = ""
	Public Property AnGroup2() As String = ""

	''' <summary>
	''' Stays Guid.Empty until assigned; no code here creates a value for it.
	''' </summary>
	Public Property OPISN() As Guid
		Get
			Return _OPISN
		End Get
		Set(ByVal Value As Guid)
			_OPISN = Value
		End Set
	End Property
	Public Property UserName() As String
		Get
			Return _UserName
		End Get
		Set(ByVal Value As String)
			_UserName = Value
		End Set
	End Property

	''' <summary>
	''' Stored as Short, so only values from -32768 to 32767 fit; assigning a larger Integer from
	''' outside fails on conversion.
	''' </summary>
	Public Property UserID() As Short
		Get
			Return _UserID
		End Get
		Set(ByVal Value As Short)
			_UserID = Value
		End Set
	End Property
	Public Property Entries() As Boolean
		Get
			Return _Entries
		End Get
		Set(ByVal Value As Boolean)
			_Entries = Value
		End Set
	End Property
	''' <summary>
	''' Like OPISN, a Guid that keeps Guid.Empty until a caller sets it.
	''' </summary>
	Public Property Base() As Guid
		Get
			Return _Base
		End Get
		Set(ByVal Value As Guid)
			_Base = Value
		End Set
	End Property

	''' <summary>
	''' Starts as an empty string rather than Nothing, so reading it on a fresh row needs no null
	''' check.
	''' </summary>
	Public Property Body() As String = ""

	''' <summary>
	''' The schema is passed straight to ExtendableRow; no backing field is set here, so each keeps
	''' its default until the caller assigns it.
	''' </summary>
	Public Sub New(ByVal schema As MetaData.ExtendableRowSchema)
		MyBase.New(schema)
	End Sub
	''' <summary>
	''' Tells whether this row is the one a key identifies: it returns True only when EntryDate,
	''' EmplID and FeeHoldCode all equal the key's values, and no other column takes part. For
	''' example, a key with EmplID 42, FeeHoldCode "A1" and a given EntryDate matches every row
	''' holding those three values, however much their amounts or accounts differ.
	''' </summary>
	Public Function Matched(ByVal Key As Object) As Boolean Implements Core.IMatchedUpdateKey.Matched
		' Key arrives as Object through the interface; a key that cannot convert to WEntriesRowKey
		' makes CType throw InvalidCastException instead of returning False.
		Dim MyKey As WEntriesRowKey = CType(Key, WEntriesRowKey)

		' AndAlso stops at the first mismatch: with a key dated 1 March and a row dated 2 March,
		' the EmplID and FeeHoldCode tests never run and the result is False.
		Return MyKey.EntryDate = EntryDate _
		 AndAlso MyKey.EmplID = EmplID _
		 AndAlso MyKey.FeeHoldCode = FeeHoldCode
	End Function

End Class
End Namespace
