' Holds one employee order entry with its date, employee, department, position, fee-hold code and
' amount, plus a nested key type used for matching. Matched treats EmplID together with
' FeeHoldCode as the identity, so one employee may have several rows with different codes.
Imports QuataVik.Core

Namespace Directories

   ''' <summary>
   ''' Հրամաններ
   ''' </summary>
   Public Class EmployeeOrdersRow
      Implements IMatchedUpdateKey

      Public Property OrderDate() As Date
      Public Property EmplID() As Integer
      Public Property EmplCode() As String = ""
      Public Property EmplName() As String = ""
      Public Property Department() As String = ""
      Public Property Position() As String = ""

      Public Property FeeHoldCode() As String = ""
      Public Property FeeHoldName() As String = ""
      Public Property Summa() As Decimal = 0D
      ''' <summary>
      ''' Eight-byte public field, zero-filled until something assigns it.
      ''' </summary>
      Public TS() As Byte = New Byte(7) {}
      Public Property IsDefault() As Boolean

      Public Function Matched(Key As Object) As Boolean Implements IMatchedUpdateKey.Matched
         ' A key of any other type throws InvalidCastException, and a Nothing key fails on the
         ' member access in the next line.
         Dim po As EmployeeOrdersRowKey = CType(Key, EmployeeOrdersRowKey)

         Return po.EmplID = Me.EmplID AndAlso po.FeeHoldCode = Me.FeeHoldCode
      End Function

      Public Class EmployeeOrdersRowKey
         Public Property EmplID() As Integer
         Public Property FeeHoldCode() As String

      End Class
   End Class
End Namespace
