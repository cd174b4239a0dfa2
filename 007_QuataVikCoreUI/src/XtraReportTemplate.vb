' Report template that lets an IDocumentPrint object supply its data source, document type,
' company name and calculated-field values. Callers set PrintObject directly or through the
' InitByReportType/InitByDocumentType overloads, which also set DataSource. The printing and
' designer events then read PrintObject. Before printing, an informational label goes into the top
' margin and, when configured, today's date into the bottom margin. When the designer loads, each
' calculated field PrintObject describes becomes a report field whose value is fetched back from
' PrintObject.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Globalization
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraReports.UserDesigner
Public Class XtraReportTemplate
    Private Sub XtraReportTemplate_BeforePrint(ByVal sender As Object, ByVal e As PrintEventArgs) Handles MyBase.BeforePrint
        Dim CompName As String = ""

        ' Starts True, so without a PrintObject the informational label is still printed, with an
        ' empty company name.
        Dim doPrintAsInfo As Boolean = True

        If Not IsNothing(PrintObject) Then
            CompName = PrintObject.CompanyName
            doPrintAsInfo = PrintObject.PrintAsInfo
        End If

        If doPrintAsInfo Then
            ' The empty report name skips the company-name label inside PrintAsInfo, so only the
            ' printed-by label can be added from here.
            XtraReportTemplate.PrintAsInfo(TopMargin, "", CompName, True)

            PrintDate()
        End If

    End Sub
    ''' <summary>
    ''' Adds labels below what the band already holds; the printed-by label appears only when the
    ''' PrintASInfo setting is on and IsPreview is True.
    ''' </summary>
    Public Shared Sub PrintAsInfo(ByVal reportBand As DevExpress.XtraReports.UI.Band, ByVal repName As String,
                            ByVal CompanyName As String, ByVal IsPreview As Boolean)

        Dim lbl As XRLabel = Nothing
        Dim p As New PrintInfo("")
        Dim y As Single
        Dim x As Single = 0
        Dim FontName As String = System.Windows.Application.Current.MainWindow.FontFamily.Source
        Dim showAsInfo As Boolean = p.PrintASInfo

        Dim ControlsCount As Integer = reportBand.Controls.Count

        ' Next free position: 15 in an empty band, otherwise 5 under the last control's bottom,
        ' e.g. a last control ending at 40 gives 45.
        If ControlsCount = 0 Then
            y = 15
        Else
            y = reportBand.Controls(ControlsCount - 1).BottomF + 5
        End If

        If repName <> "" Then
            Dim pr As New PrintInfo(repName)


            If pr.PrintCompanyName Then
                Dim lbl1 = New XRLabel
                lbl1.Text = CompanyName
                lbl1.TopF = y
                ' The printed-by label starts 5 units right of the company label; without one, x
                ' stays 0.
                x = lbl1.RightF + 5

                lbl1.Font = New Font(FontName, 8)
                lbl1.WidthF = 600

                reportBand.Controls.Add(lbl1)
            End If
        End If

        If showAsInfo Then
            If IsPreview Then
                lbl = New XRLabel
                lbl.Text = String.Format(Resources.PrintedByAsSystem, Settings.HostingEnvironment().ApplicationName)
                lbl.Text += Resources.PrintedByAsSystemWebPage

                ' For Georgian localization the text is rebuilt from the ka-GE resource. This drops the
                ' web-page suffix and appends a fixed one instead.
                If SettingsHelper.Localization = Localizations.Georgia Then
                    Dim c As New CultureInfo("ka-GE")
                    lbl.Text = String.Format(Resources.ResourceManager.GetString("PrintedByAsSystem", c), Settings.HostingEnvironment().ApplicationName)
                    lbl.Text += " (Sample Vendor - www.vendor.example)"
                End If


                lbl.TopF = y
                lbl.Left = CInt(x)
                lbl.Font = New Font(FontName, 8)
                lbl.WidthF = 600

                reportBand.Controls.Add(lbl)
            End If
        End If

    End Sub
    Private Sub PrintDate()
        Dim p As New PrintInfo("")

        ' The date label, formatted by FormatDDMMYY, is added only when the PrintDate setting is
        ' on.
        If p.PrintDate Then
            Dim lbl = New XRLabel
            lbl.Text = DateTime.Now.FormatDDMMYY
            lbl.Font = New Font(System.Windows.Application.Current.MainWindow.FontFamily.Source, 8)
            lbl.TextAlignment = TextAlignment.BottomLeft

            BottomMargin.Controls.Add(lbl)
        End If
    End Sub

    ''' <summary>
    ''' Calculated fields are built only when PrintObject is set, and DataSource is replaced by the
    ''' designer data source it returns.
    ''' </summary>
    Private Sub XtraReportTemplate_DesignerLoaded(ByVal sender As Object, ByVal e As DesignerLoadedEventArgs) Handles MyBase.DesignerLoaded
        Dim DisplayName As String = ""
        Dim CalcFieldsInfo As List(Of Core.MetaData.CalculatedFieldInfo)

        If Not IsNothing(PrintObject) Then
            CalcFieldsInfo = PrintObject.GetCalculatedFieldsInfo
            Me.DataSource = PrintObject.InitDesignerByDocumentType(DisplayName)

            If Not IsNothing(CalcFieldsInfo) AndAlso CalcFieldsInfo.Count > 0 Then
                For Each CalcField As Core.MetaData.CalculatedFieldInfo In CalcFieldsInfo
                    Dim field As New DevExpress.XtraReports.UI.CalculatedField()

                    field.Name = CalcField.Name
                    field.DisplayName = CalcField.Caption

                    Dim thisType As Type = CalcField.FieldType

                    ' Maps the CLR type to a report FieldType; any unlisted type, such as String
                    ' or Long, becomes FieldType.String.
                    If thisType Is GetType(Integer) OrElse thisType Is GetType(Int32) Then
                        field.FieldType = FieldType.Int32
                    ElseIf thisType Is GetType(Short) Then
                        field.FieldType = FieldType.Int16
                    ElseIf thisType Is GetType(Decimal) Then
                        field.FieldType = FieldType.Decimal
                    ElseIf thisType Is GetType(Double) Then
                        field.FieldType = FieldType.Double
                    ElseIf thisType Is GetType(Single) Then
                        field.FieldType = FieldType.Float
                    ElseIf thisType Is GetType(Date) OrElse thisType Is GetType(DateTime) Then
                        field.FieldType = FieldType.DateTime
                    ElseIf thisType Is GetType(Boolean) Then
                        field.FieldType = FieldType.Boolean
                    ElseIf thisType Is GetType(Guid) Then
                        field.FieldType = FieldType.Guid
                    ElseIf thisType Is GetType(Byte) Then
                        field.FieldType = FieldType.Byte
                    Else
                        field.FieldType = FieldType.String
                    End If

                    ' Values are not stored on the field; each evaluation goes through
                    ' GetCalcValue.
                    AddHandler field.GetValue, AddressOf GetCalcValue
                    Me.CalculatedFields.Add(field)

                Next
            End If
        End If
    End Sub


