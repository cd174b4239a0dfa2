' Prints or previews documents and reports from stored print templates, and records opened items
' in the host's history. Both PrintPreview extensions load the template into a memory stream and
' get a print wrapper object from BOS.CS(). A non-Word template becomes an XtraReportTemplate that
' is handed to ModPrint.DocumentPrint. A Word template has the wrapper's values substituted into a
' temporary copy of the file, which is then opened, or printed through Word automation. The
' history writers fill a HistoryItem for HostingEnvironment.WriteInHistory, and
' SelectCellInDocGrid moves a document grid to a row and column and starts editing there.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.DirectoriesInner
Imports QuataVik.Accountant.BusinessObjects.MTImportDeclaration
Imports QuataVik.Accountant.WPFClient.Directories.Material
Imports QuataVik.Core
Imports QuataVik.Core.Common
Imports QuataVik.Core.Controls
Imports QuataVik.Core.Data
Imports QuataVik.Core.Directories
Imports QuataVik.Core.GE.eWayBills
Imports QuataVik.Core.PrintTemplatesSubstitution
Imports QuataVik.Core.UI
Imports QuataVik.Core.UI.Controls
Imports QuataVik.Core.UI.DirectoriesHelpers.WPF
Imports QuataVik.Core.UI.Settings
Imports DevExpress.Spreadsheet
Imports DevExpress.Utils
Imports DevExpress.Xpf.Grid
Imports Microsoft.Office.Interop
Imports System
Imports System.Diagnostics
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Threading
Imports TP = QuataVik.Core.UI.TextConstants.Printing

