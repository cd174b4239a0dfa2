' Builds a print page-setup panel: the constructor fills labels from the localized resources and
' gives the four margin editors a shared style and numeric mask. FillSettings creates a PrintInfo
' for ReportKind and copies its values into the controls, showing, hiding or disabling options
' according to the type of ActivePanel. SaveOptions copies the control values back into that same
' PrintInfo and calls StoreSettings. ActivePanel and ReportKind must be set before FillSettings,
' and FillSettings must run before SaveOptions, because pi is only created there.
Imports System.Windows
Imports System.Windows.Controls
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Editors.Validation
Public Class AsPageSetup
    Inherits UserControl

    ''' <summary>
    ''' Stays Nothing until FillSettings runs; SaveOptions writes into it without checking.
    ''' </summary>
    Public Property pi As PrintInfo

    ''' <summary>
    ''' Only its runtime type is used. Nothing or any other type gets the default layout, with Fit
    ''' to page shown and page breaks enabled.
    ''' </summary>
    Public Property ActivePanel As Object

    Public Sub New()

        InitializeComponent()

        SetFonts(Me)

        ' FindResource throws if no resource has this key, so the constructor fails rather than
        ' leaving the editors unstyled.
        Dim newstyle As Windows.Style = CType(Me.FindResource(New ComponentResourceKey(GetType(PopupCalcEditExt), "PopupCalcEditStyle1")), Windows.Style)

        txtMarginsLeft.Style = newstyle
        txtMarginsRight.Style = newstyle
        txtMarginsTop.Style = newstyle
        txtMarginsBottom.Style = newstyle
        gbPaperOrientation.Header = QuataVik.Core.Resources.PaperOrientation
        txtPortrait.Text = QuataVik.Core.Resources.PaperPortrait
        txtLandscape.Text = QuataVik.Core.Resources.PaperLandscape
        gbMargins.Header = QuataVik.Core.Resources.PaperMargins
        txtMarginsLeft.Mask = DecimalExtension.GetCurrencyFormat(2, 1)
        txtMarginsLeft.MaskUseAsDisplayFormat = True 'выровнять числа
        MarginsLeft.Label = QuataVik.Core.Resources.MarginLeft
        txtMarginsRight.Mask = DecimalExtension.GetCurrencyFormat(2, 1)
        txtMarginsRight.MaskUseAsDisplayFormat = True 'выровнять числа
        MarginsRight.Label = QuataVik.Core.Resources.MarginRight
        MarginsTop.Label = QuataVik.Core.Resources.MarginTop
        txtMarginsTop.Mask = DecimalExtension.GetCurrencyFormat(2, 1)
        txtMarginsTop.MaskUseAsDisplayFormat = True 'выровнять числа
        MarginsBottom.Label = QuataVik.Core.Resources.MarginBottom
        txtMarginsBottom.Mask = DecimalExtension.GetCurrencyFormat(2, 1)
        txtMarginsBottom.MaskUseAsDisplayFormat = True 'выровнять числа

        CompanyName.Content = QuataVik.Core.Resources.ShowCompanyName
        AsInfo.Content = QuataVik.Core.Resources.ShowAsInfoInPrint
        ShowLines.Content = QuataVik.Core.Resources.ShowLinesInPrintForms
        gbPrintTitle.Header = QuataVik.Core.Resources.OptionPrintHeader
        PrintTitleAlways.Content = QuataVik.Core.Resources.PrintTitleAlways
        PrintTitleIfOpen.Content = QuataVik.Core.Resources.PrintTitleIfOpen
        PrintTitleDoNotPrint.Content = QuataVik.Core.Resources.PrintTitleDoNotPrint
        PrintDate.Content = QuataVik.Core.Resources.OptionPrintDate
        FitToPage.Content = QuataVik.Core.Resources.FitToPage
        PrintFilter.Content = QuataVik.Core.Resources.PrintFilterCondition
        BreakPages.Content = QuataVik.Core.Resources.PrintEnablePageBreaks
        PrintPageNumbers.Content = QuataVik.Core.Resources.OptionPrintPageNumbers
        Scale.Label = QuataVik.Core.Resources.ScalePercent
    End Sub

    Public Sub FillSettings()
        ' TryCast yields Nothing for a different type, so each flag is true only when ActivePanel
        ' is that exact kind of panel.
        Dim isDataViewPanel = Not IsNothing(TryCast(ActivePanel, DataViewPanel))
        Dim isAsReportViewer = Not IsNothing(TryCast(ActivePanel, AsReportViewer))
        Dim isAsSpreadSheet = Not IsNothing(TryCast(ActivePanel, AsSpreadSheet))

        ' A fresh PrintInfo is built on every call, so anything typed into the controls but not
        ' saved is discarded.
        pi = New PrintInfo(ReportKind)

        ' For spreadsheets the scale editor replaces Fit to page, and the Always header option is
        ' disabled and cleared.
        If isAsSpreadSheet Then
            Scale.Visibility = Visibility.Visible
            FitToPage.Visibility = Visibility.Collapsed
            PrintTitleAlways.IsEnabled = False
            PrintTitleAlways.IsChecked = False
        Else
            Scale.Visibility = Visibility.Collapsed
            FitToPage.Visibility = Visibility.Visible
            PrintTitleAlways.IsEnabled = True
        End If
        FitToPage.IsChecked = pi.FitToPage
        gbPrintTitle.Visibility = Visibility.Visible

        ' PrintInfo holds margins as Single while the editors hold Double; SaveOptions converts
        ' them back with CSng.
        txtMarginsLeft.EditValue = CDbl(pi.MarginLeft)
        txtMarginsRight.EditValue = CDbl(pi.MarginRight)
        txtMarginsTop.EditValue = CDbl(pi.MarginTop)
        txtMarginsBottom.EditValue = CDbl(pi.MarginBottom)

        BreakPages.IsChecked = pi.EnablePageBreaks

        If isDataViewPanel Then
            BreakPages.IsEnabled = False
        Else
            BreakPages.IsEnabled = True
        End If

        Dim pph = pi.PrintHeader

        PrintFilter.IsChecked = pi.PrintFilterCondition
        ' Each header option is tested on its own. A stored "Always" on a spreadsheet, or any
        ' unrecognised value, leaves all three options unchecked.
        If pph = "Always" AndAlso Not isAsSpreadSheet Then
            PrintTitleAlways.IsChecked = True
        Else
            PrintTitleAlways.IsChecked = False
        End If
        If pph = "DoNotPrint" Then
            PrintTitleDoNotPrint.IsChecked = True
        Else
            PrintTitleDoNotPrint.IsChecked = False
        End If
        If pph = "PrintIfOpen" Then
            PrintTitleIfOpen.IsChecked = True
        Else
            PrintTitleIfOpen.IsChecked = False
        End If

        If isAsReportViewer Then PrintFilter.Visibility = Visibility.Collapsed

        PrintTitleDoNotPrint.IsEnabled = True
        PrintTitleIfOpen.IsEnabled = True

        If pi.PrintDate Then PrintDate.IsChecked = True Else PrintDate.IsChecked = False
        If pi.PrintPageNumbers Then PrintPageNumbers.IsChecked = True Else PrintPageNumbers.IsChecked = False

        ' Any orientation other than the exact string "Portrait" is shown as landscape.
        If pi.PaperOrientation = "Portrait" Then
            chkPortrait.IsChecked = True
            chkLandscape.IsChecked = False
        Else
            chkPortrait.IsChecked = False
            chkLandscape.IsChecked = True
        End If

        ' In VB a Nothing string compares equal to "", so an unset ReportKind also shows AsInfo.
        If ReportKind = "" Then AsInfo.Visibility = Visibility.Visible Else AsInfo.Visibility = Visibility.Collapsed

        ShowLines.Visibility = Visibility.Visible

        AsInfo.IsChecked = pi.PrintASInfo
        ShowLines.IsChecked = pi.ShowLines
        CompanyName.IsChecked = pi.PrintCompanyName
        txtScale.EditValue = pi.ScalePercent
    End Sub

    Public Property ReportKind As String
    ''' <summary>
    ''' Relies on pi from an earlier FillSettings call and writes into that same object.
    ''' </summary>
    Public Sub SaveOptions()
        ' IsChecked is a nullable Boolean. An unset value counts as False here, which saves
        ' "Landscape".
        If chkPortrait.IsChecked Then
            pi.PaperOrientation = "Portrait"
        Else
            pi.PaperOrientation = "Landscape"
        End If

        pi.MarginLeft = CSng(txtMarginsLeft.EditValue)
        pi.MarginRight = CSng(txtMarginsRight.EditValue)
        pi.MarginTop = CSng(txtMarginsTop.EditValue)
        pi.MarginBottom = CSng(txtMarginsBottom.EditValue)

        ' The checks run in order, so a later checked option overrides an earlier one. If none is
        ' checked, PrintHeader keeps the value it was loaded with.
        If PrintTitleAlways.IsChecked Then
            pi.PrintHeader = "Always"
        End If

        If PrintTitleDoNotPrint.IsChecked Then
            pi.PrintHeader = "DoNotPrint"
        End If

        If PrintTitleIfOpen.IsChecked Then
            pi.PrintHeader = "PrintIfOpen"
        End If

        pi.PrintDate = PrintDate.IsChecked
        pi.PrintPageNumbers = PrintPageNumbers.IsChecked
        pi.FitToPage = FitToPage.IsChecked
        pi.EnablePageBreaks = BreakPages.IsChecked
        pi.PrintFilterCondition = PrintFilter.IsChecked
        pi.PrintASInfo = AsInfo.IsChecked
        pi.ShowLines = ShowLines.IsChecked
        pi.PrintCompanyName = CompanyName.IsChecked
        ' The implicit conversion to Integer rounds half to even when EditValue holds a fractional
        ' number, so 72.5 becomes 72.
        Dim val As Integer = txtScale.EditValue
        pi.ScalePercent = val
        ' Called only after every field has been assigned, so StoreSettings sees the complete set
        ' of values.
        pi.StoreSettings()
    End Sub
End Class
