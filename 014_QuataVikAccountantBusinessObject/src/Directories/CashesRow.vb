' Holds one cash desk's fields as served by CashesDataProvider. Matched lets updated rows be found
' by desk code, and Clone produces a copy with the same values.
Imports QuataVik.Core
Imports QuataVik.Core.BaseTypes

Namespace Directories
    Public Class CashesRow
    Implements IMatchedUpdateKey

    Public Property Code As String = ""
    Public Property Caption As String = ""
    Public Property Curr As String = ""
    Public Property SyntAcc As String = ""
    Public Property IsDefault As Boolean
    Public Property NextNumIn As String = ""
    Public Property NextNumOut As String = ""
    Public Property ECRCrn As String = ""
    Public Property ECRIP As String = ""
    Public Property ECRPort As String = ""
    Public Property ECRPassword As String = ""
    Public Property ECRDepWithVAT As String = ""
    Public Property ECRDepWithOutVAT As String = ""
    Public Property ECRPrintMode As String = ""

    Public TS As Byte() = New Byte(7) {}

    Public Function Matched(ByVal key As Object) As Boolean Implements IMatchedUpdateKey.Matched
      ' The key is cast to String and compared with Code, so a key that is not a string fails the
      ' cast.
      Return CType(key, String) = Code
    End Function

    Public Function Clone() As CashesRow
      ' Properties are copied by value. The TS array reference, however, is shared, so changing
      ' its bytes in the clone also changes the original.
      Dim newObj As New CashesRow With
      {.Code = Code, .Caption = Caption, .Curr = Curr, .SyntAcc = SyntAcc, .IsDefault = IsDefault, .NextNumIn = NextNumIn, .NextNumOut = NextNumOut, .ECRIP = ECRIP, .ECRPort = ECRPort, .ECRPassword = ECRPassword, .ECRDepWithVAT = ECRDepWithVAT, .ECRDepWithOutVAT = ECRDepWithOutVAT, .ECRPrintMode = ECRPrintMode, .ECRCrn = ECRCrn, .TS = TS}
      Return newObj
    End Function
  End Class
End Namespace
