''' <summary>
''' Grid view column settings
''' </summary>
''' <remarks></remarks>
Public Class DataViewColumn
    Inherits DataColumn

    ''' <summary>
    ''' Whether column is visible in grid view or not
    ''' </summary>
    ''' <remarks></remarks>
    Public Property Visible As Boolean

    ''' <summary>
    ''' Whether to show Sum in grid view footer for current column.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property FooterSum As Boolean

    ''' <summary>
    ''' Whether column is Dynamic or not. If it is then Value can not be Updated (cell is readonly) 
    ''' </summary>
    ''' <remarks></remarks>
    Public Property isDynamic As Boolean

    ''' <summary>
    ''' Yes = column cannot be removed by user. The default column width is smaller and column can have tooltip
    ''' </summary>
    ''' <remarks></remarks>
    Public Property isSystem As Boolean

    ''' <summary>
    ''' Creates grid view column settings
    ''' </summary>
    ''' <param name="Name">Column name, that represents data</param>
    ''' <param name="Caption">Column header text</param>
    ''' <param name="Source">Data source, the name of column from DB</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal Name As String, ByVal Caption As String, ByVal Source As String)
        MyBase.New(Name, Caption, Source)
        Me.isDynamic = False
        Me.Visible = True
        Me.FooterSum = False
        Me.isSystem = False
    End Sub

    ''' <summary>
    ''' Copies Name, Caption, Source, Type, Format and Group from dc. isDynamic comes from the
    ''' argument, and Visible, FooterSum and isSystem get the same defaults as the other
    ''' constructor.
    ''' </summary>
    Public Sub New(ByVal dc As DataColumn, isDynamic As Boolean)
        MyBase.New(dc.Name, dc.Caption, dc.Source)
        Me.Type = dc.Type
        Me.Format = dc.Format

        Me.isDynamic = isDynamic
        Me.Visible = True
        Me.FooterSum = False
        Me.isSystem = False

        Me.Group = dc.Group
    End Sub

    Public Overridable Property Converter As System.Windows.Data.IValueConverter

    ''' <summary>
    ''' Every setting set here is copied, including Group. Converter is not copied.
    ''' </summary>
    Public Function Clone() As DataViewColumn
        Dim c As New DataViewColumn(Name, Caption, Source)
        c.Visible = Visible
        c.Format = Format
        c.FooterSum = FooterSum
        c.Type = Type
        c.isDynamic = isDynamic
        c.isSystem = isSystem
        c.Group = Group
        Return c
    End Function
End Class

''' <summary>
''' Info about column sorting and sort order
''' </summary>
''' <remarks></remarks>
Public Class DataViewColumnSorting

    ''' <summary>
    ''' Sorted column
    ''' </summary>
    ''' <remarks></remarks>
    Public Property Column As DataViewColumn

    ''' <summary>
    ''' Sort order: Yes = Descending, No = Ascending
    ''' </summary>
    ''' <remarks></remarks>
    Public Property Descending As Boolean
End Class

