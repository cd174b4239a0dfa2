' Builds and runs the program's options dialog. The constructor fills the general parameters and
' captions, opens on the General page and hides the menu items for subsystems the user cannot
' access. Each page has a b…Loaded flag, and StoreOptions saves a section only when that flag is
' True. Pressing OK calls Save, then StoreOptions, which calls ValidateOptions before any store.
' Validation collects numbered messages in errStr and raises them as one ASException, so nothing
' is stored while any check fails. Choosing an item in the menu tree shows that item's page and
' collapses the others.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports QuataVik.Core
Imports QuataVik.Core.BusinessObjects.GE
Imports QuataVik.Core.UI
Imports QuataVik.Core.UI.GE
Imports DevExpress.Xpf.Docking
Imports System.Windows
Imports System.Windows.Controls
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Resources
Imports QuataVik.Accountant.CloudConnector
Partial Public Class OptionsWindow
    Inherits DevExpress.Xpf.Core.DXWindow

    Private GeneralParamsList As Dictionary(Of Short, String)
    Private DocNumsList As List(Of ParamValues)
    ''' <summary>
    ''' Holds the rows of the accounts grid, which ValidateOptions checks with
    ''' DocumentGridRow.ValidateList only when bAccountsPanelLoaded is True.
    ''' </summary>
    Dim accList As List(Of ParamAccs)
    ''' <summary>
    ''' Holds the rows of the fixed-asset accounts grid, checked the same way when bFAParamsLoaded
    ''' is True.
    ''' </summary>
    Dim FA_Accs As List(Of ParamAccs)

    ''' <summary>
    ''' Holds the print template rows, validated only when bPrintTemplatesLoaded is True.
    ''' </summary>
    Dim DocTemplates As List(Of DocPrintTemplateRow)
    ''' <summary>
    ''' ValidateOptions resets errStr and ErrCount on every run; ErrCount supplies the number before
    ''' each message.
    ''' </summary>
    Private Property errStr() As String
    Private Property ErrCount() As Integer
    Dim firstActivation As Boolean
    Friend Property LanguageChanged As Boolean = False
    ''' <summary>
    ''' StoreThemesAndFonts sets this from the result of PanelThemes.SaveSettings, so it stays False
    ''' unless the themes page was loaded and saved.
    ''' </summary>
    Friend Property FontOrThemeChanged As Boolean = False
    Friend Property UseHRSystemChangedToChecked As Boolean = False
    ''' <summary>
    ''' Each of these flags gates both validation and storing of its section, so a page that was
    ''' never loaded is neither checked nor written.
    ''' </summary>
    Private bGeneralParamsLoaded As Boolean = False
    Private bFontsPanelLoaded As Boolean = False
    Private bCompanyParamsLoaded As Boolean = False
    Private bDocNumPanelLoaded As Boolean = False
    Private bPrintTemplatesLoaded As Boolean = False
    Private bAccountsPanelLoaded As Boolean = False
    Private bSystemParamsLoaded As Boolean = False
    Private bFAParamsLoaded As Boolean = False
    Private bSalaryParamsLoaded As Boolean = False
    Private bPageSetupLoaded As Boolean = False
    ''' <summary>
    ''' The constructor fills these from CanAccessDB; the salary and fixed-assets results also
    ''' decide whether their menu items are shown.
    ''' </summary>
    Private isHasAccessMaterialsSS As Boolean = False
    Private isHasAccessShortLifeItemsSS As Boolean = False
    Private isHasAccessSalarySS As Boolean = False
    Private isHasAccessFixedAssetsSS As Boolean = False
    Private LoadedGrids As New List(Of DocumentGridControl)

    ''' <summary>
    ''' HelpExecuted passes this topic to HelpProvider.Show.
    ''' </summary>
    Private Property HelpID() As String = "Options_General"

    Private WithEvents B_OrganizationData As System.Windows.Controls.Button
    Private WithEvents CE_UseHRSystem As DevExpress.Xpf.Editors.CheckEdit
    Dim CE_ExportToLocalFolder As CheckBox
    Dim CE_ExportToDropBox As CheckBox
    Private WithEvents BtnConnectDisConnect As System.Windows.Controls.Button
    Private WithEvents BtnBackUpPathBrowse As System.Windows.Controls.Button
    Dim TE_LocalBackupPath As TextEditExt
    Dim lblDropboxUser As TextBlock
    Dim bConnectedToDropBox As Boolean
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Any failure during setup goes to Settings.ErrorHandler, and the window is still created
        ' with whatever setup finished before the failure.
        Try
            Title = QuataVik.Core.Resources.Options
            ' Makes the hosting environment the owner of the dialog.
            MyBase.Owner = Settings.HostingEnvironment
            OkButton.Content = QuataVik.Core.Resources.Ok
            CancelButton.Content = QuataVik.Core.Resources.Cancel
            ' Add any initialization after the InitializeComponent() call.
            firstActivation = True
            FillGeneralParams()
            LoadCaptions()
            PageSetup.ReportKind = ""
            ' Selects General so the dialog opens on that page.
            MenuItemGeneral.IsSelected = True
            ' The B2B item is hidden for every user, whatever their access.
            MenuItemB2B.Visibility = Visibility.Collapsed
            isHasAccessMaterialsSS = Main.BOS.CS.CanAccessDB(SubSystemTypes.MaterialsSS)
            isHasAccessShortLifeItemsSS = Main.BOS.CS.CanAccessDB(SubSystemTypes.ShortLifeItemsSS)
            isHasAccessSalarySS = Main.BOS.CS.CanAccessDB(SubSystemTypes.SalarySS)
            ' Hiding the item keeps the wages page from being chosen, so bSalaryParamsLoaded
            ' cannot be set through it.
            If Not isHasAccessSalarySS Then
                MenuItemWages.Visibility = Visibility.Collapsed
            End If

            isHasAccessFixedAssetsSS = Main.BOS.CS.CanAccessDB(SubSystemTypes.FixedAssetsSS)
            If Not isHasAccessFixedAssetsSS Then
                MenuItemFixedAssets.Visibility = Visibility.Collapsed
            End If
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub
    ''' <summary>
    ''' e.Handled is set only when Save succeeds; on failure Save has already reported the error and
    ''' the window stays open.
    ''' </summary>
    Private Sub OkButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles OkButton.Click
        If Save() Then
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' StoreOptions passes its exceptions on, so a failed store is reported here and the function
    ''' returns False and leaves the window open. Otherwise it sets DialogResult to True and returns True.
    ''' </summary>
    Private Function Save() As Boolean
        Try
            StoreOptions()
        Catch ex As Exception
            Settings.ErrorHandler(ex)
            Return False
        End Try
        ' This runs only after a successful store, refreshing the status bar from the current
        ' company name.
        Settings.HostingEnvironment.StatusBarDBName = Main.BOS.CoreParams.CompanyName
        Me.DialogResult = True
        Return True
    End Function
    Private Sub StoreOptions()
        Dim bMaterialsAnalsChanged As Boolean

        ' Validation runs first and throws on any problem, so a failed check leaves every section
        ' unstored.
        ValidateOptions()
        ' Stores run in a fixed order, each one skipped when its page was not loaded.
        If bFontsPanelLoaded Then
            StoreThemesAndFonts()
        End If
        If bCompanyParamsLoaded Then
            StoreCompanyParams(bMaterialsAnalsChanged)
        End If

        If bGeneralParamsLoaded Then
            StoreGeneralParams()
        End If
        If bDocNumPanelLoaded Then
            StoreDocNums()
        End If
        If bAccountsPanelLoaded Then
            StoreAccs()
        End If

        If bSystemParamsLoaded Then
            StoreSystemParams()
        End If

        If bPageSetupLoaded Then
            StorePrintOptions()
        End If
        If bPrintTemplatesLoaded Then
            StoreDocumentPrintTemplates()
        End If

        If bFAParamsLoaded Then
            StoreFAOptions()
        End If
        If bSalaryParamsLoaded Then
            StoreSalaryOptions()
        End If
    End Sub
    Private Sub ValidateOptions()
        errStr = ""
        ErrCount = 0
        Dim DateBegin As DateEditControl
        Dim DateEnd As DateEditControl
        ' Only administrators have the working period checked.
        If Main.BOS.IsAdmin Then
            DateBegin = LogicalTreeHelper.FindLogicalNode(GeneralRekv, "DateBegin")
            DateEnd = LogicalTreeHelper.FindLogicalNode(GeneralRekv, "DateEnd")
            ' An unreadable begin or end date throws at once with a single message and skips the
            ' later checks.
            If Not DateBegin.DoValidate Then
                ErrCount += 1
                errStr &= vbCrLf & (ErrCount.ToString & ".").LeftAlign(3) _
                                          & QuataVik.Core.Resources.InvalidDate()
                Throw New QuataVik.Core.ASException(errStr.Trim)
            End If

            If Not DateEnd.DoValidate Then
                ErrCount += 1
                errStr &= vbCrLf & (ErrCount.ToString & ".").LeftAlign(3) _
                                          & QuataVik.Core.Resources.InvalidDate()
                Throw New QuataVik.Core.ASException(errStr.Trim)
            End If
            Dim d1 = DateBegin.EditValue
            Dim d2 = DateEnd.EditValue
            ' A begin date later than the end date adds the InvalidWorkingPeriod message, which is
            ' raised with the others at the end.
            If d1 > d2 Then
                ErrCount += 1
                errStr = vbCrLf & (ErrCount.ToString & ".").LeftAlign(3) _
                                          & QuataVik.Core.Resources.InvalidWorkingPeriod
            End If
        End If

        ' The material code and material name fields must each be non-blank and hold a value from
        ' their list.
        If bGeneralParamsLoaded Then
            Dim RSGEExportAsMaterialCodes As DropDownControl = LogicalTreeHelper.FindLogicalNode(GeneralRekv, "RSGEExportAsMaterialCodes")
            Dim rscaption As String = BusinessObjects.Resources.Resources.ExportAsMaterialCode
            If String.IsNullOrWhiteSpace(RSGEExportAsMaterialCodes.Code) Then
                ErrCount += 1
                errStr &= vbCrLf & (ErrCount.ToString & ".").LeftAlign(3) _
                                                  & String.Format(QuataVik.Core.Resources.FieldIsEmpty, rscaption)
                ' Expands the layout group that contains the field so the user can see which field
                ' failed.
                CType(CType(RSGEExportAsMaterialCodes.Parent, DevExpress.Xpf.LayoutControl.LayoutItem).Parent, DevExpress.Xpf.LayoutControl.LayoutGroup).IsCollapsed = False
            ElseIf Not RSGEExportAsMaterialCodes.DoValidate Then
                ErrCount += 1
                errStr &= vbCrLf & (ErrCount.ToString & ".").LeftAlign(3) & String.Format("""{0}"" - {1}", rscaption, Core.Resources.ValueDoesNotExistInTheList)
                CType(CType(RSGEExportAsMaterialCodes.Parent, DevExpress.Xpf.LayoutControl.LayoutItem).Parent, DevExpress.Xpf.LayoutControl.LayoutGroup).IsCollapsed = False
            End If
            ' Reuses the same variable for the material-names control, and the checks below repeat
            ' the code checks for it.
            RSGEExportAsMaterialCodes = LogicalTreeHelper.FindLogicalNode(GeneralRekv, "RSGEExportAsMaterialNames")
            rscaption = BusinessObjects.Resources.Resources.ExportAsMaterialName
            If String.IsNullOrWhiteSpace(RSGEExportAsMaterialCodes.Code) Then
                ErrCount += 1
                errStr &= vbCrLf & (ErrCount.ToString & ".").LeftAlign(3) _
                                                  & String.Format(QuataVik.Core.Resources.FieldIsEmpty, rscaption)
                CType(CType(RSGEExportAsMaterialCodes.Parent, DevExpress.Xpf.LayoutControl.LayoutItem).Parent, DevExpress.Xpf.LayoutControl.LayoutGroup).IsCollapsed = False
            ElseIf Not RSGEExportAsMaterialCodes.DoValidate Then
                ErrCount += 1
                errStr &= vbCrLf & (ErrCount.ToString & ".").LeftAlign(3) & String.Format("""{0}"" - {1}", rscaption, Core.Resources.ValueDoesNotExistInTheList)
                CType(CType(RSGEExportAsMaterialCodes.Parent, DevExpress.Xpf.LayoutControl.LayoutItem).Parent, DevExpress.Xpf.LayoutControl.LayoutGroup).IsCollapsed = False
            End If
        End If

        Dim AnalyticsCount As DevExpress.Xpf.Editors.SpinEdit = LogicalTreeHelper.FindLogicalNode(GeneralRekv, "AnalyticsCount")
        AnalyticsCount.DoValidate()

        ' Lowering the analytics count is refused while remains still use a dropped analytic. With
        ' a stored count of 2 and a new count of 0, both the Analytic2 and the Analytic1 checks
        ' run. Going from 2 to 1 checks Analytic2 only, and going from 1 to 0 checks Analytic1
        ' only. These messages carry no number.
        If Main.BOS.Params.AnalyticsCount > CInt(AnalyticsCount.Text.Trim) Then
            Select Case Main.BOS.Params.AnalyticsCount
                Case 1
                    If Main.BOS.CS.ExistAnalytic1Rem Then
                        ErrCount += 1
                        errStr &= vbCrLf & BusinessObjects.Resources.Resources.SomeRemsexistWithAnalytic1
                    End If
                Case 2
                    If Main.BOS.CS.ExistAnalytic2Rem Then
                        ErrCount += 1
                        errStr &= vbCrLf & BusinessObjects.Resources.Resources.SomeRemsexistWithAnalytic2
                    End If
                    If CInt(AnalyticsCount.Text.Trim) = 0 Then
                        If Main.BOS.CS.ExistAnalytic1Rem Then
                            ErrCount += 1
                            errStr &= vbCrLf & BusinessObjects.Resources.Resources.SomeRemsexistWithAnalytic1
                        End If
                    End If
            End Select
        End If

        ' When the wages page is loaded, its calculation date must pass DoValidate.
        If bSalaryParamsLoaded Then
            Dim calcDate As QuataVik.Core.UI.DateEditControl = LogicalTreeHelper.FindLogicalNode(WagesPanel, "WgCalcDate")
            If Not calcDate.DoValidate Then
                ErrCount += 1
                errStr &= vbCrLf & ((ErrCount.ToString & ".").LeftAlign(3)) & BusinessObjects.Resources.Resources.CalcDate & " - " & Core.Resources.InvalidDate
            End If
        End If
        ' An exception from ValidateList is turned into a message under the panel's caption. It
        ' does not raise ErrCount.
        If bAccountsPanelLoaded Then
            Try
                QuataVik.Core.DocumentGridRow.ValidateList(accList, Nothing, Nothing)
            Catch ex As Exception
                errStr &= vbCrLf & BusinessObjects.Resources.Resources.Accounts & " - " & ex.Message
            End Try
        End If
        If bFAParamsLoaded Then
            Try
                QuataVik.Core.DocumentGridRow.ValidateList(FA_Accs, Nothing, Nothing)
            Catch ex As Exception
                errStr &= vbCrLf & BusinessObjects.Resources.Resources.FixedAssets & " - " & ex.Message
            End Try
        End If
        If bPrintTemplatesLoaded Then
            Try
                QuataVik.Core.DocumentGridRow.ValidateList(DocTemplates, Nothing, Nothing)
            Catch ex As Exception
                errStr &= vbCrLf & Core.Resources.PrintTemplates & " - " & ex.Message
            End Try
        End If
        ' All collected problems are thrown as one exception, which StoreOptions passes on and Save
        ' shows through Settings.ErrorHandler.
        If errStr <> "" Then
            Throw New QuataVik.Core.ASException(errStr.Trim)
        End If
    End Sub

    Private Sub StorePrintOptions()
        ' PageSetup saves its own options.
        PageSetup.SaveOptions()
    End Sub

    Private Sub StoreThemesAndFonts()
        FontOrThemeChanged = PanelThemes.SaveSettings
    End Sub

    ''' <summary>
    ''' The menu tree shows one options page at a time: the page of the selected item becomes
    ''' visible (its IsVisibleChanged handler fills it the first time) and the others are hidden.
    ''' </summary>
    Private Sub TreeViewItem_ItemSelected(sender As Object, e As RoutedEventArgs)
        ' Maps each menu item to its page. The map is rebuilt on every selection.
        Dim pages As New Dictionary(Of TreeViewItem, UIElement) From {
            {MenuItemGeneral, GeneralRekv}, {MenuItemComp, CompanyRekv}, {MenuItemB2B, B2BPanel},
            {MenuItemThemesAndFonts, PanelThemes}, {MenuItemPrintOptions, PageSetup},
            {MenuItemPrintTemplates, PrintTemplates}, {MenuItemDocNum, DocNumbers}, {MenuItemAccounts, Accounts},
            {MenuItemWages, WagesPanel}, {MenuItemFixedAssets, FixedAssetsPanel}, {MenuItemBackUp, BackUp}}
        Dim selected As UIElement = Nothing
        ' An item that is not in the map changes nothing and leaves the event unhandled.
        If Not pages.TryGetValue(TryCast(sender, TreeViewItem), selected) Then Exit Sub
        For Each page In pages.Values
            If page IsNot selected Then page.Visibility = Visibility.Collapsed
        Next
        selected.Visibility = Visibility.Visible
        ' Marking the event handled keeps the bubbling selection event from reaching handlers on
        ' enclosing tree items, which would switch to their pages.
        e.Handled = True
    End Sub

    Private Sub HelpExecuted(sender As Object, e As ExecutedRoutedEventArgs)
        ' Opens the help topic named by HelpID, which defaults to Options_General.
        HelpProvider.Show(HelpID)
    End Sub

End Class
