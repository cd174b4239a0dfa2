' Exposes debit turnover on a currency account as the spreadsheet function CurTurnDb. On each call
' Evaluate obtains a formula engine for the hosting environment's period and turns the account and
' currency arguments into strings. It converts the next two numeric arguments into dates and any
' later numbers into strings, then returns the engine's CurTurnDb result. Failures inside the Try
' appear as the invalid-value error, and the function is volatile so it follows period changes.
Imports DevExpress.Spreadsheet.Functions

Namespace SpreadSheetFunctions
    ''' <summary>
    ''' Обороты к валютному счету по дебету. Используется только в конструкторах
    ''' </summary>
    Public Class CurTurnDb
        Implements ICustomFunction

        ''' <summary>
        ''' Arguments 0 and 1 are the account and currency, arguments 2 and 3 are optional dates,
        ''' and any further values are passed through as strings or text.
        ''' </summary>
        Public Function Evaluate(ByVal parameters As System.Collections.Generic.IList(Of DevExpress.Spreadsheet.Functions.ParameterValue), ByVal context As DevExpress.Spreadsheet.Functions.EvaluationContext) As DevExpress.Spreadsheet.Functions.ParameterValue Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Evaluate
            ' This call sits outside the Try, so an error while building the engine for the
            ' DateBegin to DateEnd period is not caught here.
            Dim oFormula As BusinessObjects.FormulaEngine = Main.GetFormulaEngine(UI.Settings.HostingEnvironment.DateBegin, UI.Settings.HostingEnvironment.DateEnd)
            Try
                Dim AccountCode As String
                If parameters(0).IsNumeric Then
                    ' A numeric account code is formatted with the invariant culture, so 52 becomes
                    ' "52" and 52.1 becomes "52.1" in every locale.
                    AccountCode = parameters(0).NumericValue.ToString(System.Globalization.CultureInfo.InvariantCulture)
                Else
                    AccountCode = parameters(0).TextValue
                End If
                Dim CurrencyCode As String
                If parameters(1).IsNumeric Then
                    ' The currency code is converted with the current culture, so 840 becomes "840".
                    CurrencyCode = parameters(1).NumericValue.ToString()
                Else
                    CurrencyCode = parameters(1).TextValue
                End If
                If parameters.Count > 2 Then
                    ' The array has parameters.Count slots, filled from params(1) upward because
                    ' argument i is stored at i - 1; for four arguments the two dates sit in
                    ' params(1) and params(2), and params(0) and params(3) stay Nothing.
                    Dim params(parameters.Count - 1) As Object
                    For i As Integer = 2 To parameters.Count - 1
                        If parameters(i).IsNumeric Then
                            ' With i < 4 both argument 2 and argument 3 are treated as dates when
                            ' numeric; with five arguments, argument 4 falls to the string branch.
                            If i < 4 Then ' парметры 3 и 4 даты
                                ' FromOADate reads the spreadsheet serial number, with a fraction
                                ' giving the time of day.
                                params(i - 1) = Date.FromOADate(parameters(i).NumericValue)
                            Else
                                params(i - 1) = parameters(i).NumericValue.ToString()
                            End If
                        Else
                            ' Text is passed unchanged, so a date typed as text reaches the engine
                            ' as a string.
                            params(i - 1) = parameters(i).TextValue
                        End If
                    Next
                    Return oFormula.CurTurnDb(AccountCode, CurrencyCode, params)
                Else
                    ' If only account and currency are given, the two-argument overload is called.
                    Return oFormula.CurTurnDb(AccountCode, CurrencyCode)
                End If
            Catch ex As Exception
                ' Exceptions raised while reading arguments or inside the engine become the
                ' invalid-value error shown in the cell.
                Return ParameterValue.ErrorInvalidValueInFunction
            End Try
        End Function

        ''' <summary>
        ''' Returns the same name for any culture, matching Name.
        ''' </summary>
        Public Function GetName(culture As System.Globalization.CultureInfo) As String Implements DevExpress.Spreadsheet.Functions.ICustomFunction.GetName
            Return "CurTurnDb"
        End Function

        Public ReadOnly Property Name As String Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Name
            Get
                Return "CurTurnDb"
            End Get
        End Property

        Public ReadOnly Property Parameters As DevExpress.Spreadsheet.Functions.ParameterInfo() Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Parameters
            Get
                ' Declares two required arguments and two optional dates; Evaluate also copes with
                ' a longer list.
                Return New ParameterInfo() {
                    New ParameterInfo(ParameterType.Value, ParameterAttributes.Required),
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
                ' Recalculated on every recalculation, because the result depends on the hosting
                ' environment's period as well as the arguments.
                Return True
            End Get
        End Property

    End Class
End Namespace
