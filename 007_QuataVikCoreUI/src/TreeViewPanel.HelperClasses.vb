Imports System.ComponentModel
Imports System.IO.Packaging
Imports System.Reflection
Imports System.Windows.Diagnostics
Imports DevExpress.Export
Imports DevExpress.Utils.Internal
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Grid.TreeList
Imports System.Windows.Media
Imports System.Windows
Imports DevExpress.Xpf.Printing


Partial Public Class TreeViewPanel
    Inherits DevExpress.Xpf.Docking.DocumentPanel


End Class

Public Class MyTreeColumn
    Inherits TreeListColumn

    Private isBoolean As Boolean
    Private mColIndex As Integer

    Public Shared ReadOnly ColSortIndexProperty As DependencyProperty =
        DependencyProperty.Register("ColSortIndex", GetType(Integer), GetType(MyTreeColumn))

    Public Event MyPropertyChanged As PropertyChangedEventHandler

    ''' <summary>
    ''' Plain field with no change notification, unlike ColSortIndex.
    ''' </summary>
    Public Property ColIndex() As Integer
        Get
            Return mColIndex

        End Get

        Set(ByVal value As Integer)
            mColIndex = value
        End Set
    End Property

    Public Property ColSortIndex As Integer
        Get
            Return GetValue(ColSortIndexProperty)
        End Get
        Set(value As Integer)
            SetValue(ColSortIndexProperty, value)
            ' This event fires only when the value is set through this property; bindings, styles
            ' or direct SetValue calls change the value without raising it.
            RaiseEvent MyPropertyChanged(Me, New PropertyChangedEventArgs("ColSortIndex"))
        End Set
    End Property


End Class


Public NotInheritable Class TreeImageSelectorFromResourcesByReflection
    Inherits TreeImageSelectorBase

    ''' <param name="imageFieldName">The name of field contains resource URI for an image.</param>
    ''' <param name="cacheImages">Specifies whether resource images will be cached by this object</param>
    Public Sub New(ByVal imageFieldName As String, Optional ByVal cacheImages As Boolean = True)
        MyBase.New(imageFieldName, cacheImages)
    End Sub

    ''' <summary>
    ''' Gets the image from resources specified by URI provided by PropertyInfo inside a specific row.
    ''' </summary>
    ''' <param name="rowData">An instance containing information about current row</param>
    ''' <returns>The loaded image.</returns>
    Public Overrides Function [Select](ByVal rowData As TreeListRowData) As ImageSource
        ' Any failure here, including a null row, a property getter that throws or an unloadable
        ' resource, yields no icon instead of breaking row rendering.
        Try
            ' The property is looked up by name on each row's runtime type, so rows of different
            ' types can share one selector; a row without it simply shows no icon.
            Dim pinfo As PropertyInfo = rowData.Row.GetType.GetProperty(imageFieldName)
            If pinfo Is Nothing Then Return Nothing
            Dim uriImage As Object = pinfo.GetValue(rowData.Row, Nothing)
            If uriImage Is Nothing Then Return Nothing
            ' Any value whose text is a resource URI works, since only its ToString result is
            ' used.
            Return GetImageByResourceURI(uriImage.ToString)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Class
