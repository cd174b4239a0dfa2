' Exposes a credit-side currency balance as the spreadsheet function CurRemCr. The spreadsheet
' calls Evaluate with the cell arguments, and Evaluate builds a formula engine for the hosting
' environment's current period. It turns the account and currency arguments into strings and any
' later arguments into a date or strings, then passes them to the engine's CurRemCr method. A
' failure during conversion or inside the engine shows in the cell as an invalid-value error
' rather than an exception.
Imports DevExpress.Spreadsheet.Functions

Namespace SpreadSheetFunctions
    ''' <summary>
    ''' Cальдо по кредиту к валютному счету. Используется только в конструкторах
    ''' </summary>
    Public Class CurRemCr
        Implements ICustomFunction

        ''' <summary>
        ''' Argument 0 is the account, argument 1 the currency and argument 2 an optional date; the
        ''' result of the engine call is returned unchanged.
        ''' </summary>
        Public Function Evaluate(ByVal parameters As System.Collections.Generic.IList(Of DevExpress.Spreadsheet.Functions.ParameterValue), ByVal context As DevExpress.Spreadsheet.Functions.EvaluationContext) As DevExpress.Spreadsheet.Functions.ParameterValue Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Evaluate
            ' The engine is built anew on every call for the DateBegin to DateEnd period, and it
            ' is built outside the Try, so an exception here is not turned into a cell error.
            Dim oFormula As BusinessObjects.FormulaEngine = Main.GetFormulaEngine(UI.Settings.HostingEnvironment.DateBegin, UI.Settings.HostingEnvironment.DateEnd)
            Try
                Dim AccountCode As String
                If parameters(0).IsNumeric Then
                    ' The invariant culture keeps a fractional account such as 52.1 as "52.1"
                    ' whatever the user's decimal separator is.
                    AccountCode = parameters(0).NumericValue.ToString(System.Globalization.CultureInfo.InvariantCulture)
                Else
                    AccountCode = parameters(0).TextValue
                End If
                Dim CurrencyCode As String
                If parameters(1).IsNumeric Then
                    ' Unlike the account, the currency uses the current culture; a whole number
                    ' such as 840 gives "840" either way.
                    CurrencyCode = parameters(1).NumericValue.ToString()
                Else
                    CurrencyCode = parameters(1).TextValue
                End If
                If parameters.Count > 2 Then
                    ' This array has parameters.Count slots, and argument i is stored at params(i
                    ' - 1), so the date from argument 2 lands in params(1) and every slot not
                    ' written stays Nothing.
                    Dim params(parameters.Count - 1) As Object
                    For i As Integer = 2 To parameters.Count - 1
                        If parameters(i).IsNumeric Then
                            If i = 2 Then  ' парметр 3 дата
                                ' A numeric date is a spreadsheet serial number; FromOADate keeps
                                ' any fraction as the time of day, so a serial ending in .5 is
                                ' noon.
                                params(i - 1) = Date.FromOADate(parameters(i).NumericValue)
                            Else
                                ' Any numeric argument after the date is passed on as a
                                ' current-culture string.
                                params(i - 1) = parameters(i).NumericValue.ToString()
                            End If
                        Else
                            ' Text arguments are passed as they are, so a date typed as text is
                            ' not parsed here.
                            params(i - 1) = parameters(i).TextValue
                        End If
                    Next
                    Return oFormula.CurRemCr(AccountCode, CurrencyCode, params)
                Else
                    ' With exactly two arguments the shorter overload is called and no array is
                    ' built.
                    Return oFormula.CurRemCr(AccountCode, CurrencyCode)
                End If
            Catch ex As Exception
                ' Any exception, such as reading a missing argument index or an error raised by
                ' the engine, becomes the invalid-value error in the cell.
                Return ParameterValue.ErrorInvalidValueInFunction
            End Try
        End Function

        ''' <summary>
        ''' The culture is ignored, so the function has the same name in every locale and matches
        ''' Name.
        ''' </summary>
        Public Function GetName(culture As System.Globalization.CultureInfo) As String Implements DevExpress.Spreadsheet.Functions.ICustomFunction.GetName
            Return "CurRemCr"
        End Function

        Public ReadOnly Property Name As String Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Name
            Get
                Return "CurRemCr"
            End Get
        End Property

        Public ReadOnly Property Parameters As DevExpress.Spreadsheet.Functions.ParameterInfo() Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Parameters
            Get
                ' Declares two required arguments and one optional date, while Evaluate itself
                ' loops over any count above two.
                Return New ParameterInfo() {
                    New ParameterInfo(ParameterType.Value, ParameterAttributes.Required),
                    New ParameterInfo(ParameterType.Value, ParameterAttributes.Required),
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
                ' True makes the spreadsheet recalculate the cell every time, because the result
                ' also depends on the period read from the hosting environment and not only on the
                ' cell arguments.
                Return True
            End Get
        End Property


    End Class
End Namespace
