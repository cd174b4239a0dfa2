' Saves a document window's contents and wires its ribbon buttons to saving, reloading,
' attachments, printing, XML export and service actions. A save goes from SaveAndNewDocument or
' the bar handlers through InnerSave, which first runs InnerValidate over every registered
' control, then fills the document, stores it inside a BOS transaction and calls AfterStore after
' the commit. Printing and export reuse the same validation with StoreMode.None so that an unsaved
' or draft document is filled before it is rendered. Every button handler passes exceptions to the
' hosting environment's ErrorHandler rather than letting them escape. Shared class handlers on
' ImageEdit and DocumentGridControl set IsChanged on whichever window of this type holds the
' sender.
Imports System.IO
Imports System.ServiceModel
Imports System.Text
Imports System.Xml
Imports QuataVik.Cloud.Client
Imports QuataVik.Core.Common
Imports QuataVik.Core.Directories
Imports QuataVik.Core.Exchange
Imports QuataVik.Core.Reports
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid
Imports System.Windows
Imports QuataVik.Core.Accounting
Imports System.Windows.Controls
Imports DevExpress.XtraPrinting
Imports DevExpress.Xpf.Printing
Imports DevExpress.XtraReports.UI
Imports QuataVik.Core.Security

Partial Public MustInherit Class PODocumentWindow(Of T As PersistableObject)
    Inherits DevExpress.Xpf.Ribbon.DXRibbonWindow
    Implements IDocumentWindow
    Implements ComponentModel.INotifyPropertyChanged


