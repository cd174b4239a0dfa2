' Dialog that asks whether a calculation covers only the active sheet or all sheets. The caller
' reads the choice back through CalcAllSheets after the dialog closes with OK, which the OK button
' or Ctrl+Enter confirms.
Imports System.Windows.Forms

Public Class CalculationOptionsForm
    Private Sub CalculationOptionsForm_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        ' Ctrl+Enter confirms the dialog the same way as the OK button.
        If (e.Control And e.KeyCode = Keys.Enter) Then
            ProceesOK()
            e.Handled = True
        End If
    End Sub

    Private Sub CalculationOptionsForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        CalculateActiveSheet.Text = QuataVik.Core.Resources.CalculateActiveSheet
        CalculateAll.Text = QuataVik.Core.Resources.CalculateAllSheets
        CalculateActiveSheet.Checked = True
        ButtonOk.Text = QuataVik.Core.Resources.Ok
        ButtonCancel.Text = QuataVik.Core.Resources.Cancel
        If (IsWindowsXP()) Then
            Me.Text = "Calculation"
        Else
            Me.Text = QuataVik.Core.Resources.Calculation
        End If
    End Sub

    Private Sub ButtonOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonOk.Click
        ProceesOK()
    End Sub

    Private Sub ProceesOK()
        ' CalcAllSheets is True exactly when the active-sheet option is unchecked. Setting
        ' DialogResult then closes a dialog that was shown modally.
        CalcAllSheets = (CalculateActiveSheet.Checked = False)
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub

    Public Property CalcAllSheets() As Boolean = False
End Class
