' Describes the layout of a report table as a table name plus a list of column descriptions. Each
' column keeps its caption, width and Excel number format as ordinary auto-properties. Every other
' display setting lives in the shared StyleCollection dictionary, keyed by the property's own
' name. The typed properties are thin wrappers: a getter reads the entry or falls back to a
' default, and a setter replaces or adds the entry. As a result the dictionary holds only settings
' that were explicitly assigned, and ContainsKey tells an unset style apart from one set to its
' default value.
Imports System.Windows

''' <summary>
''' AsRepTableDef - describes structure of report table
''' </summary>
Public Class AsRepTableDef

    Public Property TableName As String
    ''' <summary>
    ''' The class does not initialize this list, so it stays Nothing until a caller assigns one.
    ''' </summary>
    Public Property ColumnDefinitions As List(Of AsRepColumn)

End Class

''' <summary>
''' AsRepColumn - decribes report column width and other settings
''' </summary>
Public Class AsRepColumn
    ''' <summary>
    ''' Backing store for every style property below, keyed by the exact property name, so a getter
    ''' and setter must use the same key string to round-trip. Only setters (or code writing the
    ''' dictionary directly) add entries; getters never do, so reading a property does not mark it
    ''' as set. Getters convert the stored Object back to the property type, so anything written
    ''' here directly must be convertible to that type.
    ''' </summary>
    Public StyleCollection As New Dictionary(Of String, Object)

    Public Property Caption As String
    ''' <summary>
    ''' Stays 0 unless one of the width constructors or a caller sets it;
    ''' EnumerateErrorsReportViewer passes 40 for its number column and 640 for its message column.
    ''' </summary>
    Public Property WidthD As Double

    ''' <summary>
    ''' An unset alignment reads as Left, yet assigning Left still creates the entry, so the two
    ''' cases differ only in StyleCollection.
    ''' </summary>
    Public Property DataAlignment As TextAlignment
        Get
            If StyleCollection.ContainsKey("DataAlignment") Then
                Return StyleCollection("DataAlignment")
            End If
            Return TextAlignment.Left
        End Get
        Set(value As TextAlignment)
            If StyleCollection.ContainsKey("DataAlignment") Then
                StyleCollection("DataAlignment") = value
            Else
                StyleCollection.Add("DataAlignment", value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Uses the same pattern and Left fallback as DataAlignment under its own key, so caption and
    ''' data alignment are independent.
    ''' </summary>
    Public Property CaptionAlignment As TextAlignment
        Get
            If StyleCollection.ContainsKey("CaptionAlignment") Then
                Return StyleCollection("CaptionAlignment")
            End If
            Return TextAlignment.Left
        End Get
        Set(value As TextAlignment)
            If StyleCollection.ContainsKey("CaptionAlignment") Then
                StyleCollection("CaptionAlignment") = value
            Else
                StyleCollection.Add("CaptionAlignment", value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Plain property outside StyleCollection, so it never appears among the dictionary's entries.
    ''' </summary>
    Public Property XlsxFormatString As String 'possible values in http://msdn.microsoft.com/en-us/library/af6s5c8w.aspx
    ''' <summary>
    ''' Reads 0 when unset; a stored 0 gives the same value, and only ContainsKey distinguishes the
    ''' two.
    ''' </summary>
    Public Property DataFontSize As Integer
        Get
            If StyleCollection.ContainsKey("DataFontSize") Then
                Return StyleCollection("DataFontSize")
            Else
                Return 0
            End If
        End Get
        Set(value As Integer)
            If StyleCollection.ContainsKey("DataFontSize") Then
                StyleCollection("DataFontSize") = value
            Else
                StyleCollection.Add("DataFontSize", value)
            End If
        End Set
    End Property

    Public Property CaptionFontSize As Integer
        Get
            If StyleCollection.ContainsKey("CaptionFontSize") Then
                Return StyleCollection("CaptionFontSize")
            Else
                Return 0
            End If
        End Get
        Set(value As Integer)
            If StyleCollection.ContainsKey("CaptionFontSize") Then
                StyleCollection("CaptionFontSize") = value
            Else
                StyleCollection.Add("CaptionFontSize", value)
            End If

        End Set
    End Property

    ''' <summary>
    ''' Returning Nothing from a structure-typed getter yields the structure's default value, not a
    ''' null reference; the same holds for the FontWeight, Short and Color properties below.
    ''' </summary>
    Public Property DataFontStyle As FontStyle
        Get
            If StyleCollection.ContainsKey("DataFontStyle") Then
                Return StyleCollection("DataFontStyle")
            Else
                Return Nothing
            End If
        End Get
        Set(value As FontStyle)
            If StyleCollection.ContainsKey("DataFontStyle") Then
                StyleCollection("DataFontStyle") = value
            Else
                StyleCollection.Add("DataFontStyle", value)
            End If

        End Set
    End Property

    Public Property CaptionFontStyle As FontStyle
        Get
            If StyleCollection.ContainsKey("CaptionFontStyle") Then
                Return StyleCollection("CaptionFontStyle")
            Else
                Return Nothing
            End If
        End Get
        Set(value As FontStyle)
            If StyleCollection.ContainsKey("CaptionFontStyle") Then
                StyleCollection("CaptionFontStyle") = value
            Else
                StyleCollection.Add("CaptionFontStyle", value)
            End If

        End Set
    End Property

    Public Property DataFontWeight As FontWeight
        Get
            If StyleCollection.ContainsKey("DataFontWeight") Then
                Return StyleCollection("DataFontWeight")
            Else
                Return Nothing
            End If
        End Get
        Set(value As FontWeight)
            If StyleCollection.ContainsKey("DataFontWeight") Then
                StyleCollection("DataFontWeight") = value
            Else
                StyleCollection.Add("DataFontWeight", value)
            End If
        End Set
    End Property

    Public Property CaptionFontWeight As FontWeight
        Get
            If StyleCollection.ContainsKey("CaptionFontWeight") Then
                Return StyleCollection("CaptionFontWeight")
            Else
                Return Nothing
            End If
        End Get
        Set(value As FontWeight)
            If StyleCollection.ContainsKey("CaptionFontWeight") Then
                StyleCollection("CaptionFontWeight") = value
            Else
                StyleCollection.Add("CaptionFontWeight", value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' When unset this reads 0, because Nothing converts to 0 for Short; CurrencyPrecision behaves
    ''' the same way.
    ''' </summary>
    Public Property CurrencyLen As Short
        Get
            If StyleCollection.ContainsKey("CurrencyLen") Then
                Return StyleCollection("CurrencyLen")
            Else
                Return Nothing
            End If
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
                Return StyleCollection("CurrencyPrecision")
            Else
                Return Nothing
            End If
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
    ''' The dictionary keeps a reference to the caller's collection, so later changes to that
    ''' collection show through this property. TryCast makes the getter return Nothing rather than
    ''' throw if some other object was stored under this key.
    ''' </summary>
    Public Property DataBorders As ObjectModel.ObservableCollection(Of BorderType)
        Get
            If StyleCollection.ContainsKey("DataBorders") Then
                Return TryCast(StyleCollection("DataBorders"), ObjectModel.ObservableCollection(Of BorderType))
            Else
                Return Nothing
            End If
        End Get
        Set(value As ObjectModel.ObservableCollection(Of BorderType))
            If StyleCollection.ContainsKey("DataBorders") Then
                StyleCollection("DataBorders") = value
            Else
                StyleCollection.Add("DataBorders", value)
            End If
        End Set
    End Property

    Public Property CaptionBorders As ObjectModel.ObservableCollection(Of BorderType)
        Get
            If StyleCollection.ContainsKey("CaptionBorders") Then
                Return TryCast(StyleCollection("CaptionBorders"), ObjectModel.ObservableCollection(Of BorderType))
            Else
                Return Nothing
            End If
        End Get
        Set(value As ObjectModel.ObservableCollection(Of BorderType))
            If StyleCollection.ContainsKey("CaptionBorders") Then
                StyleCollection("CaptionBorders") = value
            Else
                StyleCollection.Add("CaptionBorders", value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Unlike the other style getters, the fallback here is the named member TextStyle rather than
    ''' the type's default value.
    ''' </summary>
    Public Property ValuesStyle As AsRepColStyle
        Get
            If StyleCollection.ContainsKey("ValuesStyle") Then
                Return StyleCollection("ValuesStyle")
            Else
                'Если ValuesStyle не задан, то по умолчанию EvenOddStyle влияет как на значения так и на заголовки столбцов 
                Return AsRepColStyle.TextStyle
            End If
        End Get
        Set(value As AsRepColStyle)
            If StyleCollection.ContainsKey("ValuesStyle") Then
                StyleCollection("ValuesStyle") = value
            Else
                StyleCollection.Add("ValuesStyle", value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' When unset this reads as a Color with all four channels zero, the same value as an
    ''' explicitly assigned default Color; use StyleCollection.ContainsKey to tell them apart. The
    ''' other three color properties follow the same rule.
    ''' </summary>
    Public Property DataBackgroundColor As Windows.Media.Color
        Get
            If StyleCollection.ContainsKey("DataBackgroundColor") Then
                Return StyleCollection("DataBackgroundColor")
            Else
                Return Nothing
            End If
        End Get
        Set(value As Windows.Media.Color)
            If StyleCollection.ContainsKey("DataBackgroundColor") Then
                StyleCollection("DataBackgroundColor") = value
            Else
                StyleCollection.Add("DataBackgroundColor", value)
            End If
        End Set
    End Property

    Public Property DataForegroundColor As Windows.Media.Color
        Get
            If StyleCollection.ContainsKey("DataForegroundColor") Then
                Return StyleCollection("DataForegroundColor")
            Else
                Return Nothing
            End If
        End Get
        Set(value As Windows.Media.Color)
            If StyleCollection.ContainsKey("DataForegroundColor") Then
                StyleCollection("DataForegroundColor") = value
            Else
                StyleCollection.Add("DataForegroundColor", value)
            End If
        End Set
    End Property

    Public Property CaptionBackgroundColor As Windows.Media.Color
        Get
            If StyleCollection.ContainsKey("CaptionBackgroundColor") Then
                Return StyleCollection("CaptionBackgroundColor")
            Else
                Return Nothing
            End If
        End Get
        Set(value As Windows.Media.Color)
            If StyleCollection.ContainsKey("CaptionBackgroundColor") Then
                StyleCollection("CaptionBackgroundColor") = value
            Else
                StyleCollection.Add("CaptionBackgroundColor", value)
            End If
        End Set
    End Property

    Public Property CaptionForegroundColor As Windows.Media.Color
        Get
            If StyleCollection.ContainsKey("CaptionForegroundColor") Then
                Return StyleCollection("CaptionForegroundColor")
            Else
                Return Nothing
            End If
        End Get
        Set(value As Windows.Media.Color)
            If StyleCollection.ContainsKey("CaptionForegroundColor") Then
                StyleCollection("CaptionForegroundColor") = value
            Else
                StyleCollection.Add("CaptionForegroundColor", value)
            End If
        End Set
    End Property


    ''' <summary>
    ''' Leaves Caption as Nothing, WidthD as 0 and the style dictionary empty.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Leaves Caption as Nothing; EnumerateErrorsReportViewer builds both of its columns this way.
    ''' </summary>
    Public Sub New(Width As Double)
        Me.WidthD = Width
    End Sub

    Public Sub New(sCaption As String, Width As Double)
        Me.WidthD = Width
        Me.Caption = sCaption
    End Sub

End Class
