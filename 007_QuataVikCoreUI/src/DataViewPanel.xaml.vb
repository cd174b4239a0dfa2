' Declares the state of a docking document panel for grid data: two ribbon references exposed as
' pass-through properties, two dependency properties registered for the panel type, and private
' fields for filter, selection, current cell and popup menu state.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Grid
Partial Public Class DataViewPanel
    Inherits DevExpress.Xpf.Docking.DocumentPanel
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' Shared by every instance of the panel, starting at 1.
    ''' </summary>
    Private Shared IdCounter As Integer = 1
    Public prizShowTotalsAtRight As Boolean

    ''' <summary>
    ''' Get and Set only read and write the backing field, and no change notification is raised
    ''' here.
    ''' </summary>
    Public Property CategoryRibbon As AsRibbon
        Get
            Return _CategoryRibbon
        End Get
        Set(ByVal value As AsRibbon)
            _CategoryRibbon = value
        End Set
    End Property
    Public Property ContextRibbon As AsRibbon
        Get
            Return _ContextRibbon
        End Get
        Set(ByVal value As AsRibbon)
            _ContextRibbon = value
        End Set
    End Property

    Dim _CategoryRibbon As AsRibbon
    Dim _ContextRibbon As AsRibbon
    Dim ShownGridMenu As DevExpress.Xpf.Bars.PopupMenu
    Private idvFilterString As String

    ''' <summary>
    ''' Registered once for the type, so all panels share the metadata while each instance holds its
    ''' own value, which starts as null because no default metadata is given.
    ''' </summary>
    Public Shared ReadOnly HeaderImageProperty As DependencyProperty = DependencyProperty.Register("HeaderImage", GetType(ImageSource), GetType(DataViewPanel))
    ''' <summary>
    ''' With no metadata given, each panel's value starts as False.
    ''' </summary>
    Public Shared ReadOnly SelectedFilterProperty As DependencyProperty = DependencyProperty.Register("SelectedFilter", GetType(Boolean), GetType(DataViewPanel))
    Private Shared IsPropertyRegistered As Boolean = False

    ''' <summary>
    ''' Being ReadOnly, this can only be assigned while the instance is being constructed.
    ''' </summary>
    Public ReadOnly Id As Integer

    Private ColumnsWidthRestoredFromRegister As Boolean
    Private TreeViewIsDefault As Boolean
    Private IsFilterPopupModeExcel As Boolean

    Private bSelectedFilterMode As Boolean

    Private mPanelIsLoaded As Boolean
    Private _SelectByKeyboard As Boolean

    Private _CompanyName As String
    Private _ActiveTotalSummary As GridSummaryItem
    Private CurrentCellValue As Object
    Private CurrentCellDisplayText As String
    Private CurrentColumnName As String
    Private CurrentRowhandle As Integer
    Private bInGrid As Boolean
    Private SelectedTotalSum As Decimal
    Private ColumnsGroupingInfo As SerializableGroupingInfo

    Private inUpdate As Boolean
    Private OldFilterstring As String
    Private bInFilterPanel As Boolean



End Class
