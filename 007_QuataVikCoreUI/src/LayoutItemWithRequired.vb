Imports DevExpress.Xpf.LayoutControl
Imports System.Windows

''' <summary>
''' Layout item whose label template marks required fields.
''' </summary>
Public Class LayoutItemWithRequired
    Inherits LayoutItem

    ''' <summary>
    ''' Registered without metadata, so the value defaults to False and a change runs no callback.
    ''' </summary>
    Public Shared ReadOnly IsQuatavikRequiredProperty As DependencyProperty = DependencyProperty.Register("IsQuatavikRequired", GetType(Boolean), GetType(LayoutItemWithRequired))
    Public Shared ReadOnly IsReadOnlyProperty As DependencyProperty = DependencyProperty.Register("IsReadOnly", GetType(Boolean), GetType(LayoutItemWithRequired))

    ''' <summary>
    ''' XAML and bindings set the value through IsReadOnlyProperty directly and skip this wrapper,
    ''' so logic added here would not run for them.
    ''' </summary>
    Public Property IsReadOnly() As Boolean
        Get
            Return DirectCast(MyBase.GetValue(IsReadOnlyProperty), Boolean)
        End Get

        Set(value As Boolean)
            MyBase.SetValue(IsReadOnlyProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' This is the same plain wrapper over the registered property as IsReadOnly.
    ''' </summary>
    Public Property IsQuatavikRequired() As Boolean
        Get
            Return DirectCast(MyBase.GetValue(IsQuatavikRequiredProperty), Boolean)
        End Get

        Set(value As Boolean)
            MyBase.SetValue(IsQuatavikRequiredProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The item is not yet in a visual tree at this point, so FindResource can only reach
    ''' application and theme resources.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        IsRequired = False
        ' This assigns a local value, even though it equals the default, and a local value
        ' outranks style setters under dependency property precedence.
        IsReadOnly = False
        ' FindResource throws if the key is missing from the merged resources, so construction
        ' fails without it.
        Me.LabelTemplate = DirectCast(FindResource(New ComponentResourceKey(GetType(LayoutItemWithRequired), "LayoutItemRequired")), DataTemplate)
    End Sub
End Class
