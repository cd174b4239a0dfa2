' Sets up the main window: it applies font size, font family and theme from the UI settings, then
' registers the navigation modules as model/view pairs with MvvmRoot. The three public methods
' translate between string keys and modules. GetCurrentModuleCode turns the active module's type
' into a short code. NavigateToCommandByKey accepts the same codes and runs the matching
' NavigationMain command. GetSubSystemByKey uses a different key set, so "Accounting" maps to 1
' but "Acc" maps to 0.
Imports SolriVik
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Core.MvvmSample

Partial Public Class MainNavigationWindow

    Sub New()

        ' Этот вызов является обязательным.
        InitializeComponent()

        ' Добавьте все инициализирующие действия после вызова InitializeComponent().
        Me.FontSize = QuataVik.Core.UI.Settings.GetFontSize(False)
        ' The settings supply a family name string, which is wrapped in a WPF FontFamily.
        Me.FontFamily = New Windows.Media.FontFamily(QuataVik.Core.UI.Settings.GetFontFamily(False))
        ThemeManager.SetTheme(Me, New Theme(QuataVik.Core.UI.Settings.GetApplicationTheme(False)))

        MvvmRoot.BeginInit()

        ' Only the NavigationMain module is added between BeginInit and EndInit; the eight section
        ' modules are added after EndInit.
        MvvmRoot.Modules.Add(New ModuleDescription() With {.ModuleType = GetType(NavigationMain), .ViewType = GetType(MainView)})
        MvvmRoot.EndInit()

        MvvmRoot.Modules.Add(New ModuleDescription() With {.ModuleType = GetType(AccountingModel), .ViewType = GetType(AccountingView)})
        MvvmRoot.Modules.Add(New ModuleDescription() With {.ModuleType = GetType(BankModel), .ViewType = GetType(BankView)})
        MvvmRoot.Modules.Add(New ModuleDescription() With {.ModuleType = GetType(MaterialsModel), .ViewType = GetType(MaterialsView)})
        MvvmRoot.Modules.Add(New ModuleDescription() With {.ModuleType = GetType(FixedAssetsModel), .ViewType = GetType(FixedAssetsView)})
        MvvmRoot.Modules.Add(New ModuleDescription() With {.ModuleType = GetType(WagesAssistModel), .ViewType = GetType(WagesAssistView)})
        MvvmRoot.Modules.Add(New ModuleDescription() With {.ModuleType = GetType(WagesModel), .ViewType = GetType(WagesView)})
        MvvmRoot.Modules.Add(New ModuleDescription() With {.ModuleType = GetType(ShortLifeItemsModel), .ViewType = GetType(ShortLifeItemsView)})
        MvvmRoot.Modules.Add(New ModuleDescription() With {.ModuleType = GetType(AdminToolsModel), .ViewType = GetType(AdminToolsView)})

    End Sub

    Public Function GetCurrentModuleCode() As String
        ' MainModule.CurrentModule must be set here, because calling GetType on Nothing throws.
        Dim mType As Type = MvvmRoot.MainModule.CurrentModule.GetType()
        ' The comparisons use exact type identity, so a subclass of any listed model falls through
        ' to the "Main" default.
        If mType Is GetType(NavigationMain) Then
            Return "Main"
        ElseIf mType Is GetType(AccountingModel) Then
            Return "Acc"
        ElseIf mType Is GetType(BankModel) Then
            Return "Bank"
        ElseIf mType Is GetType(MaterialsModel) Then
            Return "Materials"
        ElseIf mType Is GetType(FixedAssetsModel) Then
            Return "FixedAssets"
        ElseIf mType Is GetType(WagesAssistModel) Then
            Return "WagesAssist"
        ElseIf mType Is GetType(WagesModel) Then
            Return "Wages"
        ElseIf mType Is GetType(ShortLifeItemsModel) Then
            Return "ShortLifeItems"
        ElseIf mType Is GetType(AdminToolsModel) Then
            Return "AdminTools"
        End If
        ' Any unlisted module type is reported as "Main", the same code that NavigationMain gets.
        Return "Main"
    End Function

    ''' <summary>
    ''' This method uses full section names instead of the module codes, and every unknown key gives
    ''' 0. For example, "Wages" gives 2, while "WagesAssist", "Acc" and "Main" each give 0.
    ''' </summary>
    Public Function GetSubSystemByKey(sKey As String) As Short
        Select Case sKey
            Case "Accounting"
                Return 1
            Case "Bank"
                Return 6
            Case "Materials"
                Return 4
            Case "FixedAssets"
                Return 3
            Case "Wages"
                Return 2
            Case "ShortLifeItems"
                Return 5
            Case "AdminTools"
                Return 8
            Case Else
                Return 0
        End Select
    End Function

    Public Sub NavigateToCommandByKey(sKey As String)
        Dim command As Windows.Input.ICommand = Nothing
        ' "Main" and unknown keys match no case, so command stays Nothing.
        Select Case sKey
            Case "Acc"
                command = NavigationMain.ShowAccountingViewCommand
            Case "Bank"
                command = NavigationMain.ShowBankViewCommand
            Case "Materials"
                command = NavigationMain.ShowMaterialsViewCommand
            Case "FixedAssets"
                command = NavigationMain.ShowFixedAssetsViewCommand
            Case "WagesAssist"
                command = NavigationMain.ShowWagesAssistantCommand
            Case "Wages"
                command = NavigationMain.ShowWagesViewCommand
            Case "ShortLifeItems"
                command = NavigationMain.ShowShortLifeItemsViewCommand
            Case "AdminTools"
                command = NavigationMain.ShowAdminToolsViewCommand
        End Select
        ' This guard turns an unmatched key into a no-op rather than a null call.
        If Not IsNothing(command) Then
            command.Execute(Nothing)
        End If
    End Sub

End Class
