' Copies values from the option editors back into the application's parameter stores,
' Main.BOS.Params and Main.BOS.CoreParams. Most Store routines find editors by name with
' LogicalTreeHelper.FindLogicalNode inside one layout panel and write trimmed text, check states,
' dates or codes; the document-number and account routines instead walk lists of old and new
' values. Many writes happen only when Main.BOS.IsAdmin is true, and the Armenian localization
' adds company and VAT fields. StoreGeneralParams and StoreSalaryOptions also set the
' LanguageChanged and UseHRSystemChangedToChecked fields. Window handlers clear the wait cursor on
' first activation and decide whether closing is cancelled.
Imports System.ComponentModel
Imports Microsoft.Win32
Imports System.Windows.Threading
Imports System.Windows.Controls
Imports System.Windows.Input
Imports DevExpress.Xpf
Imports DevExpress.Xpf.Grid
Imports QuataVik.Accountant.BusinessObjects
Imports System.Type
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports DevExpress.Xpf.Docking
Imports QuataVik.Accountant.BusinessObjects.Logics

Partial Public Class OptionsWindow
    Inherits DevExpress.Xpf.Core.DXWindow

#Region "OpenOptionsWindow"

#End Region


    ''' <summary>
    ''' Each field is looked up by control name, so a renamed control makes FindLogicalNode return
    ''' Nothing and the following member access throws. The company name goes to CoreParams while
    ''' the other company fields go to Params.
    ''' </summary>
    Private Sub StoreCompanyParams(ByRef bOptionsChanged As Boolean)
        Dim edt As Editors.TextEdit
        edt = System.Windows.LogicalTreeHelper.FindLogicalNode(CompanyRekv, "CompanyName")
        edt.Text.Trim()
        Main.BOS.CoreParams.CompanyName = edt.Text.Trim()
        edt = System.Windows.LogicalTreeHelper.FindLogicalNode(CompanyRekv, "BusinessAddress")
        edt.Text.Trim()
        Main.BOS.Params.CompanyBusAddr = edt.Text.Trim()
        edt = System.Windows.LogicalTreeHelper.FindLogicalNode(CompanyRekv, "LegalAddress")
        edt.Text.Trim()
        Main.BOS.Params.CompanyAddress = edt.Text.Trim()
        edt = System.Windows.LogicalTreeHelper.FindLogicalNode(CompanyRekv, "TaxCode")
        edt.Text.Trim()
        Main.BOS.Params.TaxCode = edt.Text.Trim()
        ' Outside the Armenian localization these parameters are not written and keep their stored
        ' values.
        If SettingsHelper.Localization = Localizations.ARMENIA Then
            edt = System.Windows.LogicalTreeHelper.FindLogicalNode(CompanyRekv, "TaxAreaCode")
            Main.BOS.Params.TaxAreaCode = edt.Text.Trim()

            edt = System.Windows.LogicalTreeHelper.FindLogicalNode(CompanyRekv, "StatReg")
            Main.BOS.Params.StateRegister = edt.Text.Trim()
            edt = System.Windows.LogicalTreeHelper.FindLogicalNode(CompanyRekv, "SocCode")
            Main.BOS.Params.SocCode = edt.Text.Trim()
            Dim dat As DateEditControl = System.Windows.LogicalTreeHelper.FindLogicalNode(CompanyRekv, "RegDate")
            ' The result of DoValidate is not consulted here, so EditValue is stored whatever it
            ' returns; StoreParambyName, by contrast, skips a date that fails validation.
            dat.DoValidate()
            Main.BOS.Params.StateRegDate = dat.EditValue
            edt = System.Windows.LogicalTreeHelper.FindLogicalNode(CompanyRekv, "SupBookN")
            Main.BOS.Params.SupplierBook = edt.Text.Trim()
        End If

        ' Each drop-down comment control is validated before its text is read, so the trimmed text
        ' stored reflects the editor after validation.
        Dim dc As DropDownCommentControl

        dc = System.Windows.LogicalTreeHelper.FindLogicalNode(CompanyRekv, "ManagerName")
        dc.DoValidate()
        dc.Text.Trim()
        Main.BOS.Params.ManagerName = dc.Text.Trim()
        dc = System.Windows.LogicalTreeHelper.FindLogicalNode(CompanyRekv, "ManagerPost")
        dc.DoValidate()
        dc.Text.Trim()
        Main.BOS.Params.ManagerPost = dc.Text.Trim()
        dc = System.Windows.LogicalTreeHelper.FindLogicalNode(CompanyRekv, "ChAccCaption")
        dc.DoValidate()
        dc.Text.Trim()
        Main.BOS.Params.ChiefAccountantPost = dc.Text.Trim()
        dc = System.Windows.LogicalTreeHelper.FindLogicalNode(CompanyRekv, "ChAccFIO")
        dc.DoValidate()
        dc.Text.Trim()
        Main.BOS.Params.ChiefAccountantName = dc.Text.Trim()
        dc = System.Windows.LogicalTreeHelper.FindLogicalNode(CompanyRekv, "CashierFIO")
        dc.DoValidate()
        dc.Text.Trim()
        Main.BOS.Params.CashierName = dc.Text.Trim()

        edt = System.Windows.LogicalTreeHelper.FindLogicalNode(CompanyRekv, "EmplPhone")
        edt.Text.Trim()
        Main.BOS.Params.Phone = edt.Text.Trim()

        edt = System.Windows.LogicalTreeHelper.FindLogicalNode(CompanyRekv, "Email")
        edt.Text.Trim()
        Main.BOS.Params.Email = edt.Text.Trim()

        ' The ByRef flag is reset to False on every run through this routine.
        bOptionsChanged = False
    End Sub

    Private Sub StoreGeneralParams()
        Dim edt As Editors.TextEdit
        Dim dc As DropDownControl
        Dim key As RegistryKey


        ' The working date range is written only for administrators; other users' editors are
        ' ignored.
        If Main.BOS.IsAdmin Then
            Dim dat As DateEditControl = System.Windows.LogicalTreeHelper.FindLogicalNode(GeneralRekv, "DateBegin")
            Dim dat2 As DateEditControl = System.Windows.LogicalTreeHelper.FindLogicalNode(GeneralRekv, "DateEnd")
            Main.BOS.Params.DateBegin(-1) = dat.EditValue
            Main.BOS.Params.DateEnd(-1) = dat2.EditValue
        End If

        Dim cmb As ComboBox = System.Windows.LogicalTreeHelper.FindLogicalNode(GeneralRekv, "Lang")

        ' CreateSubKey opens the current user's settings key, creating it if absent.
        key = Registry.CurrentUser.CreateSubKey(SettingsHelper.RegistryKey)

        ' DirectCast throws if the selected item is not a LanguageItem; with no selection lang is
        ' Nothing and reading Tag throws.
        Dim lang As LanguageItem = DirectCast(cmb.SelectedItem, LanguageItem)
        ' The culture name is upper-cased before comparison, so a Tag of "EN-US" against the
        ' culture "en-US" counts as unchanged, while a lower-case Tag would always count as a
        ' change.
        LanguageChanged = lang.Tag <> UCase(Settings.GetCurrentCultureName(True))

        If LanguageChanged Then
            If Not key Is Nothing Then
                key.SetValue("Culture", lang.Tag)
                key.Close()
            End If
        End If

        edt = System.Windows.LogicalTreeHelper.FindLogicalNode(GeneralRekv, "Vat")
        ' A disabled VAT editor leaves the stored rate alone. CDec uses the current culture and
        ' throws on text that is not a number, such as an empty string; "20" becomes 20.
        If edt.IsEnabled Then
            Main.BOS.Params.VAT() = CDec(edt.Text.Trim())
        End If

        If SettingsHelper.Localization = Localizations.ARMENIA Then
            edt = System.Windows.LogicalTreeHelper.FindLogicalNode(GeneralRekv, "InVat")
            If edt.IsEnabled Then
                Main.BOS.Params.VATIncluded() = CDec(edt.Text.Trim())
            End If
        End If

        Dim ck As Editors.CheckEdit = System.Windows.LogicalTreeHelper.FindLogicalNode(GeneralRekv, "AskCloseWindow")
        ' These three check boxes are stored per user, keyed by Main.BOS.UserId, unlike the
        ' database-wide settings around them.
        Main.BOS.CoreParams().QuestWhenCloseWind(Main.BOS.UserId) = ck.IsChecked
        ck = System.Windows.LogicalTreeHelper.FindLogicalNode(GeneralRekv, "SpreadsheetMode")
        Main.BOS.CoreParams().SpreadsheetMode(Main.BOS.UserId) = ck.IsChecked
        ck = System.Windows.LogicalTreeHelper.FindLogicalNode(GeneralRekv, "FilterPopupModeExcel")
        Main.BOS.CoreParams().FilterPopupModeExcel(Main.BOS.UserId) = ck.IsChecked
        StoreListSettings()

        dc = System.Windows.LogicalTreeHelper.FindLogicalNode(GeneralRekv, "RSGEExportAsMaterialCodes")
        ' The drop-down's Code is stored, not its displayed text.
        Main.BOS.Params.RSGEExportAsMaterialCodes = dc.Code

        dc = System.Windows.LogicalTreeHelper.FindLogicalNode(GeneralRekv, "RSGEExportAsMaterialNames")
        Main.BOS.Params.RSGEExportAsMaterialNames = dc.Code

        edt = System.Windows.LogicalTreeHelper.FindLogicalNode(GeneralRekv, "AnalyticsCount")
        ' CInt rounds half to even, so "2.5" becomes 2 and "3.5" becomes 4; empty text throws.
        Main.BOS.Params.AnalyticsCount = CInt(edt.Text.Trim())

        ck = System.Windows.LogicalTreeHelper.FindLogicalNode(GeneralRekv, "EntriesWithBand")
        Main.BOS.Params.EntriesWithBand = ck.IsChecked
    End Sub

    ''' <summary>
    ''' For administrators, every entry in GeneralParamsList is written, not only the changed ones:
    ''' true when its Value is selected in the list editor, false otherwise. The CEIP choice is
    ''' handled for every user.
    ''' </summary>
    Private Sub StoreListSettings()
        Dim listEditor As Editors.ListBoxEdit = System.Windows.LogicalTreeHelper.FindLogicalNode(GeneralRekv, "List")
        If Main.BOS.IsAdmin Then
            For Each genParam In GeneralParamsList
                If Not listEditor.SelectedItems.Contains(genParam.Value) Then
                    Main.BOS.Params.SetBoolParam(genParam.Key, False, -1, False)
                Else
                    Main.BOS.Params.SetBoolParam(genParam.Key, True, -1, False)
                End If
            Next
        End If
        Dim particpateCEIPSelected As Boolean = listEditor.SelectedItems.Contains(Core.Resources.ParticipateCEIP)
        ' The warning is logged only when participation was on and the item is now unselected.
        If Settings.IsParamParticipateCEIP AndAlso particpateCEIPSelected = False Then
            Settings.GibraltarLogWarning("Refuse from a participate customer experience improvement program(CEIP)", $"Database {Main.BOS.DatabaseName}", "System.Info")
        End If
        Settings.Set_CEIP_status(If(particpateCEIPSelected, 1, 0))
    End Sub

    ''' <summary>
    ''' A Nothing new value becomes "" so Trim can be called. Values are compared trimmed but stored
    ''' untrimmed: old "INV" and new "INV " count as equal and nothing is written. Unlike accounts,
    ''' document numbers are saved for every user.
    ''' </summary>
    Private Sub StoreDocNums()
        For Each doc In DocNumsList
            If IsNothing(doc.NewValue) Then
                doc.NewValue = ""
            End If
            If doc.NewValue.Trim <> doc.OldVAlue.Trim Then
                Main.BOS.Params.SetStringParam(doc.ParId, doc.NewValue, -1, True)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same compare-then-write rule as StoreDocNums, but only for administrators.
    ''' </summary>
    Private Sub StoreAccs()
        If Main.BOS.IsAdmin Then
            For Each acc In accList
                If IsNothing(acc.NewValue) Then
                    acc.NewValue = ""
                End If
                If acc.NewValue.Trim <> acc.OldVAlue.Trim Then
                    Main.BOS.Params.SetStringParam(acc.ParId, acc.NewValue, -1, True)
                End If
            Next
        End If

    End Sub

    Private Sub StoreFAOptions()
        If Main.BOS.IsAdmin Then
            For Each acc In FA_Accs
                If IsNothing(acc.NewValue) Then
                    acc.NewValue = ""
                End If
                If acc.NewValue.Trim <> acc.OldVAlue.Trim Then
                    Main.BOS.Params.SetStringParam(acc.ParId, acc.NewValue, -1, True)
                End If
            Next
        End If
        ' The next inventory number is stored as raw text for every user, outside the admin check.
        Dim txtEdit_NextInvNum As Editors.TextEdit = System.Windows.LogicalTreeHelper.FindLogicalNode(FixedAssetsPanel, "NextInvNum")
        Main.BOS.Params.NextInvNum = txtEdit_NextInvNum.Text
    End Sub

    ''' <summary>
    ''' The control is fetched once per candidate type with TryCast, so a type mismatch yields
    ''' Nothing instead of throwing. The first match in the order check box, calculator, spin, text,
    ''' date, drop-down decides the setter; since a DevExpress SpinEdit is also a TextEdit, testing
    ''' the spin editor first keeps it stored as an integer. A control matching none of them is not
    ''' stored.
    ''' </summary>
    Private Sub StoreParambyName(ParId As Short, CntrlName As String, PanelName As DevExpress.Xpf.LayoutControl.LayoutControl)
        Dim ck As Editors.CheckEdit = TryCast(System.Windows.LogicalTreeHelper.FindLogicalNode(PanelName, CntrlName), Editors.CheckEdit)
        Dim edt As Editors.TextEdit = TryCast(System.Windows.LogicalTreeHelper.FindLogicalNode(PanelName, CntrlName), Editors.TextEdit)
        Dim dat As DateEditControl = TryCast(System.Windows.LogicalTreeHelper.FindLogicalNode(PanelName, CntrlName), DateEditControl)
        Dim se As Editors.SpinEdit = TryCast(System.Windows.LogicalTreeHelper.FindLogicalNode(PanelName, CntrlName), Editors.SpinEdit)
        Dim popupCalc As PopupCalcEditExt = TryCast(System.Windows.LogicalTreeHelper.FindLogicalNode(PanelName, CntrlName), PopupCalcEditExt)
        Dim dropDown As DropDownControl = TryCast(System.Windows.LogicalTreeHelper.FindLogicalNode(PanelName, CntrlName), DropDownControl)

        ' IsChecked.Value throws if the check box is in the indeterminate state.
        If Not IsNothing(ck) Then Main.BOS.Params.SetBoolParam(ParId, ck.IsChecked.Value, -1, False) : Exit Sub
        ' A calculator editor whose value fails validation stores nothing.
        If Not IsNothing(popupCalc) Then
            If popupCalc.DoValidate() Then Main.BOS.Params.SetDecimalParam(ParId, popupCalc.Value, -1, False)
            Exit Sub
        End If
        ' Convert.ToInt32 rounds half to even, so a spin value of 2.5 is stored as 2.
        If Not IsNothing(se) Then Main.BOS.Params.SetIntegerParam(ParId, Convert.ToInt32(se.Value), -1, False) : Exit Sub
        If Not IsNothing(edt) Then Main.BOS.Params.SetStringParam(ParId, edt.Text, -1, True) : Exit Sub
        ' A date that fails validation falls through to the drop-down test, which is Nothing for a
        ' date editor, so nothing is stored.
        If Not IsNothing(dat) AndAlso dat.DoValidate() Then Main.BOS.Params.SetDateParam(ParId, dat.EditValue, -1, False) : Exit Sub
        If Not IsNothing(dropDown) AndAlso dropDown.DoValidate() Then Main.BOS.Params.SetStringParam(ParId, dropDown.Code, -1, True) : Exit Sub
    End Sub

    Private Sub StoreSystemParams()
        If Main.BOS.IsAdmin Then
            Dim ck As CheckBox = System.Windows.LogicalTreeHelper.FindLogicalNode(BackUp, "DoAutoBackup")
            Main.BOS.CoreParams.AutoBackUp = ck.IsChecked
            ' The backup interval is written only while auto backup is checked; otherwise the
            ' earlier interval is kept.
            If ck.IsChecked Then
                Dim se As Editors.SpinEdit = System.Windows.LogicalTreeHelper.FindLogicalNode(BackUp, "sp_BackUpInterval")
                Main.BOS.CoreParams.AutoBackUpInterval = Convert.ToInt32(se.Value)
            End If

            Main.BOS.CoreParams.LocalBackUpPath = TE_LocalBackupPath.Text
            ck = System.Windows.LogicalTreeHelper.FindLogicalNode(BackUp, "ExportToLocalFolder")
            Main.BOS.CoreParams.LocalBackUp = ck.IsChecked

            ck = System.Windows.LogicalTreeHelper.FindLogicalNode(BackUp, "ExportToDropBox")
            Main.BOS.CoreParams.OnlineBackUp = ck.IsChecked

            ck = System.Windows.LogicalTreeHelper.FindLogicalNode(BackUp, "DBParticipateInETL")
            Main.BOS.Params.DBParticipateInETL = ck.IsChecked
        End If
        Dim se2 As PopupCalcEditExt = System.Windows.LogicalTreeHelper.FindLogicalNode(BackUp, "QueryTimeout")
        se2.DoValidate()
        ' The query timeout is saved for every user; DoValidate's result is not checked, and
        ' Convert.ToInt32 rounds half to even.
        Main.BOS.ReportQueryTimeout = Convert.ToInt32(se2.Value)
    End Sub

    Private Sub StoreSalaryOptions()
        ' The calculation date is stored for every user; the remaining wage settings only for
        ' administrators.
        StoreParambyName(BusinessObjects.ParamManager.WgCalcDateID, "WgCalcDate", WagesPanel)
        If Main.BOS.IsAdmin Then
            StoreParambyName(BusinessObjects.ParamManager.TransitAccForVacCalcID, "TransitAccForVacCalc", WagesPanel)
            StoreParambyName(BusinessObjects.ParamManager.WgRoundDegreeID, "WgRoundDegree", WagesPanel)
            StoreParambyName(BusinessObjects.ParamManager.WgCalcSalaryAtOnceID, "WgCalcAtOnce", WagesPanel)
            StoreParambyName(BusinessObjects.ParamManager.WgIncomeTaxPercentID, "WgIncomeTaxPercent", WagesPanel)
            StoreParambyName(BusinessObjects.ParamManager.WgEmployeeSocialTaxPercentID, "WgEmployeeSocialTaxPercent", WagesPanel)
            StoreParambyName(BusinessObjects.ParamManager.WgEmployerSocialTaxPercentID, "WgEmployerSocialTaxPercent", WagesPanel)
            StoreParambyName(BusinessObjects.ParamManager.WgEmployerSocialTaxExpenseAccID, "EmployerSocialTaxExpenseAcc", WagesPanel)
            ' HR documents are generated only on the change from off to on, and the flag parameter
            ' is stored after generation. Unchecking the box while the system is on writes nothing
            ' here.
            If CE_UseHRSystem.IsChecked.Value Then
                If Not Main.BOS.Params.WgUseHRSystem Then
                    Mouse.OverrideCursor = Cursors.Wait
                    Main.BOS.CS.CreateHRDocsFromEmployees()
                    StoreParambyName(BusinessObjects.ParamManager.WgUseHRSystemID, "UseHRSystem", WagesPanel)
                    UseHRSystemChangedToChecked = True
                    Mouse.OverrideCursor = Nothing
                End If
            End If
        End If
    End Sub



    Private Sub OptionsWindow_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' The override cursor is cleared only on the first activation, so later activations leave
        ' any cursor override in place.
        If firstActivation Then
            Mouse.OverrideCursor = Nothing
            firstActivation = False
        End If
    End Sub

    Private Sub OptionsWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        Dim IsValid As Boolean? = MyBase.DialogResult
        ' Traced: DialogResult False gives False and the window closes; True with an empty errStr
        ' gives False and it closes; True with a non-empty errStr stays True and closing is
        ' cancelled; Nothing gives Nothing or False, and both close.
        IsValid = If(IsValid.HasValue AndAlso Not IsValid.GetValueOrDefault(), False, If(errStr <> "", IsValid, False))
        If IsValid.GetValueOrDefault() Then e.Cancel = True
    End Sub

    ''' <summary>
    ''' Menu headers are taken from the core and business-object resource sets, so they follow the
    ''' current UI culture; the tree's background and the window's fonts come from Settings.
    ''' </summary>
    Private Sub LoadCaptions()
        MenuItemThemesAndFonts.Header = Core.Resources.Fonts_And_Colors
        MenuItemPrintOptions.Header = Core.Resources.PreviewOptions
        MenuItemComp.Header = Core.Resources.Company
        MenuItemGeneral.Header = Core.Resources.General
        MenuItemDocNum.Header = Core.Resources.DocumentsNumbers
        MenuItemAccounts.Header = BusinessObjects.Resources.Resources.Accounts
        MenuItemBackUp.Header = Core.Resources.System
        MenuItemPrintTemplates.Header = Core.Resources.PrintTemplates
        MenuItemFixedAssets.Header = BusinessObjects.Resources.Resources.FixedAssets
        MenuItemWages.Header = BusinessObjects.Resources.Resources.Salary
        MnuTree.Background = Settings.GetBackgroundBrush
        Settings.SetFonts(Me)
    End Sub

End Class
