Imports System.Windows.Input
Imports DevExpress.Xpf.Core.MvvmSample

''' <summary>
''' The main module of MainNavigationWindow (its MainView shows one tile per subsystem). The Show*
''' commands make the chosen subsystem's module the current one; the tiles, the subsystem bars
''' and MainNavigationWindow.NavigateToCommandByKey run them. ShowMainPageCommand, which the
''' subsystem pages' back button binds, makes the main module itself current again.
''' </summary>
Public Class NavigationMain
    Inherits [Module]

    ''' <summary>
    ''' The most recently constructed main module; the commands navigate through it.
    ''' </summary>
    Public Shared Property Instance() As NavigationMain

    ''' <summary>
    ''' Read and raised by Converters.GetTileFontSize: 0 until the first tile is sized.
    ''' </summary>
    Public Property GroupIndex As Integer

    Public Shared ReadOnly Property ShowAccountingViewCommand As ICommand = New ShowModuleCommand(GetType(AccountingModel))
    Public Shared ReadOnly Property ShowBankViewCommand As ICommand = New ShowModuleCommand(GetType(BankModel))
    Public Shared ReadOnly Property ShowMaterialsViewCommand As ICommand = New ShowModuleCommand(GetType(MaterialsModel))
    Public Shared ReadOnly Property ShowFixedAssetsViewCommand As ICommand = New ShowModuleCommand(GetType(FixedAssetsModel))
    Public Shared ReadOnly Property ShowWagesAssistantCommand As ICommand = New ShowModuleCommand(GetType(WagesAssistModel))
    Public Shared ReadOnly Property ShowWagesViewCommand As ICommand = New ShowModuleCommand(GetType(WagesModel))
    Public Shared ReadOnly Property ShowShortLifeItemsViewCommand As ICommand = New ShowModuleCommand(GetType(ShortLifeItemsModel))
    Public Shared ReadOnly Property ShowAdminToolsViewCommand As ICommand = New ShowModuleCommand(GetType(AdminToolsModel))
    Public Shared ReadOnly Property ShowMainPageCommand As ICommand = New ShowModuleCommand(GetType(NavigationMain))

    Public Sub New()
        Me.IsPersistentModule = True
        Instance = Me
        Me.CurrentModule = Me
    End Sub

    ''' <summary>
    ''' Shows one module: the module kept in its type's shared Instance, or a new one the first
    ''' time. Does nothing before the main module exists.
    ''' </summary>
    Private Class ShowModuleCommand
        Implements ICommand

        Private ReadOnly mModuleType As Type

        Public Sub New(ByVal moduleType As Type)
            mModuleType = moduleType
        End Sub

        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

        Public Function CanExecute(ByVal parameter As Object) As Boolean Implements ICommand.CanExecute
            Return True
        End Function

        Public Sub Execute(ByVal parameter As Object) Implements ICommand.Execute
            If NavigationMain.Instance Is Nothing Then Exit Sub
            Dim target As [Module] = CType(mModuleType.GetProperty("Instance").GetValue(Nothing, Nothing), [Module])
            If target Is Nothing Then target = CType(Activator.CreateInstance(mModuleType), [Module])
            NavigationMain.Instance.CurrentModule = target
        End Sub
    End Class

End Class
