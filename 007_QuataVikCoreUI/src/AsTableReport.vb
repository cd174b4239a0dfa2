' Holds the state and layout settings for a table-style report. ReportActiveRow tracks the current
' row, the current cell and the selected-row count. Each setter raises PropertyChanged, so a bound
' view can react to the change. TotalDetails is a plain holder for one total's values, its color
' and its comment. AsTableReportColumn describes one report column with the field it reads, its
' position indexes, its width, header, alignment and format flags.
Imports System.ComponentModel

Public Class ReportActiveRow
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' Row and cell numbers start at -1, the value before any assignment, and OldRowValue and
    ''' OldCellValue report -1 until a second set.
    ''' </summary>
    Dim RowNum As Integer = -1
    Dim OldRownum As Integer = -1
    Dim SelectedRows As Integer
    Dim CellNum As Integer = -1
    Dim oldCellNum As Integer = -1
    ''' <summary>
    ''' SelectedCount keeps no previous value, unlike ActiveRow and ActiveCell.
    ''' </summary>
    Public Property SelectedCount As Integer
        Get
            Return SelectedRows
        End Get
        Set(value As Integer)
            SelectedRows = value
            ' The event name is "SelectedCountChanged", not the property name, so listeners must
            ' compare e.PropertyName against this exact string.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SelectedCountChanged"))
        End Set
    End Property
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub New()
        SelectedRows = 0
    End Sub

    ''' <summary>
    ''' OldRowValue holds the row that was active before the latest ActiveRow set: setting 3 then 5
    ''' gives OldRowValue 3 and ActiveRow 5.
    ''' </summary>
    Public ReadOnly Property OldRowValue As Integer
        Get
            Return OldRownum
        End Get

    End Property

    Public ReadOnly Property OldCellValue As Integer
        Get
            Return oldCellNum
        End Get

    End Property
    Public Property ActiveRow As Integer
        Get
            Return RowNum
        End Get
        Set(value As Integer)
            ' The old value is saved before the new one is stored, and on every set even if the
            ' value is the same. Setting 5 twice therefore leaves OldRowValue at 5, and
            ' PropertyChanged still fires.
            OldRownum = RowNum
            RowNum = value
            ' Listeners see "ActiveRowChanged" rather than "ActiveRow". The event is raised after
            ' both fields are updated, so a handler can read ActiveRow and OldRowValue together.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ActiveRowChanged"))
        End Set
    End Property
    Public Property ActiveCell As Integer
        Get
            Return CellNum
        End Get
        Set(value As Integer)
            ' The same save-then-store order as ActiveRow keeps OldCellValue one step behind
            ' ActiveCell.
            oldCellNum = CellNum
            CellNum = value
            ' The event name here is "ActiveCellChanged", again not the property name.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ActiveCellChanged"))
        End Set
    End Property
End Class
''' <summary>
''' Plain settable fields with no validation or change events, so consumers must refresh any display
''' themselves after setting them.
''' </summary>
Public Class TotalDetails
    Private _CellColor As System.Windows.Media.Color
    Private _Sum As Decimal
    Private _Avg As Decimal
    Private _Cnt As Integer
    Private _Comment As String
    Public Property CellColor As System.Windows.Media.Color
        Get
            Return _CellColor
        End Get
        Set(value As System.Windows.Media.Color)
            _CellColor = value
        End Set
    End Property
    Public Property Sum As Decimal
        Get
            Return _Sum
        End Get
        Set(value As Decimal)
            _Sum = value
        End Set
    End Property
    Public Property Avg As Decimal
        Get
            Return _Avg
        End Get
        Set(value As Decimal)
            _Avg = value
        End Set
    End Property
    Public Property Cnt As Integer
        Get
            Return _Cnt
        End Get
        Set(value As Integer)
            _Cnt = value
        End Set
    End Property
    Public Property Comment As String
        Get
            Return _Comment
        End Get
        Set(value As String)
            _Comment = value
        End Set
    End Property
End Class

''' <summary>
''' Describes one column of the report with no change notification. Its values take effect only
''' where other code reads them.
''' </summary>
Public Class AsTableReportColumn
    Private _FieldName As String
    Private _IsSummary As Boolean
    Private _IsGroupColumn As Boolean
    Private _VisibleIndex As Int32
    Private _GridIndex As Int32

    Private _WidthF As Single
    Private _Header As String
    ''' <summary>
    ''' Uses the DevExpress printing TextAlignment enum, so the value must be one of that library's
    ''' alignment members.
    ''' </summary>
    Private _ContentAlignment As DevExpress.XtraPrinting.TextAlignment
    Private _DisplayFormat As String
    Private _BooleanBased As Boolean
    Private _IsImage As Boolean
    Public Property FieldName As String
        Get
            Return _FieldName
        End Get
        Set(value As String)
            _FieldName = value
        End Set
    End Property
    Public Property IsSummary As Boolean
        Get
            Return _IsSummary
        End Get
        Set(value As Boolean)
            _IsSummary = value
        End Set
    End Property
    Public Property IsGroupColumn As Boolean
        Get
            Return _IsGroupColumn
        End Get
        Set(value As Boolean)
            _IsGroupColumn = value
        End Set
    End Property
    Public Property VisibleIndex As Integer
        Get
            Return _VisibleIndex
        End Get
        Set(value As Integer)
            _VisibleIndex = value
        End Set
    End Property
    Public Property GridIndex As Integer
        Get
            Return _GridIndex
        End Get
        Set(value As Integer)
            _GridIndex = value
        End Set
    End Property
    Public Property WidthF As Single
        Get
            Return _WidthF
        End Get
        Set(value As Single)
            _WidthF = value
        End Set
    End Property

    Public Property Header As String
        Get
            Return _Header
        End Get
        Set(value As String)
            _Header = value
        End Set
    End Property
    Public Property ContentAlignment As DevExpress.XtraPrinting.TextAlignment
        Get
            Return _ContentAlignment
        End Get
        Set(value As DevExpress.XtraPrinting.TextAlignment)
            _ContentAlignment = value
        End Set
    End Property


    Public Property DisplayFormat As String
        Get
            Return _DisplayFormat
        End Get
        Set(value As String)
            _DisplayFormat = value
        End Set
    End Property
    Public Property BooleanBased As Boolean
        Get
            Return _BooleanBased
        End Get
        Set(value As Boolean)
            _BooleanBased = value
        End Set
    End Property
    Public Property IsImage As Boolean
        Get
            Return _IsImage
        End Get
        Set(value As Boolean)
            _IsImage = value
        End Set
    End Property
End Class
