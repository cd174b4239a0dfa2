' Declares the shared state of an abstract ribbon window that edits one persistable object of type
' T. That state covers the edited document, its tabs and control descriptors, read-only and dialog
' flags, a print-template list, and the ribbon pages, groups, buttons and status-bar items. Other
' partial parts of the class can reach every one of these fields, and each concrete subclass
' supplies the caption. Two dependency properties and a PropertyChanged event let WPF bindings
' observe grid mode and the changed state.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports DevExpress.Office.Utils
Imports DevExpress.Spreadsheet

Imports DevExpress.Utils.Svg
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Editors.Settings
Imports DevExpress.Xpf.Printing
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraPrinting.Export
Imports DevExpress.Xpf.Ribbon
Imports DevExpress.Xpf.Core.DataSources
Imports DevExpress.Xpf.LayoutControl
Imports DevExpress.Mvvm

Imports QuataVik.Core.DirectoryExtension
Imports QuataVik.Core.UI.FBConverters
Imports PrintingPreview = DevExpress.XtraPrinting.Preview
Imports DevExpress.XtraPrinting.Native

Imports System.Windows.Threading
Imports System.Drawing.Printing
Imports SignLib
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports TaxService
Imports DevExpress.Xpf.Grid
Imports Newtonsoft.Json
Imports DevExpress.Xpf.Core.FilteringUI
Imports DevExpress.Spreadsheet.Utils

Partial Public MustInherit Class PODocumentWindow(Of T As PersistableObject)
    Inherits DXRibbonWindow
    Implements IDocumentWindow, INotifyPropertyChanged

    ''' <summary>
    ''' T is constrained to PersistableObject, so the window's code can use that base type's members
    ''' on the edited document without casts.
    ''' </summary>
    Public Property Doc As T
    Protected Property TabControls As List(Of DXTabItem)
    Protected Property Controls As List(Of ControlDescriptor)
    Protected Property ExtensionManager As ExtensionsManager
    Protected SetFocusOnActivation As Control
    Protected SetFocusAfterInvalidSave As Control
    Private FirstActivation As Boolean
    Protected IsReadOnly As Boolean
    Protected isDialog As Boolean
    Protected RegistryKey As String


    Private mPrintTemplates As BindingList(Of Core.Directories.PrintTemplate)
    Private mPrintTemplatesTS() As Byte
    Private PrintTemplate As Core.Directories.PrintTemplate
    Protected ForceClose As Boolean

    Private mRibbonToolbarShowAbove As Boolean
    Private mRibbonIsMinimized As Boolean
    Private mRestoringSettings As Boolean

    Private mAddedButtons As List(Of Button)
    Private mAddedGridsWithSupportDialogMode As List(Of DocumentGridControl)

#Region "Property/IsChanged"

    ''' <summary>
    ''' Registered under the name GridMode rather than IsGridMode, so bindings and name-based
    ''' lookups must use GridMode. Because the owner is the closed generic type, each distinct T
    ''' gets its own registration, and the same name does not clash between windows for different
    ''' document types.
    ''' </summary>
    Public Shared ReadOnly IsGridModeProperty As DependencyProperty = _
        DependencyProperty.Register("GridMode", GetType(Boolean), GetType(PODocumentWindow(Of T)))

    ''' <summary>
    ''' Registered without metadata, so the value starts as False and has no property-changed
    ''' callback of its own.
    ''' </summary>
    Public Shared ReadOnly IsChangedProperty As DependencyProperty = _
        DependencyProperty.Register("IsChanged", GetType(Boolean), GetType(PODocumentWindow(Of T)))

    ''' <summary>
    ''' Implements INotifyPropertyChanged so that bindings on plain CLR properties of the window can
    ''' observe changes.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
#End Region

#Region "Controls"
    Private GeneralTabControl As DXTabControl

#Region "BarManager"
    Protected BarManager As BarManager
#Region "Ribbon Buttons"
#Region "Save, Print"
    ''' <summary>
    ''' The button fields are declared WithEvents. Assigning a new item to one of them detaches the
    ''' Handles-bound handlers from the old item and attaches them to the new one, so replacing a
    ''' button keeps its click logic.
    ''' </summary>
    Private WithEvents BarButtonSave As BarButtonItem
    Private WithEvents BarButtonSaveAndClose As BarButtonItem
    Private WithEvents BarButtonSaveAndNew As BarButtonItem
    Private WithEvents BarButtonClose As BarButtonItem
    Private WithEvents BarButtonPrint As BarButtonItem
    Protected StatusBarCurrentRow As BarStaticItem
    Private StatusBarDocumentState As BarStaticItem
    Private WithEvents BarButtonPrintPreview As BarButtonItem
    Private WithEvents BarButtonWord As BarButtonItem
    Private WithEvents BarButtonExcel As BarButtonItem
    Private WithEvents BarButtonDraft As BarButtonItem
    Private WithEvents BarButtonReload As BarButtonItem
