' Holds helper types for the data view panel. A nested converter builds a print image for a grid
' cell by passing the cell's code and column name to an IDataView. A custom grid column adds
' selection, visible-order and sort-index state and reports changes through its own event. A menu
' item wrapper pairs a bar button with a callback and hands out a delegate that runs the callback
' with optional operation-context bookkeeping and central error handling.
Imports System.Windows
Imports System.Windows.Controls
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Bars
Imports System.ComponentModel

Partial Public Class DataViewPanel
    Inherits DevExpress.Xpf.Docking.DocumentPanel
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Keeps a single decimal inside a class, so every holder of the same instance sees and changes
    ''' one shared value.
    ''' </summary>
    Private Class SummaryValue
        Public Value As Decimal

        Public Sub New(ByVal _value As Decimal)
            Me.Value = _value
        End Sub
    End Class

    Public Class ColImageConverter
        Implements System.Windows.Data.IMultiValueConverter

        ''' <summary>
        ''' values(0) is the cell's code and values(1) must be an IDataView; the converter parameter
        ''' names the column. Any failure, such as too few values, a wrong type or a Nothing
        ''' parameter, returns Nothing, so the binding shows no image instead of raising.
        ''' </summary>
        Public Function Convert(ByVal values() As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
            Try
                Dim tcode As Object = values(0)
                Dim dv As IDataView = CType(values(1), IDataView)
                Dim col As String = parameter.ToString
                Return dv.GetImageForPrinting(col, tcode)
            Catch ex As Exception
                Return Nothing
            End Try

        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
            ' The binding is one-way only, so converting back is refused.
            Throw New System.NotSupportedException()
        End Function
    End Class

End Class

Public Class MyGridColumn
    Inherits GridColumn

    Private MySelected As Boolean
    Private isBoolean As Boolean
    Private MyShowTemplate As String = ""
    ''' <summary>
    ''' Raised only by the IsSelected and ColSortIndex setters, and on every assignment even when
    ''' the value does not change.
    ''' </summary>
    Public Event MyPropertyChanged As System.ComponentModel.PropertyChangedEventHandler

    Property IsColumnWidthSpecified As Boolean = False
    Property ColVisibleIndex As Integer

    Private mColIndex As Integer

    Public Property ColIndex() As Integer
        Get
            Return mColIndex
        End Get
        Set(ByVal value As Integer)
            mColIndex = value
        End Set
    End Property

    Public Property isBooleanBased() As Boolean
        Get
            Return isBoolean
        End Get
        Set(ByVal value As Boolean)
            isBoolean = value
        End Set
    End Property

    Public Property IsSelected() As Boolean
        Get
            Return MySelected
        End Get
        Set(ByVal value As Boolean)
            MySelected = value
            RaiseEvent MyPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("IsSelected"))
        End Set
    End Property

    Public Property ShowTemplate() As String
        Get
            Return MyShowTemplate
        End Get
        Set(ByVal value As String)
            MyShowTemplate = value
        End Set
    End Property

    ''' <summary>
    ''' Registered without metadata, so an unset ColSortIndex reads as Integer's default, 0.
    ''' </summary>
    Public Shared ReadOnly ColSortIndexProperty As DependencyProperty = DependencyProperty.Register("ColSortIndex",
          GetType(Integer), GetType(MyGridColumn))

    ''' <summary>
    ''' Column sorting index
    ''' </summary>
    Public Property ColSortIndex() As Integer
        Get
            Return CInt(GetValue(ColSortIndexProperty))
        End Get
        Set(ByVal value As Integer)
            ' The value is stored before the event is raised, so handlers reading ColSortIndex see
            ' the new value.
            SetValue(ColSortIndexProperty, value)
            RaiseEvent MyPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("ColSortIndex"))
        End Set
    End Property
End Class

Friend Class DwpMenuItem
    Private FuncRef As ButtonClickFunction
    Private Caption As String = ""
    Private StoreOpContext As Boolean
    Public BtnItem As BarButtonItem
    Public IsRibbonItem As Boolean
    Public ShowInContextMenu As Boolean

    Public WriteOnly Property WindowCaption As String
        Set(ByVal value As String)
            Caption = value
        End Set
    End Property

    Public Sub New(ByVal btn As BarButtonItem, ByVal isRibbon As Boolean, ByVal Func As ButtonClickFunction,
                   ByVal ShowInMenu As Boolean, Optional ByVal bStoreOpContext As Boolean = False, Optional ByVal IsEnabled As Boolean = True)
        FuncRef = Func
        BtnItem = btn
        ' The button's enabled state is set here, so btn must not be Nothing.
        BtnItem.IsEnabled = IsEnabled
        IsRibbonItem = isRibbon
        ShowInContextMenu = ShowInMenu
        StoreOpContext = bStoreOpContext
    End Sub

    Private Sub InvokeWraper()
        Try
            ' The context is keyed by the window caption, which stays "" unless WindowCaption was
            ' assigned, and by the button's content.
            If StoreOpContext Then Settings.HostingEnvironment.bos.csbase.StoreOperationContext(Caption, CStr(BtnItem.Content))
            FuncRef.Invoke
        Catch ex As Exception
            Settings.HostingEnvironment.ErrorHandler(ex)
        Finally
            ' Runs even when the callback or the store call throws, so a stored context never
            ' outlives this invocation.
            If StoreOpContext Then Settings.HostingEnvironment.bos.csbase.ClearOperationContext()
        End Try
    End Sub

    ''' <summary>
    ''' Returns the wrapper rather than FuncRef, so whoever wires this delegate gets the context
    ''' handling and error routing.
    ''' </summary>
    Public Function Invoker() As ButtonClickFunction
        Return AddressOf InvokeWraper
    End Function

End Class