Partial Module modDocumentWindow

    <System.Runtime.CompilerServices.Extension()>
    Public Sub PrintPreview(ByVal doc As Document, ByVal template As PrintTemplate, ByVal mode As PrintMode)

        ' The Using block disposes the template stream once either branch returns, so the Word
        ' branch copies the stream into a file before working on it.
        Using stream As MemoryStream = BOS.CS().LoadPrintTemplate(template)

            ' ds is the data both branches print from: the report layout is bound to it in one
            ' branch, and it is turned into substitution values in the other.
            Dim ds As Object = BOS.CS().GetDocumentPrintWrapper(doc)

            If Not template.IsWordTemplate Then
                Dim xrt As New XtraReportTemplate
                xrt.InitByDocumentType(New DocPrint(doc.DocType), ds)
                ' The loader depends on how the template is stored: IsInnerXml selects the XML
                ' loader, and any other template is read as a regular layout stream.
                If template.IsInnerXml Then
                    xrt.LoadLayoutFromXml(stream, False)
                Else
                    xrt.LoadLayout(stream)
                End If
                ' Report pages are built before ModPrint.DocumentPrint receives the report, and
                ' the caption passed along is the document's type, date and number text.
                xrt.CreateDocument()
                ModPrint.DocumentPrint(xrt, mode, 0, BOS.CS().GetDocumentDescription(doc, DocumentDescriptionMode.TypeDateNum))
            Else

                Dim t = New TemplateBinding()

                Dim c As PrintTemplateSubstition = t.GetPrintSubstitution(ds)
                Dim p = New PrintTemplateProcessor()

                ' Substitution works on a file rather than the stream, so the template is copied
                ' to a temporary path with its own extension, and only that copy is filled and
                ' used.
                Dim copyPath As String = SettingsHelper.GetTempFileName(template.FileExtension)
                SettingsHelper.CopyToFile(copyPath, stream)

                p.SubstituteToDOCX(c, copyPath)

                ' Any mode other than Print opens the filled file with the shell's default handler
                ' for its extension.
                If mode <> PrintMode.Print Then

                    Process.Start(copyPath)
                Else
                    Dim word As Word.Application = Nothing
                    ' PrintOut with Background False returns only after the job is sent, so Quit
                    ' without saving does not cut printing short, and on any failure the catch
                    ' quits the started Word instance before rethrowing the error.
                    Try
                        word = New Word.Application()
                        If word Is Nothing Then
                            Process.Start(copyPath)
                        Else
                            Dim application = word.Documents.Add(copyPath)
                            application.PrintOut(Background:=False)
                            word.Quit(SaveChanges:=Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
                        End If

                    Catch ex As Exception
                        If word IsNot Nothing Then
                            word.Quit(SaveChanges:=Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
                        End If
                        Throw
                    End Try
                End If
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Follows the same flow as the Document overload, but the wrapper and report setup come from
    ''' the report type, and an empty caption is passed to ModPrint.DocumentPrint.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub PrintPreview(ByVal RepType As ReportType, ByVal doc As AccountantPersistableObject, ByVal template As PrintTemplate, ByVal mode As PrintMode)

        Using stream As MemoryStream = BOS.CS().LoadPrintTemplate(template)

            Dim ds As Object = BOS.CS().GetDocumentPrintWrapper(RepType, doc)

            If Not template.IsWordTemplate Then
                Dim xrt As New XtraReportTemplate
                xrt.InitByReportType(New DocPrint(RepType), ds)
                If template.IsInnerXml Then
                    xrt.LoadLayoutFromXml(stream, False)
                Else
                    xrt.LoadLayout(stream)
                End If
                xrt.CreateDocument()
                ModPrint.DocumentPrint(xrt, mode, 0, "")
            Else

                Dim t = New TemplateBinding()

                Dim c As PrintTemplateSubstition = t.GetPrintSubstitution(ds)
                Dim p = New PrintTemplateProcessor()

                Dim copyPath As String = SettingsHelper.GetTempFileName(template.FileExtension)
                SettingsHelper.CopyToFile(copyPath, stream)

                p.SubstituteToDOCX(c, copyPath)

                If mode <> PrintMode.Print Then

                    Process.Start(copyPath)
                Else
                    Dim word As Word.Application = Nothing
                    Try
                        word = New Word.Application()
                        If word Is Nothing Then
                            Process.Start(copyPath)
                        Else
                            Dim application = word.Documents.Add(copyPath)
                            application.PrintOut(Background:=False)
                            word.Quit(SaveChanges:=Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
                        End If

                    Catch ex As Exception
                        If word IsNot Nothing Then
                            word.Quit(SaveChanges:=Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
                        End If
                        Throw
                    End Try
                End If
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Records a directory entry in the host history, storing the integer Id as text and always
    ''' using the table icon.
    ''' </summary>
    Public Sub WriteDirectoryItemInHistory(ByVal Type As HistoryItemTypes, ByVal Id As Integer, ByVal Description As String, ByVal Details As String)
        Dim HistoryItem As New HistoryItem(HistoryItem.ItemCategory.Directories)
        HistoryItem.Type = Type
        HistoryItem.Id = Id.ToString
        HistoryItem.Description = Description
        HistoryItem.Details = Details
        HistoryItem.Icon = "table_16.png"

        HostingEnvironment.WriteInHistory(HistoryItem)

    End Sub

    ''' <summary>
    ''' Builds a history entry for a document: Id is its DocISN, Description is the type, date and
    ''' number text followed by the current time in brackets, and Details repeats it. The CType cast
    ''' requires doc to be a Document.
    ''' </summary>
    Public Sub WriteDocItemInHistory(ByVal doc As PersistableObject)
        Dim HistoryItem As New HistoryItem(HistoryItem.ItemCategory.Directories)
        HistoryItem.Type = 1
        With HistoryItem
            .Id = doc.DocISN.ToString
            .Description = BOS.CS.GetDocumentDescription(CType(doc, Document), DocumentDescriptionMode.TypeDateNum) & " [" & Date.Now & "]"
            .Details = .Description
            .Icon = "doc_16.png"
        End With
        HostingEnvironment.WriteInHistory(HistoryItem)

    End Sub

    ''' <summary>
    ''' Селектирует ячейку и запускает в ней редактирование
    ''' </summary>
    ''' <param name="grid">Табличная часть</param>
    ''' <param name="rowHnd">Строка, в которой требуется редактирование</param>
    Public Sub SelectCellInDocGrid(tableView As TableView, ByVal grid As DocumentGridControl, ByVal rowHnd As Integer, Optional ColumnToSelect As String = "Quantity")

        ' The row handle is turned into its row object through GetRow, and the column is looked up
        ' by field name, which defaults to Quantity.
        tableView.Grid.CurrentItem = tableView.Grid.GetRow(rowHnd)
        grid.Grid.CurrentColumn = tableView.Grid.Columns(ColumnToSelect)

        tableView.Focus()
        tableView.ShowEditor()
        ' Invoke runs synchronously at Loaded priority, so SelectAll happens once the editor
        ' opened by ShowEditor has loaded, and the null check skips it when no editor became
        ' active.
        tableView.Dispatcher.Invoke(Sub()
                                        If Not IsNothing(tableView.ActiveEditor) Then
                                            tableView.ActiveEditor.SelectAll()
                                        End If
                                    End Sub, DispatcherPriority.Loaded)

    End Sub


End Module
