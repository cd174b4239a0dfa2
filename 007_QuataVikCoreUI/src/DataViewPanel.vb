Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Grid.TreeList

Partial Public Class DataViewPanel
    Inherits DocumentPanel
    Implements INotifyPropertyChanged

    Private ReadOnly idv As IDataView


    Public WithEvents xTreeView As MyTreeView

    Public Property TransactionsControl As Control

    Public Overridable Sub OnMagneticCardReader(MCRData As String)
        idv.OnMagneticCardReader(MCRData)
    End Sub

    Public Overridable Sub OnScanner(ScannerData As String)

        idv.OnScanner(ScannerData)
    End Sub

    Public Property HeaderImage As ImageSource
        Set(ByVal value As ImageSource)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ImageSource"))
            SetValue(HeaderImageProperty, value)
        End Set
        Get
            ' When no image has been set on the panel itself, the data view's header image is
            ' returned instead.
            If IsNothing(CType(GetValue(HeaderImageProperty), ImageSource)) Then
                Return idv.HeaderImage
            End If
            Return CType(GetValue(HeaderImageProperty), ImageSource)
        End Get
    End Property


    Public Property SelectedFilter As Boolean
        Set(ByVal value As Boolean)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SelectedFilter"))
            SetValue(SelectedFilterProperty, value)
        End Set
        Get
            If IsNothing(CBool(GetValue(SelectedFilterProperty))) Then
                Return False
            End If
            Return CBool(GetValue(SelectedFilterProperty))
        End Get
    End Property


    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Only the ListBox named "List" is handled; any other list leaves the event unhandled so
    ''' it keeps routing. The handler must be attached to a ListBox, because sender is cast to
    ''' one directly.
    ''' </summary>
    Private Shared Sub OnListGotFocus(sender As Object, e As RoutedEventArgs)
        Dim x As DependencyObject = DirectCast(e.OriginalSource, DependencyObject)
        If DirectCast(sender, ListBox).Name <> "List" Then
            e.Handled = False
            Exit Sub
        End If
        Dim item As ListBoxItem = TryCast(x, ListBoxItem)
        If Not IsNothing(item) Then
            ' Focusing a row selects it and moves focus into its first text box, so typing
            ' goes straight into that row.
            item.IsSelected = True
            Dim tb As TextBox = FindChildTextBox(item)
            If Not IsNothing(tb) Then
                tb.Focus()
                e.Handled = True
            End If
        ElseIf TypeOf x Is TextBox Then
            ' Shows the caret even when the text box is read-only, so the focused field can be
            ' seen.
            TryCast(x, TextBox).IsReadOnlyCaretVisible = True
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Depth-first search in visual child order. Returns the first TextBox found, or Nothing
    ''' when the element has no children or no TextBox below it.
    ''' </summary>
    Private Shared Function FindChildTextBox(el As DependencyObject) As TextBox
        If VisualTreeHelper.GetChildrenCount(el) = 0 Then
            Return Nothing
        End If

        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(el) - 1
            Try
                Dim child As DependencyObject = VisualTreeHelper.GetChild(el, i)
                If Not IsNothing(TryCast(child, TextBox)) Then
                    Return DirectCast(child, TextBox)
                Else
                    Dim tb As TextBox = FindChildTextBox(child)
                    If Not IsNothing(tb) Then
                        Return tb
                    End If
                End If
            Catch ex As Exception
            End Try
        Next
        Return Nothing

    End Function


End Class
