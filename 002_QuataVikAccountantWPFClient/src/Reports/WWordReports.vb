' Shows a dialog where the user picks an employee and a print template for the personal paper
' report. It then loads that employee and opens a print preview with the first matching template.
' Any exception raised along the way, including a missing template, is passed to
' Settings.ErrorHandler.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Core
Imports QuataVik.Core.Directories
Namespace Reports
Public Class WWordReports
#Region "Arten gorcunales"


    ''' <summary>
    ''' Für generiren des Datums "Personalbogen"
    ''' </summary>
    Public Sub ShowEmployeePersonalPaper()
        Try
            Dim dw As New Core.UI.DialogWindow(Nothing)
            dw.Caption = BusinessObjects.Resources.Resources.EmplPersonalPaper
            dw.Name = "EmployeePersonalPaper"

            dw.HelpId = "Salary_Reports_PersonalData"
            dw.AddDropDownControl("Employee", QuataVik.Core.Resources.Employee, New WPFClient.Directories.EmployeesDataView(True, "", True), True, False, True, True, -1)
            Dim printTemplatedv = New WPFClient.DirectoriesInner.PrintTemplatesDataView(CByte(ReportType.EmplPersonalPaper))
            ' The template dropdown starts preselected with this report type's default template
            ' from the "D" template cache.
            dw.AddDropDownControl("PrintTemplate", QuataVik.Core.Resources.PrintTemplate, printTemplatedv, True, False, True, True, -1).Code = Main.BOS.Cache.Templates("D").GetReportDefaultPrintTemplate(ReportType.EmplPersonalPaper).Name
            If dw.ShowDialog() Then
                Dim obj As Employee = New Employee(Main.BOS, CStr(dw.Value("Employee")))
                If obj IsNot Nothing Then
                    ' Only the first entry of the returned list is previewed. A Nothing result
                    ' throws an ASException with the PrintTemplateNotFound message, which the
                    ' Catch block hands to the error handler.
                    Dim templates As List(Of PrintTemplate) = Main.BOS.Cache.Templates("D").GetReportPrintTemplates(ReportType.EmplPersonalPaper, dw.Value("PrintTemplate"), "")
                    If templates IsNot Nothing Then
                        PrintPreview(ReportType.EmplPersonalPaper, obj, templates(0), 1)
                    Else
                        Throw New QuataVik.Core.ASException(QuataVik.Core.Resources.PrintTemplateNotFound)
                    End If
                End If
            End If
            dw = Nothing
        Catch ex As Exception
            Core.UI.Settings.ErrorHandler(ex)
        End Try
    End Sub
#End Region

End Class

End Namespace
