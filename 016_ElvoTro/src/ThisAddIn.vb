Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop

''' <summary>
''' The add-in's entry class, which Excel loads through the Office tools runtime. At startup the module gets Excel's
''' application and the connector; the connector is also the add-in's automation object, through which workbooks
''' reach the worksheet functions, and AddinRibbon is the ribbon handed to Excel.
''' </summary>
Public Class ThisAddIn
    Inherits Microsoft.Office.Tools.AddInBase

    Private Sub ThisAddIn_Startup(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Startup
        ExcelApplication = CType(Application, Excel.Application)
        Connector = New AccountantExcelConnector
    End Sub

    Protected Overrides Function CreateRibbonExtensibilityObject() As IRibbonExtensibility
        Return New AddinRibbon
    End Function

    Protected Overrides Function RequestComAddInAutomationService() As Object
        Return Connector
    End Function
End Class