''' <summary>
''' Grid view column settings collection
''' </summary>
''' <remarks></remarks>
Public Class DataViewColumnsCollection

    ''' <summary>
    ''' Columns collection, accessing via Name
    ''' </summary>
    ''' <remarks></remarks>
    Private ColumnsDictionary As New Dictionary(Of String, DataViewColumn)

    ''' <summary>
    ''' Column collection, accessing via index
    ''' </summary>
    ''' <remarks></remarks>
    Private ColumnsList As New List(Of DataViewColumn)

    ''' <summary>
    ''' Sort orders
    ''' </summary>
    ''' <remarks></remarks>
    Private ColumnsSortOrder As New List(Of DataViewColumnSorting)

    ''' <summary>
    ''' Column grouping (group by)
    ''' </summary>
    ''' <remarks></remarks>
    Private ColumnsGroupBy As New List(Of List(Of DataViewColumn))

    ''' <summary>
    ''' Creates column collection
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Adds column to collection with empty caption and Source with the same value as Name
    ''' </summary>
    ''' <param name="Name">Column name</param>
    ''' <returns>Added column</returns>
    ''' <remarks></remarks>
    Public Function Add(ByVal Name As String) As DataViewColumn
        ' Caption is empty and Source equals Name, so Add("Qty") gives Caption "" and Source
        ' "Qty".
        Return Add(Name, "", Name)
    End Function

    ''' <summary>
    ''' Adds column to collection 
    ''' </summary>
    ''' <param name="Name">Column name</param>
    ''' <param name="Caption">Column header text</param>
    ''' <returns>Added column</returns>
    ''' <remarks></remarks>
    Public Function Add(ByVal Name As String, ByVal Caption As String) As DataViewColumn
        Return Add(Name, Caption, Name)
    End Function

    ''' <summary>
    ''' Adds column to collection 
    ''' </summary>
    ''' <param name="Name">Column name</param>
    ''' <param name="Caption">Column header text</param>
    ''' <param name="Source">Data source source, the name of column from DB</param>
    ''' <returns>Added column</returns>
    ''' <remarks></remarks>
    Public Function Add(ByVal Name As String, ByVal Caption As String, ByVal Source As String) As DataViewColumn
        Dim c As New DataViewColumn(Name, Caption, Source)
        Add(c)
        Return c
    End Function

    ''' <summary>
    ''' Adds column to collection 
    ''' </summary>
    ''' <param name="item">DataColumn to copy settings: Name, Caption, Source, Type and Format.</param>
    ''' <returns>Added column</returns>
    ''' <remarks></remarks>
    Public Function Add(ByVal item As DataColumn) As DataViewColumn
        ' Group is not copied here, unlike the DataViewColumn(dc, isDynamic) constructor, and
        ' isDynamic stays False.
        Dim c As New DataViewColumn(item.Name, item.Caption, item.Source)
        c.Format = item.Format
        c.Type = item.Type
        Add(c)
        Return c
    End Function

    ''' <summary>
    ''' Adds column to collection 
    ''' </summary>
    ''' <param name="item">DataViewColumn to add (use same object settings)</param>
    ''' <remarks></remarks>
    Public Sub Add(ByVal item As DataViewColumn)
        ' The dictionary and the list must hold the same columns: the dictionary gives lookup by
        ' name, the list gives display order. A duplicate name throws before either is changed, so
        ' both stay untouched.
        If ColumnsDictionary.Keys.Contains(item.Name) Then
            Throw New InvalidOperationException("Column " & item.Name & " already exists.")
        Else
            ColumnsDictionary.Add(item.Name, item)
            ColumnsList.Add(item)
        End If
    End Sub

    ''' <summary>
    ''' Adds New and dynamic (calculated/readonly) column 
    ''' </summary>
    ''' <param name="Name">Column name</param>
    ''' <param name="Caption">Column header text</param>
    ''' <param name="Source">Data source, the name of column from DB or Link to Calculated Value</param>
    ''' <param name="Type">Data type of the column - text, number or something else"</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AddDynamic(ByVal Name As String, ByVal Caption As String, ByVal Source As String, ByVal Type As DataColumnType) As DataViewColumn
        Dim c As New DataViewColumn(Name, Caption, Source)
        c.isDynamic = True
        c.Type = Type
        Add(c)
        Return c
    End Function

    ''' <summary>
    ''' Adds column to collection in specified position
    ''' </summary>
    ''' <param name="index">Integer zero-based number of the column. If equals to the number of columns adds at the end. If greater throws exception.</param>
    ''' <param name="item">DataViewColumn to add (use same object settings)</param>
    ''' <remarks></remarks>
    Public Sub Insert(ByVal index As Integer, ByVal item As DataViewColumn)
        If ColumnsDictionary.Keys.Contains(item.Name) Then
            Throw New InvalidOperationException("Column " & item.Name & " already exists.")
        Else
            ' The list insert runs first, so an index below zero or above Count throws before the
            ' dictionary is changed.
            ColumnsList.Insert(index, item)
            ColumnsDictionary.Add(item.Name, item)
        End If
    End Sub

    ''' <summary>
    ''' Returns the specified column from collection
    ''' </summary>
    ''' <param name="Name">Column name</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Default Public ReadOnly Property Item(ByVal Name As String) As DataViewColumn
        Get
            ' An unknown name throws KeyNotFoundException, so call Contains first if the name may
            ' be missing.
            Return ColumnsDictionary(Name)
        End Get
    End Property

    ''' <summary>
    ''' Returns List of columns from collection 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ViewList() As List(Of DataViewColumn)
        Get
            ' Returns the internal list, not a copy. Adding or removing through it bypasses the
            ' name dictionary and the sort and group cleanup done in Remove.
            Return ColumnsList
        End Get
    End Property

    ''' <summary>
    ''' Removes column from collection
    ''' </summary>
    ''' <param name="Name">Column name</param>
    ''' <remarks></remarks>
    Public Sub Remove(ByVal Name As String)
        Dim index As Integer = ViewListIndex(Name)
        If index = -1 Then
            Throw New ASException(String.Format(Resources.InvalidColumnName, Name))
        End If
        Dim ci As DataViewColumn = ColumnsList(index)
        ColumnsList.Remove(ci)
        ColumnsDictionary.Remove(Name)

        ' Remove from sort order
        Dim si As DataViewColumnSorting = Nothing
        ' AddSorting rejects a column that is already sorted, so at most one entry can match.
        For Each s As DataViewColumnSorting In ColumnsSortOrder
            If s.Column Is ci Then
                si = s
                Exit For
            End If
        Next
        If Not (si Is Nothing) Then
            ColumnsSortOrder.Remove(si)
        End If

        ' Remove from group by
        Dim b As Boolean = False
        ' AddToLastGroup allows a column only once across all levels, so both loops end after the
        ' first match. The loop bounds are not re-read after RemoveAt, which is why it exits at
        ' once. A level emptied here is dropped, and later levels move up one place.
        For i = 0 To ColumnsGroupBy.Count - 1
            For j = 0 To ColumnsGroupBy(i).Count - 1
                If ColumnsGroupBy(i)(j) Is ci Then
                    b = True
                    ' remove
                    ColumnsGroupBy(i).RemoveAt(j)
                    If ColumnsGroupBy(i).Count = 0 Then
                        ColumnsGroupBy.RemoveAt(i)
                    End If
                    Exit For
                End If
            Next

            If b Then Exit For
        Next
    End Sub

    ''' <summary>
    ''' Moves column
    ''' </summary>
    ''' <param name="Name1">Column name for the column to move</param>
    ''' <param name="Name2">Column name for target column</param>
    ''' <param name="After"></param>
    ''' <remarks></remarks>
    Public Sub Move(ByVal Name1 As String, ByVal Name2 As String, ByVal After As Boolean)
        If Name1 = Name2 Then
            Throw New InvalidOperationException("Can't move the same column")
        End If

        ' Exists?
        Dim index1 As Integer = ViewListIndex(Name1)
        If index1 = -1 Then
            Throw New ASException(String.Format(Resources.InvalidColumnName, Name1))
        End If
        ' A missing target returns without change, while a missing source throws.
        Dim index2 As Integer = ViewListIndex(Name2)
        If index2 = -1 Then
            Exit Sub
        End If

        ' After Remove, the columns past index1 shift left by one, so a target that lay after the
        ' moved column is now at index2 - 1. Example with A,B,C,D, moving A after C: index1 = 0
        ' and index2 = 2. Without A the list is B,C,D with C at 1, so A is inserted at 2, giving
        ' B,C,A,D.
        Dim ci As DataViewColumn = ColumnsList(index1)
        ColumnsList.Remove(ci)

        If index1 > index2 Then
            ColumnsList.Insert(If(After, index2 + 1, index2), ci)
        Else
            ColumnsList.Insert(If(After, index2, index2 - 1), ci)
        End If
    End Sub

    ''' <summary>
    ''' Moves column to the specified position
    ''' </summary>
    ''' <param name="Name">Column name</param>
    ''' <param name="index">Integer number of the column to move</param>
    ''' <remarks></remarks>
    Public Sub Move(ByVal Name As String, ByVal index As Integer)
        Dim idx As Integer = ViewListIndex(Name)

        ' Exists?
        If idx = -1 Then
            Throw New ASException(String.Format(Resources.InvalidColumnName, Name))
        End If

        If idx = index Then Exit Sub

        Dim ci As DataViewColumn = ColumnsList(idx)
        ColumnsList.Remove(ci)

        ' index is a position in the list before the move, so the column lands just ahead of the
        ' column that was at index, and index = Count puts it last. Because equal indexes return
        ' above, this branch handles only idx < index. Example with A,B,C,D and Move("A", 3):
        ' B,C,D, then A is inserted at 2, giving B,C,A,D.
        If idx <= index Then
            ColumnsList.Insert(index - 1, ci)
        Else
            ColumnsList.Insert(index, ci)
        End If
    End Sub

    ''' <summary>
    ''' Returns column position in view list according with the name
    ''' </summary>
    ''' <param name="Name">Column name</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ViewListIndex(ByVal Name As String) As Integer
        ' Returns -1 rather than throwing when the name is absent. Callers use it where the list
        ' position is needed.
        For i As Integer = 0 To ColumnsList.Count - 1
            If ColumnsList(i).Name = Name Then
                Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Checks whether the specified column Name exists or not
    ''' </summary>
    ''' <param name="Name">Column name</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Contains(ByVal Name As String) As Boolean
        Return ColumnsDictionary.ContainsKey(Name)
    End Function

    ''' <summary>
    ''' Adds sorting (sort order)
    ''' </summary>
    ''' <param name="Name">Column name</param>
    ''' <param name="Descending">Sort order: Yes = Descending, No = Ascending</param>
    ''' <remarks></remarks>
    Public Sub AddSorting(ByVal Name As String, Optional ByVal Descending As Boolean = False)
        ' A column can be sorted only once. The new entry is appended to the end of the sort list.
        Dim index As Integer = ViewListIndex(Name)
        If index = -1 Then
            Throw New ASException(String.Format(Resources.InvalidColumnName, Name))
        Else
            Dim cvs As DataViewColumnSorting

            Dim c As DataViewColumn = ColumnsList(index)
            For Each cv As DataViewColumnSorting In ColumnsSortOrder
                If cv.Column Is c Then
                    Throw New InvalidOperationException("The column '" & Name & "' is already sorted.")
                End If
            Next

            cvs = New DataViewColumnSorting()
            cvs.Column = c
            cvs.Descending = Descending
            ColumnsSortOrder.Add(cvs)
        End If
    End Sub

    ''' <summary>
    ''' Returns sort order list
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SortOrder() As List(Of DataViewColumnSorting)
        Return ColumnsSortOrder
    End Function

    ''' <summary>
    ''' Removes sort order info
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ClearSorting()
        ColumnsSortOrder.Clear()
    End Sub

    ''' <summary>
    ''' Adds new group by level
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub AddGroup()
        ' A level added here stays even while empty. Remove drops only a level it has emptied
        ' itself.
        ColumnsGroupBy.Add(New List(Of DataViewColumn))
    End Sub

    ''' <summary>
    ''' Adds column to the last group by level
    ''' </summary>
    ''' <param name="Name">Column name</param>
    ''' <remarks></remarks>
    Public Sub AddToLastGroup(ByVal Name As String)
        ' The name must exist and the column must not already be in any level. Both cases throw
        ' before anything is added.
        Dim index As Integer = ViewListIndex(Name)
        If index = -1 Then
            Throw New ASException(String.Format(Resources.InvalidColumnName, Name))
        End If

        ' Column 
        Dim c As DataViewColumn = ColumnsList(index)

        ' Check if already have column in the list
        For i As Integer = 0 To ColumnsGroupBy.Count - 1
            For j As Integer = 0 To ColumnsGroupBy(i).Count - 1
                If ColumnsGroupBy(i)(j) Is c Then
                    Throw New InvalidOperationException("The column '" & Name & "' is already grouped.")
                End If
            Next
        Next

        ' If there is no level yet, one is created, so the first column can be grouped without
        ' calling AddGroup.
        If ColumnsGroupBy.Count = 0 Then
            ' Add new group
            AddGroup()
        End If

        ColumnsGroupBy(ColumnsGroupBy.Count - 1).Add(c)
    End Sub

    ''' <summary>
    ''' Returns grouping info as list of list of columns  
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GroupBy() As List(Of List(Of DataViewColumn))
        Return ColumnsGroupBy
    End Function

    ''' <summary>
    ''' Removes grouping info
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ClearGroupBy()
        ColumnsGroupBy.Clear()
    End Sub

    ''' <summary>
    ''' Removes all elements from collection
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Clear()
        ' All four lists are cleared together, so no sort or group entry is left referring to a
        ' removed column.
        ColumnsDictionary.Clear()
        ColumnsList.Clear()
        ColumnsSortOrder.Clear()
        ColumnsGroupBy.Clear()
    End Sub

    ''' <summary>
    ''' Copies column collection
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Clone() As DataViewColumnsCollection
        ' Only the column list is copied. The same DataViewColumn objects are shared, not cloned,
        ' and the copy starts with no sort order and no group levels.
        Dim d As New DataViewColumnsCollection()
        For Each item As DataViewColumn In ColumnsList
            d.Add(item)
        Next
        Return d
    End Function
End Class
