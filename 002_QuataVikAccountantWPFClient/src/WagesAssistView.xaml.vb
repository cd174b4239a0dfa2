' Builds the wages assistant page: numbered step panels are filled with bold header captions and
' hyperlink items, and each hyperlink carries a navigation command in its Tag. The constructor
' fills the panels only after InitializeComponent has created them, and sets the background
' colours last. A click on a link goes to NavigateToCommand, which passes the command to the
' hosting environment's navigation bar controller. If the user's access check failed when the item
' was built, the click goes to AccessDenied instead. Access is decided once, when the page is
' constructed, not on each click.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Navigation
Imports QuataVik.Core
Imports QuataVik.Core.UI.Navigation
Imports QuataVik.Accountant.BusinessObjects
Imports BORes = QuataVik.Accountant.BusinessObjects.Resources.Resources

Partial Public Class WagesAssistView
    Inherits DevExpress.Xpf.Core.MvvmSample.ModuleView

#Region "Private methods"
    ''' <summary>
    ''' Navigation panels and step markers get separate brushes, so the two kinds of button look
    ''' different after the constructor has filled them.
    ''' </summary>
    Private Sub SetBackgroundBrush()
        Dim btnNavBrush As Brush = Brushes.White
        Dim btnStepBrush As Brush = New BrushConverter().ConvertFrom("#a8a8a8")
        Button1.Background = btnNavBrush
        Button21.Background = btnNavBrush
        Button22.Background = btnNavBrush
        Button3.Background = btnNavBrush
        Button41.Background = btnNavBrush
        Button42.Background = btnNavBrush
        Button51.Background = btnNavBrush
        Button52.Background = btnNavBrush
        Button6.Background = btnNavBrush
        btnStep1.Background = btnStepBrush
        btnStep2.Background = btnStepBrush
        btnStep3.Background = btnStepBrush
        btnStep4.Background = btnStepBrush
        btnStep5.Background = btnStepBrush
        btnStep6.Background = btnStepBrush
    End Sub
#End Region

#Region "Public methods"
    Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Every caption below comes from the business-object resources, so the page text follows
        ' the resource culture rather than the XAML.
        PageTitle.Text = BORes.WgAstTitle

        'Step 1
        Button1.Children.Add(CreateNavItem(New NavigationBarCommand(BORes.WgAstBtn1, CInt(NavigationBarCommands.WgAssistCost), Nothing, True, ""), False))
        'Step 21
        Button21.Children.Add(CreateHeaderItem(BORes.WgAstBtn21))
        'Step 3
        Button3.Children.Add(CreateNavItem(New NavigationBarCommand(BORes.WgEntriesCaption, CInt(NavigationBarCommands.WgEntries), Nothing, True, "")))
        'Step 41
        Button41.Children.Add(CreateHeaderItem(BORes.WgAstBtn41))
        'Step 51
        Button51.Children.Add(CreateHeaderItem(BORes.Payment))
        'Step 6
        Button6.Children.Add(CreateNavItem(New NavigationBarCommand(BORes.WgAstBtn6, CInt(NavigationBarCommands.WG_CalculationSheet), Nothing, True, ""), False))
        'Step 22
        With Button22
            ' Step 22 mixes one bold header with two links, so the children stack in the order
            ' they are added here.
            .Children.Add(CreateHeaderItem(BORes.WgAstBtn22Itm1))
            ' True is passed explicitly here, but it is also the default, so this item is
            ' access-checked just like the insurance benefit link below.
            .Children.Add(CreateNavItem(New NavigationBarCommand(BORes.Salary, CInt(NavigationBarCommands.WG_ConstFeeHold), Nothing, True, ""), True))
            .Children.Add(CreateNavItem(New NavigationBarCommand(BORes.WgInsBenefit, CInt(NavigationBarCommands.WG_InsBenefit), Nothing, True, "")))
        End With

        'Step 42
        With Button42
            .Children.Add(CreateHeaderItem(BORes.PaymentType))
            .Children.Add(CreateNavItem(New NavigationBarCommand(BORes.WgAstBtn42Itm2, CInt(NavigationBarCommands.WG_Payments), Nothing, True, "")))
            .Children.Add(CreateNavItem(New NavigationBarCommand(BORes.WgAstBtn42Itm3, CInt(NavigationBarCommands.WGAssistant_ExportToInternetBank), Nothing, True, "")))
        End With

        'Step 52
        With Button52
            ' All three cash-out items pass False, so they skip the access check and always
            ' navigate.
            .Children.Add(CreateNavItem(New NavigationBarCommand(BORes.CashOutDocGeneral, CInt(NavigationBarCommands.WGAssistant_CashOut), Nothing, True, ""), False))
            .Children.Add(CreateNavItem(New NavigationBarCommand(BORes.CashOutDocsByEmpl, CInt(NavigationBarCommands.WGAssistant_CashOutDocsByEmployees), Nothing, True, ""), False))
            .Children.Add(CreateNavItem(New NavigationBarCommand(BORes.PaymentOrdersByEmpl, CInt(NavigationBarCommands.WGAssistant_PayOrdersByEmployees), Nothing, True, ""), False))
        End With

        ' Runs after all panels are filled, so every panel, including those without children, ends
        ' up with its brush.
        SetBackgroundBrush()
    End Sub
