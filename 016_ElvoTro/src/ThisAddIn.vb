Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop

''' <summary>
''' The add-in's entry class, which Excel loads through the Office tools runtime. Excel asks for the ribbon and the
''' automation object before Startup, so the connector is made at the first of those requests; at startup the module
''' gets Excel's application. The connector is also the add-in's automation object, through which workbooks reach the
''' worksheet functions, and AddinRibbon is the ribbon handed to Excel.
''' </summary>
Public Class ThisAddIn
    Inherits Microsoft.Office.Tools.AddInBase

    Private Sub ThisAddIn_Startup(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Startup
        ExcelApplication = CType(Application, Excel.Application)
    End Sub

    Protected Overrides Function CreateRibbonExtensibilityObject() As IRibbonExtensibility
        If Connector Is Nothing Then Connector = New AccountantExcelConnector
        Return New AddinRibbon
    End Function

    Protected Overrides Function RequestComAddInAutomationService() As Object
        If Connector Is Nothing Then Connector = New AccountantExcelConnector
        Return Connector
    End Function
End Class
