' A settings dialog that loads the program-wide report period, current date, language, divider and
' rounding precision into its controls and writes them back when OK or Ctrl+Enter is pressed. The
' Load handler copies the globals into the controls. StoreOptions validates the values, saves them
' and sets DialogResult to OK. If any step fails, it shows the error and leaves the dialog open.
' The key handlers add keyboard shortcuts for moving between fields and opening drop-downs.
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Core

Public Class OptionsForm

    ''' <summary>
    ''' When True, the dialog is titled as a calculation dialog instead of an options dialog. It
    ''' must be set before the form loads to take effect.
    ''' </summary>
    Public Property CalculationMode As Boolean = False

    ''' <summary>
    ''' Reapplies the divider and precision captions each time the form is activated, not only when
    ''' it first loads.
    ''' </summary>
    Private Sub OptionsForm_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated

        LblDivider.Text = QuataVik.Core.Resources.Accuracy

        lblPrecision.Text = QuataVik.Core.Resources.DegreeOfRound

    End Sub

    Private Sub OptionsForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        If Not CalculationMode Then

            ' On Windows XP, the title and language names use fixed English text instead of the
            ' resource strings.
            If ModMain.IsWindowsXP Then
                Text = "Options"
            Else
                Text = QuataVik.Core.Resources.Options
            End If

        Else
            If ModMain.IsWindowsXP Then
                Text = "Calculation"
            Else
                Text = QuataVik.Core.Resources.Calculation
            End If
        End If

        ButtonOk.Text = QuataVik.Core.Resources.Ok
        ButtonCancel.Text = QuataVik.Core.Resources.Cancel

        LblCurrentDate.Text = QuataVik.Core.Resources.CurrentDate
        LblPeriod.Text = QuataVik.Core.Resources.ReportPeriod
        LblLang.Text = QuataVik.Core.Resources.OptionsLang
        LblDivider.Text = QuataVik.Core.Resources.Accuracy
        lblPrecision.Text = QuataVik.Core.Resources.DegreeOfRound

        DTPPeriodBegin.Value = gDateBegin
        DTPPeriodEnd.Value = gDateEnd
        DTPCurrentDate.Value = gCurrentDate

        Dim LangArr As New ArrayList

        If IsWindowsXP() Then
            cmbLang.Items.Add("Georgian")
            cmbLang.Items.Add("English")
        Else
            cmbLang.Items.Add(QuataVik.Core.Resources.Georgian)
            cmbLang.Items.Add(QuataVik.Core.Resources.English)
        End If

        ' A stored language of 1 selects the first entry and 2 selects the second. Any other value
        ' falls back to the first entry.
        If gLang = 1 Then
            cmbLang.SelectedIndex = 0
        ElseIf gLang = 2 Then
            cmbLang.SelectedIndex = 1
        Else
            cmbLang.SelectedIndex = 0
        End If


        txtDivider.Text = gDivider
        txtPrecision.Text = gPrecision

    End Sub


    Private Sub ButtonOk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonOk.Click
        StoreOptions()
    End Sub

    Public Sub StoreOptions()

        Try
            ' Throwing here jumps to the catch, so nothing is saved and DialogResult stays unset,
            ' which keeps the dialog open.
            If DTPPeriodBegin.Value > DTPPeriodEnd.Value Then
                Throw New Exception(QuataVik.Core.Resources.ValidateWrongPeriod)
            End If

            gDateBegin = DTPPeriodBegin.Value
            gDateEnd = DTPPeriodEnd.Value
            gCurrentDate = DTPCurrentDate.Value

            Dim oldLang As Integer = gLang
            ' The first entry is saved as 3, not 1, so a language loaded as 1 becomes 3 after OK.
            ' That counts as a change and triggers the registry write.
            If cmbLang.SelectedIndex = 0 Then
                gLang = 3
            Else
                gLang = 2
            End If


            ' The registry is written only when the language differs from the value held before
            ' saving.
            If oldLang <> gLang Then
                Dim Reg As Microsoft.Win32.RegistryKey
                Reg = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(SettingsHelper.ExcelAddInRegistryKey, True)
                Reg.SetValue("Lang", CStr(gLang))
                Reg.Close()
            End If


            SetCurrentThreadCulture()

            ' CDec throws on non-numeric text, and the catch reports it. By then the dates and
            ' language are already saved. Zero or negative input becomes 1.
            If CDec(txtDivider.Text) > 0 Then
                gDivider = CDec(txtDivider.Text)
            Else
                gDivider = 1
            End If

            ' Text that is not numeric falls back to a precision of 2.
            If IsNumeric(txtPrecision.Text) Then
                gPrecision = CInt(txtPrecision.Text)
            Else
                gPrecision = 2
            End If

            ' Setting DialogResult closes a modally shown form with OK.
            DialogResult = Windows.Forms.DialogResult.OK
        Catch ex As Exception
            MessageBox.Show(ex.Message, CommonConst.ProgramName, MessageBoxButtons.OK, MessageBoxIcon.Error)

        End Try
    End Sub

    Private Sub cmbLang_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles cmbLang.KeyDown
        If e.KeyCode = Keys.PageDown Then
            cmbLang.DroppedDown = True
        End If
    End Sub

    Private Sub OptionsForm_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        ' Ctrl+Enter saves from any field. A plain Enter sends Tab, moving focus to the next
        ' control.
        If e.Control And e.KeyCode = Keys.Enter Then
            StoreOptions()
            e.Handled = True
        Else
            If e.KeyCode = Keys.Enter Then
                SendKeys.Send("{TAB}")
            End If
        End If
        
    End Sub

    Private Sub DTPCurrentDate_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles DTPCurrentDate.KeyDown
        If e.KeyCode = Keys.PageDown Then
            ' F4 opens the calendar drop-down of a DateTimePicker, so PageDown acts as a shortcut
            ' for it.
            SendKeys.Send("{F4}")
        End If
    End Sub

    Private Sub DTPPeriodBegin_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles DTPPeriodBegin.KeyDown
        If e.KeyCode = Keys.PageDown Then
            SendKeys.Send("{F4}")
        End If
    End Sub

    Private Sub DTPPeriodEnd_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles DTPPeriodEnd.KeyDown
        If e.KeyCode = Keys.PageDown Then
            SendKeys.Send("{F4}")
        End If
    End Sub

    Private Sub txtDivider_Validating(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles txtDivider.Validating
        ' Cancelling keeps focus in the box while the text is non-numeric or zero. A negative
        ' value passes here, but StoreOptions later replaces it with 1.
        If Not IsNumeric(txtDivider.Text) OrElse CDec(txtDivider.Text) = 0 Then
            e.Cancel = True
        End If
    End Sub

    Private Sub txtPrecision_Validating(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles txtPrecision.Validating
        If Not IsNumeric(txtPrecision.Text) Then
            e.Cancel = True
        End If
    End Sub
End Class
