' Lets the user view and change the salary calculation date stored in the server parameters, and
' refreshes the work-period status bar after a change.
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.BusinessObjects

Public Class WGCalcDate
    Public Sub ShowWGCalcDate()
        Dim dialog = New QuataVik.Core.UI.DialogWindow
        dialog.Caption = BusinessObjects.Resources.Resources.CalcDate
        dialog.Name = "WGCalcDate"
        dialog.HelpId = "Salary_Operations_CalculationDate"
        Dim group = dialog.AddHorizontalLayoutGroup()
        Dim dtCalcDate = dialog.AddDateControl(group, "CalcDate", BusinessObjects.Resources.Resources.CalcDate)
        dtCalcDate.EditValue = BOS.Params.WgCalcDate
        dialog.AddSpecialDateButton(group, dtCalcDate)
        ' Only a confirmed dialog writes the date back. The key "CalcDate" must match the control
        ' name given above.
        If dialog.ShowDialog Then
            BOS.Params.WgCalcDate = dialog.Value("CalcDate").ToDateOrNothing
            Settings.HostingEnvironment.RefreshWorkPeriodStatusBar()
        End If
    End Sub
End Class
