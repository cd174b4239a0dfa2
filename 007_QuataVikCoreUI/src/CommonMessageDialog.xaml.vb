' Defines the contract for a document window: an integer id, a help id, showing optionally
' read-only, and handling text input from a scanner or magnetic card reader. Forms are built
' through the Add methods, each of which returns the control it creates so the caller can
' configure it further. A LayoutGroup from AddLayoutGroup can be passed as the container to the
' other Add methods to nest layouts. Only the drop-down and layout-group builders have an optional
' container; the numeric, string and button builders require one.
Imports QuataVik.Core
Imports DevExpress.Xpf.LayoutControl

Public Interface IDocumentWindow
    Property dvpID As Integer
    ReadOnly Property HelpID As String

    Sub Show(Optional isReadonly As Boolean = False)
    Sub Scan(ScannerData As String)
    Sub ReadMagneticCard(MCRData As String)

    ''' <summary>
    ''' Every argument is optional, so a bare call gives a field with no caption that is not
    ''' required, backed by no IDataView and with no addition buttons.
    ''' </summary>
    Function AddDropDownControl(Optional container As LayoutGroup = Nothing, Optional Caption As String = "", Optional IsRequired As Boolean = False, Optional idv As IDataView = Nothing, Optional AllowAdditionButtons As Boolean = False, Optional HorizontalAlignment As System.Windows.HorizontalAlignment = System.Windows.HorizontalAlignment.Left) As DropDownControl
    ''' <summary>
    ''' With only the required arguments you get a whole number (precision 0) of length 16, not
    ''' required, no negative values and currency format on.
    ''' </summary>
    Function AddNumericControl(container As LayoutGroup, Caption As String, Optional IsRequired As Boolean = False,
                               Optional length As Short = 16, Optional precision As Short = 0, Optional AllowNegativeNumbers As Boolean = False, Optional UseCurrencyFormat As Boolean = True, Optional HorizontalAlignment As System.Windows.HorizontalAlignment = System.Windows.HorizontalAlignment.Left) As PopupCalcEditExt
    ''' <summary>
    ''' Only the container is required; with the defaults the button has no image, caption, label or
    ''' tooltip, and IsTabStop is False.
    ''' </summary>
    Function AddButton(container As LayoutGroup, Optional imageURI As String = "", Optional Caption As String = "", Optional LabelCaption As String = "", Optional tooltip As String = "", Optional IsTabStop As Boolean = False, Optional HorizontalAlignment As System.Windows.HorizontalAlignment = System.Windows.HorizontalAlignment.Left) As System.Windows.Controls.Button
    Function AddLayoutGroup(Optional container As LayoutGroup = Nothing, Optional view As LayoutGroupView = LayoutGroupView.Group, Optional orientation As System.Windows.Controls.Orientation = System.Windows.Controls.Orientation.Horizontal, Optional header As String = "") As LayoutGroup
    ''' <summary>
    ''' Length defaults to 0 here, whereas AddNumericControl defaults to 16.
    ''' </summary>
    Function AddStringControl(container As LayoutGroup, Caption As String, Optional IsRequired As Boolean = False,
                              Optional length As Short = 0, Optional HorizontalAlignment As System.Windows.HorizontalAlignment = System.Windows.HorizontalAlignment.Left) As TextEditExt
End Interface
