' Shows a dialog in which the user types or scans a product barcode, and looks it up with
' HostingEnvironment.BOS.CSBase.GetGoodFromBarCode. Invoke builds the layout: a header image and
' title, a description, a scan illustration, the barcode editor with a status line beside it, and
' a "don't show again" checkbox. It then returns the result of ShowDialog. Typed edits and scanner
' input both go through ProcessBarCodeData, which keeps BarCode, B2BGoodRow and the status text in
' step with each other. When the window validates, the checkbox state is written to the current
' user's registry.
Imports System.Windows
Imports System.Windows.Controls
Imports QuataVik.Core.b2bClient
Imports QuataVik.Core.MasterTables.RightControl
Imports Microsoft.Win32

Public Class BarcodeFromb2bCloudDialogWindow
    Inherits DialogWindow

    Public Sub New()
        MyBase.New()
    End Sub

    Private WithEvents TE_BarCode As TextEditExt

    ''' <summary>
    ''' Holds the matched catalog row, or Nothing when the last input did not match. Callers read it
    ''' after Invoke returns.
    ''' </summary>
    Public B2BGoodRow As b2bUnitedProductRowBase

    ''' <summary>
    ''' Holds the barcode text only when the last input was valid and 8, 12 or 13 characters long.
    ''' Otherwise it is reset to "". It stays set even when the lookup finds no row.
    ''' </summary>
    Public BarCode As String = ""

    ''' <summary>
    ''' Shows either the matched good's name or the NothingWasFound text. It is only created inside
    ''' Invoke, so barcode processing depends on Invoke having run first.
    ''' </summary>
    Private statusTextBlock As TextBlock
    Private chkNotShowAgain As CheckEditExt

    Public Function Invoke() As Boolean?
        HostingEnvironment.BOS()
        Me.Caption = Core.Resources.AddNewMT
        Width = 2000
        Dim CloudImage = AddHorizontalLayoutGroup()
        Dim ImageEdit As New DevExpress.Xpf.Editors.ImageEdit()
        ImageEdit.Source = GetImage("b2b_160x80.png")
        ImageEdit.IsEnabled = False
        ImageEdit.ShowBorder = False
        ImageEdit.Stretch = System.Windows.Media.Stretch.Fill
        ImageEdit.Height = 80
        ImageEdit.Width = 160
        ImageEdit.Margin = New System.Windows.Thickness(0, 0, 0, 0)
        Dim TitleLabel As New Windows.Controls.Label
        Dim TitleTB As New System.Windows.Controls.TextBlock
        TitleTB.Text = Core.Resources.Unitedb2bCloudGoodsCatalog
        TitleTB.HorizontalAlignment = HorizontalAlignment.Center
        TitleTB.TextWrapping = TextWrapping.Wrap
        TitleTB.FontSize = 26
        TitleTB.Foreground = Media.Brushes.Gray
        TitleLabel.Content = TitleTB
        TitleLabel.Margin = New System.Windows.Thickness(0, 17, 0, 0)
        TitleLabel.HorizontalAlignment = HorizontalAlignment.Left
        TitleLabel.Width = SizeCalculator.Width(590)
        TitleLabel.Height = SizeCalculator.Height(50)
        AddControl(CloudImage, "CloudImage", "", ImageEdit)
        AddControl(CloudImage, "Title", "", TitleLabel)
        '---------------------------
        Dim TextGroup = AddHorizontalLayoutGroup()
        Dim DescriptionLabel As New Windows.Controls.Label
        Dim DescriptionTB As New System.Windows.Controls.TextBlock
        DescriptionTB.Text = String.Format(Core.Resources.Unitedb2bCloudGoodsCatalogText, HostingEnvironment.ApplicationName)
        DescriptionTB.TextWrapping = TextWrapping.Wrap
        DescriptionTB.HorizontalAlignment = HorizontalAlignment.Center
        DescriptionTB.TextAlignment = TextAlignment.Center
        DescriptionTB.Foreground = Media.Brushes.Gray
        DescriptionTB.FontSize = 13
        DescriptionTB.LineHeight = 20
        DescriptionLabel.Content = DescriptionTB
        DescriptionLabel.VerticalAlignment = VerticalAlignment.Top
        DescriptionLabel.HorizontalAlignment = HorizontalAlignment.Center
        DescriptionLabel.Margin = New System.Windows.Thickness(150, 0, 0, 0)
        DescriptionLabel.Width = SizeCalculator.Width(550)
        DescriptionLabel.Height = SizeCalculator.Height(120)
        AddControl(TextGroup, "Text", "", DescriptionLabel)
        '-----------------------
        Dim ImageGroup = AddHorizontalLayoutGroup()
        Dim ScanBarcodeImage As New DevExpress.Xpf.Editors.ImageEdit()
        ScanBarcodeImage.Source = GetImage("ScanBarcode.png")
        ScanBarcodeImage.Stretch = System.Windows.Media.Stretch.Fill
        ScanBarcodeImage.IsEnabled = False
        ScanBarcodeImage.ShowBorder = False
        ScanBarcodeImage.Margin = New System.Windows.Thickness(290, 0, 0, 0)
        ScanBarcodeImage.Height = 179
        ScanBarcodeImage.Width = 459
        AddControl(ImageGroup, "ScаnBarcode", "", ScanBarcodeImage)
        '-----------------------
        Dim FillBarcodeGroup = AddHorizontalLayoutGroup()
        Dim BarCodeLabel = New Windows.Controls.Label
        Dim BarCodeTB = New System.Windows.Controls.TextBlock
        BarCodeTB.Text = Core.Resources.FillBarCode
        BarCodeTB.TextWrapping = TextWrapping.Wrap
        BarCodeTB.HorizontalAlignment = HorizontalAlignment.Center
        BarCodeTB.TextAlignment = TextAlignment.Center
        BarCodeTB.Foreground = Media.Brushes.Gray
        BarCodeTB.FontSize = 13
        BarCodeTB.LineHeight = 20
        BarCodeLabel.Content = BarCodeTB
        BarCodeLabel.BorderThickness = New System.Windows.Thickness(0, 0, 0, 0)
        BarCodeLabel.Margin = New System.Windows.Thickness(279, -35, 0, 0)
        BarCodeLabel.Width = SizeCalculator.Width(250)
        BarCodeLabel.Height = SizeCalculator.Height(50)
        AddControl(FillBarcodeGroup, "BarCodeText", "", BarCodeLabel)
        '-----------------------
        '-----------------------
        Dim BarcodeGroup = AddVerticalLayoutGroup()
        BarcodeGroup.HorizontalAlignment = HorizontalAlignment.Center
        ' The culture name is upper-cased before the comparison, so "en-US" matches. The barcode
        ' group is shifted left by -50 for that culture and by -93 for every other culture.
        If SettingsHelper.GetCurrentCultureName.ToUpper = "EN-US" Then
            BarcodeGroup.Margin = New System.Windows.Thickness(-50, 0, 0, 0)
        Else
            BarcodeGroup.Margin = New System.Windows.Thickness(-93, 0, 0, 0)
        End If
        Dim BCGroup = AddHorizontalLayoutGroup(BarcodeGroup)
        BCGroup.Margin = New System.Windows.Thickness(72, 0, 0, 0)
        ' Assigning to the WithEvents field hooks up TE_BarCode_EditValueChanged. From this point
        ' on, edits in this box trigger barcode processing.
        TE_BarCode = AddStringControl(BCGroup, "BarCode", Core.Resources.BarCode + " (F2)", 20)
        Dim statusLabel = New Controls.Label
        statusTextBlock = New TextBlock With {.Text = "",
            .Width = 130,
            .Foreground = Windows.Media.Brushes.Blue}
        statusLabel.Content = statusTextBlock
        AddControl(BCGroup, "StatusText", "", statusLabel)

        Dim CheckGroup = AddHorizontalLayoutGroup(BarcodeGroup)
        CheckGroup.Margin = New System.Windows.Thickness(72, 0, 0, 0)
        chkNotShowAgain = AddBooleanControl(CheckGroup, "NotShowAgain", Core.Resources.DontShowNextTimeThisWindow)
        ' Taking the checkbox out of tab order keeps keyboard navigation on the barcode editor.
        chkNotShowAgain.IsTabStop = False
        ' Focus is put on the editor before the dialog opens, so typing goes straight into it.
        TE_BarCode.Focus()
        Return ShowDialog()
    End Function

    Public Sub BarcodeFromb2bCloudDialogWindow_WindowValidation(window As DialogWindow, args As DialogWindowValidationArgs) Handles MyBase.WindowValidation
        ' CreateSubKey opens the settings key under HKEY_CURRENT_USER, or creates it if it is
        ' missing. The checkbox state is stored every time validation runs, whether or not a good
        ' was found. Close releases the key handle.
        Dim hk As RegistryKey = Registry.CurrentUser.CreateSubKey(SettingsHelper.RegistryKey)
        If hk IsNot Nothing Then
            hk.SetValue("ShowGoodsUnifiedAdditionWindow", chkNotShowAgain.IsChecked)
            hk.Close()
        End If
    End Sub

    ''' <summary>
    ''' The scanned text is put into the editor and processed right away. Focus then moves to the OK
    ''' button so the user can confirm with one key. Only ASException is caught here; any other
    ''' exception propagates to the caller.
    ''' </summary>
    Public Overrides Sub OnScanner(ScannerData As String)
        Try
            TE_BarCode.Text = ScannerData
            ProcessBarCodeData()
            OkButton.Focus()
        Catch ex As ASException
            ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike OnScanner, this handler passes every exception type to ErrorHandler.
    ''' </summary>
    Private Sub TE_BarCode_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles TE_BarCode.EditValueChanged
        Try
            ProcessBarCodeData()
        Catch ex As Exception
            ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Applies the same rules to every input. Blank text, or text that fails DoValidate, clears
    ''' BarCode and B2BGoodRow and shows NothingWasFound. For example, "12345" has length 5, so it
    ''' resets the same way. A 13-character code is stored in BarCode and then looked up.
    ''' </summary>
    Private Sub ProcessBarCodeData()
        If TE_BarCode.DoValidate AndAlso Not String.IsNullOrWhiteSpace(TE_BarCode.Text) Then
            ' 8, 12 and 13 are the lengths of EAN-8, UPC-A and EAN-13 codes. Only the length is
            ' checked here, not whether the characters are digits.
            If TE_BarCode.Text.Length = 8 OrElse TE_BarCode.Text.Length = 12 OrElse TE_BarCode.Text.Length = 13 Then
                BarCode = TE_BarCode.Text
                ' The lookup uses the editor text directly, which at this point equals the stored
                ' BarCode.
                Dim row = HostingEnvironment.BOS.CSBase.GetGoodFromBarCode(TE_BarCode.Text)
                If row IsNot Nothing Then
                    B2BGoodRow = row
                    statusTextBlock.Text = B2BGoodRow.Name
                Else
                    ' BarCode keeps its value in this branch, so a caller can see a barcode with
                    ' no matching row.
                    B2BGoodRow = Nothing
                    statusTextBlock.Text = Core.Resources.NothingWasFound
                End If
            Else
                statusTextBlock.Text = Core.Resources.NothingWasFound
                BarCode = ""
                B2BGoodRow = Nothing
            End If
        Else
            statusTextBlock.Text = Core.Resources.NothingWasFound
            BarCode = ""
            B2BGoodRow = Nothing
        End If
    End Sub

End Class
