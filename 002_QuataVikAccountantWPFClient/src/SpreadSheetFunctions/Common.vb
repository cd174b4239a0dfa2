' Defines spreadsheet functions, each a class implementing the DevExpress ICustomFunction
' interface under the name it reports. The functions that take arguments all follow one path. They
' read an account code from the first argument, and in some cases a currency from the second. They
' pack any remaining arguments into an Object array of filters and forward everything to the
' matching method of the object that GetFormulaEngine returns, built on each call from the period
' bounds in Settings.HostingEnvironment. StartDate, EndDate and CurrentDate take no arguments and
' return those settings directly. Every function here is volatile and returns a single value.
Imports QuataVik.Core.UI
Imports System.Windows
Imports QuataVik.Accountant.BusinessObjects

Namespace SpreadSheetFunctions
''' <summary>
''' Spreadsheet function taking an account, a currency and up to two optional arguments. It returns
''' what the engine's CurTurnCr method yields for the current hosting period.
''' </summary>
Public Class CurTurnCr
    Implements DevExpress.Spreadsheet.Functions.ICustomFunction

    ''' <summary>
    ''' The spreadsheet calls this for each evaluation of a cell using CurTurnCr, passing the
    ''' arguments in the order they were typed in the formula.
    ''' </summary>
    Function Evaluate(parameters As System.Collections.Generic.IList(Of DevExpress.Spreadsheet.Functions.ParameterValue), context As DevExpress.Spreadsheet.Functions.EvaluationContext) As DevExpress.Spreadsheet.Functions.ParameterValue Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Evaluate
        ' The engine is obtained before the Try, so an exception from GetFormulaEngine or from
        ' reading the period settings leaves Evaluate instead of becoming the invalid-value error.
        ' Because it is fetched on every call, a changed period is used on the next recalculation.
        Dim fe = GetFormulaEngine(Settings.HostingEnvironment.DateBegin, Settings.HostingEnvironment.DateEnd)
        Try

            Dim sAC As String

            ' A cell holding a number arrives as a Double, so the account is turned back into
            ' text. 60 becomes "60". The invariant culture is used, so 60.1 becomes "60.1" in
            ' every locale, and a code typed with leading zeros is already a bare number in the cell.
            If parameters(0).IsNumeric Then
                sAC = parameters(0).NumericValue.ToString(System.Globalization.CultureInfo.InvariantCulture)
            Else
                sAC = parameters(0).TextValue
            End If

            Dim sCur As String
            ' Unlike the account, a numeric currency is formatted with the current culture. For
            ' example, 1.5 becomes "1,5" where the comma is the decimal separator, while a whole
            ' number such as 12 gives "12" in any culture.
            If parameters(1).IsNumeric Then
                sCur = parameters(1).NumericValue.ToString
            Else
                sCur = parameters(1).TextValue
            End If

            ' The three-argument overload is used only when at least one optional argument was
            ' typed; with just account and currency, the two-argument overload is called.
            If parameters.Count > 2 Then
                ' The array gets one slot per argument in total, not per optional argument, and
                ' argument i goes to slot i - 1. With four arguments, slots 1 and 2 hold the third
                ' and fourth arguments, while slots 0 and 3 stay Nothing.
                Dim filters(parameters.Count - 1) As Object
                For i As Integer = 2 To parameters.Count - 1
                    If parameters(i).IsNumeric Then
                        ' Indices 2 and 3 are the date positions. A number there is read as an OLE
                        ' Automation date serial, the form in which a spreadsheet date cell
                        ' arrives, and becomes a DateTime; a numeric argument at any later index
                        ' is passed as current-culture text.
                        If i < 4 Then
                            filters(i - 1) = Date.FromOADate(parameters(i).NumericValue)
                        Else
                            filters(i - 1) = parameters(i).NumericValue.ToString
                        End If
                    Else
                        ' Text arguments pass through unchanged, so a date typed as quoted text
                        ' reaches the engine as a String, not a DateTime.
                        filters(i - 1) = parameters(i).TextValue
                    End If
                Next

                Return fe.CurTurnCr(sAC, sCur, filters)
            Else
                Return fe.CurTurnCr(sAC, sCur)
            End If

        Catch ex As Exception
            ' Any exception inside the Try, whether from argument conversion or from the engine
            ' call, appears in the cell as the invalid-value error.
            Return DevExpress.Spreadsheet.Functions.ParameterValue.ErrorInvalidValueInFunction
        End Try
    End Function

    ''' <summary>
    ''' The culture is ignored, so formulas use the same function name in every locale.
    ''' </summary>
    Function GetName(culture As System.Globalization.CultureInfo) As String Implements DevExpress.Spreadsheet.Functions.ICustomFunction.GetName
        Return Name
    End Function

    ReadOnly Property Name As String Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Name
        Get
            Return "CurTurnCr"
        End Get
    End Property

    ''' <summary>
    ''' Declares two required and two optional value parameters, matching the account, the currency
    ''' and the two date positions that Evaluate fills.
    ''' </summary>
    ReadOnly Property Parameters As DevExpress.Spreadsheet.Functions.ParameterInfo() Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Parameters
        Get
            Return {
                New DevExpress.Spreadsheet.Functions.ParameterInfo(DevExpress.Spreadsheet.Functions.ParameterType.Value,
                                                                   DevExpress.Spreadsheet.Functions.ParameterAttributes.Required),
                New DevExpress.Spreadsheet.Functions.ParameterInfo(DevExpress.Spreadsheet.Functions.ParameterType.Value,
                                                                   DevExpress.Spreadsheet.Functions.ParameterAttributes.Required),
                New DevExpress.Spreadsheet.Functions.ParameterInfo(DevExpress.Spreadsheet.Functions.ParameterType.Value,
                                                                   DevExpress.Spreadsheet.Functions.ParameterAttributes.Optional),
                New DevExpress.Spreadsheet.Functions.ParameterInfo(DevExpress.Spreadsheet.Functions.ParameterType.Value,
                                                                   DevExpress.Spreadsheet.Functions.ParameterAttributes.Optional)}
        End Get
    End Property

    ''' <summary>
    ''' The function yields one value, not a range or an array.
    ''' </summary>
    ReadOnly Property ReturnType As DevExpress.Spreadsheet.Functions.ParameterType Implements DevExpress.Spreadsheet.Functions.ICustomFunction.ReturnType
        Get
            Return DevExpress.Spreadsheet.Functions.ParameterType.Value
        End Get
    End Property

    ''' <summary>
    ''' True makes the spreadsheet recompute this function on every recalculation. This matters
    ''' because the result also depends on the period in Settings and on engine data, and neither is
    ''' an argument whose change the spreadsheet can track.
    ''' </summary>
    ReadOnly Property Volatile As Boolean Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Volatile
        Get
            Return True
        End Get
    End Property
End Class
''' <summary>
''' Same argument handling as CurTurnCr, forwarding to the engine's TurnDbCr, but it declares six
''' parameters: two required and four optional.
''' </summary>
Public Class TurnDbCr
    Implements DevExpress.Spreadsheet.Functions.ICustomFunction

    Function Evaluate(parameters As System.Collections.Generic.IList(Of DevExpress.Spreadsheet.Functions.ParameterValue), context As DevExpress.Spreadsheet.Functions.EvaluationContext) As DevExpress.Spreadsheet.Functions.ParameterValue Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Evaluate
        ' As in CurTurnCr, this runs outside the Try, so a failure here is not mapped to a
        ' spreadsheet error value.
        Dim fe = GetFormulaEngine(Settings.HostingEnvironment.DateBegin, Settings.HostingEnvironment.DateEnd)
        Try

            Dim sAC As String

            If parameters(0).IsNumeric Then
                sAC = parameters(0).NumericValue.ToString(System.Globalization.CultureInfo.InvariantCulture)
            Else
                sAC = parameters(0).TextValue
            End If

            Dim sCur As String
            If parameters(1).IsNumeric Then
                ' The currency uses the current culture's number format, while the account above
                ' uses the invariant culture.
                sCur = parameters(1).NumericValue.ToString
            Else
                sCur = parameters(1).TextValue
            End If

            ' With only account and currency, the two-argument overload is called and no filter
            ' array is built.
            If parameters.Count > 2 Then
                ' With all six arguments the array has six slots. Arguments 2 through 5 land in
                ' slots 1 through 4, and slots 0 and 5 stay Nothing.
                Dim filters(parameters.Count - 1) As Object
                For i As Integer = 2 To parameters.Count - 1
                    If parameters(i).IsNumeric Then
                        ' Indices 2 and 3 are converted from date serials. Numeric arguments 4 and
                        ' 5 become current-culture text, so a typed 7 reaches the engine as "7".
                        If i < 4 Then
                            filters(i - 1) = Date.FromOADate(parameters(i).NumericValue)
                        Else
                            filters(i - 1) = parameters(i).NumericValue.ToString
                        End If
                    Else
                        filters(i - 1) = parameters(i).TextValue
                    End If
                Next

                ' The filters array is passed with its empty first and last slots; the engine call
                ' receives it exactly as built here.
                Return fe.TurnDbCr(sAC, sCur, filters)
            Else
                Return fe.TurnDbCr(sAC, sCur)
            End If

        Catch ex As Exception
            ' Any conversion or engine failure is shown as the invalid-value error rather than
            ' thrown to the spreadsheet.
            Return DevExpress.Spreadsheet.Functions.ParameterValue.ErrorInvalidValueInFunction
        End Try
    End Function

    Function GetName(culture As System.Globalization.CultureInfo) As String Implements DevExpress.Spreadsheet.Functions.ICustomFunction.GetName
        Return Name
    End Function

    ReadOnly Property Name As String Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Name
        Get
            Return "TurnDbCr"
        End Get
    End Property

    ''' <summary>
    ''' Account and currency are required, followed by four optional values that fill the four
    ''' filter positions in Evaluate.
    ''' </summary>
    ReadOnly Property Parameters As DevExpress.Spreadsheet.Functions.ParameterInfo() Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Parameters
        Get
            Return {
                New DevExpress.Spreadsheet.Functions.ParameterInfo(DevExpress.Spreadsheet.Functions.ParameterType.Value,
                                                                   DevExpress.Spreadsheet.Functions.ParameterAttributes.Required),
                New DevExpress.Spreadsheet.Functions.ParameterInfo(DevExpress.Spreadsheet.Functions.ParameterType.Value,
                                                                   DevExpress.Spreadsheet.Functions.ParameterAttributes.Required),
                New DevExpress.Spreadsheet.Functions.ParameterInfo(DevExpress.Spreadsheet.Functions.ParameterType.Value,
                                                                   DevExpress.Spreadsheet.Functions.ParameterAttributes.Optional),
                New DevExpress.Spreadsheet.Functions.ParameterInfo(DevExpress.Spreadsheet.Functions.ParameterType.Value,
                                                                   DevExpress.Spreadsheet.Functions.ParameterAttributes.Optional),
                New DevExpress.Spreadsheet.Functions.ParameterInfo(DevExpress.Spreadsheet.Functions.ParameterType.Value,
                                                                   DevExpress.Spreadsheet.Functions.ParameterAttributes.Optional),
                New DevExpress.Spreadsheet.Functions.ParameterInfo(DevExpress.Spreadsheet.Functions.ParameterType.Value,
                                                                   DevExpress.Spreadsheet.Functions.ParameterAttributes.Optional)}
        End Get
    End Property

    ReadOnly Property ReturnType As DevExpress.Spreadsheet.Functions.ParameterType Implements DevExpress.Spreadsheet.Functions.ICustomFunction.ReturnType
        Get
            Return DevExpress.Spreadsheet.Functions.ParameterType.Value
        End Get
    End Property

    ''' <summary>
    ''' Volatile for the same reason as CurTurnCr: the result depends on settings and engine state,
    ''' not only on the cell arguments.
    ''' </summary>
    ReadOnly Property Volatile As Boolean Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Volatile
        Get
            Return True
        End Get
    End Property
End Class
''' <summary>
''' Zero-argument function that returns the start of the period held in Settings.HostingEnvironment,
''' the same value the other functions pass to GetFormulaEngine as its first argument.
''' </summary>
Public Class StartDate
    Implements DevExpress.Spreadsheet.Functions.ICustomFunction

    ''' <summary>
    ''' The setting is read at evaluation time with no Try, so an exception from the settings is not
    ''' turned into a spreadsheet error. The value is converted to a ParameterValue on return.
    ''' </summary>
    Function Evaluate(parameters As System.Collections.Generic.IList(Of DevExpress.Spreadsheet.Functions.ParameterValue), context As DevExpress.Spreadsheet.Functions.EvaluationContext) As DevExpress.Spreadsheet.Functions.ParameterValue Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Evaluate
        Return Settings.HostingEnvironment.DateBegin
    End Function

    Function GetName(culture As System.Globalization.CultureInfo) As String Implements DevExpress.Spreadsheet.Functions.ICustomFunction.GetName
        Return Name
    End Function

    ReadOnly Property Name As String Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Name
        Get
            Return "StartDate"
        End Get
    End Property

    ''' <summary>
    ''' Returning Nothing declares no parameters, so a formula calls it with empty parentheses.
    ''' </summary>
    ReadOnly Property Parameters As DevExpress.Spreadsheet.Functions.ParameterInfo() Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Parameters
        Get
            Return Nothing
        End Get
    End Property

    ReadOnly Property ReturnType As DevExpress.Spreadsheet.Functions.ParameterType Implements DevExpress.Spreadsheet.Functions.ICustomFunction.ReturnType
        Get
            Return DevExpress.Spreadsheet.Functions.ParameterType.Value
        End Get
    End Property

    ''' <summary>
    ''' Volatile, so a formula using it updates when the period setting changes; with no arguments,
    ''' nothing else could trigger its recalculation.
    ''' </summary>
    ReadOnly Property Volatile As Boolean Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Volatile
        Get
            Return True
        End Get
    End Property