#Region "IDocumentPrint Members"

    Public Property RepType As Byte

    Public Property PrintObject As IDocumentPrint

    ''' <summary>
    ''' RepType is reset to 0 and passed ByRef, so PrintObject can write back the report type it
    ''' chose. Without PrintObject, DataSource stays unchanged.
    ''' </summary>
    Public Sub InitByReportType(Optional ByVal source As Object = Nothing)
        Me.RepType = 0

        If Not IsNothing(PrintObject) Then
            Me.DataSource = PrintObject.InitByReportType(Me.RepType, source)
        End If
    End Sub

    ''' <summary>
    ''' Stores PrintObj as PrintObject first; a Nothing argument leaves PrintObject and DataSource
    ''' as they were, though RepType is still reset.
    ''' </summary>
    Public Sub InitByReportType(ByVal PrintObj As IDocumentPrint, Optional ByVal source As Object = Nothing)
        Me.RepType = 0

        If Not IsNothing(PrintObj) Then
            PrintObject = PrintObj

            Me.DataSource = PrintObj.InitByReportType(Me.RepType, source)
        End If
    End Sub

    ''' <summary>
    ''' DataSource is always overwritten, with what PrintObject writes into the ByRef argument, or
    ''' with Nothing and an empty returned name when PrintObject is unset.
    ''' </summary>
    Public Function InitByDocumentType(Optional ByVal source As Object = Nothing) As String
        Dim DataName As String = ""
        Dim DataSource As Object = Nothing

        If Not IsNothing(PrintObject) Then
            DataName = PrintObject.InitByDocumentType(source, DataSource)
        End If

        Me.DataSource = DataSource
        Return DataName
    End Function

    Public Function InitByDocumentType(ByVal PrintObj As IDocumentPrint, Optional ByVal source As Object = Nothing) As String
        Dim DataName As String = ""
        Dim DataSource As Object = Nothing

        If Not IsNothing(PrintObj) Then
            PrintObject = PrintObj

            DataName = PrintObj.InitByDocumentType(source, DataSource)
        End If

        Me.DataSource = DataSource
        Return DataName
    End Function

    ''' <summary>
    ''' Passes the whole DataSource and the field's Name as the code to GetExtensionValue.
    ''' </summary>
    Private Sub GetCalcValue(ByVal sender As Object, ByVal e As GetValueEventArgs)
        Dim field As CalculatedField = CType(sender, CalculatedField)

        e.Value = PrintObject.GetExtensionValue(Me.DataSource, field.Name)
    End Sub


#End Region

    ''' <summary>
    ''' Zero when no PrintObject is set.
    ''' </summary>
    Public ReadOnly Property DocType As Byte
        Get
            If Not IsNothing(PrintObject) Then
                Return PrintObject.DocType
            Else
                Return 0
            End If
        End Get
    End Property
End Class
