' Defines a DevExpress report that fills a printed form from business-server parameters and reacts
' to clicks in its preview. ReportTest creates a new report and splits the registration number,
' registration date and tax code into single-character boxes. It sets the company name, address
' and phone, then generates and previews the document. The preview click handlers overwrite
' FizName's text and regenerate the document so the change becomes visible. The WithEvents fields
' hold the table rows and cells used by the layout.
Imports DevExpress.XtraReports.UI
Imports QuataVik.Core

Partial Public Class XtraReport2
    Inherits DevExpress.XtraReports.UI.XtraReport

    ''' <summary>
    ''' WithEvents lets handlers with Handles clauses attach to these controls, and Friend makes
    ''' them reachable from code in the same assembly.
    ''' </summary>
    Friend WithEvents XrTableCell160 As DevExpress.XtraReports.UI.XRTableCell
    Friend WithEvents XrTableCell161 As DevExpress.XtraReports.UI.XRTableCell
    Friend WithEvents XrTableCell162 As DevExpress.XtraReports.UI.XRTableCell
    Friend WithEvents XrTableCell163 As DevExpress.XtraReports.UI.XRTableCell
    Friend WithEvents XrTableCell164 As DevExpress.XtraReports.UI.XRTableCell
    Friend WithEvents XrTableRow36 As DevExpress.XtraReports.UI.XRTableRow
    Friend WithEvents XrTableCell144 As DevExpress.XtraReports.UI.XRTableCell
    Friend WithEvents XrTableCell208 As DevExpress.XtraReports.UI.XRTableCell
    Friend WithEvents XrTableCell145 As DevExpress.XtraReports.UI.XRTableCell
    Friend WithEvents XrTableCell146 As DevExpress.XtraReports.UI.XRTableCell
    Friend WithEvents XrTableCell147 As DevExpress.XtraReports.UI.XRTableCell
    Friend WithEvents XrTableCell148 As DevExpress.XtraReports.UI.XRTableCell
    Friend WithEvents XrTableCell149 As DevExpress.XtraReports.UI.XRTableCell
    Friend WithEvents XrTableCell150 As DevExpress.XtraReports.UI.XRTableCell
    Friend WithEvents XrTableRow43 As DevExpress.XtraReports.UI.XRTableRow
    Friend WithEvents XrTableCell216 As DevExpress.XtraReports.UI.XRTableCell
    Friend WithEvents XrTableCell217 As DevExpress.XtraReports.UI.XRTableCell
    Friend WithEvents XrTableCell218 As DevExpress.XtraReports.UI.XRTableCell
    Friend WithEvents XrTableCell219 As DevExpress.XtraReports.UI.XRTableCell
    Friend WithEvents XrTableCell220 As DevExpress.XtraReports.UI.XRTableCell
    Friend WithEvents XrTableCell221 As DevExpress.XtraReports.UI.XRTableCell
    Friend WithEvents XrTableCell222 As DevExpress.XtraReports.UI.XRTableCell
    Friend WithEvents XrTableCell223 As DevExpress.XtraReports.UI.XRTableCell
    Friend WithEvents XrTableRow42 As DevExpress.XtraReports.UI.XRTableRow
    Friend WithEvents XrTableCell186 As DevExpress.XtraReports.UI.XRTableCell
    Friend WithEvents XrTableCell209 As DevExpress.XtraReports.UI.XRTableCell
    Friend WithEvents XrTableCell210 As DevExpress.XtraReports.UI.XRTableCell
    Friend WithEvents XrTableCell211 As DevExpress.XtraReports.UI.XRTableCell
    Friend WithEvents XrTableCell212 As DevExpress.XtraReports.UI.XRTableCell
    Friend WithEvents XrTableCell213 As DevExpress.XtraReports.UI.XRTableCell
    Friend WithEvents XrTableCell214 As DevExpress.XtraReports.UI.XRTableCell
    Friend WithEvents XrTableCell215 As DevExpress.XtraReports.UI.XRTableCell
    Friend WithEvents XrLabel3 As DevExpress.XtraReports.UI.XRLabel
    Friend WithEvents XrPageBreak2 As DevExpress.XtraReports.UI.XRPageBreak

    ''' <summary>
    ''' Text changed after generation shows only after CreateDocument rebuilds the pages; the
    ''' message box then confirms the click.
    ''' </summary>
    Private Sub XrLabel1_PreviewClick(sender As Object, e As PreviewMouseEventArgs) Handles XrLabel1.PreviewClick
        DirectCast(Me.FizName, XRFieldEmbeddableControl).Text = "Changed!"
        CreateDocument()
        MsgBox("Click Label!")
    End Sub


    ''' <summary>
    ''' Does the same as the single click but shows no message.
    ''' </summary>
    Private Sub XrLabel1_PreviewDoubleClick(sender As Object, e As PreviewMouseEventArgs) Handles XrLabel1.PreviewDoubleClick
        DirectCast(Me.FizName, XRFieldEmbeddableControl).Text = "Changed!"
        CreateDocument()
    End Sub

    ''' <summary>
    ''' Clicking FizName itself sets a fixed text and rebuilds, so repeated clicks give the same
    ''' result.
    ''' </summary>
    Private Sub FizName_PreviewClick(sender As Object, e As PreviewMouseEventArgs) Handles FizName.PreviewClick
        DirectCast(Me.FizName, XRFieldEmbeddableControl).Text = "kkpppppppppppppk"
        CreateDocument()
    End Sub

    ''' <summary>
    ''' Clicks anywhere in the Detail band also rewrite FizName, so this handler and
    ''' FizName_PreviewClick set the same text.
    ''' </summary>
    Private Sub tttPreviewClick(sender As Object, e As PreviewMouseEventArgs) Handles Detail.PreviewClick
        DirectCast(Me.FizName, XRFieldEmbeddableControl).Text = "kkpppppppppppppk"
        CreateDocument()
    End Sub

    Private Sub XrTable3_PreviewMouseDown(sender As Object, e As PreviewMouseEventArgs) Handles XrTable3.PreviewMouseDown
    End Sub

    Private Sub Detail_BeforePrint(sender As Object, e As System.Drawing.Printing.PrintEventArgs) Handles Detail.BeforePrint
    End Sub

    ''' <summary>
    ''' Only shows a prompt; the MsgBox result is discarded, so no value changes.
    ''' </summary>
    Private Sub ContextMenu(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        MsgBox("Change value?")
    End Sub
    Private Sub ContextMenu1(sender As Object, e As DevExpress.XtraReports.UI.PreviewMouseEventArgs)
        MsgBox("Change value?")
    End Sub

    ''' <summary>
    ''' Each call builds a new report from the current BOS parameters, so Application_Startup must
    ''' already have created BOS.
    ''' </summary>
    Friend Shared Sub ReportTest()
        Dim report As XtraReport2 = New XtraReport2
        ' Each box receives one character through Mid; Mid returns an empty string when the start
        ' is past the end, so with a five-character value RegNum1 to RegNum5 are filled and
        ' RegNum6 to RegNum11 stay empty.
        Dim strRegNum As String = BOS.Params.StateRegister.LeftAlign(11)
        DirectCast(report.RegNum1, XRFieldEmbeddableControl).Text = Mid(strRegNum, 1, 1)
        DirectCast(report.RegNum2, XRFieldEmbeddableControl).Text = Mid(strRegNum, 2, 1)
        DirectCast(report.RegNum3, XRFieldEmbeddableControl).Text = Mid(strRegNum, 3, 1)
        DirectCast(report.RegNum4, XRFieldEmbeddableControl).Text = Mid(strRegNum, 4, 1)
        DirectCast(report.RegNum5, XRFieldEmbeddableControl).Text = Mid(strRegNum, 5, 1)
        DirectCast(report.RegNum6, XRFieldEmbeddableControl).Text = Mid(strRegNum, 6, 1)
        DirectCast(report.RegNum7, XRFieldEmbeddableControl).Text = Mid(strRegNum, 7, 1)
        DirectCast(report.RegNum8, XRFieldEmbeddableControl).Text = Mid(strRegNum, 8, 1)
        DirectCast(report.RegNum9, XRFieldEmbeddableControl).Text = Mid(strRegNum, 9, 1)
        DirectCast(report.RegNum10, XRFieldEmbeddableControl).Text = Mid(strRegNum, 10, 1)
        DirectCast(report.RegNum11, XRFieldEmbeddableControl).Text = Mid(strRegNum, 11, 1)

        ' Eight boxes take the first eight characters of the formatted date, one each, with the
        ' same Mid rule for shorter strings.
        Dim strRegDate As String = BOS.Params.StateRegDate.FormatYYYYMMDD()
        DirectCast(report.Date1, XRFieldEmbeddableControl).Text = Mid(strRegDate, 1, 1)
        DirectCast(report.Date2, XRFieldEmbeddableControl).Text = Mid(strRegDate, 2, 1)
        DirectCast(report.Date3, XRFieldEmbeddableControl).Text = Mid(strRegDate, 3, 1)
        DirectCast(report.Date4, XRFieldEmbeddableControl).Text = Mid(strRegDate, 4, 1)
        DirectCast(report.Date5, XRFieldEmbeddableControl).Text = Mid(strRegDate, 5, 1)
        DirectCast(report.Date6, XRFieldEmbeddableControl).Text = Mid(strRegDate, 6, 1)
        DirectCast(report.Date7, XRFieldEmbeddableControl).Text = Mid(strRegDate, 7, 1)
        DirectCast(report.Date8, XRFieldEmbeddableControl).Text = Mid(strRegDate, 8, 1)


        ' The tax code fills eight boxes the same way; characters beyond the eighth are not shown.
        Dim strHVHH As String = BOS.Params.TaxCode.LeftAlign(8)
        DirectCast(report.HVHH1, XRFieldEmbeddableControl).Text = Mid(strHVHH, 1, 1)
        DirectCast(report.HVHH2, XRFieldEmbeddableControl).Text = Mid(strHVHH, 2, 1)
        DirectCast(report.HVHH3, XRFieldEmbeddableControl).Text = Mid(strHVHH, 3, 1)
        DirectCast(report.HVHH4, XRFieldEmbeddableControl).Text = Mid(strHVHH, 4, 1)
        DirectCast(report.HVHH5, XRFieldEmbeddableControl).Text = Mid(strHVHH, 5, 1)
        DirectCast(report.HVHH6, XRFieldEmbeddableControl).Text = Mid(strHVHH, 6, 1)
        DirectCast(report.HVHH7, XRFieldEmbeddableControl).Text = Mid(strHVHH, 7, 1)
        DirectCast(report.HVHH8, XRFieldEmbeddableControl).Text = Mid(strHVHH, 8, 1)

        ' The company name comes from CoreParams, while the address and phone come from Params.
        DirectCast(report.Companyname, XRFieldEmbeddableControl).Text = BOS.CoreParams.CompanyName
        DirectCast(report.Vair, XRFieldEmbeddableControl).Text = BOS.Params.CompanyAddress
        DirectCast(report.Phone, XRFieldEmbeddableControl).Text = BOS.Params.Phone

        ' The document is generated after all texts are set, so the preview shows the filled
        ' values.
        report.CreateDocument()
        report.ShowPreview()
    End Sub

End Class
