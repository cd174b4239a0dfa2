' Defines two spreadsheet custom functions, RemDb and RemDbS, that fetch account remainder data
' for formulas. Each Evaluate builds a formula engine for the hosting environment's current
' DateBegin–DateEnd period. It turns the spreadsheet arguments into a text first argument plus an
' object array, then forwards them to the engine method of the same name. The two classes differ
' only in name and engine call, so any change to argument handling must be made in both. Both
' declare themselves volatile, and both turn failures during conversion or lookup into the
' spreadsheet's invalid-value error.
Option Explicit On

Imports QuataVik.Core.UI
Imports DevExpress.Spreadsheet.Functions

Namespace SpreadSheetFunctions
    'RemDb(accountPlan,dateBegin,dateEnd,restType,...) data returner from database used by Remainder;
    '%remdb returns account subAccount remainder from specified date: currency, ISN, debit/credit, sum1, sum2, sum3, valueQuantity;
    Public Class RemDb
        Implements ICustomFunction

        Public Function GetName(culture As Globalization.CultureInfo) As String Implements ICustomFunction.GetName
            ' The same name is returned for every culture, so formulas use RemDb in any locale.
            Return Name
        End Function

        Public ReadOnly Property Name As String Implements ICustomFunction.Name
            Get
                Return "RemDb"
            End Get
        End Property

        Public Function Evaluate(parameters As IList(Of ParameterValue), context As EvaluationContext) As ParameterValue Implements ICustomFunction.Evaluate
            ' The period is read afresh on each evaluation. This line sits outside the Try, so a
            ' failure here surfaces as an exception rather than the error value.
            Dim formulaEngine = Main.GetFormulaEngine(Settings.HostingEnvironment().DateBegin, Settings.HostingEnvironment().DateEnd)
            Try
                Dim Arg0 As String
                ' The first argument is always passed as text. A numeric cell 1410 becomes "1410".
                ' Fractions keep the decimal point in every locale.
                If parameters(0).IsNumeric Then
                    Arg0 = parameters(0).NumericValue.ToString(System.Globalization.CultureInfo.InvariantCulture)
                Else
                    Arg0 = parameters(0).TextValue
                End If
                If parameters.Count > 1 Then
                    ' Spreadsheet argument i is stored at Args1(i - 1), so the engine's array
                    ' starts with the second spreadsheet argument.
                    Dim Args1(parameters.Count - 1) As Object
                    Dim i2 As Integer
                    For i2 = 1 To parameters.Count - 1
                        If parameters(i2).IsNumeric Then
                            ' A numeric second argument is read as an OLE Automation date serial;
                            ' for example, 1 gives 31 Dec 1899 and 2 gives 1 Jan 1900. A text date
                            ' passes through unchanged as text.
                            If i2 = 1 Then
                                Args1(i2 - 1) = Date.FromOADate(parameters(i2).NumericValue)
                            Else
                                ' Later numeric arguments become text in the current culture,
                                ' unlike the first argument, so 2.5 may arrive as "2,5".
                                Args1(i2 - 1) = parameters(i2).NumericValue.ToString()
                            End If
                        Else
                            ' Non-numeric arguments are passed on as their text value, with no
                            ' further parsing here.
                            Args1(i2 - 1) = parameters(i2).TextValue
                        End If
                    Next
                    Return formulaEngine.RemDb(Arg0, Args1)
                Else
                    ' With only one argument, the engine receives just the text first argument and
                    ' no array.
                    Return formulaEngine.RemDb(Arg0)
                End If
            Catch ex As Exception
                ' Any exception from argument conversion or the engine becomes the invalid-value
                ' error shown in the cell, and no exception propagates to the spreadsheet.
                Return ParameterValue.ErrorInvalidValueInFunction
            End Try
        End Function

        Public ReadOnly Property Parameters As ParameterInfo() Implements ICustomFunction.Parameters
            Get
                ' Declares one required parameter and two optional parameters, all of the same
                ' type.
                Return {New ParameterInfo(CType(2, ParameterType), ParameterAttributes.Required),
                        New ParameterInfo(CType(2, ParameterType), ParameterAttributes.Optional),
                        New ParameterInfo(CType(2, ParameterType), ParameterAttributes.Optional)}
            End Get
        End Property

        Public ReadOnly Property [Volatile] As Boolean Implements ICustomFunction.Volatile
            Get
                ' As a volatile function it is recalculated on every sheet recalculation, so
                ' changed database figures show without re-entering the formula.
                Return True
            End Get
        End Property

        Public ReadOnly Property ReturnType As ParameterType Implements ICustomFunction.ReturnType
            Get
                Return CType(2, ParameterType)
            End Get
        End Property
    End Class
    'RemDbS(accountPlan,dateBegin,dateEnd,restType,...) data returner from database used by RemainderSimple;
    '%remdbs returns account subAccount remainder from specified date: currency, ISN, debit/credit, sum1, sum2, sum3, valueQuantity;
    Public Class RemDbS
        Implements ICustomFunction

        Public Function GetName(culture As Globalization.CultureInfo) As String Implements ICustomFunction.GetName
            ' Registered as RemDbS for every culture.
            Return Name
        End Function

        Public ReadOnly Property Name As String Implements ICustomFunction.Name
            Get
                Return "RemDbS"
            End Get
        End Property

        Public Function Evaluate(parameters As IList(Of ParameterValue), context As EvaluationContext) As ParameterValue Implements ICustomFunction.Evaluate
            ' The period and argument conversion match RemDb exactly; only the engine method
            ' called differs.
            Dim formulaEngine = Main.GetFormulaEngine(Settings.HostingEnvironment().DateBegin, Settings.HostingEnvironment().DateEnd)
            Try
                Dim Arg0 As String
                If parameters(0).IsNumeric Then
                    Arg0 = parameters(0).NumericValue.ToString(System.Globalization.CultureInfo.InvariantCulture)
                Else
                    Arg0 = parameters(0).TextValue
                End If
                If parameters.Count > 1 Then
                    Dim Args1(parameters.Count - 1) As Object
                    For i2 As Integer = 1 To parameters.Count - 1
                        If parameters(i2).IsNumeric Then
                            If i2 = 1 Then
                                ' A numeric second argument is converted from an OLE Automation
                                ' date serial, as in RemDb.
                                Args1(i2 - 1) = Date.FromOADate(parameters(i2).NumericValue)
                            Else
                                ' Later numeric arguments are formatted in the current culture, as
                                ' in RemDb.
                                Args1(i2 - 1) = parameters(i2).NumericValue.ToString()
                            End If
                        Else
                            Args1(i2 - 1) = parameters(i2).TextValue
                        End If
                    Next
                    Return formulaEngine.RemDbS(Arg0, Args1)
                Else
                    Return formulaEngine.RemDbS(Arg0)
                End If
            Catch ex As Exception
                ' Failures become the spreadsheet's invalid-value error, as in RemDb.
                Return ParameterValue.ErrorInvalidValueInFunction
            End Try
        End Function

        Public ReadOnly Property Parameters As ParameterInfo() Implements ICustomFunction.Parameters
            Get
                Return {New ParameterInfo(CType(2, ParameterType), ParameterAttributes.Required),
                        New ParameterInfo(CType(2, ParameterType), ParameterAttributes.Optional),
                        New ParameterInfo(CType(2, ParameterType), ParameterAttributes.Optional)}
            End Get
        End Property

        Public ReadOnly Property [Volatile] As Boolean Implements ICustomFunction.Volatile
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property ReturnType As ParameterType Implements ICustomFunction.ReturnType
            Get
                Return CType(2, ParameterType)
            End Get
        End Property
    End Class
End Namespace
