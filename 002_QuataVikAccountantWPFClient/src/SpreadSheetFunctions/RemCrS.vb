' Exposes an account credit balance as the spreadsheet function RemCrS, handling arguments exactly
' as RemCr does but calling the engine's RemCrS method. Evaluate builds a formula engine for the
' hosting environment's period and formats the account with the invariant culture. It turns a
' numeric second argument into a date and later numbers into current-culture strings before
' calling the engine. Errors raised inside the Try come back as the invalid-value error.
Imports DevExpress.Spreadsheet.Functions

Namespace SpreadSheetFunctions
    ''' <summary>
    ''' Сальдо кредит от счета на дату. Используется только в конструкторах
    ''' </summary>
    Public Class RemCrS
        Implements ICustomFunction

        ''' <summary>
        ''' The arguments are read by position: account, optional date, then any further values.
        ''' </summary>
        Public Function Evaluate(ByVal parameters As System.Collections.Generic.IList(Of DevExpress.Spreadsheet.Functions.ParameterValue), ByVal context As DevExpress.Spreadsheet.Functions.EvaluationContext) As DevExpress.Spreadsheet.Functions.ParameterValue Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Evaluate
            ' Built before the Try on every call, so an exception while creating the engine is not
            ' turned into a cell error.
            Dim oFormula As BusinessObjects.FormulaEngine = Main.GetFormulaEngine(UI.Settings.HostingEnvironment.DateBegin, UI.Settings.HostingEnvironment.DateEnd)
            Try
                Dim AccountCode As String
                If parameters(0).IsNumeric Then
                    ' A numeric code is formatted with the invariant culture, so 60.1 becomes "60.1".
                    AccountCode = parameters(0).NumericValue.ToString(System.Globalization.CultureInfo.InvariantCulture)
                Else
                    AccountCode = parameters(0).TextValue
                End If
                If parameters.Count > 1 Then
                    ' Has parameters.Count slots; argument i is written at params(i - 1), so the
                    ' date goes to params(0) and the final slot remains Nothing.
                    Dim params(parameters.Count - 1) As Object
                    For i As Integer = 1 To parameters.Count - 1
                        If parameters(i).IsNumeric Then
                            ' A numeric argument is read as a date only at position 1; later
                            ' numbers fall to the string branch.
                            If i = 1 Then  ' парметр 2 дата
                                ' The serial number is turned into a Date by FromOADate, and a
                                ' fractional part becomes the time of day.
                                params(i - 1) = Date.FromOADate(parameters(i).NumericValue)
                            Else
                                params(i - 1) = parameters(i).NumericValue.ToString()
                            End If
                        Else
                            ' Text arguments are passed on without any conversion.
                            params(i - 1) = parameters(i).TextValue
                        End If
                    Next
                    Return oFormula.RemCrS(AccountCode, params)
                Else
                    ' An account on its own uses the one-argument overload and needs no array.
                    Return oFormula.RemCrS(AccountCode)
                End If
            Catch ex As Exception
                ' Every exception in the Try, whether from argument access or from the engine,
                ' becomes the invalid-value error.
                Return ParameterValue.ErrorInvalidValueInFunction
            End Try
        End Function

        ''' <summary>
        ''' The culture is not used, so the name stays the same in every locale.
        ''' </summary>
        Public Function GetName(culture As System.Globalization.CultureInfo) As String Implements DevExpress.Spreadsheet.Functions.ICustomFunction.GetName
            Return "RemCrS"
        End Function

        Public ReadOnly Property Name As String Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Name
            Get
                Return "RemCrS"
            End Get
        End Property

        Public ReadOnly Property Parameters As DevExpress.Spreadsheet.Functions.ParameterInfo() Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Parameters
            Get
                ' Declares the required account and two optional arguments, though the loop in
                ' Evaluate handles more.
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
                ' True forces recalculation on every pass, because the engine's period comes from
                ' the hosting environment rather than from the cell.
                Return True
            End Get
        End Property
    End Class
End Namespace
