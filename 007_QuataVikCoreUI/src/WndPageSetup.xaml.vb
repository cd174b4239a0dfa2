' A page-setup dialog that wraps a PageSetup control. Setting ReportKind passes the report key to
' that control, along with the current panel, and loads its settings. OK saves the options and
' Cancel discards them.
Imports System.Windows
Imports QuataVik
Imports System.Windows.Media.Effects
Public Class WndPageSetup
    Private Property IsSpreadSheet As Boolean = False

    Public Property ReportKind As String
        Get
            ' Returns the key as the control stores it, which includes any spreadsheet prefix.
            Return PageSetup.ReportKind
        End Get
        Set
            If TypeOf Settings.HostingEnvironment.CurrentPanel Is AsSpreadSheet Then
                    IsSpreadSheet = True
                Else
                    IsSpreadSheet = False
                End If

                ' Spreadsheet panels use separate settings keys; a value of "Invoice" becomes
                ' "SPS_Invoice" when the current panel is an AsSpreadSheet.
                PageSetup.ReportKind = If(IsSpreadSheet, "SPS_" & Value, Value)
                PageSetup.ActivePanel = Settings.HostingEnvironment.CurrentPanel
                PageSetup.FillSettings()

        End Set
    End Property

    Public Sub New()

        ' Этот вызов является обязательным для конструктора.
        InitializeComponent()

        ' Добавьте все инициализирующие действия после вызова InitializeComponent().
        Title = Core.Resources.PreviewOptions

        OkButton.Content = Core.Resources.Ok
        CancelButton.Content = Core.Resources.Cancel
        Me.Owner = HostingEnvironment

        FontFamily = New Windows.Media.FontFamily(Settings.GetFontFamily())
        FontSize = Settings.GetFontSize()

        Icon = Settings.GetImage("page_setup_16.png")

    End Sub

    Private Sub Cancel_clicked(sender As Object, e As RoutedEventArgs)
        DialogResult = False
    End Sub

    Private Sub Ok_clicked(sender As Object, e As RoutedEventArgs)
        ' Options are saved before DialogResult is set, because setting it closes the window.
        PageSetup.SaveOptions()
        DialogResult = True
    End Sub

End Class