End Class
''' <summary>
''' Counterpart of StartDate for the period end, which the other functions pass to GetFormulaEngine
''' as its second argument.
''' </summary>
Public Class EndDate
    Implements DevExpress.Spreadsheet.Functions.ICustomFunction

    ''' <summary>
    ''' Read on each evaluation, with no Try and no conversion beyond the implicit one to
    ''' ParameterValue.
    ''' </summary>
    Function Evaluate(parameters As System.Collections.Generic.IList(Of DevExpress.Spreadsheet.Functions.ParameterValue), context As DevExpress.Spreadsheet.Functions.EvaluationContext) As DevExpress.Spreadsheet.Functions.ParameterValue Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Evaluate
        Return Settings.HostingEnvironment.DateEnd
    End Function

    Function GetName(culture As System.Globalization.CultureInfo) As String Implements DevExpress.Spreadsheet.Functions.ICustomFunction.GetName
        Return Name
    End Function

    ReadOnly Property Name As String Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Name
        Get
            Return "EndDate"
        End Get
    End Property

    ''' <summary>
    ''' No parameters are declared.
    ''' </summary>
    ReadOnly Property Parameters As DevExpress.Spreadsheet.Functions.ParameterInfo() Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Parameters
        Get
            Return Nothing
        End Get
    End Property

    ReadOnly Property ReturnType As DevExpress.Spreadsheet.Functions.ParameterType Implements DevExpress.Spreadsheet.Functions.ICustomFunction.ReturnType
        Get
            Return DevExpress.Spreadsheet.Functions.ParameterType.Value
        End Get
    End Property

    ''' <summary>
    ''' Volatile, so the cell follows changes to the end-of-period setting.
    ''' </summary>
    ReadOnly Property Volatile As Boolean Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Volatile
        Get
            Return True
        End Get
    End Property
