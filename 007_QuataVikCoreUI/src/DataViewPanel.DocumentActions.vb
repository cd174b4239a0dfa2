' Implements the document actions of a data view panel. Edit, View, Delete, CreateCopy and
' DocumentHistory each check the connection, record the operation context and hand the work to
' idv. Printing asks idv for a preview of the focused or selected rows and merges the results into
' one report, one in-memory Word document or one Word file built through Word automation. Rows
' that fail go into an EnumerateErrorsReportViewer, which is shown at the end, so one failing row
' does not stop the rest. XML export serializes the entities returned by idv.PrepareToExport
' through the host's exchange processor, and ShowDialog reapplies the view parameters and
' refreshes.
Imports QuataVik.Core.Exchange
Imports QuataVik.Core.SettingsHelper
Imports QuataVik.Core.UI.ModPrint
Imports DevExpress.Mvvm.UI.Interactivity
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Map
Imports DevExpress.XtraReports.Parameters
Imports DevExpress.XtraReports.UI
Imports Gibraltar
Imports Independentsoft.Office.Word
Imports Microsoft.Win32
Imports System.ComponentModel
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml

Partial Public Class DataViewPanel
    Inherits DevExpress.Xpf.Docking.DocumentPanel
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Acts only when a row is focused, in this order: connection check, operation context (panel
    ''' caption plus localized action name), closing the grid popup, then idv.Edit. Delete,
    ''' CreateCopy, View and DocumentHistory use the same order.
    ''' </summary>
    Public Sub Edit()
        'Editing is possible if row or records are in displayed
        If Not FocusedRow() Is Nothing Then
            Settings.CheckConnectionState()
            ' The context is stored before the action runs, so it is already in place while idv
            ' performs the action.
            Settings.HostingEnvironment.BOS.CSBase.StoreOperationContext(idv.Caption, My.Resources.Edit)
            ' ShownGridMenu is Nothing when no grid popup is open, and then nothing is closed.
            If Not ShownGridMenu Is Nothing Then ShownGridMenu.ClosePopup()
            idv.Edit()
        End If
    End Sub

    ''' <summary>
    ''' Same guard and sequence as Edit, with the View action name recorded and idv.View called.
    ''' </summary>
    Public Sub View()
        'Editing is possible if row or records are in displayed
        If Not FocusedRow() Is Nothing Then
            Settings.CheckConnectionState()
            Settings.HostingEnvironment.BOS.CSBase.StoreOperationContext(idv.Caption, My.Resources.View)
            If Not ShownGridMenu Is Nothing Then ShownGridMenu.ClosePopup()
            idv.View()
        End If
    End Sub

    ''' <summary>
    ''' Previews documents through the panel's print descriptor. With one template and zero or one
    ''' selected rows, the template dialog is skipped. In every other case the descriptor's
    ''' ShowDialog decides whether PrintPreviewDialog appears, and cancelling it ends the method.
    ''' </summary>
    Public Sub PrintPreview()
        Dim ViewDataDescriptor As DataViewPrintDescriptor = idv.PreviewDescriptor()
        ' Without a descriptor this falls back to template-less previewing in preview mode, before
        ' the focused-row check; PreviewDocs runs its own check.
        If ViewDataDescriptor Is Nothing Then PreviewDocs(PrintMode.PrintPreview) : Exit Sub
        'Printing is possible if row or records are in displayed

        If Not FocusedRow() Is Nothing Then
            ' A missing or empty template list is thrown as an error rather than collected in the
            ' error report.
            If ViewDataDescriptor.Templates Is Nothing OrElse ViewDataDescriptor.Templates.Count = 0 Then Throw New ASException(My.Resources.PrintTemplateNotFound)
            Dim lSelectedCount As Integer = GetSelectedCount()

            ' Example: with one template and 0 selected rows, the whole view is previewed (row -1)
            ' with no dialog. With 1 selected row, only that row is previewed with no dialog. With
            ' 2 or more rows, or several templates, the descriptor's flags are left as they are.
            If ViewDataDescriptor.Templates.Count = 1 Then
                If lSelectedCount = 0 Then
                    ViewDataDescriptor.PrintSelectedRows = False
                    ViewDataDescriptor.ShowDialog = False
                ElseIf lSelectedCount = 1 Then
                    ViewDataDescriptor.PrintSelectedRows = True
                    ViewDataDescriptor.ShowDialog = False
                End If
            End If

            If ViewDataDescriptor.ShowDialog Then
                ' PrepareAndShow returning False means cancel, and the method exits before the
                ' wait cursor is set.
                If Not (New PrintPreviewDialog() With {.SelectedCount = lSelectedCount, .Descriptor = ViewDataDescriptor}).PrepareAndShow() Then
                    Exit Sub
                End If
            End If
            Windows.Input.Mouse.OverrideCursor = Windows.Input.Cursors.Wait
            ' The template at IndexOfDefault is used for every row in both the single-row and
            ' multi-row paths.
            Dim template As Core.Directories.PrintTemplate = ViewDataDescriptor.Templates(ViewDataDescriptor.IndexOfDefault)
            ' The merged path needs both PrintSelectedRows and more than one entry in
            ' SelectedRows; otherwise one preview is produced in the Else branch.
            If ViewDataDescriptor.PrintSelectedRows AndAlso SelectedRows.Count > 1 Then

                ' Failures for each row are collected here so the loop can go on with the
                ' remaining rows.
                Dim ErrorsReportViewer = New EnumerateErrorsReportViewer(My.Resources.PreviewErrorsReportTitle, "PreviewDocsErrors")
                If template.IsWordTemplate Then
                    ' Set before the loop. In this branch each result from idv.Preview is handled
                    ' as a WordDocument and merged in memory.
                    template.SubstituteInMemory = True
                    Dim DOCXfileName As String
                    Dim mergedDocx As Independentsoft.Office.Word.WordDocument = Nothing
                    Dim addedDocx As Independentsoft.Office.Word.WordDocument

                    Dim processor As New QuataVik.Core.PrintTemplatesSubstitution.PrintTemplateProcessor
                    Dim rows As List(Of Integer) = GetSelectedRows()
                    For i As Integer = 0 To rows.Count - 1
                        Try
                            Dim added = idv.Preview(rows(i), template)
                            ' The merge base is the result of the first row that succeeds.
                            If mergedDocx Is Nothing Then
                                mergedDocx = added
                            Else
                                addedDocx = added
                                ' Each later result is merged into the base, with page breaks
                                ' between documents when InsertPageBreaks is set. Example: rows 3,
                                ' 5 and 8 with row 5 failing give doc3 followed by doc8, plus one
                                ' error entry.
                                processor.MergeDOCX(mergedDocx, addedDocx, ViewDataDescriptor.InsertPageBreaks)
                            End If
                        Catch ex As DocumentPreviewException
                            ' When the exception carries a document ISN, the document description
                            ' is appended after a tab and the ISN is passed along; otherwise only
                            ' the message is recorded.
                            If ex.ISN <> Guid.Empty Then
                                ErrorsReportViewer.AddError(ex.Message & vbTab & Settings.HostingEnvironment.getDocumentDescription(ex.ISN), ex.ISN)
                            Else
                                ErrorsReportViewer.AddError(ex.Message, Nothing)
                            End If
                        Catch ex As Exception
                            ErrorsReportViewer.AddError(ex.Message, Nothing)
                        End Try
                    Next

                    ' A file is written only if at least one row produced a document. It goes to a
                    ' temp name with the template's extension.
                    If Not mergedDocx Is Nothing Then
                        DOCXfileName = GetTempFileName(template.FileExtension, "")
                        mergedDocx.Save(DOCXfileName)
                    End If

                    Windows.Input.Mouse.OverrideCursor = Nothing
                    ' The saved file is opened through its shell file association after the cursor
                    ' is reset. If every row failed, nothing opens and only the error report
                    ' appears.
                    If Not mergedDocx Is Nothing Then Process.Start(DOCXfileName)

                Else
                    ' Report branch: the pages of each row's report are gathered into one
                    ' XtraReportTemplate.
                    Dim rows As List(Of Integer) = GetSelectedRows()
                    Dim rdxDocx As XtraReportTemplate = Nothing
                    Dim mergedDocUniversalOptions As New XtraReportTemplate

                    For i As Integer = 0 To rows.Count - 1
                        Try
                            rdxDocx = idv.Preview(rows(i), template)
                            If Not IsNothing(rdxDocx) Then
                                ' The report for index 0 replaces the empty starting template, and
                                ' each later report appends its pages, so preview pages follow the
                                ' order of the selected rows.
                                If i = 0 Then
                                    mergedDocUniversalOptions = rdxDocx
                                Else
                                    mergedDocUniversalOptions.Pages.AddRange(rdxDocx.Pages)
                                End If
                            End If
                        Catch ex As DocumentPreviewException
                            If ex.ISN <> Guid.Empty Then
                                ErrorsReportViewer.AddError(ex.Message & vbTab & Settings.HostingEnvironment.getDocumentDescription(ex.ISN), ex.ISN)
                            Else
                                ErrorsReportViewer.AddError(ex.Message, Nothing)
                            End If
                        Catch ex As Exception
                            ErrorsReportViewer.AddError(ex.Message, Nothing)
                        End Try
                    Next
                    ' The preview opens only if some pages were collected, and it is titled with
                    ' the Documents resource.
                    If Not IsNothing(mergedDocUniversalOptions) Then
                        If mergedDocUniversalOptions.Pages.Count <> 0 Then
                            DocumentPrint(mergedDocUniversalOptions,
                                  PrintMode.PrintPreview,
                                  lSelectedCount,
                                  My.Resources.Documents,
                                  True,
                                  "")
                        End If
                    End If
                    Windows.Input.Mouse.OverrideCursor = Nothing
                End If

                ' Errors are shown after the merged document has been opened, for both the Word
                ' and the report branch.
                If ErrorsReportViewer.HasErrors Then ErrorsReportViewer.Show(False, True)
            Else
                ' Single-document path: the first selected row is used when PrintSelectedRows is
                ' set; otherwise -1 is passed in place of a row index.
                Dim DocPreview As Object
                If ViewDataDescriptor.PrintSelectedRows Then
                    Dim rows As List(Of Integer) = GetSelectedRows()
                    DocPreview = idv.Preview(rows(0), template)
                Else
                    DocPreview = idv.Preview(-1, template)
                End If

                ' A Nothing preview ends the method silently after the wait cursor is restored.
                If DocPreview Is Nothing Then
                    Windows.Input.Mouse.OverrideCursor = Nothing
                    Exit Sub
                End If
                ' A result that is not a report is treated as a file path: its string form goes to
                ' Process.Start.
                If Not TypeOf DocPreview Is XtraReportTemplate Then
                    Windows.Input.Mouse.OverrideCursor = Nothing
                    Process.Start(DocPreview.ToString())
                    Exit Sub
                End If
                Dim mergedDocUniversalOptions As XtraReportTemplate = CType(DocPreview, XtraReportTemplate)
                If Not IsNothing(mergedDocUniversalOptions) Then
                    If mergedDocUniversalOptions.Pages.Count <> 0 Then
                        ' The single report is titled with its own Tag rather than the Documents
                        ' resource.
                        DocumentPrint(mergedDocUniversalOptions,
                                  PrintMode.PrintPreview,
                                  lSelectedCount,
                                  CStr(mergedDocUniversalOptions.Tag),
                                  True,
                                  "")
                    End If
                End If
                Windows.Input.Mouse.OverrideCursor = Nothing
            End If
        End If

    End Sub

    ''' <summary>
    ''' Setting True also shows the totals panel, on every such assignment. Setting False only
    ''' stores the flag.
    ''' </summary>
    Public Property PanelIsLoaded() As Boolean
        Get
            Return mPanelIsLoaded
        End Get
        Set(ByVal value As Boolean)
            mPanelIsLoaded = value
            If (value) Then ShowTotalsPanel()
        End Set
    End Property
    ''' <summary>
    ''' Previews or prints without choosing a template, passing Nothing to idv.Preview. With zero or
    ''' one selected row it produces one document. With more rows it gathers report pages, or file
    ''' paths when a row returns a file. If any row returns a path, the Word merge is used and the
    ''' gathered report pages are not shown.
    ''' </summary>
    Public Sub PreviewDocs(mode As PrintMode)
        Dim isRDXSelected = False
        Dim docxList = New List(Of String)

        'Printing is possible if row or records are in displayed
        If Not FocusedRow() Is Nothing Then
            Dim MergedDocUniversalOptions As XtraReportTemplate
            Dim ErrorsReportViewer = New EnumerateErrorsReportViewer(My.Resources.PreviewErrorsReportTitle, "PreviewDocsErrors")
            Windows.Input.Mouse.OverrideCursor = Windows.Input.Cursors.Wait
            Dim selectedCount = GetSelectedCount()
            ' Zero selected rows means the view as a whole (row -1); one selected row means that
            ' row only.
            If selectedCount = 0 OrElse selectedCount = 1 Then
                Dim DocPreview As Object
                If selectedCount = 0 Then
                    DocPreview = idv.Preview(-1, Nothing)
                Else
                    Dim rows As List(Of Integer) = GetSelectedRows()
                    DocPreview = idv.Preview(rows(0), Nothing)
                End If
                ' A Nothing result becomes an error entry. The cast below then yields Nothing, so
                ' nothing is printed and the error appears at the end.
                If DocPreview Is Nothing Then
                    ErrorsReportViewer.AddError(My.Resources.PrintTemplateNotFound, Nothing)
                ElseIf Not TypeOf DocPreview Is XtraReportTemplate Then
                    Windows.Input.Mouse.OverrideCursor = Nothing
                    Process.Start(DocPreview.ToString())
                    Exit Sub
                End If
                MergedDocUniversalOptions = CType(DocPreview, XtraReportTemplate)
            Else
                Dim rdxDoc As XtraReportTemplate = Nothing
                ' This starting report has the Documents bookmark, a created document and
                ' continuous page numbering. It is replaced when row index 0 returns a report.
                MergedDocUniversalOptions = New XtraReportTemplate
                MergedDocUniversalOptions.Bookmark = My.Resources.Documents
                MergedDocUniversalOptions.CreateDocument()
                MergedDocUniversalOptions.PrintingSystem.ContinuousPageNumbering = True
                Dim rows As List(Of Integer) = GetSelectedRows()
                For i As Integer = 0 To rows.Count - 1
                    Try
                        Dim documentObject = idv.Preview(rows(i), Nothing)
                        rdxDoc = TryCast(documentObject, XtraReportTemplate)
                        If Not IsNothing(rdxDoc) Then
                            If i = 0 Then
                                MergedDocUniversalOptions = rdxDoc
                            Else
                                MergedDocUniversalOptions.Pages.AddRange(rdxDoc.Pages)
                            End If
                        Else
                            ' Turning a Nothing result into DocumentPreviewException lets the
                            ' catch below report it like any other preview failure while the loop
                            ' continues.
                            If IsNothing(documentObject) Then
                                Throw New DocumentPreviewException(My.Resources.PrintTemplateNotFound)
                            Else
                                ' The string form is kept as a Word file path, and isRDXSelected
                                ' switches the final output to the Word merge.
                                docxList.Add(documentObject.ToString)
                                isRDXSelected = True
                            End If
                        End If
                    Catch ex As DocumentPreviewException
                        If ex.ISN <> Guid.Empty Then
                            ErrorsReportViewer.AddError(ex.Message & vbTab & Settings.HostingEnvironment.getDocumentDescription(ex.ISN), ex.ISN)
                        Else
                            ErrorsReportViewer.AddError(ex.Message, Nothing)
                        End If
                    Catch ex As Exception
                        ErrorsReportViewer.AddError(ex.Message, Nothing)
                    End Try
                Next
            End If

            Windows.Input.Mouse.OverrideCursor = Nothing
            ' Report output is used only when no row returned a file path. One document is titled
            ' with its Tag, several with the Documents resource.
            If Not isRDXSelected Then
                If Not IsNothing(MergedDocUniversalOptions) Then
                    If MergedDocUniversalOptions.Pages.Count <> 0 Then
                        If selectedCount = 0 OrElse selectedCount = 1 Then
                            DocumentPrint(MergedDocUniversalOptions,
                                      mode,
                                      selectedCount,
                                      CStr(MergedDocUniversalOptions.Tag),
                                      True,
                                      "")
                        Else
                            DocumentPrint(MergedDocUniversalOptions,
                                      mode,
                                      selectedCount,
                                      My.Resources.Documents,
                                      True,
                                      "")
                        End If
                    End If
                End If
            Else

                ' The empty main name makes the first collected path the main document. PrintOut
                ' is True only in PrintMode.Print; in any other mode Word is left visible with the
                ' merged file.
                MergeDocxFiles("", docxList, CBool(mode), (mode = PrintMode.Print))
            End If

            If ErrorsReportViewer.HasErrors Then ErrorsReportViewer.Show(False, True)
        End If
    End Sub

    ''' <summary>
    ''' Appends each file to the main document as a new section and saves the main file in place.
    ''' When MainFileName is empty, the first file in the list becomes the main document and is
    ''' removed from the caller's list. On failure the hidden Word instance is quit and the error
    ''' is passed to the error handler.
    ''' </summary>
    Public Shared Sub MergeDocxFiles(MainFileName As String, DocxFilesList As List(Of String), Optional Show As Boolean = True, Optional PrintOut As Boolean = False)
        ' A Nothing or empty list does nothing; Word is not started.
        If Not DocxFilesList Is Nothing AndAlso DocxFilesList.Count <> 0 Then
            Dim wordApplication As Microsoft.Office.Interop.Word.Application = Nothing
            If MainFileName = "" Then
                MainFileName = DocxFilesList.Item(0)
                If DocxFilesList.Count > 0 Then DocxFilesList.RemoveAt(0)
            End If
            Try
                ' Word runs hidden while documents are opened and copied, so the user does not see
                ' the intermediate steps.
                wordApplication = New Microsoft.Office.Interop.Word.Application()
                wordApplication.Visible = False

                Dim MainDoc As Microsoft.Office.Interop.Word.Document = Nothing
                MainDoc = wordApplication.Documents.Open(MainFileName.ToString)  ' <-- Open The Document
                Dim rngPge As Microsoft.Office.Interop.Word.Range = MainDoc.Content
                ' The extra paragraph is added only when there are documents to append, so a lone
                ' main document is saved without it.
                If DocxFilesList.Count > 0 Then
                    rngPge.InsertParagraphAfter()
                End If
                For Each App As String In DocxFilesList
                    Dim OtherDoc As Microsoft.Office.Interop.Word.Document = wordApplication.Documents.Open(App.ToString)
                    ' The range is collapsed to its end before each next-page section break, so
                    ' every appended document starts on a new page after the previous content.
                    rngPge.Collapse(Microsoft.Office.Interop.Word.WdCollapseDirection.wdCollapseEnd)
                    rngPge.InsertBreak(Microsoft.Office.Interop.Word.WdBreakType.wdSectionBreakNextPage)

                    ' The new section takes the source's paper size, orientation and margins, so
                    ' mixed page layouts survive the merge.
                    Dim newSection As Microsoft.Office.Interop.Word.Section = rngPge.Sections.Add()
                    With newSection.PageSetup
                        .PaperSize = OtherDoc.PageSetup.PaperSize
                        .Orientation = OtherDoc.PageSetup.Orientation
                        .LeftMargin = OtherDoc.PageSetup.LeftMargin
                        .TopMargin = OtherDoc.PageSetup.TopMargin
                        .RightMargin = OtherDoc.PageSetup.RightMargin
                        .BottomMargin = OtherDoc.PageSetup.BottomMargin
                    End With
                    newSection.Range.Font = OtherDoc.Content.Font
                    ' FormattedText carries the source content with its formatting into the main
                    ' document.
                    rngPge.FormattedText = OtherDoc.Content.FormattedText

                    ' Marking the source as saved lets Close run without a save prompt, and the
                    ' source file is left unchanged.
                    OtherDoc.Saved = True
                    CType(OtherDoc, Microsoft.Office.Interop.Word._Document).Close()
                    OtherDoc = Nothing
                Next
                MainDoc.Save()
                ' When printing, Word prints and then quits. Otherwise Word becomes visible with
                ' the merged document open, and the Word process stays running for the user.
                If (PrintOut) Then
                    CType(MainDoc, Microsoft.Office.Interop.Word._Document).PrintOut()
                    CType(wordApplication, Microsoft.Office.Interop.Word._Application).Quit()
                Else
                    wordApplication.Visible = True
                End If
            Catch ex As Exception
                ' Word is quit on failure only if it was started; the exception then goes to the
                ' host error handler.
                If Not wordApplication Is Nothing Then CType(wordApplication.Application, Microsoft.Office.Interop.Word._Application).Quit()
                Settings.HostingEnvironment.ErrorHandler(ex)
            End Try
        End If
    End Sub

#Region "Export To XML"

    ''' <summary>
    ''' Exports the selected rows, or the focused row when none are selected, to an XML file chosen
    ''' in a save dialog. The dialog opens in the folder stored in the registry value
    ''' ExportDirectory. The current directory is used when the key is missing or the stored folder
    ''' no longer exists.
    ''' </summary>
    Public Sub ExportToXML()

        'Printing is possible if row or records are in displayed
        If Not GetSelectedAny() AndAlso FocusedRow() Is Nothing Then Exit Sub
        Try
            Dim DialogSave = New SaveFileDialog()
            Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey(SettingsHelper.RegistryKey, False)
            If key IsNot Nothing Then
                DialogSave.InitialDirectory = CStr(key.GetValue("ExportDirectory", Directory.GetCurrentDirectory))
            End If

            If key Is Nothing OrElse Not Directory.Exists(DialogSave.InitialDirectory) Then
                DialogSave.InitialDirectory = Directory.GetCurrentDirectory()
            End If

            If key IsNot Nothing Then key.Close()

            ' The default name is Export_ followed by month, day, hour and minute.
            DialogSave.FileName = "Export_" & Format(DateTime.Now, "MMdd_HHmm")
            DialogSave.DefaultExt = ".xml"
            DialogSave.Filter = "XML Files (.xml)|*.xml"

            ' ShowDialog returns a nullable Boolean; a cancel or a Nothing result skips the
            ' export.
            If DialogSave.ShowDialog Then
                Windows.Input.Mouse.OverrideCursor = Windows.Input.Cursors.Wait
                Dim xmlFileName As String = DialogSave.FileName
                ' FileMode.Create overwrites an existing file of the same name.
                Using xmlWriteStream = New FileStream(xmlFileName, FileMode.Create)

                    'Write data To xml document.
                    Dim xmlSettings = New XmlWriterSettings With {
                        .Encoding = Encoding.UTF8,
                        .NamespaceHandling = NamespaceHandling.OmitDuplicates,
                        .Indent = True
                    }

                    ' The nested Using blocks dispose the XML writer before the file stream, after
                    ' the explicit flush below.
                    Dim xmlWriter As XmlWriter = XmlWriter.Create(xmlWriteStream, xmlSettings)
                    Dim ep As ExchangeProcessorBase = Settings.HostingEnvironment.BOS.CreateExchangeProcessor()
                    Using xmlWriter
                        xmlWriter.WriteStartDocument()
                        ' Every serialized entity becomes a child of a single Exchange root
                        ' element in a fixed namespace.
                        xmlWriter.WriteStartElement("Exchange", "http://www.accounting.example/Accountant/6.0")
                        Dim rows As List(Of Integer) = GetSelectedRows()
                        ' With no selected rows only the focused row is exported; otherwise each
                        ' selected row is exported in order. A Nothing or empty result from
                        ' PrepareToExport writes nothing for that row.
                        If Not rows.Count > 0 Then
                            Dim ebarray = idv.PrepareToExport(FocusedRow())
                            If Not ebarray Is Nothing Then
                                If Not ebarray.Count() > 0 Then
                                Else
                                    For Each eb In ebarray
                                        ep.Serialize(eb, xmlWriter)
                                    Next
                                End If
                            End If
                        Else
                            For Each rownum In rows
                                ' Row numbers for which Me.Row returns Nothing are skipped.
                                Dim row = Me.Row(rownum)
                                If Not row Is Nothing Then
                                    Dim ebarray = idv.PrepareToExport(row)
                                    If Not ebarray Is Nothing Then
                                        If Not ebarray.Count() > 0 Then
                                        Else
                                            For Each eb In ebarray
                                                ep.Serialize(eb, xmlWriter)
                                            Next
                                        End If
                                    End If
                                End If
                            Next
                        End If

                        xmlWriter.WriteEndElement()
                        xmlWriter.WriteEndDocument()
                        xmlWriter.Flush()
                    End Using

                End Using
                ' The folder is remembered only after the file has been written, and CreateSubKey
                ' opens or creates the settings key.
                key = Registry.CurrentUser.CreateSubKey(SettingsHelper.RegistryKey)
                key.SetValue("ExportDirectory", Path.GetDirectoryName(xmlFileName))
                key.Close()
            End If
            Windows.Input.Mouse.OverrideCursor = Nothing

        Catch ex As Exception
            Settings.HostingEnvironment.ErrorHandler(ex)
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Same guard and sequence as Edit, with the Delete action name recorded and idv.Delete called.
    ''' </summary>
    Public Sub Delete()
        'Deliting is possible if row or records are in displayed
        If Not FocusedRow() Is Nothing Then
            Settings.CheckConnectionState()
            Settings.HostingEnvironment.BOS.CSBase.StoreOperationContext(idv.Caption, My.Resources.Delete)
            If Not ShownGridMenu Is Nothing Then ShownGridMenu.ClosePopup()
            idv.Delete()
        End If
    End Sub

    ''' <summary>
    ''' Same guard and sequence as Edit, with the Copy action name recorded and idv.CreateCopy
    ''' called.
    ''' </summary>
    Public Sub CreateCopy()
        'CreateCopy is possible if row or records are in displayed
        If Not FocusedRow() Is Nothing Then
            Settings.CheckConnectionState()
            Settings.HostingEnvironment.BOS.CSBase.StoreOperationContext(idv.Caption, My.Resources.Copy)
            If Not ShownGridMenu Is Nothing Then ShownGridMenu.ClosePopup()
            idv.CreateCopy()
        End If
    End Sub

    ''' <summary>
    ''' Same guard and sequence as Edit, with the ShowDocumentLog action name recorded and
    ''' idv.DocumentHistory called.
    ''' </summary>
    Public Sub DocumentHistory()
        'DocumentHistory is possible if row or records are in displayed
        If Not FocusedRow() Is Nothing Then
            Settings.CheckConnectionState()
            Settings.HostingEnvironment.BOS.CSBase.StoreOperationContext(idv.Caption, My.Resources.ShowDocumentLog)
            If Not ShownGridMenu Is Nothing Then ShownGridMenu.ClosePopup()
            idv.DocumentHistory()
        End If
    End Sub

    ''' <summary>
    ''' Only a True result from idv's dialog applies the parameters. inRefresh is set to
    ''' ChangeParams before Refresh(False) runs, and the bar states are updated after the refresh.
    ''' Any other result leaves the panel unchanged.
    ''' </summary>
    Public Sub ShowDialog()
        If idv.ShowDialog(True, True) Then
            idv.ApplyDataViewDefinitionParameters()
            inRefresh = "ChangeParams"
            Me.Refresh(False)
            SetBarStates()
        End If
    End Sub

End Class
