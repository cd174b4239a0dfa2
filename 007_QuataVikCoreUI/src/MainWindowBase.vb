Imports System.ComponentModel
Imports QuataVik.Core.UI.Navigation
Imports QuataVik.Cloud.Client.AS7X
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Ribbon
Imports System.Windows
Partial Public MustInherit Class MainWindowBase
    Inherits DXRibbonWindow
    Implements INotifyPropertyChanged

    Protected Friend SyncVar As Boolean

    Public Const LiveChatLink As String = "https://secure.livechatinc.com/licence/YOUR_LICENCE_ID/v2/open_chat.cgi?groups=0"

    ''' <summary>
    ''' Visual Basic allows RaiseEvent only inside the declaring class, so derived windows cannot
    ''' raise this event directly.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Declared without WithEvents, so no Handles clause can bind to its events.
    ''' </summary>
    Public BarManager As BarManager

    Protected LeftDockControl As BarContainerControl

    Protected BottomDockControl As BarContainerControl

#Region "Ribbon definitions"

    ''' <summary>
    ''' Reassigning a WithEvents field moves its Handles clauses from the old control to the new
    ''' one. These fields stay Nothing until assigned, and no handler fires before then.
    ''' </summary>
    Protected WithEvents RibbonStatusBar As RibbonStatusBarControl
    Protected WithEvents Ribbon As RibbonControl
    Protected WithEvents ApplicationMenu As ApplicationMenu

    ' Ribbon pages:
    Protected WithEvents RibbonDefaultPageCategory As RibbonDefaultPageCategory
    Protected WithEvents RibbonPageHome As RibbonPage
    Protected WithEvents RibbonPageGroupRecords As RibbonPageGroup
    Protected WithEvents RibbonPageGroupDataView As RibbonPageGroup
    Protected WithEvents RibbonPageGroupPrint As RibbonPageGroup
    Protected WithEvents RibbonPageGroupDocument As RibbonPageGroup
    ''' <summary>
    ''' Typed as a page group, not a page, as is RibbonPageWindows.
    ''' </summary>
    Protected WithEvents RibbonPageDates As RibbonPageGroup
    Protected WithEvents RibbonPageWindows As RibbonPageGroup
    Protected WithEvents RibbonPageFavorites As RibbonPage
    Protected WithEvents RibbonPageHelp As RibbonPage
    Protected WithEvents RibbonPageGroupQuatavikOnline As RibbonPageGroup
    Protected WithEvents RibbonPageGroupHelp As RibbonPageGroup

#End Region

#Region "BarButtonItems"





#End Region


#Region "StatusBar elements"

    'Main statusbar items

    'Statusbar notificator

#End Region

#Region "DockLayoutManager definitions"


#End Region

    ''' <summary>
    ''' All three hold Date.MinValue until assigned.
    ''' </summary>
    Private mCurrentDate As Date
    Private mDateBegin As Date
    Private mDateEnd As Date


    ''' <summary>
    ''' Bindings find this property by the registered name "RibbonEditMode", so that string must
    ''' match any property exposed under that name. With no metadata the default is False.
    ''' </summary>
    Public Shared ReadOnly RibbonEditModeProperty As DependencyProperty =
        DependencyProperty.Register("RibbonEditMode", GetType(Boolean), GetType(MainWindowBase))

    ''' <summary>
    ''' Registered without metadata, so the value defaults to Date.MinValue. It is stored apart from
    ''' mCurrentDate, and setting one leaves the other unchanged.
    ''' </summary>
    Public Shared ReadOnly CurrentDateProperty As DependencyProperty =
        DependencyProperty.Register("CurrentDate", GetType(Date), GetType(MainWindowBase))

    Private mCurrentPanel As Object


    'property to store current active ribbon page
    Private mActiveRibbonPage As RibbonPage

    Protected ProcessId As Integer

    Protected Friend AutoBackupWindow As BackgroundBackupWindow

    Protected appUpdateResponse As UpdateResponse

    ''' <summary>
    ''' Доступ до сервера бізнес-об`єктів
    ''' </summary>
    ''' <returns></returns>
    Public MustOverride Function BOS() As BusinessObjectsServerBase

    ''' <summary>
    ''' Required from every subclass, like BOS and ApplicationName.
    ''' </summary>
    Public MustOverride Function UserAccessManager() As UserAccessManagerBase
    Public MustOverride Function NavigationBarsController() As NavigationBarsControllerBase

    ''' <summary>
    ''' Название приложения
    ''' </summary>
    ''' <returns></returns>
    Public MustOverride Function ApplicationName() As String

    ''' <summary>
    ''' The data view panel that is active in the main window, Nothing while another panel is.
    ''' </summary>
    Public MustOverride Property CurrentViewPanel As DataViewPanel
    ''' <summary>
    ''' True when the user may run operations (the right the application checks for it).
    ''' </summary>
    Public MustOverride Function CheckOperationAccess() As Boolean
    Public MustOverride Function DocumentPrint(ByVal DocType As Byte) As IDocumentPrint
    ''' <summary>
    ''' Builds the data view of the given name; with defaultDataViewDefinition its default
    ''' definition is applied.
    ''' </summary>
    Public MustOverride Function DataView(ByVal name As String, ByVal defaultDataViewDefinition As Boolean) As IDataView
    Public MustOverride Function getDocumentDescription(ByVal ExceptionDocISN As Guid) As String
    Public MustOverride Function LoadDocument(ByVal docISN As Guid) As PersistableObject
    Public MustOverride Sub setTitle(Optional ByVal dbName As String = "")
    Public MustOverride Sub ShowDocument(ByVal docISN As Guid, Optional ByVal DocType As Byte = 0, Optional ByVal IsReadOnly As Boolean = False, Optional ByVal forCreateCopy As Boolean = False, Optional ByVal dvpId As Integer = -1)
    Public MustOverride Sub ShowHelp(HelpID As String)
    Public MustOverride Sub ShowOptionsWindow(Optional ShowCompany As Boolean = False)
    ''' <summary>
    ''' Fills the spreadsheet's collection with the application's own functions.
    ''' </summary>
    Public MustOverride Sub InitSpreadsheetFunctions(ByVal customFunctionCollection As DevExpress.Spreadsheet.Functions.CustomFunctionCollection)
    ''' <summary>
    ''' True when another active window is the options window, so a shortcut named by
    ''' CallingSubName must do nothing.
    ''' </summary>
    Public MustOverride Function IsActiveWindowOptionsWindow(ByVal CallingSubName As String) As Boolean

    ''' <summary>
    ''' True while the active panel of the main window is a document form rather than a view.
    ''' </summary>
    Public Overridable Function IsForm() As Boolean
        Return mCurrentPanel IsNot Nothing AndAlso Not TypeOf mCurrentPanel Is DataViewPanel AndAlso
            Not TypeOf mCurrentPanel Is TreeViewPanel AndAlso Not TypeOf mCurrentPanel Is AsReportViewer
    End Function

    ''' <summary>
    ''' True when the active data view panel shows the view at the given position.
    ''' </summary>
    Public Overridable Function IsCurrentView(ByVal position As ViewPosition) As Boolean
        Return CurrentViewPanel IsNot Nothing AndAlso
            String.Equals(CurrentViewPanel.IdvName(), position.ToString(), StringComparison.OrdinalIgnoreCase)
    End Function

End Class
