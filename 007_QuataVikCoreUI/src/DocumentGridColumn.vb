Public Class DocumentGridColumn
    Inherits DevExpress.Xpf.Grid.GridColumn

    Public Property AllowNegativeNumbers As Boolean

    Public Property AllowAdditionButtons As Boolean
    Public Property TrimValue As Boolean

    Public Property DropDownEnabled As Boolean

    Public Property Precision As Short

    Public Property IsCommentClickDropDown As Boolean

    Public Property IsOwnProcessingClickDropDown As Boolean

    Public Property IsRaiseClickDropDownEventInReadOnlyMode As Boolean

    Sub New()
        AllowAdditionButtons = False
        DropDownEnabled = False
        Precision = 0
        IsCommentClickDropDown = False
        IsOwnProcessingClickDropDown = False
        IsRaiseClickDropDownEventInReadOnlyMode = False
        AllowNegativeNumbers = False
    End Sub
    Private idv As IDataView
    Public Property DataView As IDataView
        Get
            Return idv
        End Get
        Set(value As IDataView)
            Dim oldValue = idv
            idv = value
            ' Width is recalculated only on the first assignment or when the same instance is
            ' reassigned. A different view keeps the old width, and Nothing leaves it
            ' unchanged.
            If idv IsNot Nothing AndAlso (oldValue Is Nothing OrElse oldValue Is idv) Then
                ' Set AllowAdditionButtons before DataView, because the extra 20 is added only
                ' at assignment.
                Me.Width = SizeCalculator.WidthForString(idv.ValueMemberLength()) + If(AllowAdditionButtons, 20, 0)
            End If

        End Set
    End Property

    ''' <summary>
    ''' Sets the width and returns the column, so the call can follow the Add*Column that made it.
    ''' </summary>
    Public Function SetWidth(width As Double) As DocumentGridColumn
        Me.Width = width
        Return Me
    End Function

    ''' <summary>
    ''' Sets whether the cells may be edited and returns the column, like SetWidth.
    ''' </summary>
    Public Function SetAllowEdit(allowEdit As Boolean) As DocumentGridColumn
        Me.AllowEditing = allowEdit
        Return Me
    End Function

End Class