End Class
''' <summary>
''' Zero-argument function returning Settings.HostingEnvironment.CurrentDate. None of the functions
''' here pass this value to GetFormulaEngine; they use only the period start and end.
''' </summary>
Public Class CurrentDate
    Implements DevExpress.Spreadsheet.Functions.ICustomFunction

    ''' <summary>
    ''' Read on each evaluation with no error handling, like StartDate and EndDate.
    ''' </summary>
    Function Evaluate(parameters As System.Collections.Generic.IList(Of DevExpress.Spreadsheet.Functions.ParameterValue), context As DevExpress.Spreadsheet.Functions.EvaluationContext) As DevExpress.Spreadsheet.Functions.ParameterValue Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Evaluate
        Return Settings.HostingEnvironment.CurrentDate
    End Function

    Function GetName(culture As System.Globalization.CultureInfo) As String Implements DevExpress.Spreadsheet.Functions.ICustomFunction.GetName
        Return Name
    End Function

    ReadOnly Property Name As String Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Name
        Get
            Return "CurrentDate"
        End Get
    End Property

    ''' <summary>
    ''' No parameters are declared.
    ''' </summary>
    ReadOnly Property Parameters As DevExpress.Spreadsheet.Functions.ParameterInfo() Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Parameters
        Get
            Return Nothing
        End Get
    End Property

    ReadOnly Property ReturnType As DevExpress.Spreadsheet.Functions.ParameterType Implements DevExpress.Spreadsheet.Functions.ICustomFunction.ReturnType
        Get
            Return DevExpress.Spreadsheet.Functions.ParameterType.Value
        End Get
    End Property

    ''' <summary>
    ''' Volatile, so the cell reflects the setting each time the sheet recalculates.
    ''' </summary>
    ReadOnly Property Volatile As Boolean Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Volatile
        Get
            Return True
        End Get
    End Property
End Class

''' <summary>
''' Account-only function with no currency argument. Its optional arguments therefore start at index
''' 1, and it forwards to the engine's RemDbAn1.
''' </summary>
Public Class RemDbAn1
    Implements DevExpress.Spreadsheet.Functions.ICustomFunction

    Function Evaluate(parameters As System.Collections.Generic.IList(Of DevExpress.Spreadsheet.Functions.ParameterValue), context As DevExpress.Spreadsheet.Functions.EvaluationContext) As DevExpress.Spreadsheet.Functions.ParameterValue Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Evaluate
        ' Obtained outside the Try, so an exception here is not mapped to the invalid-value error.
        Dim fe = GetFormulaEngine(Settings.HostingEnvironment.DateBegin, Settings.HostingEnvironment.DateEnd)
        Try

            Dim sAC As String

            If parameters(0).IsNumeric Then
                sAC = parameters(0).NumericValue.ToString(System.Globalization.CultureInfo.InvariantCulture)
            Else
                sAC = parameters(0).TextValue
            End If

            ' With only the account, the one-argument overload is called.
            If parameters.Count > 1 Then
                ' The array is sized to the full argument count, and argument i goes to slot i -
                ' 1. Three arguments fill slots 0 and 1 and leave slot 2 Nothing.
                Dim filters(parameters.Count - 1) As Object
                For i As Integer = 1 To parameters.Count - 1
                    If parameters(i).IsNumeric Then
                        ' Index 1 is the only date position here, converted from a date serial
                        ' when numeric. A numeric argument at index 2 is passed as current-culture
                        ' text.
                        If i = 1 Then
                            filters(i - 1) = Date.FromOADate(parameters(i).NumericValue)
                        Else
                            filters(i - 1) = parameters(i).NumericValue.ToString
                        End If
                    Else
                        filters(i - 1) = parameters(i).TextValue
                    End If
                Next

                Return fe.RemDbAn1(sAC, filters)
            Else
                Return fe.RemDbAn1(sAC)
            End If

        Catch ex As Exception
            ' Any failure inside the Try shows in the cell as the invalid-value error.
            Return DevExpress.Spreadsheet.Functions.ParameterValue.ErrorInvalidValueInFunction
        End Try
    End Function

    Function GetName(culture As System.Globalization.CultureInfo) As String Implements DevExpress.Spreadsheet.Functions.ICustomFunction.GetName
        Return Name
    End Function

    ReadOnly Property Name As String Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Name
        Get
            Return "RemDbAn1"
        End Get
    End Property

    ''' <summary>
    ''' One required parameter and two optional ones, matching the single date position and the one
    ''' further filter in Evaluate.
    ''' </summary>
    ReadOnly Property Parameters As DevExpress.Spreadsheet.Functions.ParameterInfo() Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Parameters
        Get
            Return {
                New DevExpress.Spreadsheet.Functions.ParameterInfo(DevExpress.Spreadsheet.Functions.ParameterType.Value,
                                                                   DevExpress.Spreadsheet.Functions.ParameterAttributes.Required),
                New DevExpress.Spreadsheet.Functions.ParameterInfo(DevExpress.Spreadsheet.Functions.ParameterType.Value,
                                                                   DevExpress.Spreadsheet.Functions.ParameterAttributes.Optional),
                New DevExpress.Spreadsheet.Functions.ParameterInfo(DevExpress.Spreadsheet.Functions.ParameterType.Value,
                                                                   DevExpress.Spreadsheet.Functions.ParameterAttributes.Optional)}
        End Get
    End Property

    ReadOnly Property ReturnType As DevExpress.Spreadsheet.Functions.ParameterType Implements DevExpress.Spreadsheet.Functions.ICustomFunction.ReturnType
        Get
            Return DevExpress.Spreadsheet.Functions.ParameterType.Value
        End Get
    End Property

    ''' <summary>
    ''' Volatile because the result depends on the period in Settings as well as on the arguments.
    ''' </summary>
    ReadOnly Property Volatile As Boolean Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Volatile
        Get
            Return True
        End Get
    End Property