#End Region
#Region "Attachments"
    Private BarItemAttachments As BarSubItem
    Private RibbonAttachmentPage As RibbonPage
    Private RibbonAttachmentPageGroup As RibbonPageGroup

    Private WithEvents BarButtonAttachmentFiles As BarButtonItem
    Private WithEvents BarButtonAttachmentLinks As BarButtonItem
    Private WithEvents BarButtonAttachmentDocs As BarButtonItem

    Private WithEvents BarButtonHelp As BarButtonItem

    ''' <summary>
    ''' Check items are also WithEvents, so their checked-state handlers follow whichever instance
    ''' is assigned.
    ''' </summary>
    Private WithEvents BarCheckDialogMode As BarCheckItem
    Private WithEvents BarCheckGridRowMode As BarCheckItem

#End Region
#Region "Georgian"
    Private WithEvents BarButtonRSActivateWayBill As BarButtonItem
    Private WithEvents BarButtonRSCorrectWayBill As BarButtonItem
    Private BarItemRSGE As BarSubItem


#End Region
#Region "Print Templates"
#End Region

    Private RibbonPageHome As RibbonPage
    Private RibbonPageSave As RibbonPageGroup
    Private RibbonPagePrint As RibbonPageGroup
    Private RibbonPageExport As RibbonPageGroup
    Private RibbonPagePrintTemplate As RibbonPageGroup
    Private RibbonPageGridSettings As RibbonPageGroup


    'Georgian
    Private RibbonRSGeorgian As RibbonPage
    Private RibbonRSWayBill As RibbonPageGroup
    Private RibbonRSInvoice As RibbonPageGroup

#End Region
    Protected RibbonStatusBar As RibbonStatusBarControl
    Protected RibbonPageOther As RibbonPage
    Protected RibbonPageGroupActions As RibbonPageGroup
    Protected RibbonPageGroupReportes As RibbonPageGroup

#End Region

    Private LayoutControl As LayoutControl

#End Region

    Private IsChangedNotifier As PropertyChangeNotifier

#Region "Events"
    ''' <summary>
    ''' These are instance events, so subscribers attach to one particular document window and are
    ''' notified only for that window.
    ''' </summary>
    Public Event RefreshRequiredEntriesGrids As RefreshRequiredEntriesGridsEventHandler
    Public Event CallRefreshEntriesControlFromDocument As CallRefreshEntriesControlFromDocumentEventHandler
    Public Event ClearEntriesRows As ClearEntriesRowsEventHandler
    Public Event InnerValidateEntriesControl As InnerValidateEntriesControlEventHandler
    Public Event PreviewKeyDownControlKeyG As PreviewKeyDownControlKeyGEventHandler
#End Region

    ''' <summary>
    ''' Together with MustInherit, this means only subclasses that provide a caption can be created.
    ''' </summary>
    Protected MustOverride ReadOnly Property Caption As String

End Class
