''' <summary>
''' Bindable row for one component, holding its name, identifier, state and loading flag.
''' ComponentState raises PropertyChanged on every assignment, even when the value is unchanged.
''' IsLoading raises it only when the value actually changes. ComponentName and ComponentId raise
''' nothing, so bound views do not see later changes to them. A new row starts as Absent and not
''' loading.
''' </summary>
Public Class LstRowType
    Implements System.ComponentModel.INotifyPropertyChanged

    Private PackageState As ItemState = ItemState.Absent
    Private _ComponentName As String
    Private _ComponentId As String
    Private IsInProcess As Boolean = False
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler _
Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Public Property ComponentState() As ItemState
        Get
            Return PackageState
        End Get
        Set(ByVal value As ItemState)
            PackageState = value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("ComponentState"))
        End Set
    End Property

    Public Property ComponentName() As String
        Get
            Return _ComponentName
        End Get
        Set(ByVal value As String)
            _ComponentName = value
        End Set
    End Property

    Public Property ComponentId() As String
        Get
            Return _ComponentId
        End Get
        Set(ByVal value As String)
            _ComponentId = value
        End Set
    End Property

    Public Property IsLoading() As Boolean
        Get
            Return IsInProcess
        End Get
        Set(ByVal value As Boolean)
            If value <> IsInProcess Then
                IsInProcess = value
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("IsLoading"))
            End If

        End Set
    End Property

End Class
