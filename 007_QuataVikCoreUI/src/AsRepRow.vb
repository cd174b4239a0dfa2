' Models one report row and its cells, with display styling held in string-keyed dictionaries.
' Each styled property reads or writes a named entry in its owner's StyleCollection, so an object
' carries only the styles that were set, and getters fall back to a default when the key is
' absent. A cell turns its raw value into display text according to its ValueStyle, and formatting
' a number also changes the cell's alignment. A row holds a list of cells, reports a height chosen
' by its row style, and searches its cells with a regular expression.
Imports System.Windows
Imports System.Windows.Media

''' <summary>
''' A single report cell: a raw value, a width, a value style that controls how the value is shown,
''' and optional styling stored in StyleCollection.
''' </summary>
Public Class AsRepRowCell
    Public Property Name As String
    ''' <summary>
    ''' Raw cell value; ValueToString and AsRepRow.FindText call ToString on it, so it must be set
    ''' before either runs.
    ''' </summary>
    Public Property sValue As Object
    Public Property WidthD As Double
    Public Property XlsxFormatString As String
    ''' <summary>
    ''' Backing store for every dictionary-based style property below; both constructors create it,
    ''' and a key exists only after its property has been set.
    ''' </summary>
    Public StyleCollection As Dictionary(Of String, Object)
    ''' <summary>
    ''' When no colour has been set, the getter returns Nothing, which converts to the default Color
    ''' value.
    ''' </summary>
    Public Property BackGround As Color
        Get
            ' The key is "BackgroundColor", not the property name, so code that reads
            ' StyleCollection directly must use this spelling.
            If StyleCollection.ContainsKey("BackgroundColor") Then
                Return StyleCollection.Item("BackgroundColor")
            End If
            Return Nothing
        End Get
        Set(value As Color)
            If StyleCollection.ContainsKey("BackgroundColor") Then
                StyleCollection("BackgroundColor") = value
            Else
                StyleCollection.Add("BackgroundColor", value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Builds display text from sValue, choosing the format by ValueStyle and falling back to plain
    ''' ToString whenever the value does not fit that style.
    ''' </summary>
    Public ReadOnly Property ValueToString As String
        Get
            Select Case ValueStyle
                Case AsRepColStyle.BooleanStyle
                    ' Only these five string forms count as booleans; CBool makes "0" False and
                    ' "1", "-1" and "True" True, so a value of 1 shows Resources.Yes, while
                    ' something like "yes" is returned unchanged.
                    If sValue.ToString = "0" OrElse sValue.ToString = "1" OrElse sValue.ToString = "-1" OrElse sValue.ToString = "True" OrElse sValue.ToString = "False" Then
                        If CBool(sValue) Then
                            Return Resources.Yes
                        Else
                            Return Resources.No

                        End If
                    Else
                        Return sValue.ToString
                    End If
                Case AsRepColStyle.DateStyle
                    ' IsDate accepts a Date value or a string that parses as one, so both kinds
                    ' are reformatted here.
                    If IsDate(sValue) Then
                        Return CDate(sValue).FormatDDMMYY
                    Else
                        Return sValue.ToString
                    End If
                Case AsRepColStyle.CurrencyStyle, AsRepColStyle.NumericStyle
                    If IsNumeric(sValue) Then
                        ' Reading the text right-aligns the cell as a side effect, so a numeric
                        ' cell's Alignment depends on whether ValueToString has been read yet.
                        Alignment = TextAlignment.Right
                        ' For example, "12.5" passes IsNumeric, becomes decimal 12.5 and is
                        ' formatted with CurrencyLen and CurrencyPrecision, both 0 unless set.
                        Return CDec(sValue).CurrencyFormat(CurrencyLen, CurrencyPrecision)
                    Else
                        Return sValue.ToString
                    End If
                Case Else
                    Return sValue.ToString
            End Select
        End Get

    End Property
    Public Property ForeGround As Color
        Get
            If StyleCollection.ContainsKey("ForeGroundColor") Then
                Return StyleCollection.Item("ForeGroundColor")
            End If
            Return Nothing
        End Get
        Set(value As Color)
            If StyleCollection.ContainsKey("ForeGroundColor") Then
                StyleCollection("ForeGroundColor") = value
            Else
                StyleCollection.Add("ForeGroundColor", value)
            End If
        End Set
    End Property


    Public Property UserBackGround As Color
        Get
            If StyleCollection.ContainsKey("UserBackGround") Then
                Return StyleCollection.Item("UserBackGround")
            End If
            Return Nothing
        End Get
        Set(value As Color)
            If StyleCollection.ContainsKey("UserBackGround") Then
                StyleCollection("UserBackGround") = value
            Else
                StyleCollection.Add("UserBackGround", value)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Length passed to CurrencyFormat for numeric and currency cells; 0 when it has never been
    ''' set.
    ''' </summary>
    Public Property CurrencyLen As Short
        Get
            If StyleCollection.ContainsKey("CurrencyLen") Then
                Return StyleCollection.Item("CurrencyLen")
            End If
            Return 0
        End Get
        Set(value As Short)
            If StyleCollection.ContainsKey("CurrencyLen") Then
                StyleCollection("CurrencyLen") = value
            Else
                StyleCollection.Add("CurrencyLen", value)
            End If
        End Set
    End Property
    Public Property CurrencyPrecision As Short
        Get
            If StyleCollection.ContainsKey("CurrencyPrecision") Then
                Return StyleCollection.Item("CurrencyPrecision")
            End If
            Return 0
        End Get
        Set(value As Short)
            If StyleCollection.ContainsKey("CurrencyPrecision") Then
                StyleCollection("CurrencyPrecision") = value
            Else
                StyleCollection.Add("CurrencyPrecision", value)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Defaults to Left when no alignment has been stored, which includes numeric cells whose text
    ''' has not yet been formatted.
    ''' </summary>
    Public Property Alignment As TextAlignment
        Get
            If StyleCollection.ContainsKey("Alignment") Then
                Return StyleCollection.Item("Alignment")
            End If
            Return TextAlignment.Left
        End Get
        Set(value As TextAlignment)
            If StyleCollection.ContainsKey("Alignment") Then
                StyleCollection("Alignment") = value
            Else
                StyleCollection.Add("Alignment", value)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Typed as a row style even though it describes a cell; defaults to CaptionRow.
    ''' </summary>
    Public Property CellType As AsRepRowStyle = AsRepRowStyle.CaptionRow
    Public Property ValueStyle As AsRepColStyle = AsRepColStyle.TextStyle

    ''' <summary>
    ''' Returns Nothing when unset, which an Integer reads as 0, so 0 means no explicit size.
    ''' </summary>
    Public Property FontSize As Integer
        Get
            If StyleCollection.ContainsKey("FontSize") Then
                Return StyleCollection.Item("FontSize")
            End If
            Return Nothing
        End Get
        Set(value As Integer)
            If StyleCollection.ContainsKey("FontSize") Then
                StyleCollection("FontSize") = value
            Else
                StyleCollection.Add("FontSize", value)
            End If
        End Set
    End Property
    Public Property FontStyle As FontStyle
        Get
            If StyleCollection.ContainsKey("FontStyle") Then
                Return StyleCollection.Item("FontStyle")
            End If
            Return Nothing
        End Get
        Set(value As FontStyle)
            If StyleCollection.ContainsKey("FontStyle") Then
                StyleCollection("FontStyle") = value
            Else
                StyleCollection.Add("FontStyle", value)
            End If
        End Set
    End Property
    Public Property FontWeight As FontWeight
        Get
            If StyleCollection.ContainsKey("FontWeight") Then
                Return StyleCollection.Item("FontWeight")
            End If
            Return Nothing
        End Get
        Set(value As FontWeight)
            If StyleCollection.ContainsKey("FontWeight") Then
                StyleCollection("FontWeight") = value
            Else
                StyleCollection.Add("FontWeight", value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' TryCast makes the getter return Nothing if the stored value under "Borders" is not this
    ''' collection type.
    ''' </summary>
    Public Property Borders As System.Collections.ObjectModel.ObservableCollection(Of BorderType)
        Get
            If StyleCollection.ContainsKey("Borders") Then
                Return TryCast(StyleCollection.Item("Borders"), System.Collections.ObjectModel.ObservableCollection(Of BorderType))
            End If
            Return Nothing
        End Get
        Set(value As System.Collections.ObjectModel.ObservableCollection(Of BorderType))
            If StyleCollection.ContainsKey("Borders") Then
                StyleCollection("Borders") = value
            Else
                StyleCollection.Add("Borders", value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Number of columns the cell covers; defaults to one.
    ''' </summary>
    Public Property ColumnSpan As Integer = 1
    ''' <summary>
    ''' The dictionary must be created before Borders is assigned, because the Borders setter writes
    ''' into it and would otherwise fail on Nothing.
    ''' </summary>
    Public Sub New()
        StyleCollection = New Dictionary(Of String, Object)
        Borders = New System.Collections.ObjectModel.ObservableCollection(Of BorderType)
    End Sub
    ''' <summary>
    ''' Stores Text as the raw value, so ValueToString returns it as is for text-style cells.
    ''' </summary>
    Public Sub New(Text As String, Width As Double)
        StyleCollection = New Dictionary(Of String, Object)
        Me.sValue = Text
        Me.WidthD = Width
        Borders = New System.Collections.ObjectModel.ObservableCollection(Of BorderType)
    End Sub

End Class

''' <summary>
''' One report row: its type and style, its cells, optional row text and hidden data, and row-level
''' font styling kept in its own dictionary.
''' </summary>
Public Class AsRepRow
    Public Property RowType As AsRepRowType
    Public Property BlockName As String
    Public Property AllBorders As Boolean
    ''' <summary>
    ''' The default StringRow is replaced by the constructor, whose rStyle argument defaults to
    ''' TableRow.
    ''' </summary>
    Public Property RowStyle As AsRepRowStyle = AsRepRowStyle.StringRow
    ''' <summary>
    ''' Not created by the constructor; callers must assign a list before FindText runs.
    ''' </summary>
    Public Property RowCells As List(Of AsRepRowCell)
    Public Property RowText As String
    ''' <summary>
    ''' Row-level style store, separate from each cell's StyleCollection; only the three font
    ''' properties below use it.
    ''' </summary>
    Public StyleCollection As Dictionary(Of String, Object)
    Public Property HiddenData As Object
    Public Property Rendered As Boolean
    Public Property FontSize As Integer
        Get
            If StyleCollection.ContainsKey("FontSize") Then
                Return StyleCollection.Item("FontSize")
            End If
            Return Nothing
        End Get
        Set(value As Integer)
            If StyleCollection.ContainsKey("FontSize") Then
                StyleCollection("FontSize") = value
            Else
                StyleCollection.Add("FontSize", value)
            End If
        End Set
    End Property
    Public Property FontStyle As FontStyle
        Get
            If StyleCollection.ContainsKey("FontStyle") Then
                Return StyleCollection.Item("FontStyle")
            End If
            Return Nothing
        End Get
        Set(value As FontStyle)
            If StyleCollection.ContainsKey("FontStyle") Then
                StyleCollection("FontStyle") = value
            Else
                StyleCollection.Add("FontStyle", value)
            End If
        End Set
    End Property
    Public Property FontWeight As FontWeight
        Get
            If StyleCollection.ContainsKey("FontWeight") Then
                Return StyleCollection.Item("FontWeight")
            End If
            Return Nothing
        End Get
        Set(value As FontWeight)
            If StyleCollection.ContainsKey("FontWeight") Then
                StyleCollection("FontWeight") = value
            Else
                StyleCollection.Add("FontWeight", value)
            End If
        End Set
    End Property
    Public Property IsTableCaption As Boolean
    ''' <summary>
    ''' Creates the style dictionary first so the font properties can be used right away; AllBorders
    ''' defaults to True.
    ''' </summary>
    Public Sub New(Type As AsRepRowType, Optional rStyle As AsRepRowStyle = AsRepRowStyle.TableRow, Optional ShowAllBorders As Boolean = True)
        StyleCollection = New Dictionary(Of String, Object)
        RowType = Type
        RowStyle = rStyle
        AllBorders = ShowAllBorders
    End Sub
    ''' <summary>
    ''' CaptionRow rows are 30 high; every other style, including unlisted ones, gets 20.
    ''' </summary>
    Public Function GetHeight() As Double
        Select Case RowStyle
            Case AsRepRowStyle.CaptionRow
                Return 30
            Case AsRepRowStyle.SubCaptionRow
                Return 20
            Case AsRepRowStyle.StringRow
                Return 20
            Case AsRepRowStyle.TableCaption
                Return 20
            Case AsRepRowStyle.TableColumnsHeader
                Return 20
            Case AsRepRowStyle.TableRow
                Return 20
            Case Else
                Return 20
        End Select
    End Function
    ''' <summary>
    ''' Returns the index of the first cell whose raw value or, for non-text cells, formatted text
    ''' matches Pattern, or -1 when none does.
    ''' </summary>
    Public Function FindText(Pattern As String, Ignorecase As Boolean) As Integer
        ' An empty pattern would match every cell, so it and Nothing return -1 straight away.
        If IsNothing(Pattern) OrElse Pattern = "" Then
            Return -1
        End If
        For I As Integer = 0 To RowCells.Count - 1
            ' Pattern is used as a regular expression, so characters such as "." or "(" carry
            ' regex meaning, and an invalid pattern throws ArgumentException.
            If System.Text.RegularExpressions.Regex.Matches(RowCells.Item(I).sValue.ToString, Pattern, If(Ignorecase, System.Text.RegularExpressions.RegexOptions.IgnoreCase, System.Text.RegularExpressions.RegexOptions.None)).Count > 0 Then
                Return I
            End If
            ' Non-text cells are also matched on their shown text, so a search can hit a formatted
            ' date or number whose raw value reads differently; this read can right-align numeric
            ' cells.
            If RowCells.Item(I).ValueStyle <> AsRepColStyle.TextStyle Then
                If System.Text.RegularExpressions.Regex.Matches(RowCells.Item(I).ValueToString, Pattern, If(Ignorecase, System.Text.RegularExpressions.RegexOptions.IgnoreCase, System.Text.RegularExpressions.RegexOptions.None)).Count > 0 Then
                    Return I
                End If
            End If

        Next
        ' Reached when no cell matched or the row has no cells.
        Return -1
    End Function

End Class
