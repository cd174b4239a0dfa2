Imports QuataVik.Core.MetaData

''' <summary>
''' Defines How Columns are handled
''' </summary>
Public Enum ColumnsType
    ''' <summary>
    ''' Explicit values fix the numbers. Renumbering changes the meaning of any value already stored
    ''' or compared.
    ''' </summary>
    DateType = 0
    StringType = 1
    SummaType = 2
    BooleanType = 3
End Enum

Public Enum AsRepRowType
    Text = 0
    Cells = 1
End Enum

''' <summary>
''' Defines possible row Styles
''' </summary>
Public Enum AsRepRowStyle
    StringRow = 0
    CaptionRow = 1
    SubCaptionRow = 2
    TableCaption = 3
    TableColumnsHeader = 4
    TableRow = 5
End Enum

''' <summary>
''' Defines possible column Styles
''' </summary>
Public Enum AsRepColStyle
    TextStyle = 0
    CurrencyStyle = 1
    DateStyle = 2
    BooleanStyle = 3
    NumericStyle = 4
End Enum
''' <summary>
''' No explicit values are given, so declaration order sets them: LeftBorder = 0 through None = 5.
''' </summary>
Public Enum BorderType
    LeftBorder
    RightBorder
    TopBorder
    BottomBorder
    AllBorders
    None
End Enum

''' <summary>
''' None is 0, so an unset value means no dialog mode.
''' </summary>
Public Enum DialogWindowMode
    None = 0
    NewMode = 1
    NewModeWithNext = 2
    EditMode = 3
    ViewMode = 4
    DeleteMode = 5
End Enum
