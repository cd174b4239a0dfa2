' Exposes the credit balance of an account on a date as the spreadsheet function RemCr. Evaluate
' builds a formula engine for the hosting environment's period and turns the account argument into
' an invariant-culture string. It converts an optional numeric date argument with FromOADate and
' any later numbers to strings, then returns the engine's RemCr result. Exceptions after the
' engine is built become the invalid-value error in the cell.
Imports DevExpress.Spreadsheet.Functions

Namespace SpreadSheetFunctions
    ''' <summary>
    ''' Сальдо кредит от счета на дату. Используется только в конструкторах
    ''' </summary>
    Public Class RemCr
        Implements ICustomFunction

        ''' <summary>
        ''' Argument 0 is the account, argument 1 an optional date, and later arguments are passed
        ''' on as strings or text.
        ''' </summary>
        Public Function Evaluate(ByVal parameters As System.Collections.Generic.IList(Of DevExpress.Spreadsheet.Functions.ParameterValue), ByVal context As DevExpress.Spreadsheet.Functions.EvaluationContext) As DevExpress.Spreadsheet.Functions.ParameterValue Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Evaluate
            ' The engine for the DateBegin to DateEnd period is built on each call and before the
            ' Try, so an error here is not caught.
            Dim oFormula As BusinessObjects.FormulaEngine = Main.GetFormulaEngine(UI.Settings.HostingEnvironment.DateBegin, UI.Settings.HostingEnvironment.DateEnd)
            Try
                Dim AccountCode As String
                If parameters(0).IsNumeric Then
                    ' A numeric code is formatted with the invariant culture. 60 becomes "60", and a
                    ' fractional code keeps its decimal point in every locale.
                    AccountCode = parameters(0).NumericValue.ToString(System.Globalization.CultureInfo.InvariantCulture)
                Else
                    AccountCode = parameters(0).TextValue
                End If
                If parameters.Count > 1 Then
                    ' The array has parameters.Count slots and argument i is stored at params(i -
                    ' 1), so the date is params(0); with two arguments params(1) is left Nothing.
                    Dim params(parameters.Count - 1) As Object
                    For i As Integer = 1 To parameters.Count - 1
                        If parameters(i).IsNumeric Then
                            ' Only argument 1 is read as a date; a numeric argument 2 becomes a
                            ' current-culture string.
                            If i = 1 Then ' парметр 2 дата
                                ' FromOADate converts the spreadsheet serial number, keeping a
                                ' fraction as the time of day.
                                params(i - 1) = Date.FromOADate(parameters(i).NumericValue)
                            Else
                                params(i - 1) = parameters(i).NumericValue.ToString()
                            End If
                        Else
                            ' Text is forwarded unchanged, so a date written as text is not parsed
                            ' here.
                            params(i - 1) = parameters(i).TextValue
                        End If
                    Next
                    Return oFormula.RemCr(AccountCode, params)
                Else
                    ' With the account alone, the single-argument overload is called.
                    Return oFormula.RemCr(AccountCode)
                End If
            Catch ex As Exception
                ' Any exception, from reading arguments or from the engine, shows as the
                ' invalid-value error.
                Return ParameterValue.ErrorInvalidValueInFunction
            End Try
        End Function

        ''' <summary>
        ''' Ignores the culture, so the name is the same in every locale and matches Name.
        ''' </summary>
        Public Function GetName(culture As System.Globalization.CultureInfo) As String Implements DevExpress.Spreadsheet.Functions.ICustomFunction.GetName
            Return "RemCr"
        End Function

        Public ReadOnly Property Name As String Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Name
            Get
                Return "RemCr"
            End Get
        End Property

        Public ReadOnly Property Parameters As DevExpress.Spreadsheet.Functions.ParameterInfo() Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Parameters
            Get
                ' One required account and two optional values are declared, and Evaluate accepts
                ' any count beyond that.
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
                ' Volatile so that the cell is recalculated every time, since the result depends
                ' on the hosting environment's period and not only on the cell arguments.
                Return True
            End Get
        End Property
    End Class
End Namespace
