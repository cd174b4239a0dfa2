' Builds and shows a document window for a persistable object. Show and ShowDialog first set the
' read-only and dialog flags, then call ConstructUI to localize and configure the ribbon, then
' pick OnView, OnEdit or OnNew from whether the document is stored and read-only. After that they
' refresh the grid buttons and display the window. The title combines the database name, the
' caption, a mode suffix and an asterisk while unsaved changes exist. ConstructUI recreates the
' Controls list that RefreshRequiredGrids walks, so it has to run first.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization.Formatters.Binary
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports System.Windows
Imports DevExpress.Data.Filtering
Imports DevExpress.Spreadsheet
Imports DevExpress.Utils.Frames
Imports DevExpress.Xpf.Ribbon
Imports DevExpress.Xpf.Spreadsheet
Imports System.Windows.Controls
Imports DevExpress.Xpf.Grid
Imports System.Runtime.CompilerServices
Imports QuataVik.Core.UI.FileManagers
Imports Kjs.AppLife.Update.Controller
Imports RSGEService
Imports QuataVik.ClientApprovalService

Partial Public MustInherit Class PODocumentWindow(Of T As PersistableObject)
    Inherits DXRibbonWindow
    Implements IDocumentWindow, INotifyPropertyChanged
    ''' <summary>
    ''' Way-bill and invoice buttons whose captions and visibility are set in ConstructUI only under
    ''' Georgian localization or the ZigzagShop system type.
    ''' </summary>
    Private WithEvents BarButtonRSCloseWayBill As BarButtonItem
    Private WithEvents BarButtonRSCreateInvoice As BarButtonItem
    Private WithEvents BarButtonRSCorrectInvoice As BarButtonItem
    Private WithEvents BarButtonRSSendInvoice As BarButtonItem
    Private WithEvents BarEditCurrentTemplate As DevExpress.Xpf.Bars.BarEditItem
    Protected WithEvents Ribbon As RibbonControl

    Private WithEvents BarButtonExportXML As BarButtonItem

    Private WithEvents CurrentTemplateComboEdit As DevExpress.Xpf.Editors.Settings.ComboBoxEditSettings
    Public Property dvpID As Integer Implements IDocumentWindow.dvpID

    ''' <summary>
    ''' The setter raises PropertyChanged before storing the value, so a handler that reads
    ''' IsChanged during the event still sees the old value.
    ''' </summary>
    Public Property IsChanged As Boolean
        Get
            Return CBool(GetValue(IsChangedProperty))
        End Get
        Set(value As Boolean)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsChanged"))
            SetValue(IsChangedProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Backed by a dependency property; GridModeChanged runs only when the value really changes,
    ''' except during first activation.
    ''' </summary>
    Private Property GridMode As Boolean
        Get
            Return CBool(GetValue(IsGridModeProperty))
        End Get
        Set(value As Boolean)
            ' FirstActivation forces the update, so setting False while False is stored still
            ' calls GridModeChanged(False) the first time. PropertyChanged is raised on every set,
            ' changed or not.
            If value <> CBool(GetValue(IsGridModeProperty)) OrElse FirstActivation Then
                SetValue(IsGridModeProperty, value)
                ' GridMode is read back after SetValue, so GridModeChanged receives the new value.
                GridModeChanged(GridMode)
            End If
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("GridMode"))
        End Set
    End Property

    ''' <summary>
    ''' Produces "DatabaseName - Caption" plus a suffix. A stored document gets the view or edit
    ''' caption. A new document gets the new caption unless read-only, which adds nothing. A missing
    ''' Doc yields an empty string.
    ''' </summary>
    Public ReadOnly Property GetTitle As String
        Get
            Dim result As String
            If IsNothing(Doc) Then
                result = ""
            ElseIf Doc.StoredInDb Then
                If IsReadOnly Then
                    result = Settings.HostingEnvironment().BOS().DatabaseName & " - " & Caption & QuataVik.Core.Resources.CaptionView
                Else
                    result = Settings.HostingEnvironment().BOS().DatabaseName & " - " & Caption & QuataVik.Core.Resources.CaptionEdit
                End If
            Else
                result = Settings.HostingEnvironment().BOS().DatabaseName & " - " & Caption & If(IsReadOnly, "", QuataVik.Core.Resources.CaptionNew)
            End If
            Return result
        End Get
    End Property

    Private Sub isChangedChanged(sender As Object, e As EventArgs)
        ' For example, an edited stored document shows "Db - Order" plus the edit caption plus
        ' "*".
        Title = GetTitle & If(IsChanged, "*", "")
    End Sub

    Public Sub Show(Optional isReadOnly As Boolean = False) Implements IDocumentWindow.Show
        ' Both flags must be set before ConstructUI, which reads them to decide button visibility.
        Me.IsReadOnly = isReadOnly
        isDialog = False
        ConstructUI()
        ' Read-only always leads to OnView, whether or not the document is stored. Otherwise a
        ' stored document is edited and an unstored one is treated as new.
        If Doc.StoredInDb Then
            If isReadOnly Then
                OnView()
            Else
                OnEdit()
            End If
        Else
            If isReadOnly Then
                OnView()
            Else
                OnNew()
            End If
        End If
        RefreshRequiredGrids()
        ' Event wiring happens only here, after the mode handlers have filled the window;
        ' ShowDialog does not call SetEvents.
        SetEvents()
        ' mRestoringSettings stays True only while the base Show runs. Finally clears it even if
        ' Show throws.
        mRestoringSettings = True
        Try
            MyBase.Show()
        Finally
            mRestoringSettings = False
        End Try

    End Sub

    ''' <summary>
    ''' Always opens editable, and isDialog hides Save and New. The result is the base window's
    ''' dialog result.
    ''' </summary>
    Public Function ShowDialog() As Boolean?
        IsReadOnly = False
        isDialog = True
        ConstructUI()
        If Doc.StoredInDb Then
            OnEdit()
        Else
            OnNew()
        End If
        RefreshRequiredGrids()
        Return MyBase.ShowDialog()
    End Function

    ''' <summary>
    ''' Calls ConfigureButtons on each descriptor whose control is a DocumentGridControl, then
    ''' raises RefreshRequiredEntriesGrids for other listeners. With no controls, only the event is
    ''' raised.
    ''' </summary>
    Private Sub RefreshRequiredGrids()
        For index As Integer = 0 To Controls.Count - 1

            Dim Control = Controls(index).Control
            If TypeOf Control Is DocumentGridControl Then
                CType(Control, DocumentGridControl).ConfigureButtons()
            End If
        Next
        RaiseEvent RefreshRequiredEntriesGrids()
    End Sub

    ''' <summary>
    ''' Replaces TabControls, Controls and ExtensionManager with new instances, so anything
    ''' registered before this call is dropped.
    ''' </summary>
    Protected Overridable Sub ConstructUI()
        TabControls = New List(Of DXTabItem)
        Controls = New List(Of ControlDescriptor)
        ExtensionManager = New ExtensionsManager
        MakeWindowTitle()
        RibbonPageHome.Caption = QuataVik.Core.Resources.Home
        RibbonPageSave.Caption = QuataVik.Core.Resources.Save
        RibbonPageExport.Caption = QuataVik.Core.Resources.ExportTo
        RibbonPageGridSettings.Caption = QuataVik.Core.Resources.DocumentGridMode

        ' The tax-service commands are set up only for Georgian localization or the ZigzagShop
        ' system type. Otherwise their captions and visibility are left as they are.
        If SettingsHelper.Localization = Localizations.Georgia OrElse SettingsHelper.SystemType = SystemTypes.ZigzagShop Then
            RibbonRSGeorgian.Caption = QuataVik.Core.Resources.RSGE
            RibbonRSWayBill.Caption = QuataVik.Core.Resources.WayBill
            BarButtonRSActivateWayBill.Content = QuataVik.Core.Resources.ActivateWayBill
            BarButtonRSCorrectWayBill.Content = QuataVik.Core.Resources.CorrectWayBill
            BarButtonRSCloseWayBill.Content = QuataVik.Core.Resources.CloseWayBill

            RibbonRSInvoice.Caption = QuataVik.Core.Resources.RibbonRSInvoiceCaption
            BarButtonRSCreateInvoice.Content = QuataVik.Core.Resources.RSCreateInvoice
            BarButtonRSCorrectInvoice.Content = QuataVik.Core.Resources.RSCorrectInvoice
            BarButtonRSSendInvoice.Content = QuataVik.Core.Resources.RSSendInvoice

            ' Each button's visibility comes from its overridable Allow hook. A group shows if any
            ' of its buttons shows, and the Georgian ribbon shows if either group does.
            BarButtonRSActivateWayBill.IsVisible = AllowRSActivateWayBill()
            BarButtonRSCorrectWayBill.IsVisible = AllowRSCorrectWayBill()
            BarButtonRSCloseWayBill.IsVisible = AllowRSCloseWayBill()
            RibbonRSWayBill.IsVisible = BarButtonRSActivateWayBill.IsVisible OrElse BarButtonRSCorrectWayBill.IsVisible OrElse BarButtonRSCloseWayBill.IsVisible

            BarButtonRSCreateInvoice.IsVisible = AllowRSCreateInvoice()
            BarButtonRSCorrectInvoice.IsVisible = AllowRSCorrectInvoice()
            BarButtonRSSendInvoice.IsVisible = AllowRSSendInvoice()
            RibbonRSInvoice.IsVisible = BarButtonRSCreateInvoice.IsVisible OrElse BarButtonRSSendInvoice.IsVisible OrElse BarButtonRSCorrectInvoice.IsVisible

            RibbonRSGeorgian.IsVisible = RibbonRSWayBill.IsVisible OrElse RibbonRSInvoice.IsVisible

            ' The bar item follows the ribbon's visibility so both appear or hide together.
            BarItemRSGE.IsVisible = RibbonRSGeorgian.IsVisible
        End If


        BarButtonSave.Content = QuataVik.Core.Resources.Save
        BarButtonSaveAndClose.Content = QuataVik.Core.Resources.SaveAndClose
        BarButtonDraft.Content = QuataVik.Core.Resources.Draft
        BarButtonHelp.Content = QuataVik.Core.Resources.Help
        BarButtonReload.Content = QuataVik.Core.Resources.Reload


        RibbonAttachmentPage.Caption = String.Format(QuataVik.Core.Resources.Attachments, "...")
        RibbonAttachmentPageGroup.Caption = String.Format(QuataVik.Core.Resources.Attachments, "...")
        BarButtonAttachmentFiles.Content = QuataVik.Core.Resources.Files
        BarButtonAttachmentLinks.Content = QuataVik.Core.Resources.Links
        BarButtonAttachmentDocs.Content = QuataVik.Core.Resources.Documents

        ' The super tip advertises the Ctrl+Enter shortcut next to the Save and Close caption.
        Dim sm = New SuperTip()
        Dim mainHeaderItem = New SuperTipHeaderItem()
        mainHeaderItem.Content = QuataVik.Core.Resources.SaveAndClose & " (Ctrl+Enter)"
        sm.Items.Add(mainHeaderItem)
        BarButtonSaveAndClose.SuperTip = sm
        BarButtonSaveAndNew.Content = QuataVik.Core.Resources.SaveAndNew
        BarButtonClose.Content = QuataVik.Core.Resources.Close
        BarCheckDialogMode.Content = QuataVik.Core.Resources.DocumentGridModeDialog
        BarCheckGridRowMode.Content = QuataVik.Core.Resources.DocumentGridModeRow
        BarButtonExportXML.Content = QuataVik.Core.Resources.ExportToXML
        SetupPrinting()

        ' When grid mode cannot change, both check items and the settings page are hidden.
        ' Otherwise the checks are limited to two states so they never show an indeterminate
        ' value.
        If Not AllowChangeGridMode() Then
            BarCheckDialogMode.IsVisible = False
            BarCheckGridRowMode.IsVisible = False
            RibbonPageGridSettings.IsVisible = False
        Else
            BarCheckDialogMode.IsThreeState = False
            BarCheckGridRowMode.IsThreeState = False
        End If

        ' Save and New is never offered in a dialog. In a normal window it depends on
        ' AllowNewAfterSave.
        If isDialog Then
            BarButtonSaveAndNew.IsVisible = False
        Else
            BarButtonSaveAndNew.IsVisible = AllowNewAfterSave()
        End If
        BarButtonDraft.IsVisible = AllowDraft()

        ' Visibility follows the document's attachment flags. For example, File and Link set hides
        ' only the Documents button, while the group, page and bar item stay visible.
        BarButtonAttachmentFiles.IsVisible = Doc.AttachmentsTypes().HasFlag(AttachType.File)
        BarButtonAttachmentLinks.IsVisible = Doc.AttachmentsTypes().HasFlag(AttachType.Link)
        BarButtonAttachmentDocs.IsVisible = Doc.AttachmentsTypes().HasFlag(AttachType.Doc)
        ' The group, page and bar item hide only when all three buttons are hidden.
        RibbonAttachmentPageGroup.IsVisible = BarButtonAttachmentFiles.IsVisible OrElse BarButtonAttachmentLinks.IsVisible OrElse BarButtonAttachmentDocs.IsVisible
        RibbonAttachmentPage.IsVisible = RibbonAttachmentPageGroup.IsVisible
        BarItemAttachments.IsVisible = RibbonAttachmentPageGroup.IsVisible

        ' Restores the saved ribbon state; the quick access toolbar mode depends on
        ' mRibbonToolbarShowAbove.
        Ribbon.IsMinimized = mRibbonIsMinimized
        Ribbon.ToolbarShowMode = If(mRibbonToolbarShowAbove, CType(0, RibbonQuickAccessToolbarShowMode), CType(1, RibbonQuickAccessToolbarShowMode))
        ' Minimum size passes through SizeCalculator instead of using raw pixel values.
        MinWidth = SizeCalculator.Width(300)
        MinHeight = SizeCalculator.Height(200)

        ' Takes the icon from the hosting environment, which is cast to Window, so the window
        ' shares the host's icon.
        Icon = CType(Settings.HostingEnvironment(), Window).Icon
    End Sub

End Class
