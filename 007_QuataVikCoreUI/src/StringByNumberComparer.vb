Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports System.Globalization

''' <summary>
''' IComparer implementation to compare strings by number.
''' </summary>
Public Class StringByNumberComparer
    Implements IComparer(Of Object)

    ' A regex to parse numbers from strings.
    Private Shared ReadOnly re As New Regex("(-?[0-9\.\,]+)")

    '''<summary>
    ''' Compare two objects.
    '''</summary>
    '''<param name="x">The first object.</param>
    '''<param name="y">The second object.</param>
    '''<returns>Less than zero if x comes before y.
    ''' Zero if they are tied.
    ''' Greater than zero if y comes before x</returns>
    Public Function Compare(x As Object, y As Object) As Integer Implements IComparer(Of Object).Compare
        ' Handle strings only.
        Dim str1 As String = DirectCast(x, String)
        ' Only strings are handled: any other type throws InvalidCastException here, and a
        ' Nothing x makes the Equals call below throw.
        Dim str2 As String = DirectCast(y, String)

        ' if the strings are equal, return 0.
        If str1.Equals(str2) Then
            Return 0
        End If

        ' Look for numeric substrings.

        Dim num1, num2 As Decimal

        ' See if the substrings are numeric.
        Dim m As Match = re.Match(str1)
        ' Only the first run of digits, dots and commas in each string counts. For example
        ' "Item 10" against "Item 9" compares 10 with 9, so "Item 9" sorts first. A run such
        ' as "1.2.3" fails TryParse and falls back to plain text order.
        Dim isNumeric1 As Boolean = If(m.Success, Decimal.TryParse(GetNumericString(m.Value), NumberStyles.Float, NumberFormatInfo.InvariantInfo, num1), False)
        m = re.Match(str2)
        Dim isNumeric2 As Boolean = If(m.Success, Decimal.TryParse(GetNumericString(m.Value), NumberStyles.Float, NumberFormatInfo.InvariantInfo, num2), False)

        ' If both substrings are numeric, compare their
        ' numeric values.
        If isNumeric1 AndAlso isNumeric2 Then
            ' Equal numbers are ordered case-insensitively first, then case-sensitively.
            Select Case Math.Sign(num1 - num2)
                Case -1
                    Return -1
                Case 1
                    Return 1
                Case 0
                    Dim c As Integer = StringComparer.CurrentCultureIgnoreCase.Compare(str1, str2)
                    If c = 0 Then
                        Return StringComparer.CurrentCulture.Compare(str1, str2)
                    Else
                        Return c
                    End If
            End Select
            Return 0
        Else
            ' If substrings are not both numeric, just compare
            ' them.
            Return StringComparer.CurrentCulture.Compare(str1, str2)
        End If
    End Function

    ''' <summary>
    ''' Commas are read as decimal points, so "1,5" parses as 1.5 and "1,000" as 1.
    ''' </summary>
    Private Shared Function GetNumericString(s As String) As String
        Return s.Replace(",", ".")
    End Function
End Class
