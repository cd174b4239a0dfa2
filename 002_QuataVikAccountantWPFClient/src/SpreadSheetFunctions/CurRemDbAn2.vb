' Spreadsheet custom function CurRemDbAn2: Evaluate reads an account number, a currency name and
' an optional third argument from the cells and hands them to FormulaEngine.CurRemDbAn2 for the
' hosting environment's DateBegin to DateEnd period. Any exception is turned into a cell error,
' while the remaining members describe name, arguments and recalculation to the spreadsheet.
Imports DevExpress.Spreadsheet.Functions
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Core.UI
Namespace SpreadSheetFunctions
    Public Class CurRemDbAn2 : Implements ICustomFunction

        Public Function Evaluate(ByVal parameters As System.Collections.Generic.IList(Of DevExpress.Spreadsheet.Functions.ParameterValue), ByVal context As DevExpress.Spreadsheet.Functions.EvaluationContext) As DevExpress.Spreadsheet.Functions.ParameterValue Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Evaluate
            ' The engine is looked up on every evaluation with the period the hosting environment
            ' currently holds, so a new period is picked up by the next recalculation.
            Dim fr As FormulaEngine = GetFormulaEngine(Settings.HostingEnvironment().DateBegin, Settings.HostingEnvironment().DateEnd)
            Try
                Dim accountNumber As String
                ' Numeric account numbers are formatted culture-independently, so 12.5 stays
                ' "12.5" under a comma decimal separator; the currency argument uses the current
                ' culture.
                If parameters(0).IsNumeric Then
                    accountNumber = parameters(0).NumericValue.ToString(System.Globalization.CultureInfo.InvariantCulture)
                Else
                    accountNumber = parameters(0).TextValue
                End If
                Dim curName As String
                If parameters(1).IsNumeric Then
                    curName = parameters(1).NumericValue.ToString
                Else
                    curName = parameters(1).TextValue
                End If
                If parameters.Count > 2 Then
                    ' Sized to the parameter count, with argument i written to index i - 1, so
                    ' with three parameters the third argument is in ars(1).
                    Dim ars() = New Object(parameters.Count - 1) {}
                    For i As Integer = 2 To parameters.Count - 1
                        If parameters(i).IsNumeric Then
                            ' Just the third argument is converted to a date, reading its number
                            ' as an OLE Automation date serial as spreadsheets store dates.
                            If i = 2 Then
                                ars(i - 1) = DateTime.FromOADate(parameters(i).NumericValue)
                            Else
                                ars(i - 1) = parameters(i).NumericValue.ToString
                            End If
                        Else
                            ars(i - 1) = parameters(i).TextValue
                        End If
                    Next
                    ' The engine's Double result converts to a ParameterValue; an engine failure throws and
                    ' ends in the Catch.
                    Return CType(fr.CurRemDbAn2(accountNumber, curName, ars), ParameterValue)
                Else
                    Return CType(fr.CurRemDbAn2(accountNumber, curName), ParameterValue)
                End If
            Catch ex As Exception
                Return ParameterValue.ErrorInvalidValueInFunction
            End Try
        End Function

        Public Function GetName(ByVal culture As System.Globalization.CultureInfo) As String Implements DevExpress.Spreadsheet.Functions.ICustomFunction.GetName
            Return "CurRemDbAn2"
        End Function

        ReadOnly Property Name As String Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Name
            Get
                Return "CurRemDbAn2"
            End Get
        End Property

        ''' <summary>
        ''' Two required arguments then one optional, giving Evaluate either two or three
        ''' parameters.
        ''' </summary>
        ReadOnly Property Parameters As DevExpress.Spreadsheet.Functions.ParameterInfo() Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Parameters
            Get
                Dim parInfo As New List(Of ParameterInfo)

                Dim myParInfo As ParameterInfo
                myParInfo = New ParameterInfo(ParameterType.Value, ParameterAttributes.Required)
                parInfo.Add(myParInfo)

                myParInfo = New ParameterInfo(ParameterType.Value, ParameterAttributes.Required)
                parInfo.Add(myParInfo)

                myParInfo = New ParameterInfo(ParameterType.Value, ParameterAttributes.Optional)
                parInfo.Add(myParInfo)

                Return parInfo.ToArray
            End Get
        End Property

        ReadOnly Property ReturnType As DevExpress.Spreadsheet.Functions.ParameterType Implements DevExpress.Spreadsheet.Functions.ICustomFunction.ReturnType
            Get
                Return ParameterType.Value
            End Get
        End Property

        ''' <summary>
        ''' Evaluated on every recalculation because the result depends on the hosting environment's
        ''' period and not only on its arguments.
        ''' </summary>
        ReadOnly Property Volatile As Boolean Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Volatile
            Get
                Return True
            End Get
        End Property
    End Class
End Namespace
