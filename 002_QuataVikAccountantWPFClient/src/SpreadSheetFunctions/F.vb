' Lets a sheet evaluate a named formula of the formula engine through a function called F. The
' first argument is the formula name, and every following argument is treated as a date, given
' either as a serial number or as text parsed with CDate. The dates go in order to the engine's f
' method, with the engine built for the hosting environment's current period. A bad date or an
' engine failure shows as an invalid-value error in the cell.
Imports DevExpress.Spreadsheet.Functions

Namespace SpreadSheetFunctions
    Public Class F
        Implements ICustomFunction

        ''' <summary>
        ''' Argument 0 is the formula name and the remaining arguments are dates.
        ''' </summary>
        Public Function Evaluate(ByVal parameters As System.Collections.Generic.IList(Of DevExpress.Spreadsheet.Functions.ParameterValue), ByVal context As DevExpress.Spreadsheet.Functions.EvaluationContext) As DevExpress.Spreadsheet.Functions.ParameterValue Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Evaluate
            ' Created before the Try on every call, so an exception while building the engine is
            ' not converted into a cell error.
            Dim oFormula As BusinessObjects.FormulaEngine = Main.GetFormulaEngine(UI.Settings.HostingEnvironment.DateBegin, UI.Settings.HostingEnvironment.DateEnd)
            Try
                Dim FormulaName As String
                If parameters(0).IsNumeric Then
                    ' A numeric name is formatted with the current culture, so 100 becomes "100".
                    FormulaName = parameters(0).NumericValue.ToString()
                Else
                    FormulaName = parameters(0).TextValue
                End If
                If parameters.Count > 1 Then
                    ' первая дата функции
                    Dim params(parameters.Count - 1) As Object
                    For i As Integer = 1 To parameters.Count - 1
                        If parameters(i).IsNumeric Then
                            ' A numeric date is a spreadsheet serial number converted by
                            ' FromOADate, with any fraction kept as the time of day.
                            params(i - 1) = Date.FromOADate(parameters(i).NumericValue)
                        Else
                            ' CDate parses with the current culture, and text that is not a date
                            ' throws, which ends as the invalid-value error.
                            params(i - 1) = CDate(parameters(i).TextValue)
                        End If
                    Next
                    Return oFormula.f(FormulaName, params)
                Else
                    ' A name alone calls the one-argument overload without a date array.
                    Return oFormula.f(FormulaName)
                End If
            Catch ex As Exception
                ' Any exception from parsing or from the engine is returned as the invalid-value
                ' error.
                Return ParameterValue.ErrorInvalidValueInFunction
            End Try
        End Function

        Public Function GetName(culture As System.Globalization.CultureInfo) As String Implements DevExpress.Spreadsheet.Functions.ICustomFunction.GetName
            Return "F"
        End Function

        Public ReadOnly Property Name As String Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Name
            Get
                Return "F"
            End Get
        End Property

        Public ReadOnly Property Parameters As DevExpress.Spreadsheet.Functions.ParameterInfo() Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Parameters
            Get
                ' Declares the name plus two optional dates, and Evaluate converts however many
                ' arguments arrive in the same way.
                Return New ParameterInfo() {
                    New ParameterInfo(ParameterType.Value, ParameterAttributes.Required),
                    New ParameterInfo(ParameterType.Value, ParameterAttributes.Optional),
                    New ParameterInfo(ParameterType.Value, ParameterAttributes.Optional)
                }
            End Get
        End Property

        Public ReadOnly Property ReturnType As DevExpress.Spreadsheet.Functions.ParameterType Implements DevExpress.Spreadsheet.Functions.ICustomFunction.ReturnType
            Get
                Return ParameterType.Value
            End Get
        End Property

        Public ReadOnly Property Volatile As Boolean Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Volatile
            Get
                ' Marked volatile so the cell is recalculated every time, following the hosting
                ' environment's period.
                Return True
            End Get
        End Property

    End Class
End Namespace