#Region "Document Function Wrappers"


    ''' <summary>
    ''' Saves the document and, if that works, prepares the window for the next entry; returns
    ''' whether the save succeeded. A read-only window does nothing and returns False.
    ''' </summary>
    Protected Function SaveAndNewDocument() As Boolean

        ' Stays False when the window is a dialog, because InnerSave is skipped; IsChanged then
        ' ends up True.
        Dim Result As Boolean = False
        If Not IsReadOnly Then
            CheckConnectionState()
            Dim sr = New StoreRequest
            If Not isDialog Then
                Result = InnerSave(sr)
            End If
            If Result Then ' Արդյունքի դեպքում
                ' Runs only after a successful save, before the tab and focus reset.
                OnNewAfterSave()

                ' մտցնում է նոր փաստաթուղթ
                Dim JustTabFocused As Boolean = False
                ' If focus is on any tab except the first, the first tab is selected. With three
                ' tabs and focus inside tab 2, the loop stops at i = 2 and tab 0 becomes the
                ' selected container. Focus already on tab 0 leaves the selection as it is.
                Dim Item As DXTabItem
                If Not GeneralTabControl Is Nothing AndAlso
                   GeneralTabControl.Items.Count > 1 Then
                    ' Starts at 1 because focus within tab 0 needs no switch.
                    For i As Integer = 1 To GeneralTabControl.Items.Count - 1

                        Item = CType(GeneralTabControl.Items(i), DXTabItem)
                        If Item.IsKeyboardFocusWithin Then
                            JustTabFocused = True
                            Exit For
                        End If
                    Next
                End If
                If JustTabFocused Then
                    Item = CType(GeneralTabControl.Items(0), DXTabItem)
                    GeneralTabControl.SelectedContainer = Item
                End If

                ' Focus returns to the control chosen for activation, so the user can start typing
                ' the next document at once.
                SetFocus(SetFocusOnActivation, True)
            End If
            ' A failed save keeps the window marked as changed, so closing still warns about
            ' unsaved data.
            IsChanged = Not Result
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Document-based objects are fetched again by DocISN through the hosting environment; other
    ''' persistable objects reload themselves. In both cases the window counts as unchanged
    ''' afterwards.
    ''' </summary>
    Private Sub ReLoad()
        If (Doc.DocBased) Then
            ReLoadDocument(HostingEnvironment().LoadDocument(Doc.DocISN))
        Else
            ReLoadPersistableObject()
        End If
        IsChanged = False
    End Sub
    ''' <summary>
    ''' Validates, fills and stores the document in one transaction and returns True only when the
    ''' store is committed. Errors are reported through ErrorHandler rather than thrown, so callers
    ''' only see False.
    ''' </summary>
    Protected Friend Function InnerSave(ByVal sr As StoreRequest) As Boolean

        Try
            If Me.InnerValidate(sr) Then
                ' Read before FillDocument and Store, so AfterStore learns whether the document
                ' was new when the save began.
                Dim newDoc As Boolean = Not Doc.StoredInDb ' փաստաթուղթը նոր է ?
                Me.FillDocument(sr) ' լրացնում է փաստաթուղթը արժեքներով
                Settings.HostingEnvironment.BOS.BeginTrans() ' սկսում է տրանզակցիան
                ' BeforeStore can veto the save after the transaction has started; a veto rolls
                ' the transaction back and returns False.
                If Me.BeforeStore(sr) Then ' պահելուց առաջ

                    Doc.Store(sr) ' պահում է փաստաթուղթը

                    ' AfterStore runs after the commit, outside the transaction, and only for
                    ' requests that store all (StoreMode.All).
                    Settings.HostingEnvironment.BOS.CommitTrans() ' փակում տրանզակցիան
                    If sr.StoreMode = StoreMode.All Then
                        Me.AfterStore(sr, newDoc) ' պահելուց հետո
                    End If

                    Return True
                Else
                    Settings.HostingEnvironment.BOS.RollBackTrans() ' վերականգնում է տրանզակցիան
                    Return False
                End If

            Else
                ' A failed validation turns into an ASException carrying ErrorInSave, so it goes
                ' through the same catch as store errors and clears the entry rows there.
                Throw New ASException(Core.Resources.ErrorInSave)
            End If
        Catch ex As ASException
            ' An ASException that names a field moves focus to the control with that name. Entry
            ' regeneration is refreshed only when the request regenerates entries and is a real
            ' store, not StoreMode.None.
            Settings.HostingEnvironment.ErrorHandler(ex)
            If Not ex.Field Is Nothing Then
                SetFocusAfterInvalidSave = Me.ControlByName(ex.Field)
                SetFocus(SetFocusAfterInvalidSave, True)
                If sr.RegenerateEntries AndAlso Not sr.StoreMode = StoreMode.None Then
                    RaiseEvent CallRefreshEntriesControlFromDocument(ex)
                End If
            Else
                ' Matched by message text, so only the validation failure raised above, not other
                ' ASExceptions without a field, clears the entry rows.
                If ex.Message = Core.Resources.ErrorInSave Then
                    RaiseEvent ClearEntriesRows()
                End If
            End If

            Return False
        Catch ex As Exception
            Settings.HostingEnvironment.ErrorHandler(ex)
            Return False
        End Try
        Return False

    End Function

    ''' <summary>
    ''' Checks every registered control in Controls order and stops at the first one that fails.
    ''' That control gets focus and the method returns False. A draft save or a StoreMode.None
    ''' request calls DoValidateWithoutRequired on each editor, while a full store calls DoValidate.
    ''' For example, a draft with an empty required text box goes on to the next control.
    ''' </summary>
    Private Function InnerValidate(ByVal sr As StoreRequest) As Boolean
        Dim Result As Boolean = True
        For i = 0 To Controls.Count - 1

            Dim ctrl = Controls(i).Control
            ' Each editor type is cast and checked separately because the validation methods are
            ' called on the concrete types.
            If TypeOf ctrl Is DropDownControl Then

                Dim ctrlDropDownControl = CType(ctrl, DropDownControl)

                If sr.MakeDraft OrElse sr.StoreMode = StoreMode.None Then
                    Result = ctrlDropDownControl.DoValidateWithoutRequired()
                Else
                    Result = ctrlDropDownControl.DoValidate()
                End If
                If Not Result Then
                    SetFocus(ctrlDropDownControl, True)
                    Return False
                End If

            ElseIf TypeOf ctrl Is DateEditControl Then

                Dim ctrlDateEditControl = CType(ctrl, DateEditControl)

                If sr.MakeDraft OrElse sr.StoreMode = StoreMode.None Then

                    Result = ctrlDateEditControl.DoValidateWithoutRequired()
                Else
                    Result = ctrlDateEditControl.DoValidate()
                End If

                If Not Result Then
                    SetFocus(ctrlDateEditControl, True)
                    Return False
                End If
            ElseIf TypeOf ctrl Is TimeEditControl Then

                Dim ctrlTimeEditControl = CType(ctrl, TimeEditControl)

                If sr.MakeDraft OrElse sr.StoreMode = StoreMode.None Then
                    Result = ctrlTimeEditControl.DoValidateWithoutRequired()

                Else
                    Result = ctrlTimeEditControl.DoValidate()
                End If
                If Not Result Then
                    SetFocus(ctrlTimeEditControl, True)
                    Return False
                End If
            ElseIf TypeOf ctrl Is PopupCalcEditExt Then

                Dim ctrlPopupCalcEditExt = CType(ctrl, PopupCalcEditExt)

                If sr.MakeDraft OrElse sr.StoreMode = StoreMode.None Then
                    Result = ctrlPopupCalcEditExt.DoValidateWithoutRequired()
                Else
                    Result = ctrlPopupCalcEditExt.DoValidate()
                End If
                If Not Result Then
                    SetFocus(ctrlPopupCalcEditExt, True)
                    Return False
                End If
            ElseIf TypeOf ctrl Is CheckEditExt Then
                Dim ctrlCheckEditExt = CType(ctrl, CheckEditExt)
                Result = ctrlCheckEditExt.DoValidate()
                If Not Result Then
                    SetFocus(ctrlCheckEditExt, True)
                    Return False
                End If
            ElseIf TypeOf ctrl Is MultiSelectDropDownControl Then
                Dim ctrlMultiSelectDropDownControl = CType(ctrl, MultiSelectDropDownControl)
                If sr.MakeDraft OrElse sr.StoreMode = StoreMode.None Then
                    Result = ctrlMultiSelectDropDownControl.DoValidateWithoutRequired
                Else
                    Result = ctrlMultiSelectDropDownControl.DoValidate
                End If
                If Not Result Then
                    SetFocus(ctrlMultiSelectDropDownControl, True)
                    Return False
                End If
            ElseIf TypeOf ctrl Is DropDownCommentControl Then

                Dim ctrlDropDownCommentControl = CType(ctrl, DropDownCommentControl)
                If sr.MakeDraft OrElse sr.StoreMode = StoreMode.None Then
                    Result = ctrlDropDownCommentControl.DoValidateWithoutRequired()
                Else
                    Result = ctrlDropDownCommentControl.DoValidate()
                End If

                If Not Result Then
                    SetFocus(ctrlDropDownCommentControl, True)
                    Return False
                End If
            ElseIf TypeOf ctrl Is ComboBoxEditExt Then
                Dim ctrlcbEditExt = CType(ctrl, ComboBoxEditExt)
                If sr.MakeDraft OrElse sr.StoreMode = StoreMode.None Then
                    Result = ctrlcbEditExt.DoValidateWithoutRequired
                Else
                    Result = ctrlcbEditExt.DoValidate
                End If
                If Not Result Then
                    SetFocus(ctrlcbEditExt, True)
                    Return False
                End If
            ElseIf TypeOf ctrl Is ExchangeRateControl Then
                Dim ctrlExchangeRateControl = CType(ctrl, ExchangeRateControl)
                If sr.MakeDraft OrElse sr.StoreMode = StoreMode.None Then
                    Result = ctrlExchangeRateControl.DoValidateWithoutRequired()
                Else
                    Result = ctrlExchangeRateControl.DoValidate()
                End If
                If Not Result Then
                    SetFocus(ctrlExchangeRateControl, True)
                    Return False
                End If
            ElseIf TypeOf ctrl Is ButtonEditExt Then
                Dim ctrlButtonEditExt = CType(ctrl, ButtonEditExt)
                If sr.MakeDraft OrElse sr.StoreMode = StoreMode.None Then
                    Result = ctrlButtonEditExt.DoValidateWithoutRequired()
                Else
                    Result = ctrlButtonEditExt.DoValidate()
                End If
                If Not Result Then
                    SetFocus(ctrlButtonEditExt, True)
                    Return False
                End If
            ElseIf TypeOf ctrl Is TextEditExt Then
                Dim ctrlTextEditExt = CType(ctrl, TextEditExt)
                If sr.MakeDraft OrElse sr.StoreMode = StoreMode.None Then
                    Result = ctrlTextEditExt.DoValidateWithoutRequired()
                Else
                    Result = ctrlTextEditExt.DoValidate()
                End If
                If Not Result Then
                    SetFocus(ctrlTextEditExt, True)
                    Return False
                End If
            ElseIf TypeOf ctrl Is MemoEditControl Then
                Dim dec = CType(ctrl, MemoEditControl)
                If sr.MakeDraft OrElse sr.StoreMode = StoreMode.None Then
                    Result = dec.DoValidateWithoutRequired()
                Else
                    Result = dec.DoValidate()
                End If
                If Not Result Then
                    SetFocus(dec, True)
                    Return False
                End If
            ElseIf TypeOf ctrl Is DocumentGridControl Then

                Dim ctrlDocumentGridControl = CType(ctrl, DocumentGridControl)
                ' Commits any cell still being edited, so the row count below includes the row the
                ' user is typing into.
                CType(ctrlDocumentGridControl.View, DataViewBase).CommitEditing()


                ' An empty required grid blocks only a full, non-draft store. It throws instead of
                ' returning False, so InnerSave's catch reports the error with the grid's caption.
                If Not sr.MakeDraft AndAlso sr.StoreMode <> StoreMode.None AndAlso ctrlDocumentGridControl.IsRequired AndAlso ctrlDocumentGridControl.Grid.VisibleRowCount = 0 Then
                    SetFocus(ctrlDocumentGridControl, True)
                    Throw New ASException(String.Format(Core.Resources.NamedListIsEpmty, ctrlDocumentGridControl.Caption))
                End If
            Else
                ' Any other control is passed, with the request, to handlers of
                ' InnerValidateEntriesControl. Its outcome does not change the return value here.
                RaiseEvent InnerValidateEntriesControl(ctrl, sr)
            End If
        Next
        Return True
    End Function


