' Exposes debit turnover on an account as the spreadsheet function TurnDb, using the same argument
' handling as TurnCr but calling the engine's TurnDb method. On each call Evaluate builds a
' formula engine for the hosting environment's period and formats the account with the invariant
' culture. It converts numeric arguments 1 and 2 to dates and later numbers to strings before
' calling the engine. Failures inside the Try become the invalid-value error in the cell.
Imports DevExpress.Spreadsheet.Functions

Namespace SpreadSheetFunctions
    ''' <summary>
    ''' Обороты по дебету. Используется только в конструкторах
    ''' </summary>
    Public Class TurnDb
        Implements ICustomFunction

        ''' <summary>
        ''' The arguments are read by position: account, up to two dates, then an optional further
        ''' value.
        ''' </summary>
        Public Function Evaluate(ByVal parameters As System.Collections.Generic.IList(Of DevExpress.Spreadsheet.Functions.ParameterValue), ByVal context As DevExpress.Spreadsheet.Functions.EvaluationContext) As DevExpress.Spreadsheet.Functions.ParameterValue Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Evaluate
            ' Built before the Try for the DateBegin to DateEnd period, so an exception while
            ' building it reaches the spreadsheet uncaught.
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
                    ' The array has parameters.Count slots, filled at params(i - 1) for argument
                    ' i; three arguments put the dates in params(0) and params(1) and leave
                    ' params(2) as Nothing.
                    Dim params(parameters.Count - 1) As Object
                    For i As Integer = 1 To parameters.Count - 1
                        If parameters(i).IsNumeric Then
                            ' Arguments 1 and 2 are dates when numeric, and any later number
                            ' becomes a current-culture string.
                            If i < 3 Then ' парметры 2 и 3 даты
                                ' The spreadsheet serial number is converted with FromOADate, and
                                ' a fractional part gives the time of day.
                                params(i - 1) = Date.FromOADate(parameters(i).NumericValue)
                            Else
                                params(i - 1) = parameters(i).NumericValue.ToString()
                            End If
                        Else
                            ' Text arguments are passed as they are, without parsing.
                            params(i - 1) = parameters(i).TextValue
                        End If
                    Next
                    Return oFormula.TurnDb(AccountCode, params)
                Else
                    ' The account alone goes to the single-argument overload.
                    Return oFormula.TurnDb(AccountCode)
                End If
            Catch ex As Exception
                ' Every exception in the Try is returned as the invalid-value error rather than
                ' propagated.
                Return ParameterValue.ErrorInvalidValueInFunction
            End Try
        End Function

        ''' <summary>
        ''' Ignores the culture, so the name is the same in every locale and equals Name.
        ''' </summary>
        Public Function GetName(culture As System.Globalization.CultureInfo) As String Implements DevExpress.Spreadsheet.Functions.ICustomFunction.GetName
            Return "TurnDb"
        End Function

        Public ReadOnly Property Name As String Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Name
            Get
                Return "TurnDb"
            End Get
        End Property

        Public ReadOnly Property Parameters As DevExpress.Spreadsheet.Functions.ParameterInfo() Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Parameters
            Get
                ' One required account and three optional arguments are declared, in line with the
                ' positions handled in Evaluate.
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
                ' Recalculated on every pass, because the result also depends on the period held
                ' by the hosting environment.
                Return True
            End Get
        End Property


    End Class
End Namespace