#End Region 'Public methods

#Region "Shared methods"
    ''' <summary>
    ''' Wraps the command caption in a Run inside a Hyperlink inside a centred, wrapping TextBlock.
    ''' The command is stored in the hyperlink's Tag for the click handler to read. If CheckAccess
    ''' is False, the user-access check is skipped.
    ''' </summary>
    Private Shared Function CreateNavItem(cmd As NavigationBarCommand, Optional CheckAccess As Boolean = True) As TextBlock
        Dim hl As New Hyperlink()
        Dim hlr As New Run(cmd.Caption)
        Dim ht As New TextBlock() With {.TextAlignment = TextAlignment.Center, .VerticalAlignment = VerticalAlignment.Center}
        hl.Inlines.Add(hlr)
        ht.Inlines.Add(hl)
        ht.TextWrapping = TextWrapping.Wrap
        hl.Foreground = New BrushConverter().ConvertFrom("#222222")
        ' A NavigateUri must be set for a Hyperlink to raise RequestNavigate, and the handlers
        ' below depend on that event; the address chosen depends on the localization.
        If SettingsHelper.Localization = Localizations.Georgia Then
            hl.NavigateUri = New Uri("http://www.partner.example")
        Else
            hl.NavigateUri = New Uri("http://www.vendor.example")
        End If
        hl.Tag = cmd.Command
        ht.Margin = New System.Windows.Thickness(5)
        ht.FontSize = 12
        ht.FontWeight = FontWeights.Normal
        ' OrElse short-circuits, so UserAccess is not called at all when CheckAccess is False.
        If Not CheckAccess OrElse Main.BOS.UserAccess((SubSystemTypes.AccountantSS), cmd.Command, True) Then
            AddHandler hl.RequestNavigate, AddressOf NavigateToCommand
        Else
            AddHandler hl.RequestNavigate, AddressOf AccessDenied
        End If
        Return ht
    End Function

    ''' <summary>
    ''' Produces a non-clickable caption with the same margin, size and alignment as the link items,
    ''' differing only in its bold weight.
    ''' </summary>
    Private Shared Function CreateHeaderItem(Caption As String) As TextBlock
        Return New TextBlock() With {.TextWrapping = TextWrapping.Wrap,
                         .Foreground = New BrushConverter().ConvertFrom("#222222"),
                         .Margin = New System.Windows.Thickness(5), .FontSize = 12, .FontWeight = FontWeights.Bold, .Text = Caption, .TextAlignment = TextAlignment.Center, .VerticalAlignment = VerticalAlignment.Center}
    End Function
    ''' <summary>
    ''' Reads back the command that CreateNavItem stored in the hyperlink Tag and runs it in the
    ''' accountant subsystem.
    ''' </summary>
    Private Shared Sub NavigateToCommand(sender As Object, e As RequestNavigateEventArgs)
        Dim cmd = CType(CType(sender, Documents.Hyperlink).Tag, NavigationBarCommands)
        If Not IsNothing(cmd) Then
            Dim ncmd As New NavigationCommand With {.Command = cmd, .Subsystem = SubSystemTypes.AccountantSS}
            UI.Settings.HostingEnvironment.NavigationBarsController.ExecuteCommand(ncmd)
        End If
        ' Marking the event handled keeps the hyperlink from following its NavigateUri, so only
        ' the in-app command runs.
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Reports the denial through the shared UI error handler instead of navigating.
    ''' </summary>
    Private Shared Sub AccessDenied(sender As Object, e As RequestNavigateEventArgs)
        UI.Settings.ErrorHandler(New ASException(QuataVik.Core.Resources.AccessDenied))
    End Sub

    Private Shared Sub SetHyperlinkColor(sender As Object, e As MouseEventArgs)
        With DirectCast(sender, Documents.Hyperlink)
            .Foreground = Brushes.White
        End With
    End Sub
    Private Shared Sub UnSetHyperlinkColor(sender As Object, e As MouseEventArgs)
        With DirectCast(sender, Documents.Hyperlink)
            .Foreground = Brushes.White
        End With
    End Sub

#End Region

    ''' <summary>
    ''' Leaves the routed event unhandled, so it keeps bubbling to parent elements.
    ''' </summary>
    Private Sub IgnoreClick(sender As Object, e As Windows.RoutedEventArgs)
        e.Handled = False
    End Sub
End Class
