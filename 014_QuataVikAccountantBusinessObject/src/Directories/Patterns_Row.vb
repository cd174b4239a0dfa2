' Row classes for code/caption directories, which carry an 8-byte version stamp. Formula and
' pattern rows inherit the shared code-based key matching.
Namespace Directories

    Public Class CodeCaptionPairsRow
        Implements Core.IMatchedUpdateKey

        Public Property Code As String = ""
        Public Property Caption As String = ""
        Public TS(7) As Byte

        Public Function Matched(ByVal key As Object) As Boolean Implements QuataVik.Core.IMatchedUpdateKey.Matched
            ' A key matches when it is a String equal to Code.
            Return DirectCast(key, String) = Code
        End Function

        Public Function Clone() As CodeCaptionPairsRow
            ' Arrays are reference types, so the clone shares the same TS array as the original.
            Return New CodeCaptionPairsRow With {.Code = Code, .Caption = Caption, .TS = TS}
        End Function

    End Class

    Public Class PatternsRow
        Inherits CodeCaptionPairsRow

        Public Property Body As String = ""
    End Class

    Public Class FormulasRow
        Inherits CodeCaptionPairsRow

        Public Property Expression As String = ""

        Public Property FormulaValue As Decimal
        Public Property Rownum As String = "1"
    End Class
End Namespace
