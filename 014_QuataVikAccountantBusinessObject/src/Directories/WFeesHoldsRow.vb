' A plain data row for one record keyed by Code. It carries text codes, a decimal coefficient and
' boolean flags, and generic update code can locate it through IMatchedUpdateKey.
Imports QuataVik.Core

Namespace Directories
Public Class WFeesHoldsRow
    Implements QuataVik.Core.IMatchedUpdateKey

    Public Property Code As String = ""
    Public Property Caption As String = ""
    Public Property TabCode As String = ""
    Public Property Coeff As Decimal

    Public Property IncomeType As String = ""
    Public Property IncomeTypeCode As String
    Public Property VarRs As Boolean
    Public Property IncomeTax As Boolean = False
    Public Property ReducedIncome As Boolean = False
    Public Property TradeUnionDues As Boolean = False
    Public Property CalcDue As Boolean
    Public Property MandatoryPension As Boolean = False
    Public Property EmployerPension As Boolean = False
    Public Property EmployeeSocial As Boolean = False
    Public Property EmployerSocial As Boolean = False
    Public Property AverageWages As String = ""
    Public Property AverageWagesCode As String = ""
    Public Property AccCode As String = ""
    Public Property IncludeInActualHoursCalc As Boolean = False
    Public Property FeeHoldType As String = ""
    ''' <summary>
    ''' TS(7) allocates eight bytes, indices 0 to 7, as a fixed-size binary buffer.
    ''' </summary>
    Public TS(7) As Byte

    ''' <summary>
    ''' Converts the key with CStr and compares it with Code, so an Integer key 5 matches only a row
    ''' whose Code is "5".
    ''' </summary>
    Public Function Matched(Key As Object) As Boolean Implements IMatchedUpdateKey.Matched
        Return (CStr(Key) = Code)
    End Function
End Class
End Namespace