#End Region
#Region "General DevExpress Bar Button Event Handlers"

    ''' <summary>
    ''' Same SaveDocument as the Draft button, called with False instead of True.
    ''' </summary>
    Private Sub BarButtonSave_ItemClick(sender As System.Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonSave.ItemClick
        Try
            SaveDocument(False)
        Catch ex As Exception
            Settings.HostingEnvironment.ErrorHandler(ex)
        End Try
    End Sub

    Private Sub BarButtonSaveAndClose_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonSaveAndClose.ItemClick
        Try
            SaveAndCloseDocument()
        Catch ex As Exception
            Settings.HostingEnvironment.ErrorHandler(ex)
        End Try
    End Sub

    Private Sub BarButtonSaveAndNew_ItemClick(sender As System.Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonSaveAndNew.ItemClick
        Try
            SaveAndNewDocument()
        Catch ex As Exception
            Settings.HostingEnvironment.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Passes True to the same SaveDocument the Save button calls with False.
    ''' </summary>
    Private Sub BarButtonDraft_ItemClick(sender As System.Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonDraft.ItemClick
        Try
            SaveDocument(True)
        Catch ex As Exception
            Settings.HostingEnvironment.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Discards unsaved edits by reloading from storage, then sets the window up again for view or
    ''' edit mode according to IsReadOnly.
    ''' </summary>
    Private Sub BarButtonReload_ItemClick(sender As System.Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonReload.ItemClick
        Try
            CheckConnectionState()
            ReLoad()
            If IsReadOnly Then
                OnView()
            Else
                OnEdit()
            End If
            RefreshRequiredGrids()
            ' Reset again after OnView or OnEdit and RefreshRequiredGrids, which run after ReLoad
            ' has already cleared the flag.
            IsChanged = False
        Catch ex As Exception
            Settings.HostingEnvironment.ErrorHandler(ex)
        End Try
    End Sub

    Private Sub BarButtonAttachmentFiles_ItemClick(sender As System.Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonAttachmentFiles.ItemClick
        ShowAttachmentsWindow(AttachType.File)
    End Sub
    Private Sub BarButtonAttachmentLinks_ItemClick(sender As System.Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonAttachmentLinks.ItemClick
        ShowAttachmentsWindow(AttachType.Link)
    End Sub
    Private Sub BarButtonAttachmentDocs_ItemClick(sender As System.Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonAttachmentDocs.ItemClick
        ShowAttachmentsWindow(AttachType.Doc)
    End Sub
    ''' <summary>
    ''' Opens a modal attachments window for one attachment kind. It gets this window's document,
    ''' caption, registry key and read-only state, so a read-only document opens its attachments
    ''' read-only too.
    ''' </summary>
    Private Sub ShowAttachmentsWindow(ByVal AttachedType As AttachType)
        Try
            Settings.CheckConnectionState()

            Dim felMan As New AttachmentsWindow(AttachedType, IsReadOnly)
            felMan.Doc = Me.Doc
            felMan.Caption = Caption
            felMan.RegistryKey = RegistryKey
            felMan.ShowDialog()
        Catch ex As Exception
            Settings.HostingEnvironment.ErrorHandler(ex)
        End Try
    End Sub
    Private Sub BarButtonClose_ItemClick(sender As System.Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonClose.ItemClick
        Try
            CloseDocument()
        Catch ex As Exception
            Settings.HostingEnvironment.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The print, preview, Word and Excel buttons all fill an unsaved document first, then send the
    ''' selected PrintTemplate to onPrintPreview with their own PrintMode.
    ''' </summary>
    Private Sub BarButtonPrint_ItemClick(sender As System.Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonPrint.ItemClick
        Try
            ValidateWithNoneAndAlsoFillDocumentForPrint()
            Me.onPrintPreview(PrintTemplate, PrintMode.Print)
        Catch ex As Exception
            Settings.HostingEnvironment.ErrorHandler(ex)
        End Try
    End Sub

    Private Sub BarButtonPrintPreview_ItemClick(sender As System.Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonPrintPreview.ItemClick
        Try
            ValidateWithNoneAndAlsoFillDocumentForPrint()
            Me.onPrintPreview(PrintTemplate, PrintMode.PrintPreview)
        Catch ex As Exception
            Settings.HostingEnvironment.ErrorHandler(ex)
        End Try
    End Sub

    Private Sub BarButtonWord_ItemClick(sender As System.Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonWord.ItemClick
        Try
            ValidateWithNoneAndAlsoFillDocumentForPrint()
            Me.onPrintPreview(PrintTemplate, PrintMode.ExportToWord)
        Catch ex As Exception
            Settings.HostingEnvironment.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the exchange objects prepared from the document to a single XML file the user picks.
    ''' When PrepareToExport returns nothing or an empty array, no dialog appears.
    ''' </summary>
    Private Sub BarButtonExportXML_ItemClick(sender As System.Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonExportXML.ItemClick
        Try
            ValidateWithNoneAndAlsoFillDocumentForPrint(True)
            Dim es() As ExchangeBase = Doc.PrepareToExport()
            If Not es Is Nothing AndAlso es.Count > 0 Then
                Dim SaveFileDialog As New Microsoft.Win32.SaveFileDialog
                ' The last export folder is read from the ExportDirectory value under the user's
                ' registry key, opened read-only; the current directory is used when the key is
                ' missing or the stored folder no longer exists.
                Dim reg As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(SettingsHelper.RegistryKey, False)
                If Not reg Is Nothing Then SaveFileDialog.InitialDirectory = DirectCast(reg.GetValue("ExportDirectory", System.IO.Directory.GetCurrentDirectory), String)
                If reg Is Nothing OrElse Not System.IO.Directory.Exists(SaveFileDialog.InitialDirectory) Then SaveFileDialog.InitialDirectory = System.IO.Directory.GetCurrentDirectory
                If Not reg Is Nothing Then reg.Close()
                ' Default name is Export_ followed by month, day, hour and minute, so exports made
                ' in different minutes get different suggested names.
                SaveFileDialog.FileName = "Export_" & Format(Date.Now, "MMdd_HHmm")
                SaveFileDialog.DefaultExt = ".xml"
                SaveFileDialog.Filter = "XML Files (.xml)|*.xml"
                Dim Result As Boolean? = SaveFileDialog.ShowDialog()
                ' A cancelled or closed dialog yields False or Nothing, and GetValueOrDefault
                ' turns both into "do nothing".
                If (Result.GetValueOrDefault) Then
                    Dim strBackup As String = SaveFileDialog.FileName
                    ' FileMode.Create overwrites an existing file of the same name, which the
                    ' dialog has already let the user confirm.
                    Using stream As New FileStream(strBackup, FileMode.Create)
                        Dim writerSettings As New XmlWriterSettings With {
                        .Encoding = Encoding.UTF8,
                        .NamespaceHandling = NamespaceHandling.OmitDuplicates,
                        .Indent = True
                    }
                        Dim writer As XmlWriter = XmlWriter.Create(stream, writerSettings)
                        Dim processor As ExchangeProcessorBase = HostingEnvironment.BOS.CreateExchangeProcessor()
                        Using writer
                            writer.WriteStartDocument()
                            ' All exchanges go inside one Exchange root element in a fixed
                            ' namespace, each written by the processor the BOS creates.
                            writer.WriteStartElement("Exchange", "http://www.quatavik.example/Accountant/6.0")
                            For Each exchange As ExchangeBase In es
                                processor.Serialize(exchange, writer)
                            Next
                            writer.WriteEndElement()
                            writer.WriteEndDocument()
                            writer.Flush()
                        End Using
                    End Using


                    ' CreateSubKey opens the key for writing, or creates it, so the folder just
                    ' used becomes the starting folder for the next export.
                    reg = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(SettingsHelper.RegistryKey)
                    reg.SetValue("ExportDirectory", System.IO.Path.GetDirectoryName(strBackup))
                    reg.Close()
                End If
            End If
        Catch ex As Exception
            Settings.HostingEnvironment.ErrorHandler(ex)
        End Try
    End Sub

    Private Sub BarButtonExcel_ItemClick(sender As System.Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonExcel.ItemClick
        Try
            ValidateWithNoneAndAlsoFillDocumentForPrint()
            Me.onPrintPreview(PrintTemplate, PrintMode.ExportToExcel)
        Catch ex As Exception
            Settings.HostingEnvironment.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Every print and export button renders with the template stored here.
    ''' </summary>
    Private Sub BarEditCurrentTemplate_EditValueChanged(sender As System.Object, e As Windows.RoutedEventArgs) Handles BarEditCurrentTemplate.EditValueChanged
        PrintTemplate = CType(BarEditCurrentTemplate.EditValue, PrintTemplate)
    End Sub

    Private Sub BarButtonHelp_ItemClick(sender As System.Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonHelp.ItemClick
        Try
            HostingEnvironment.ShowHelp(HelpID)
        Catch ex As Exception
            Settings.HostingEnvironment.ErrorHandler(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Gets an unsaved, draft or deleted document ready for printing or export by validating it
    ''' with StoreMode.None and filling it from the controls. A document already stored and not
    ''' draft or deleted is rendered as stored. Export is gated by AllowExportToXml, the other
    ''' outputs by AllowPrintOnNew; when that gate is False nothing is filled.
    ''' </summary>
    Private Sub ValidateWithNoneAndAlsoFillDocumentForPrint(Optional ByVal IsForExportToXML As Boolean = False)
        CheckConnectionState()
        If (Not IsForExportToXML AndAlso AllowPrintOnNew()) _
                    OrElse (IsForExportToXML AndAlso AllowExportToXml()) Then
            If Not Doc.StoredInDb OrElse Me.Doc.IsDraftOrDeleted Then
                Dim sr = New StoreRequest

                ' validation is only.
                sr.StoreMode = StoreMode.None
                ' FillDocument runs whatever this returns; a failing control is only focused. With
                ' StoreMode.None the required-grid check never throws.
                Me.InnerValidate(sr)
                Me.FillDocument(sr)
            End If
        End If
    End Sub

#End Region


#Region "New Document Template controls handlers"

    ''' <summary>
    ''' Both check boxes set the same GridMode, so checking dialog mode means turning grid mode off.
    ''' </summary>
    Private Sub BarCheckDialogMode_CheckedChanged(sender As System.Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarCheckDialogMode.CheckedChanged
        GridMode = Not BarCheckDialogMode.IsChecked.Value 'inverse

    End Sub

    Private Sub BarCheckGridRowMode_CheckedChanged(sender As System.Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarCheckGridRowMode.CheckedChanged
        GridMode = BarCheckGridRowMode.IsChecked.Value
    End Sub
    ''' <summary>
    ''' Applies the mode to every grid registered as supporting dialog mode; it does nothing while
    ''' that list is Nothing.
    ''' </summary>
    Private Sub GridModeChanged(mode As Boolean)
        If Not mAddedGridsWithSupportDialogMode Is Nothing Then
            For Each g In mAddedGridsWithSupportDialogMode
                g.IsGridMode = mode
            Next
        End If

    End Sub
#End Region

#Region "RootService"

    ''' <summary>
    ''' Each service button below runs its own overridable action, with any exception sent to
    ''' ErrorHandler.
    ''' </summary>
    Private Sub BarButtonRSActivateWayBill_ItemClick(sender As System.Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonRSActivateWayBill.ItemClick
        Try
            OnRSActivateWayBill()
        Catch ex As Exception
            Settings.HostingEnvironment.ErrorHandler(ex)
        End Try
    End Sub

    Private Sub BarButtonRSCorrectWayBill_ItemClick(sender As System.Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonRSCorrectWayBill.ItemClick
        Try
            OnRSCorrectWayBill()
        Catch ex As Exception
            Settings.HostingEnvironment.ErrorHandler(ex)
        End Try
    End Sub

    Private Sub BarButtonRSCloseWayBill_ItemClick(sender As System.Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonRSCloseWayBill.ItemClick
        Try
            OnRSCloseWayBill()
        Catch ex As Exception
            Settings.HostingEnvironment.ErrorHandler(ex)
        End Try
    End Sub
    Private Sub BarButtonRSCreateInvoice_ItemClick(sender As System.Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonRSCreateInvoice.ItemClick
        Try
            OnRSCreateInvoice()
        Catch ex As Exception
            Settings.HostingEnvironment.ErrorHandler(ex)
        End Try
    End Sub

    Private Sub BarButtonRSCorrectInvoice_ItemClick(sender As System.Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonRSCorrectInvoice.ItemClick
        Try
            OnRSCorrectInvoice()
        Catch ex As Exception
            Settings.HostingEnvironment.ErrorHandler(ex)
        End Try
    End Sub
    Private Sub BarButtonRSSendInvoice_ItemClick(sender As System.Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonRSSendInvoice.ItemClick
        Try
            OnRSSendInvoice()
        Catch ex As Exception
            Settings.HostingEnvironment.ErrorHandler(ex)
        End Try
    End Sub
#End Region

#Region "Entries Related"


    ''' <summary>
    ''' Clears the row text that WriteToStatusBarForCurrentRow put in the status bar.
    ''' </summary>
    Private Sub DropDownBrowseEnd(ByVal sender As Object)
        StatusBarCurrentRow.Content = ""
    End Sub


    Protected Friend Sub WriteToStatusBarForCurrentRow(ByVal sender As Object, ByVal msg As String)
        StatusBarCurrentRow.Content = msg
    End Sub

    ''' <summary>
    ''' Enter in a grid saves and closes the window, and Escape closes it, through the same methods
    ''' as the bar buttons.
    ''' </summary>
    Protected Friend Sub OnGridControlEnterPressed(sender As Object, e As System.EventArgs)
        Try
            Me.SaveAndCloseDocument()
        Catch ex As Exception
            Settings.HostingEnvironment.ErrorHandler(ex)
        End Try
    End Sub

    Protected Friend Sub OnGridEscapePressed(sender As Object, e As System.EventArgs)
        Try
            Me.CloseDocument()
        Catch ex As Exception
            Settings.HostingEnvironment.ErrorHandler(ex)
        End Try
    End Sub


#End Region
#Region "Charge Scope IsChanged"

    ''' <summary>
    ''' Keeps the delegate registered as a class handler for ImageEdit value changes.
    ''' </summary>
    Private Shared Property TextChangedHandler() As RoutedEventHandler
    ''' <summary>
    ''' Only the first activation moves focus to the chosen control. Clearing FirstActivation here
    ''' also lets TextChanged start marking the window as changed.
    ''' </summary>
    Private Sub DocumentWindow_Activated(sender As System.Object, e As System.EventArgs) Handles Me.Activated
        If FirstActivation Then
            SetFocus(SetFocusOnActivation, True)
            FirstActivation = False
        End If
    End Sub


    ''' <summary>
    ''' Registered for every ImageEdit, so the sender's window may be any window. TryCast yields
    ''' Nothing for windows of other types, and those are ignored. Changes made before the first
    ''' activation, such as values set while loading, do not set IsChanged.
    ''' </summary>
    Private Shared Sub TextChanged(sender As Object, e As RoutedEventArgs)
        Dim dw = TryCast(Window.GetWindow(CType(sender, DependencyObject)), PODocumentWindow(Of T))
        If Not IsNothing(dw) AndAlso Not dw.IsChanged AndAlso Not dw.FirstActivation Then
            dw.IsChanged = True
        End If

    End Sub

    ''' <summary>
    ''' Class handlers apply to every instance of the given control type, not just one window. Each
    ''' closed generic type of this class has its own shared handler fields.
    ''' </summary>
    Private Shared Sub SetEvents()
        TextChangedHandler = New RoutedEventHandler(AddressOf TextChanged)
        EventManager.RegisterClassHandler(GetType(ImageEdit), BaseEdit.EditValueChangedEvent, TextChangedHandler)

        GridRowsChangedHandler = New RoutedEventHandler(AddressOf GridRowsChanged)
        EventManager.RegisterClassHandler(GetType(DocumentGridControl), DocumentGridControl.VisibleRowsCountChanged, GridRowsChangedHandler)

    End Sub



#End Region
End Class
