' Declares the ribbon commands of the abstract ribbon window base: session, panel, view,
' data-view, export, print, document and help items. Every field is WithEvents, so a derived
' window can handle its events with Handles clauses once an item is stored in the field. All are
' Protected and visible only to subclasses, except the favorites button, which is Public.
Imports DevExpress.Xpf.Bars
Imports System.ComponentModel
Imports QuataVik.Core.Data
Imports System.Windows.Controls
Imports System.Windows
Imports DevExpress.Xpf.Ribbon
Imports DevExpress.Xpf.Printing
Imports DevExpress.Xpf.LayoutControl
Imports DevExpress.Xpf.Docking
Imports System.ComponentModel.DataAnnotations
Imports Microsoft.Practices.EnterpriseLibrary.Logging


Partial Public MustInherit Class MainWindowBase

    Inherits DevExpress.Xpf.Ribbon.DXRibbonWindow
    Implements INotifyPropertyChanged



#Region "'Форма' Properties"

    ''' <summary>
    ''' WithEvents fields start as Nothing, and their Handles-clause handlers stay idle until an
    ''' item is assigned; assigning another item moves those handlers to it, and assigning Nothing
    ''' detaches them.
    ''' </summary>
    Protected WithEvents bLogin As BarButtonItem
    Protected WithEvents bLogout As BarButtonItem
    Protected WithEvents bChangePassword As BarButtonItem
    Protected WithEvents bOptionsWindow As BarButtonItem
    Protected WithEvents bExit As BarButtonItem

    Protected WithEvents ExplorerPanelBarItem As BarButtonItem
    Protected WithEvents RecentPanelBarItem As BarButtonItem
    ''' <summary>
    ''' Holds a BarItemLink, one placement of an item inside a bar, rather than the item itself, so
    ''' that single placement can be reached apart from RecentPanelBarItem.
    ''' </summary>
    Protected WithEvents RecentPanelBarItemLink As BarItemLink

    Protected WithEvents HomePanelItem As BarButtonItem
#End Region



#Region "'Вид' Properties"

    Protected WithEvents btnCalc As BarButtonItem
    Protected WithEvents btnDates As BarButtonItem
    Protected WithEvents btnCloseWindows As BarButtonItem

    Protected WithEvents btnSpreadSheet As BarButtonItem
    Protected WithEvents btnRestoreConnection As BarButtonItem
    Protected WithEvents btnSpreadSheetOpen As BarButtonItem

    Protected WithEvents bDataViewAdd As BarButtonItem
    Protected WithEvents bDataViewEdit As BarButtonItem
    Protected WithEvents bDataViewDelete As BarButtonItem
    Protected WithEvents bDataViewCreateCopy As BarButtonItem
    Protected WithEvents bShowDataViewDialog As BarButtonItem
    Protected WithEvents bRefreshDataView As BarButtonItem
    Protected WithEvents bExportXls As BarButtonItem
    Protected WithEvents bExportXlsX As BarButtonItem
    ''' <summary>
    ''' A BarSubItem opens a submenu instead of running a command, and its declaration sits with the
    ''' two Excel export buttons above it.
    ''' </summary>
    Protected WithEvents bExportToExcel As BarSubItem


    ''' <summary>
    ''' BarCheckItem fields keep a checked state that toggles on each click, unlike the plain button
    ''' items around them.
    ''' </summary>
    Protected WithEvents cmdGroupPanel As BarCheckItem
    Protected WithEvents cmdFind As BarButtonItem
    Protected WithEvents cmdClearSort As BarButtonItem
    Protected WithEvents btnFilterSelected As BarButtonItem
    Protected WithEvents cmdAutoFilter As BarCheckItem

    'Печать
    Protected WithEvents bPrintPreview As BarButtonItem
    Protected WithEvents bPrint As BarButtonItem
    Protected WithEvents bPrintOptions As BarButtonItem

    ' Вид, плавающая панель Документ
    Protected WithEvents cmdShowTransactions As BarCheckItem
    Protected WithEvents bDataViewDocument As BarButtonItem
    Protected WithEvents bExportDocumentExcel As BarButtonItem
    Protected WithEvents bDocumentHistory As BarButtonItem

    'Помощь
    Protected WithEvents BarButtonHelp As BarButtonItem
    Protected WithEvents BarButtonAbout As BarButtonItem
    Protected WithEvents BarButtonKB As BarButtonItem
    Protected WithEvents BarButtonOnlineSupport As BarButtonItem
    Protected WithEvents BarButtonLiveChat As BarButtonItem
    Protected WithEvents BarButtonWebDownload As BarButtonItem
    Protected WithEvents BarButtonWebSite As BarButtonItem

    Protected WithEvents BarButtonCheckForUpdate As BarButtonItem
    Protected WithEvents BarButtonCheckOnlineServices As BarButtonItem
    Protected WithEvents BarButtonUpdateAvailable As BarButtonItem


    Protected WithEvents BarButtonYouTube As BarButtonItem

    ' В ленточном избранном
    Public WithEvents btnAddToFavorites As BarButtonItem

#End Region

    ' Статусбар

End Class