End Class
''' <summary>
''' Same argument layout as RemDbAn1: an account and up to two optional values. It forwards to the
''' engine's RemDbAn2.
''' </summary>
Public Class RemDbAn2
    Implements DevExpress.Spreadsheet.Functions.ICustomFunction

    Function Evaluate(parameters As System.Collections.Generic.IList(Of DevExpress.Spreadsheet.Functions.ParameterValue), context As DevExpress.Spreadsheet.Functions.EvaluationContext) As DevExpress.Spreadsheet.Functions.ParameterValue Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Evaluate
        ' Built before the Try from the current period bounds on every evaluation.
        Dim fe = GetFormulaEngine(Settings.HostingEnvironment.DateBegin, Settings.HostingEnvironment.DateEnd)
        Try

            Dim sAC As String

            If parameters(0).IsNumeric Then
                sAC = parameters(0).NumericValue.ToString(System.Globalization.CultureInfo.InvariantCulture)
            Else
                sAC = parameters(0).TextValue
            End If

            If parameters.Count > 1 Then
                ' Two arguments give a two-slot array, with argument 1 in slot 0 and slot 1 left
                ' Nothing.
                Dim filters(parameters.Count - 1) As Object
                For i As Integer = 1 To parameters.Count - 1
                    If parameters(i).IsNumeric Then
                        ' A date cell in the first optional position arrives as a serial number
                        ' and becomes a DateTime.
                        If i = 1 Then
                            filters(i - 1) = Date.FromOADate(parameters(i).NumericValue)
                        Else
                            filters(i - 1) = parameters(i).NumericValue.ToString
                        End If
                    Else
                        filters(i - 1) = parameters(i).TextValue
                    End If
                Next

                ' The filled array goes to the engine only when optional arguments were typed;
                ' otherwise the account-only overload below is used.
                Return fe.RemDbAn2(sAC, filters)
            Else
                Return fe.RemDbAn2(sAC)
            End If

        Catch ex As Exception
            ' Engine or conversion failures become the invalid-value error in the cell.
            Return DevExpress.Spreadsheet.Functions.ParameterValue.ErrorInvalidValueInFunction
        End Try
    End Function

    Function GetName(culture As System.Globalization.CultureInfo) As String Implements DevExpress.Spreadsheet.Functions.ICustomFunction.GetName
        Return Name
    End Function

    ReadOnly Property Name As String Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Name
        Get
            Return "RemDbAn2"
        End Get
    End Property

    ''' <summary>
    ''' One required and two optional value parameters, the same shape as RemDbAn1.
    ''' </summary>
    ReadOnly Property Parameters As DevExpress.Spreadsheet.Functions.ParameterInfo() Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Parameters
        Get
            Return {
                New DevExpress.Spreadsheet.Functions.ParameterInfo(DevExpress.Spreadsheet.Functions.ParameterType.Value,
                                                                   DevExpress.Spreadsheet.Functions.ParameterAttributes.Required),
                New DevExpress.Spreadsheet.Functions.ParameterInfo(DevExpress.Spreadsheet.Functions.ParameterType.Value,
                                                                   DevExpress.Spreadsheet.Functions.ParameterAttributes.Optional),
                New DevExpress.Spreadsheet.Functions.ParameterInfo(DevExpress.Spreadsheet.Functions.ParameterType.Value,
                                                                   DevExpress.Spreadsheet.Functions.ParameterAttributes.Optional)}
        End Get
    End Property

    ReadOnly Property ReturnType As DevExpress.Spreadsheet.Functions.ParameterType Implements DevExpress.Spreadsheet.Functions.ICustomFunction.ReturnType
        Get
            Return DevExpress.Spreadsheet.Functions.ParameterType.Value
        End Get
    End Property

    ''' <summary>
    ''' Recomputed on every recalculation, since the period comes from Settings rather than from an
    ''' argument.
    ''' </summary>
    ReadOnly Property Volatile As Boolean Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Volatile
        Get
            Return True
        End Get
    End Property
End Class
''' <summary>
''' Same layout as RemDbAn1: an account and up to two optional values. It forwards to the engine's
''' RemCrAn1.
''' </summary>
Public Class RemCrAn1
    Implements DevExpress.Spreadsheet.Functions.ICustomFunction

    Function Evaluate(parameters As System.Collections.Generic.IList(Of DevExpress.Spreadsheet.Functions.ParameterValue), context As DevExpress.Spreadsheet.Functions.EvaluationContext) As DevExpress.Spreadsheet.Functions.ParameterValue Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Evaluate
        ' Each evaluation builds the engine from the current period, outside the error handling
        ' below.
        Dim fe = GetFormulaEngine(Settings.HostingEnvironment.DateBegin, Settings.HostingEnvironment.DateEnd)
        Try

            Dim sAC As String

            If parameters(0).IsNumeric Then
                sAC = parameters(0).NumericValue.ToString(System.Globalization.CultureInfo.InvariantCulture)
            Else
                sAC = parameters(0).TextValue
            End If

            ' Filters are built only when an optional argument is present.
            If parameters.Count > 1 Then
                Dim filters(parameters.Count - 1) As Object
                For i As Integer = 1 To parameters.Count - 1
                    If parameters(i).IsNumeric Then
                        ' A numeric first optional argument is treated as a date serial. A date
                        ' typed as quoted text stays a String, so the engine may receive either
                        ' type in slot 0.
                        If i = 1 Then
                            filters(i - 1) = Date.FromOADate(parameters(i).NumericValue)
                        Else
                            filters(i - 1) = parameters(i).NumericValue.ToString
                        End If
                    Else
                        filters(i - 1) = parameters(i).TextValue
                    End If
                Next

                ' Slot i - 1 mapping leaves the last array slot Nothing whenever any optional
                ' argument is passed.
                Return fe.RemCrAn1(sAC, filters)
            Else
                Return fe.RemCrAn1(sAC)
            End If

        Catch ex As Exception
            ' Failures inside the Try are reported as the invalid-value error.
            Return DevExpress.Spreadsheet.Functions.ParameterValue.ErrorInvalidValueInFunction
        End Try
    End Function

    Function GetName(culture As System.Globalization.CultureInfo) As String Implements DevExpress.Spreadsheet.Functions.ICustomFunction.GetName
        Return Name
    End Function

    ReadOnly Property Name As String Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Name
        Get
            Return "RemCrAn1"
        End Get
    End Property

    ''' <summary>
    ''' Declares the same three-parameter shape as the other account-only functions.
    ''' </summary>
    ReadOnly Property Parameters As DevExpress.Spreadsheet.Functions.ParameterInfo() Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Parameters
        Get
            Return {
                New DevExpress.Spreadsheet.Functions.ParameterInfo(DevExpress.Spreadsheet.Functions.ParameterType.Value,
                                                                   DevExpress.Spreadsheet.Functions.ParameterAttributes.Required),
                New DevExpress.Spreadsheet.Functions.ParameterInfo(DevExpress.Spreadsheet.Functions.ParameterType.Value,
                                                                   DevExpress.Spreadsheet.Functions.ParameterAttributes.Optional),
                New DevExpress.Spreadsheet.Functions.ParameterInfo(DevExpress.Spreadsheet.Functions.ParameterType.Value,
                                                                   DevExpress.Spreadsheet.Functions.ParameterAttributes.Optional)}
        End Get
    End Property

    ReadOnly Property ReturnType As DevExpress.Spreadsheet.Functions.ParameterType Implements DevExpress.Spreadsheet.Functions.ICustomFunction.ReturnType
        Get
            Return DevExpress.Spreadsheet.Functions.ParameterType.Value
        End Get
    End Property

    ''' <summary>
    ''' Volatile, for the same reason as the other engine-backed functions.
    ''' </summary>
    ReadOnly Property Volatile As Boolean Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Volatile
        Get
            Return True
        End Get
    End Property
End Class

''' <summary>
''' Same layout as RemDbAn1: an account and up to two optional values. It forwards to the engine's
''' RemCrAn2.
''' </summary>
Public Class RemCrAn2
    Implements DevExpress.Spreadsheet.Functions.ICustomFunction

    Function Evaluate(parameters As System.Collections.Generic.IList(Of DevExpress.Spreadsheet.Functions.ParameterValue), context As DevExpress.Spreadsheet.Functions.EvaluationContext) As DevExpress.Spreadsheet.Functions.ParameterValue Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Evaluate
        ' Obtained outside the Try, so its failures are not converted to a cell error.
        Dim fe = GetFormulaEngine(Settings.HostingEnvironment.DateBegin, Settings.HostingEnvironment.DateEnd)
        Try

            Dim sAC As String

            If parameters(0).IsNumeric Then
                sAC = parameters(0).NumericValue.ToString(System.Globalization.CultureInfo.InvariantCulture)
            Else
                sAC = parameters(0).TextValue
            End If

            ' With only the account, no filter array is built and the one-argument overload is
            ' used.
            If parameters.Count > 1 Then
                Dim filters(parameters.Count - 1) As Object
                For i As Integer = 1 To parameters.Count - 1
                    If parameters(i).IsNumeric Then
                        ' The first optional argument is the date position; a numeric second
                        ' optional argument is turned into current-culture text.
                        If i = 1 Then
                            filters(i - 1) = Date.FromOADate(parameters(i).NumericValue)
                        Else
                            filters(i - 1) = parameters(i).NumericValue.ToString
                        End If
                    Else
                        filters(i - 1) = parameters(i).TextValue
                    End If
                Next

                ' Three arguments give a three-slot array with slots 0 and 1 filled and slot 2
                ' left Nothing.
                Return fe.RemCrAn2(sAC, filters)
            Else
                Return fe.RemCrAn2(sAC)
            End If

        Catch ex As Exception
            ' Any exception in the conversion or engine call becomes the invalid-value error.
            Return DevExpress.Spreadsheet.Functions.ParameterValue.ErrorInvalidValueInFunction
        End Try
    End Function

    Function GetName(culture As System.Globalization.CultureInfo) As String Implements DevExpress.Spreadsheet.Functions.ICustomFunction.GetName
        Return Name
    End Function

    ReadOnly Property Name As String Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Name
        Get
            Return "RemCrAn2"
        End Get
    End Property

    ''' <summary>
    ''' One required and two optional parameters.
    ''' </summary>
    ReadOnly Property Parameters As DevExpress.Spreadsheet.Functions.ParameterInfo() Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Parameters
        Get
            Return {
                New DevExpress.Spreadsheet.Functions.ParameterInfo(DevExpress.Spreadsheet.Functions.ParameterType.Value,
                                                                   DevExpress.Spreadsheet.Functions.ParameterAttributes.Required),
                New DevExpress.Spreadsheet.Functions.ParameterInfo(DevExpress.Spreadsheet.Functions.ParameterType.Value,
                                                                   DevExpress.Spreadsheet.Functions.ParameterAttributes.Optional),
                New DevExpress.Spreadsheet.Functions.ParameterInfo(DevExpress.Spreadsheet.Functions.ParameterType.Value,
                                                                   DevExpress.Spreadsheet.Functions.ParameterAttributes.Optional)}
        End Get
    End Property

    ReadOnly Property ReturnType As DevExpress.Spreadsheet.Functions.ParameterType Implements DevExpress.Spreadsheet.Functions.ICustomFunction.ReturnType
        Get
            Return DevExpress.Spreadsheet.Functions.ParameterType.Value
        End Get
    End Property

    ''' <summary>
    ''' Recomputed on every recalculation, as the period is read from Settings.
    ''' </summary>
    ReadOnly Property Volatile As Boolean Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Volatile
        Get
            Return True
        End Get
    End Property
End Class
''' <summary>
''' Takes an account and a currency like CurTurnCr, but has only one optional argument, and forwards
''' to the engine's CurRemDbAn1.
''' </summary>
Public Class CurRemDbAn1
    Implements DevExpress.Spreadsheet.Functions.ICustomFunction

    Function Evaluate(parameters As System.Collections.Generic.IList(Of DevExpress.Spreadsheet.Functions.ParameterValue), context As DevExpress.Spreadsheet.Functions.EvaluationContext) As DevExpress.Spreadsheet.Functions.ParameterValue Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Evaluate
        ' Obtained before the Try, so an exception here is not turned into the invalid-value
        ' error.
        Dim fe = GetFormulaEngine(Settings.HostingEnvironment.DateBegin, Settings.HostingEnvironment.DateEnd)
        Try

            Dim sAC As String

            If parameters(0).IsNumeric Then
                sAC = parameters(0).NumericValue.ToString(System.Globalization.CultureInfo.InvariantCulture)
            Else
                sAC = parameters(0).TextValue
            End If

            Dim sCur As String
            ' As in CurTurnCr, a numeric currency is formatted with the current culture, unlike
            ' the account.
            If parameters(1).IsNumeric Then
                sCur = parameters(1).NumericValue.ToString
            Else
                sCur = parameters(1).TextValue
            End If

            ' With just account and currency, the two-argument overload is called.
            If parameters.Count > 2 Then
                ' With the three declared arguments the array has three slots. Argument 2 fills
                ' slot 1, while slots 0 and 2 stay Nothing.
                Dim filters(parameters.Count - 1) As Object
                For i As Integer = 2 To parameters.Count - 1
                    If parameters(i).IsNumeric Then
                        ' Index 2 is the only date position. A numeric value at a higher index,
                        ' beyond the declared parameters, would be passed as text.
                        If i = 2 Then
                            filters(i - 1) = Date.FromOADate(parameters(i).NumericValue)
                        Else
                            filters(i - 1) = parameters(i).NumericValue.ToString
                        End If
                    Else
                        filters(i - 1) = parameters(i).TextValue
                    End If
                Next

                ' The filter array goes to the engine together with the converted account and
                ' currency.
                Return fe.CurRemDbAn1(sAC, sCur, filters)
            Else
                Return fe.CurRemDbAn1(sAC, sCur)
            End If

        Catch ex As Exception
            ' Errors inside the Try surface as the invalid-value error in the cell.
            Return DevExpress.Spreadsheet.Functions.ParameterValue.ErrorInvalidValueInFunction
        End Try
    End Function

    Function GetName(culture As System.Globalization.CultureInfo) As String Implements DevExpress.Spreadsheet.Functions.ICustomFunction.GetName
        Return Name
    End Function

    ReadOnly Property Name As String Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Name
        Get
            Return "CurRemDbAn1"
        End Get
    End Property

    ''' <summary>
    ''' Account and currency are required, followed by one optional value that fills the single date
    ''' position in Evaluate.
    ''' </summary>
    ReadOnly Property Parameters As DevExpress.Spreadsheet.Functions.ParameterInfo() Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Parameters
        Get
            Return {
                New DevExpress.Spreadsheet.Functions.ParameterInfo(DevExpress.Spreadsheet.Functions.ParameterType.Value,
                                                                   DevExpress.Spreadsheet.Functions.ParameterAttributes.Required),
                New DevExpress.Spreadsheet.Functions.ParameterInfo(DevExpress.Spreadsheet.Functions.ParameterType.Value,
                                                                   DevExpress.Spreadsheet.Functions.ParameterAttributes.Required),
                New DevExpress.Spreadsheet.Functions.ParameterInfo(DevExpress.Spreadsheet.Functions.ParameterType.Value,
                                                                   DevExpress.Spreadsheet.Functions.ParameterAttributes.Optional)}
        End Get
    End Property

    ReadOnly Property ReturnType As DevExpress.Spreadsheet.Functions.ParameterType Implements DevExpress.Spreadsheet.Functions.ICustomFunction.ReturnType
        Get
            Return DevExpress.Spreadsheet.Functions.ParameterType.Value
        End Get
    End Property

    ''' <summary>
    ''' Volatile because the result depends on the period in Settings, not only on the cell
    ''' arguments.
    ''' </summary>
    ReadOnly Property Volatile As Boolean Implements DevExpress.Spreadsheet.Functions.ICustomFunction.Volatile
        Get
            Return True
        End Get
    End Property
End Class

End Namespace
