' Splits a tax code into its characters and exposes each one as its own property, from position 1
' to position 11.
Namespace PrintUtils

    Public Class TaxCodeSeparatedClass
        ''' <summary>
        ''' Each property holds at most one character, taken in order of position, and stays empty
        ''' when no character is available.
        ''' </summary>
        Public Property TaxCode1 As String = ""
        Public Property TaxCode2 As String = ""
        Public Property TaxCode3 As String = ""
        Public Property TaxCode4 As String = ""
        Public Property TaxCode5 As String = ""
        Public Property TaxCode6 As String = ""
        Public Property TaxCode7 As String = ""
        Public Property TaxCode8 As String = ""
        Public Property TaxCode9 As String = ""
        Public Property TaxCode10 As String = ""
        Public Property TaxCode11 As String = ""

        Public Sub New(TaxCode As String)
            ' A null or blank code, or one shorter than 8 characters, leaves every position empty.
            ' Characters past the eleventh are ignored.
            If Not String.IsNullOrWhiteSpace(TaxCode) Then
                If TaxCode.Length >= 8 Then
                    Me.TaxCode1 = TaxCode.Substring(0, 1)
                    Me.TaxCode2 = TaxCode.Substring(1, 1)
                    Me.TaxCode3 = TaxCode.Substring(2, 1)
                    Me.TaxCode4 = TaxCode.Substring(3, 1)
                    Me.TaxCode5 = TaxCode.Substring(4, 1)
                    Me.TaxCode6 = TaxCode.Substring(5, 1)
                    Me.TaxCode7 = TaxCode.Substring(6, 1)
                    Me.TaxCode8 = TaxCode.Substring(7, 1)
                    ' Positions 9 to 11 are filled only as far as the code reaches. For example,
                    ' "1234567890" fills TaxCode1 through TaxCode10 and leaves TaxCode11 empty.
                    If TaxCode.Length >= 9 Then
                        Me.TaxCode9 = TaxCode.Substring(8, 1)
                    End If
                    If TaxCode.Length >= 10 Then
                        Me.TaxCode10 = TaxCode.Substring(9, 1)
                    End If
                    If TaxCode.Length >= 11 Then
                        Me.TaxCode11 = TaxCode.Substring(10, 1)
                    End If
                End If

            End If
        End Sub
    End Class

End Namespace
