' Exposes credit turnover on an account as the spreadsheet function TurnCr. Evaluate gets a
' formula engine for the hosting environment's period and formats the account with the invariant
' culture. It reads the next two numeric arguments as dates and any later numbers as
' current-culture strings, then returns the engine's TurnCr result. Exceptions inside the Try show
' as the invalid-value error, and the function is volatile.
Imports DevExpress.Spreadsheet.Functions

Namespace SpreadSheetFunctions
    ''' <summary>
    ''' Обороты по кредиту. Используется только в конструкторах
    ''' </summary>
    Public Class TurnCr
        Implements ICustomFunction

        ''' <summary>
        ''' Argument 0 is the account, arguments 1 and 2 are optional dates, and argument 3 is an
        ''' optional further value.
        ''' </summary>
        Public Function Evaluate(ByVal parameters As System.Collections.Generic.IList(Of DevExpress.Spreadsheet.Functions.ParameterValue), ByVal context As DevExpress.Spreadsheet.Functions.EvaluationContext) As DevExpress.Spreadsheet.Functions.ParameterValue Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Evaluate
            ' The DateBegin to DateEnd engine is created on each call and outside the Try, so an
            ' error while creating it is not caught.
            Dim oFormula As BusinessObjects.FormulaEngine = Main.GetFormulaEngine(UI.Settings.HostingEnvironment.DateBegin, UI.Settings.HostingEnvironment.DateEnd)
            Try
                Dim AccountCode As String
                If parameters(0).IsNumeric Then
                    ' A numeric account code is formatted with the invariant culture, so 60 becomes
                    ' "60" and 60.1 becomes "60.1" in every locale.
                    AccountCode = parameters(0).NumericValue.ToString(System.Globalization.CultureInfo.InvariantCulture)
                Else
                    AccountCode = parameters(0).TextValue
                End If
                If parameters.Count > 1 Then
                    ' The array has parameters.Count slots, and argument i lands at params(i - 1);
                    ' with four arguments the dates fill params(0) and params(1), argument 3 fills
                    ' params(2), and params(3) stays Nothing.
                    Dim params(parameters.Count - 1) As Object
                    For i As Integer = 1 To parameters.Count - 1
                        If parameters(i).IsNumeric Then
                            ' The test i < 3 makes both arguments 1 and 2 dates when they are
                            ' numeric; argument 3 becomes a string.
                            If i < 3 Then ' парметры 2 и 3 даты
                                ' FromOADate reads the spreadsheet serial number, keeping any
                                ' fraction as the time of day.
                                params(i - 1) = Date.FromOADate(parameters(i).NumericValue)
                            Else
                                params(i - 1) = parameters(i).NumericValue.ToString()
                            End If
                        Else
                            ' Text values, including dates typed as text, are forwarded unchanged.
                            params(i - 1) = parameters(i).TextValue
                        End If
                    Next
                    Return oFormula.TurnCr(AccountCode, params)
                Else
                    ' With the account alone, the shorter overload runs.
                    Return oFormula.TurnCr(AccountCode)
                End If
            Catch ex As Exception
                ' Any exception from argument access or from the engine is reported as the
                ' invalid-value error.
                Return ParameterValue.ErrorInvalidValueInFunction
            End Try
        End Function

        ''' <summary>
        ''' Returns the same name whatever the culture, matching Name.
        ''' </summary>
        Public Function GetName(culture As System.Globalization.CultureInfo) As String Implements DevExpress.Spreadsheet.Functions.ICustomFunction.GetName
            Return "TurnCr"
        End Function

        Public ReadOnly Property Name As String Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Name
            Get
                Return "TurnCr"
            End Get
        End Property

        Public ReadOnly Property Parameters As DevExpress.Spreadsheet.Functions.ParameterInfo() Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Parameters
            Get
                ' Declares one required and three optional arguments, matching the two dates and
                ' the extra value handled in Evaluate.
                Return New ParameterInfo() {
                    New ParameterInfo(ParameterType.Value, ParameterAttributes.Required),
                    New ParameterInfo(ParameterType.Value, ParameterAttributes.Optional),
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
                ' Volatile, so the cell is recalculated each time and follows changes to the
                ' period in the hosting environment.
                Return True
            End Get
        End Property


    End Class
End Namespace
