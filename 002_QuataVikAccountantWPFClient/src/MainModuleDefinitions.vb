Imports DevExpress.Xpf.Core.MvvmSample

#Region "Module Names"
''' <summary>
''' In each module class, the constructor publishes the new object through the shared Instance.
''' </summary>
Public Class AdminToolsModel
    Inherits [Module]
    ''' <summary>
    ''' Instance is Nothing until the first construction. After that it refers to the most recently
    ''' constructed object.
    ''' </summary>
    Public Shared Property Instance() As AdminToolsModel
    ''' <summary>
    ''' The initializer runs once per object, when it is constructed, so the property keeps whatever
    ''' NavigationMain.ShowMainPageCommand held then and does not follow later changes to it.
    ''' </summary>
    Public ReadOnly Property ShowMainPageCommand As Windows.Input.ICommand = NavigationMain.ShowMainPageCommand

    Public Sub New()
        ' The flag is set before Instance is assigned, so code reading Instance never sees this
        ' object with IsPersistentModule still False.
        Me.IsPersistentModule = True
        Instance = Me
    End Sub

End Class
Public Class AccountingModel
    Inherits [Module]
    ''' <summary>
    ''' Each model class has its own shared Instance, so constructing one model never changes
    ''' another model's Instance.
    ''' </summary>
    Public Shared Property Instance() As AccountingModel
    Public ReadOnly Property ShowMainPageCommand As Windows.Input.ICommand = NavigationMain.ShowMainPageCommand

    Public Sub New()
        Me.IsPersistentModule = True
        Instance = Me
    End Sub

End Class
Public Class BankModel
    Inherits [Module]
    Public Shared Property Instance() As BankModel
    Public ReadOnly Property ShowMainPageCommand As Windows.Input.ICommand = NavigationMain.ShowMainPageCommand

    Public Sub New()
        Me.IsPersistentModule = True
        Instance = Me
    End Sub

End Class
Public Class FixedAssetsModel
    Inherits [Module]
    Public Shared Property Instance() As FixedAssetsModel
    Public ReadOnly Property ShowMainPageCommand As Windows.Input.ICommand = NavigationMain.ShowMainPageCommand

    Public Sub New()
        Me.IsPersistentModule = True
        Instance = Me
    End Sub

End Class
''' <summary>
''' Unlike most of the other models, this class and ShortLifeItemsModel declare no
''' ShowMainPageCommand.
''' </summary>
Public Class MaterialsModel
    Inherits [Module]
    Public Shared Property Instance() As MaterialsModel

    Public Sub New()
        Me.IsPersistentModule = True
        Instance = Me
    End Sub

End Class
Public Class ShortLifeItemsModel
    Inherits [Module]
    Public Shared Property Instance() As ShortLifeItemsModel

    Public Sub New()
        Me.IsPersistentModule = True
        Instance = Me
    End Sub

End Class
Public Class WagesModel
    Inherits [Module]
    Public Shared Property Instance() As WagesModel
    Public ReadOnly Property ShowMainPageCommand As Windows.Input.ICommand = NavigationMain.ShowMainPageCommand

    Public Sub New()
        Me.IsPersistentModule = True
        ' The assignment replaces any earlier WagesModel in Instance, so an older object stays
        ' reachable only if other code still holds a reference to it.
        Instance = Me
    End Sub

End Class

#End Region ' Module Names
