Option Explicit On

Imports QuataVik.Core
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports QuataVik.Core.Attachments
Imports DevExpress.Utils
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Editors.Settings
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Ribbon
Imports System.Windows.Input
Imports System.IO
Imports Microsoft.Win32

''' <summary>
''' Window that lists the attachments of one document in a DevExpress grid, either files or links
''' depending on the AttachType given to the constructor. It loads the rows through an
''' AttachmentsManager and tracks unsaved edits in the IsChanged dependency property, which also
''' drives the "*" in the title. It writes the rows back inside a database transaction, and it keeps
''' its size and ribbon layout in the current user's registry.
''' </summary>
Public Class AttachmentsWindow
    Inherits DXRibbonWindow
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Builds the ribbon, bar items and grid columns entirely in code but loads no data. The caller
    ''' must set Doc, and optionally Caption and RegistryKey, and then call ShowDialog, which fills
    ''' in the captions, loads the rows and wires the events. The English captions set here are
    ''' placeholders that ConstructUI replaces with resource strings.
    ''' </summary>
    Public Sub New(ByVal AttachedType As AttachType, ByVal isReadOnly As Boolean)

        mAttachType = AttachedType
        Me.IsReadOnly = isReadOnly
        ' Manual sizing lets the Width and Height set in ConstructUI, or restored from the
        ' registry by RestoreSettings, take effect instead of the window shrinking to its content.
        Me.SizeToContent = SizeToContent.Manual

        ' Every button is registered once in BarManager.Items and then shown through links made by
        ' CreateLink. The same item can appear in the quick access toolbar and the page group, and
        ' IsVisible or IsEnabled set on the item applies to every link. Customization is switched
        ' off so users cannot rearrange these items.
        BarManager = New BarManager() With {
        .ShowShortcutInScreenTips = True,
        .AllowCustomization = False,
        .AllowHotCustomization = False,
        .AllowQuickCustomization = False
    }

        ' The Ctrl+S gesture belongs to the item, so it works wherever a link to the item is
        ' shown. Ctrl+Enter for Save and Close is also caught by the window in
        ' AttachmentsWindow_PreviewKeyDown.
        BarButtonSave = New BarButtonItem() With {
            .Content = "Save",
            .KeyGesture = New KeyGesture(Key.S, ModifierKeys.Control),
            .Glyph = Settings.GetImage("save_16.png", False, ""),
            .LargeGlyph = Settings.GetImage("save_32.png", False, "")
        }
        BarManager.Items.Add(BarButtonSave)

        BarButtonSaveAndClose = New BarButtonItem() With {
            .Content = "Save and Close",
            .KeyGesture = New KeyGesture(Key.Enter, ModifierKeys.Control),
            .Glyph = Settings.GetImage("save_close_16.png", False, ""),
            .LargeGlyph = Settings.GetImage("save_close_32.png", False, "")
        }
        BarManager.Items.Add(BarButtonSaveAndClose)

        BarButtonAdd = New BarButtonItem() With {
            .Content = "Add",
            .KeyGesture = New KeyGesture(Key.N, ModifierKeys.Control),
            .Glyph = Settings.GetImage("add_16.png", False, ""),
            .LargeGlyph = Settings.GetImage("add_32.png", False, "")
        }
        BarManager.Items.Add(BarButtonAdd)

        BarButtonDelete = New BarButtonItem() With {
            .Content = "Delete",
            .KeyGesture = New KeyGesture(Key.D, ModifierKeys.Control),
            .Glyph = Settings.GetImage("delete_16.png", False, ""),
            .LargeGlyph = Settings.GetImage("delete_32.png", False, "")
        }
        BarManager.Items.Add(BarButtonDelete)

        ' Escape is bound to Close here, but AttachmentsWindow_PreviewKeyDown also catches Escape
        ' before the grid sees it, and only when no cell editor is open, so Escape during a cell
        ' edit still cancels the edit.
        BarButtonClose = New BarButtonItem() With {
        .Content = "Close",
        .Name = "BarButtonClose",
        .KeyGesture = New KeyGesture(Key.Escape),
        .Glyph = Settings.GetImage("close_16.png", False, ""),
        .LargeGlyph = Settings.GetImage("close_32.png", False, "")
    }
        BarManager.Items.Add(BarButtonClose)

        BarButtonView = New BarButtonItem() With {
            .Content = "View",
            .KeyGesture = New KeyGesture(Key.F5),
            .Glyph = Settings.GetImage("doc_preview_16.png", False, ""),
            .LargeGlyph = Settings.GetImage("doc_preview_32.png", False, "")
        }
        BarManager.Items.Add(BarButtonView)

        ' The two export buttons have no keyboard gesture, and ConstructUI shows them only for
        ' file attachments.
        BarButtonFileSaveAs = New BarButtonItem() With {
            .Content = "FileSaveAs",
            .Glyph = Settings.GetImage("file_save_as_16.png", False, ""),
            .LargeGlyph = Settings.GetImage("file_save_as_32.png", False, "")
        }
        BarManager.Items.Add(BarButtonFileSaveAs)

        BarButtonFileSaveAsAll = New BarButtonItem() With {
            .Content = "FileSaveAsAll",
            .Glyph = Settings.GetImage("file_save_as_all_16.png", False, ""),
            .LargeGlyph = Settings.GetImage("file_save_as_all_32.png", False, "")
        }
        BarManager.Items.Add(BarButtonFileSaveAsAll)

        BarButtonHelp = New BarButtonItem() With {
           .Content = "Help",
           .KeyGesture = New KeyGesture(Key.F1),
           .Glyph = Settings.GetImage("help_16.png", False, ""),
           .LargeGlyph = Settings.GetImage("help_32.png", False, "")
       }
        BarManager.Items.Add(BarButtonHelp)

        Dim MainDock As New DockPanel With {
            .UseLayoutRounding = True
        }
        ' The ribbon starts minimized with the Office 2010 style. ConstructUI and RestoreSettings
        ' later overwrite IsMinimized and the toolbar position with the remembered values.
        Ribbon = New RibbonControl() With {
            .RibbonStyle = RibbonStyle.Office2010,
            .UseLayoutRounding = True,
            .AllowCustomization = False,
            .IsMinimized = True,
            .IsTabStop = False
        }
        DockPanel.SetDock(Ribbon, Dock.Top)

        Dim RibbonApplicationMenu As New ApplicationMenu With {
            .RightPaneWidth = 200
            }
        Ribbon.ApplicationMenu = RibbonApplicationMenu

        ' Close is reachable only through the application menu (and Escape). The operation buttons
        ' are linked twice, once into the quick access toolbar and once into the Home page's
        ' Operations group.
        RibbonApplicationMenu.ItemLinks.Add(BarButtonClose.CreateLink())
        Ribbon.ToolbarItemLinks.Add(BarButtonSave.CreateLink())
        Ribbon.ToolbarItemLinks.Add(BarButtonSaveAndClose.CreateLink())
        Ribbon.ToolbarItemLinks.Add(BarButtonAdd.CreateLink())
        Ribbon.ToolbarItemLinks.Add(BarButtonDelete.CreateLink())
        Ribbon.ToolbarItemLinks.Add(BarButtonView.CreateLink())
        Ribbon.ToolbarItemLinks.Add(BarButtonFileSaveAs.CreateLink())
        Ribbon.ToolbarItemLinks.Add(BarButtonFileSaveAsAll.CreateLink())

        Dim defaultPageCategory As New RibbonDefaultPageCategory
        Ribbon.Categories.Add(defaultPageCategory)

        RibbonPageHome = New RibbonPage()
        defaultPageCategory.Pages.Add(RibbonPageHome)
        RibbonPageHome.Caption = "Home"

        RibbonPageOperations = New RibbonPageGroup()
        RibbonPageHome.Groups.Add(RibbonPageOperations)
        With RibbonPageOperations
            .Caption = "Operations"
            .ItemLinks.Add(BarButtonSave.CreateLink())
            .ItemLinks.Add(BarButtonSaveAndClose.CreateLink())
            .ItemLinks.Add(BarButtonAdd.CreateLink())
            .ItemLinks.Add(BarButtonDelete.CreateLink())
            .ItemLinks.Add(BarButtonView.CreateLink())
            .ItemLinks.Add(BarButtonFileSaveAs.CreateLink())
            .ItemLinks.Add(BarButtonFileSaveAsAll.CreateLink())
        End With

        ' Help sits in the page header area on the right of the ribbon tabs, apart from the data
        ' operations.
        Ribbon.PageHeaderItemLinks.Add(BarButtonHelp.CreateLink())

        MainDock.Children.Add(Ribbon)

        ' With IncludeHeader, copying grid rows to the clipboard also copies the column captions
        ' as the first line.
        mGrid = New GridControl With {
        .ClipboardCopyMode = ClipboardCopyMode.IncludeHeader
    }

        'FileContent

        Dim EditSetting As TextEditSettings = GetTextEditSetting(50)
        ' GetGridColumn returns columns that are locked for editing. Only Description, and Link in
        ' link mode, are opened again here: AllowEditing Default lets ReadOnly decide, so the
        ' column is editable exactly when the window is not read-only. The width is derived from
        ' the 50-character limit.
        Dim FileColumn As GridColumn = GetGridColumn("Description", QuataVik.Core.Resources.Description, EditSetting, DevExpress.Data.UnboundColumnType.String)
        FileColumn.AllowEditing = DefaultBoolean.Default
        FileColumn.ReadOnly = Me.IsReadOnly
        FileColumn.Width = SizeCalculator.WidthForString(EditSetting.MaxLength)
        mGrid.Columns.Add(FileColumn)

        ' File mode adds read-only FileName and Size columns, and link mode adds an editable Link
        ' column of up to 256 characters. Any other AttachType value gets neither, so the grid
        ' then shows only Description plus the user, workstation and date columns.
        If mAttachType = AttachType.File Then
            EditSetting = GetTextEditSetting(50)
            FileColumn = GetGridColumn("FileName", QuataVik.Core.Resources.File, EditSetting, DevExpress.Data.UnboundColumnType.String)
            mGrid.Columns.Add(FileColumn)

            ' Size is shown with a numeric mask of length 16 and one decimal built in currency
            ' style. It holds kilobytes as computed in AddRow.
            Dim calcEditSetting As CalcEditSettings = GetCalcEditSetting(16, 1, True)
            FileColumn = GetGridColumn("Size", QuataVik.Core.Resources.SizeKB, calcEditSetting, DevExpress.Data.UnboundColumnType.Integer)
            With FileColumn
                ' A total summary sums the Size column over all rows and reuses the column's
                ' display format. It is visible only because ShowTotalSummary is switched on for
                ' file mode further down.
                Dim GridColumn_TotalSum As New DevExpress.Xpf.Grid.GridSummaryItem()
                TreeList.TreeListSummarySettings.SetIsRecursive(GridColumn_TotalSum, False)
                GridColumn_TotalSum.FieldName = .FieldName
                GridColumn_TotalSum.DisplayFormat = .EditSettings.DisplayFormat
                GridColumn_TotalSum.SummaryType = DevExpress.Data.SummaryItemType.Sum
                GridColumn_TotalSum.Visible = True
                mGrid.TotalSummary.Add(GridColumn_TotalSum)

            End With
            mGrid.Columns.Add(FileColumn)
        ElseIf mAttachType = AttachType.Link Then
            Dim EditSettingLink As TextEditSettings = GetTextEditSetting(256)
            FileColumn = GetGridColumn("Link", QuataVik.Core.Resources.Link, EditSettingLink, DevExpress.Data.UnboundColumnType.String)
            FileColumn.AllowEditing = DefaultBoolean.Default
            FileColumn.ReadOnly = Me.IsReadOnly
            FileColumn.Width = SizeCalculator.WidthForString(EditSettingLink.MaxLength)
            mGrid.Columns.Add(FileColumn)
        End If

        'UserName
        Dim UserNameEditSetting As TextEditSettings = GetTextEditSetting(CommonConstants.LenMaxUsrName)
        ' The user, workstation and date columns are added for every attachment type and stay
        ' read-only. For new rows AddRow fills them from the logged-in user, the machine name and
        ' the current time.
        Dim UserNameColumn As GridColumn = GetGridColumn("UserName", QuataVik.Core.Resources.UserName, UserNameEditSetting, DevExpress.Data.UnboundColumnType.String)
        mGrid.Columns.Add(UserNameColumn)

        'CompName
        Dim MachineNameEditSetting As TextEditSettings = GetTextEditSetting(32)
        Dim MachineNameColumn As GridColumn = GetGridColumn("CompName", QuataVik.Core.Resources.Workstation, MachineNameEditSetting, DevExpress.Data.UnboundColumnType.String)
        mGrid.Columns.Add(MachineNameColumn)

        'LastModifyDate
        Dim DateEditSetting As DateEditSettings = GetDateEditSetting(False)
        ' False selects the two-digit-year mask, so dates appear as day/month/two-digit year
        ' followed by 24-hour time without a leading zero on the hour.
        Dim LastModifyDateColumn As GridColumn = GetGridColumn("LastModifyDate", QuataVik.Core.Resources.DateWord, DateEditSetting, DevExpress.Data.UnboundColumnType.DateTime)
        mGrid.Columns.Add(LastModifyDateColumn)

        'TableView
        mTableView = New TableView
        ' Grouping, sorting, filtering, the column chooser and column moving are all switched off,
        ' so the visible row order always follows the order of the bound BindingList. AddRow
        ' relies on this when it treats the list index of a new row as its visible index.
        With mTableView
            .IsColumnChooserVisible = False
            .HideColumnChooser()
            .ShowGroupPanel = False
            .AllowGrouping = False
            .ShowGroupedColumns = False
            .IsGroupPanelMenuEnabled = False
            .AutoWidth = True
            .VerticalScrollbarVisibility = ScrollBarVisibility.Auto
            ' Every committed cell edit goes to GridCellValueChanged, which marks the window dirty
            ' and may flag a link row as new.
            AddHandler .CellValueChanged, AddressOf GridCellValueChanged
            ' The Size total exists only for files, so the summary footer is hidden in every other
            ' mode.
            .ShowTotalSummary = mAttachType = AttachType.File
            .SearchPanelPosition = SearchPanelPosition.OverGroupPanel
        End With
        mGrid.View = mTableView
        With mGrid.View
            .NavigationStyle = GridViewNavigationStyle.Row
            .AllowColumnFiltering = False
            .AllowDrop = False
            .AllowSorting = False
            .AllowColumnMoving = False
            .AllowMoveColumnToDropArea = False
            .AllowScrollToFocusedRow = False
            .ShowFocusedRectangle = True
            ' An extra side margin is added only when the application theme is Office 2013.
            If Settings.IsApplicationThemeOffice2013 Then
                .Margin = New Thickness(5, 0, 5, 0)
            End If
        End With
        MainDock.Children.Add(mGrid)
        DockPanel.SetDock(mGrid, Dock.Top)

        ' The window content is the BarManager, which wraps a DockPanel holding the ribbon docked
        ' at the top and the grid below it.
        BarManager.Child = MainDock
        Content = BarManager

        Settings.SetFonts(Me)

        ' The notifier watches the IsChanged dependency property and calls isChangedChanged on
        ' each change, which keeps the "*" suffix in the title in step with IsChanged.
        IsChangedNotifier = New PropertyChangeNotifier(Me, IsChangedProperty)
        AddHandler IsChangedNotifier.ValueChanged, AddressOf isChangedChanged
    End Sub

    ''' <summary>
    ''' Creates a new AttachmentsManager for the document's ISN and attachment type on every call,
    ''' then fills a new BindingList from the manager's list and binds it to the grid. Edits,
    ''' additions and deletions happen on this BindingList, and InnerSave copies it back into the
    ''' manager before storing. Doc must already be set, or the call fails on Doc.DocISN.
    ''' </summary>
    Private Sub LoadData()
        mAttachmentsManager = New AttachmentsManager(Settings.HostingEnvironment.BOS(), Doc.DocISN(), mAttachType, Caption)
        If mAttachType = AttachType.File Then
            ' Only the list that matches mAttachType is created. The other list field stays
            ' Nothing, so code that reaches mFilesList or mLinksList first checks the attachment
            ' type.
            mFilesList = New BindingList(Of AttachmentsManager.FileRow)
            For Each files As AttachmentsManager.FileRow In mAttachmentsManager.FileList
                mFilesList.Add(files)
            Next
            mGrid.ItemsSource = mFilesList
        ElseIf mAttachType = AttachType.Link Then
            mLinksList = New BindingList(Of AttachmentsManager.LinkRow)
            For Each links As AttachmentsManager.LinkRow In mAttachmentsManager.LinkList
                mLinksList.Add(links)
            Next
            mGrid.ItemsSource = mLinksList
        End If

    End Sub

    ''' <summary>
    ''' FieldName is set equal to Name, so the name passed in must match a property of FileRow or
    ''' LinkRow for the column to bind. Every column starts non-editable, non-groupable and
    ''' read-only, and callers unlock the columns users may edit.
    ''' </summary>
    Private Function GetGridColumn(
    ByVal name As String,
    ByVal Header As String,
    ByVal EditSettings As BaseEditSettings,
    ByVal ColumnType As DevExpress.Data.UnboundColumnType) As GridColumn
        Dim gridColumn = New GridColumn With {
        .Name = name,
        .FieldName = .Name,
        .Header = Header,
        .AllowEditing = DefaultBoolean.False,
        .AllowGrouping = DefaultBoolean.False,
        .ReadOnly = True,
        .UnboundType = ColumnType,
        .EditSettings = EditSettings
    }
        Return gridColumn
    End Function

    ''' <summary>
    ''' The text editor has no mask, limits input to length characters and shows a null value as an
    ''' empty string.
    ''' </summary>
    Private Function GetTextEditSetting(ByVal length As Integer) As TextEditSettings
        Dim setting = New TextEditSettings With {
        .MaskType = MaskType.None,
        .MaxLength = length,
        .AllowNullInput = False,
        .NullValue = ""
    }
        Return setting
    End Function

    ''' <summary>
    ''' Numeric editor whose mask comes from DecimalExtension: the currency format when
    ''' UseCurrencyFormat is True, otherwise the number format, both built from length and
    ''' precision. The mask also serves as the display format, and mouse-wheel spinning is off so
    ''' scrolling the grid cannot alter values.
    ''' </summary>
    Private Function GetCalcEditSetting(ByVal length As Short,
                            Optional ByVal precision As Short = 0,
                            Optional ByVal UseCurrencyFormat As Boolean = True) As CalcEditSettings
        Dim setting = New CalcEditSettings With {
            .MaskType = MaskType.Numeric,
            .Precision = precision
        }
        With setting
            .Mask = If(UseCurrencyFormat, DecimalExtension.GetCurrencyFormat(length, precision),
                      DecimalExtension.GetNumberFormat(length, precision))
            .MaskUseAsDisplayFormat = True
            .AllowNullInput = False
            .AllowSpinOnMouseWheel = False
            .ValidateOnTextInput = False
        End With
        Return setting
    End Function

    ''' <summary>
    ''' UseLongDate chooses a four-digit year ("dd/MM/yyyy") or a two-digit year ("dd/MM/yy"), and "
    ''' H:mm:ss" is appended in both cases. The mask doubles as the display format.
    ''' </summary>
    Private Function GetDateEditSetting(Optional ByVal UseLongDate As Boolean = False) As DateEditSettings
        Dim setting = New DateEditSettings With {
        .MaskType = MaskType.DateTime
    }
        With setting
            .Mask = If(UseLongDate, "dd/MM/yyyy", "dd/MM/yy") + " H:mm:ss"
            .MaskUseAsDisplayFormat = True
            .AllowSpinOnMouseWheel = False
            .ValidateOnTextInput = False
        End With
        Return setting
    End Function

    ''' <summary>
    ''' The title is rebuilt from GetTitle each time IsChanged changes, with "*" appended while
    ''' there are unsaved changes.
    ''' </summary>
    Private Sub isChangedChanged(ByVal sender As Object, ByVal e As EventArgs)
        Title = GetTitle & If(IsChanged, "*", "")
    End Sub

    ''' <summary>
    ''' Replaces the base ShowDialog, so it runs only when called through an AttachmentsWindow
    ''' reference. The order matters: ConstructUI sets the captions, visibility and size; LoadData
    ''' needs Doc and fills the grid; OnEdit refreshes the button states and title; SetEvents
    ''' registers the change handlers. isDialog makes closing go through DialogResult, so the result
    ''' is True only after SaveAndCloseDocument.
    ''' </summary>
    Public Shadows Function ShowDialog() As Boolean?
        isDialog = True

        ConstructUI()
        LoadData()
        OnEdit()
        SetEvents()

        Return MyBase.ShowDialog()
    End Function

    ''' <summary>
    ''' Puts resource captions on the ribbon and buttons and hides the editing buttons in read-only
    ''' mode. It shows the export buttons only for files. It then picks default sizes and passes
    ''' them to RestoreSettings, which uses them when nothing is stored. Example: file mode starts
    ''' at 971 by 325, and link mode at 1051 by 300.
    ''' </summary>
    Protected Overridable Sub ConstructUI()
        MakeWindowTitle()

        RibbonPageHome.Caption = Core.Resources.Home
        RibbonPageOperations.Caption = Core.Resources.Operations

        BarButtonSave.Content = Core.Resources.Save
        BarButtonSaveAndClose.Content = Core.Resources.SaveAndClose
        BarButtonView.Content = Core.Resources.View
        BarButtonHelp.Content = Core.Resources.Help
        BarButtonFileSaveAs.Content = Core.Resources.FileSaveAs
        BarButtonFileSaveAsAll.Content = Core.Resources.FileaAllSaveAs

        Dim SuperTip As New SuperTip
        Dim SuperTipHeaderItem As New SuperTipHeaderItem With
                {
                    .Content = Core.Resources.SaveAndClose & " (Ctrl+Enter)"
                }
        SuperTip.Items.Add(SuperTipHeaderItem)

        BarButtonSaveAndClose.SuperTip = SuperTip
        BarButtonAdd.Content = Core.Resources.NewAdd
        BarButtonDelete.Content = Core.Resources.Delete
        BarButtonClose.Content = Core.Resources.Close

        ' Save keeps any earlier hiding through AndAlso, while the other editing buttons take
        ' their visibility from IsReadOnly alone.
        BarButtonSave.IsVisible = BarButtonSave.IsVisible AndAlso Not IsReadOnly
        BarButtonSaveAndClose.IsVisible = Not IsReadOnly
        BarButtonAdd.IsVisible = Not IsReadOnly
        BarButtonDelete.IsVisible = Not IsReadOnly

        BarButtonFileSaveAs.IsVisible = mAttachType = AttachType.File
        BarButtonFileSaveAsAll.IsVisible = mAttachType = AttachType.File

        ' These fields hold the last known ribbon state, True and True on the first show.
        ' RestoreSettings may overwrite the ribbon state from the registry right after.
        Ribbon.IsMinimized = mRibbonIsMinimized
        Ribbon.ToolbarShowMode = If(mRibbonToolbarShowAbove, RibbonQuickAccessToolbarShowMode.ShowAbove,
                                    RibbonQuickAccessToolbarShowMode.ShowBelow)

        Me.MinWidth = SizeCalculator.Width(300)
        ' File mode gets 25 more units of minimum height, matching the extra default height, which
        ' leaves room for the summary footer. SizeCalculator scales both minimums.
        Me.MinHeight = SizeCalculator.Height(200 + If(mAttachType = AttachType.File, 25, 0))

        ' The icon is copied from the hosting environment, which must be a WPF Window here or the
        ' DirectCast throws.
        Me.Icon = DirectCast(Settings.HostingEnvironment(), Window).Icon

        Me.Width = 971 + If(mAttachType = AttachType.Link, 80, 0)
        Me.Height = 300 + If(mAttachType = AttachType.File, 25, 0)

        RestoreSettings(Me.Width, Me.Height)
    End Sub

    ''' <summary>
    ''' Reads the size, window state and ribbon layout from a per-user registry key whose path is
    ''' SettingsHelper.RegistryKey, then "\Attachment Windows\", then the numeric AttachType, then
    ''' RegistryKey with no separator. Example: type value 1 with RegistryKey "Orders" opens
    ''' "...\Attachment Windows\1Orders". An empty RegistryKey, a missing key or any exception falls
    ''' back to the scaled default size, toolbar above and minimized ribbon.
    ''' </summary>
    Protected Sub RestoreSettings(ByVal DefaultWidth As Double, ByVal DefaultHeight As Double)
        Dim Readed As Boolean = False
        If String.IsNullOrWhiteSpace(RegistryKey) Then
            Readed = True
        Else
            Try
                ' mRestoringSettings stops Ribbon_SizeChanged from storing settings while the
                ' ribbon is being changed here.
                mRestoringSettings = True
                Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey(SettingsHelper.RegistryKey & "\Attachment Windows\" & CByte(mAttachType) & RegistryKey, False)
                If key Is Nothing Then
                    Readed = True
                Else
                    Settings.RestoreWindowSize(Me, key, DefaultWidth, DefaultHeight)

                    ' Missing values default to "1", which reads as minimized, toolbar above and
                    ' normal state. Only "0" under State maximizes the window.
                    Dim IsRibbonMinimized As Boolean = key.GetValue("RibbonMinimized", "1").ToString() = "1"
                    Dim IsRibbonToolbarShowAbove As Boolean = key.GetValue("RibbonToolbarMode", "1").ToString() = "1"
                    If key.GetValue("State", "1").ToString() = "0" Then
                        Me.WindowState = WindowState.Maximized
                    Else
                        Me.WindowState = WindowState.Normal
                    End If
                    Ribbon.ToolbarShowMode = If(IsRibbonToolbarShowAbove, RibbonQuickAccessToolbarShowMode.ShowAbove,
                                            RibbonQuickAccessToolbarShowMode.ShowBelow)
                    Ribbon.IsMinimized = IsRibbonMinimized
                    key.Close()
                End If
            Catch ex As Exception
                Readed = True
            Finally
                mRestoringSettings = False
            End Try
        End If
        If Readed Then
            mRestoringSettings = True
            Me.Width = SizeCalculator.Width(DefaultWidth)
            Me.Height = SizeCalculator.Height(DefaultHeight)
            Ribbon.ToolbarShowMode = RibbonQuickAccessToolbarShowMode.ShowAbove
            Ribbon.IsMinimized = True
            mRestoringSettings = False
        End If
    End Sub

    ''' <summary>
    ''' Writes the window and ribbon layout under the same key path RestoreSettings reads, and does
    ''' nothing when RegistryKey is empty. Width and Height are saved only in the normal state, so a
    ''' maximized window keeps its last normal size. A minimized window saves neither size nor
    ''' state. Any registry error is ignored.
    ''' </summary>
    Protected Sub StoreSettings()
        If Not String.IsNullOrWhiteSpace(RegistryKey) Then
            Try
                Dim key As RegistryKey = Registry.CurrentUser.CreateSubKey(SettingsHelper.RegistryKey & "\Attachment Windows\" & CByte(mAttachType) & RegistryKey)
                If key IsNot Nothing Then
                    If Me.WindowState = WindowState.Normal Then
                        key.SetValue("Width", Width.ToString())
                        key.SetValue("Height", Height.ToString())
                        key.SetValue("State", "1")
                    ElseIf Me.WindowState = WindowState.Maximized Then
                        key.SetValue("State", "0")
                    End If
                    key.SetValue("RibbonMinimized", If(Ribbon.IsMinimized, "1", "0"))
                    key.SetValue("RibbonToolbarMode", If(Ribbon.ToolbarShowMode = RibbonQuickAccessToolbarShowMode.ShowAbove, "1", "0"))
                    key.Close()
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Help topic passed to ShowHelp by the Help button. Subclasses can override it.
    ''' </summary>
    Public Overridable ReadOnly Property HelpID As String
        Get
            Return "UI_AttachedFiles"
        End Get
    End Property

    ''' <summary>
    ''' Returns an empty string until Doc is set. Otherwise it returns the database name, " - ",
    ''' then the Attachments resource formatted with the type's caption whose first letter is
    ''' lowered. Example: "Files" becomes "files". Types other than File and Link use the Documents
    ''' caption.
    ''' </summary>
    Public ReadOnly Property GetTitle As String
        Get
            If IsNothing(Doc) Then
                Return ""
            Else
                Dim vCaption As String = ""
                If mAttachType = AttachType.File Then
                    vCaption = Core.Resources.Files
                ElseIf mAttachType = AttachType.Link Then
                    vCaption = Core.Resources.Links
                Else
                    vCaption = Core.Resources.Documents
                End If
                vCaption = vCaption.Substring(0, 1).ToLower & vCaption.Substring(1)
                Return Settings.HostingEnvironment.BOS.DatabaseName & " - " & String.Format(Core.Resources.Attachments, vCaption)
            End If
        End Get
    End Property

    Protected Overridable Function ControlByName(ByVal name As String) As Control
        Return Nothing
    End Function

    ''' <summary>
    ''' Turns the editing buttons on or off to match IsReadOnly. Flipping IsChanged twice leaves its
    ''' value as it was, but each flip changes the dependency property, so the notifier calls
    ''' isChangedChanged and the title is rebuilt even when nothing else changed.
    ''' </summary>
    Protected Sub MakeWindowTitle()
        BarButtonSave.IsEnabled = Not IsReadOnly
        BarButtonSaveAndClose.IsEnabled = Not IsReadOnly
        BarButtonAdd.IsEnabled = Not IsReadOnly
        BarButtonDelete.IsEnabled = Not IsReadOnly

        IsChanged = Not IsChanged
        IsChanged = Not IsChanged
    End Sub

    ''' <summary>
    ''' Hook run after the data loads and after each successful save. The base version only
    ''' refreshes the button states and the title.
    ''' </summary>
    Protected Overridable Sub OnEdit()
        MakeWindowTitle()
    End Sub

    ''' <summary>
    ''' In dialog mode, setting DialogResult to False closes the window and makes ShowDialog return
    ''' False. Either way the Closing handler runs and may ask about unsaved changes, because
    ''' ForceClose stays False here.
    ''' </summary>
    Protected Sub CloseDocument()
        If isDialog Then
            Me.DialogResult = False
        Else
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Read-only windows close without saving. Otherwise the window closes only if InnerSave
    ''' succeeds, and on failure it stays open with the error already reported. ForceClose is set
    ''' first so the Closing handler skips the unsaved-changes question.
    ''' </summary>
    Protected Sub SaveAndCloseDocument()
        Settings.CheckConnectionState()
        If IsReadOnly OrElse InnerSave() Then
            ForceClose = True
            If isDialog Then
                Me.DialogResult = True
            Else
                Me.Close()
            End If
        End If
    End Sub

    ''' <summary>
    ''' After a successful save the rows are reloaded from the manager, which replaces both lists
    ''' and clears IsChanged, and OnEdit refreshes the title. A failed save leaves the grid as it
    ''' was with IsChanged True. FileSaveAsAll uses the return value to decide whether to continue.
    ''' </summary>
    Protected Function SaveDocument() As Boolean
        Settings.CheckConnectionState()
        Dim Saved As Boolean = InnerSave()
        If Saved Then
            ReLoad()
            OnEdit()
        End If
        IsChanged = Not Saved

        Return Saved
    End Function

    ''' <summary>
    ''' Appends one new row and puts it into edit mode. For files the user picks a file first, and
    ''' cancelling the picker adds nothing and returns False. For links an empty row is added at
    ''' once. The machine name is best-effort: if reading it throws, the row gets an empty
    ''' workstation name.
    ''' </summary>
    Protected Function AddRow() As Boolean
        Settings.CheckConnectionState()
        Dim added = False
        Dim computerName As String = ""
        Try
            computerName = Environment.MachineName
        Catch ex As Exception

        End Try
        Dim newRowHandle As Integer
        If mAttachType = AttachType.File Then
            Dim filePath As String = ""
            Try

                Dim d As New Microsoft.Win32.OpenFileDialog
                ' The picker opens in the ImportDirectory remembered in the registry. It falls
                ' back to the current directory when the key is missing or the remembered folder
                ' no longer exists.
                Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey(SettingsHelper.RegistryKey, False)
                If (key IsNot Nothing) Then
                    d.InitialDirectory = DirectCast(key.GetValue("ImportDirectory", System.IO.Directory.GetCurrentDirectory()), String)
                End If
                If Not (key IsNot Nothing AndAlso System.IO.Directory.Exists(d.InitialDirectory)) Then
                    d.InitialDirectory = System.IO.Directory.GetCurrentDirectory()
                End If
                If key IsNot Nothing Then key.Close()

                If d.ShowDialog() Then
                    Mouse.OverrideCursor = Cursors.Wait
                    filePath = d.FileName
                    Dim fileName As String = d.SafeFileName
                    ' The folder of the chosen file is written back as ImportDirectory, so the
                    ' next Add starts there.
                    key = Registry.CurrentUser.CreateSubKey(SettingsHelper.RegistryKey)
                    key.SetValue("ImportDirectory", System.IO.Path.GetDirectoryName(filePath))
                    key.Close()

                    ' The full path is kept along with the bare file name. ViewRow and FileSaveAs
                    ' open the file from this path while the row is still unsaved.
                    Dim aRow = New AttachmentsManager.FileRow With {
              .FileNameWithPath = filePath,
              .FileName = fileName
          }
                    With aRow
                        .CompName = computerName
                        .UserId = Settings.HostingEnvironment.BOS.UserId
                        .UserName = Settings.HostingEnvironment.BOS.UserName
                        .LastModifyDate = Now
                        .IsNew = True
                    End With
                    Using fs As Stream = d.OpenFile
                        If fs.CanRead Then
                            ' The size is stored in kilobytes. Example: a 1536-byte file gives
                            ' 1536 / 1024 = 1.5, and this value then goes through RoundAs(1).
                            aRow.Size = (CDec(fs.Length) / 1024).RoundAs(1)
                        End If
                    End Using
                    mFilesList.Add(aRow)
                    newRowHandle = mFilesList.Count - 1

                    Mouse.OverrideCursor = Nothing
                    added = True
                End If
            Catch oEx As IO.IOException
                Mouse.OverrideCursor = Nothing
                ' The IOException message is compared with Like to the text of a sharing
                ' violation, where * stands for the file name. A match is replaced by a message
                ' that names the selected file, and any other I/O error is reported as it is.
                If oEx.Message Like "The process cannot access the file * because it is being used by another process." Then
                    Dim ex As New ASException(String.Format(Core.Resources.ApplicationCannotAccessTheFile, filePath))
                    Settings.HostingEnvironment.ErrorHandler(ex)
                Else
                    Settings.HostingEnvironment.ErrorHandler(oEx)
                End If
            Catch ex As Exception
                Mouse.OverrideCursor = Nothing
                Settings.HostingEnvironment.ErrorHandler(ex)
            End Try
        ElseIf mAttachType = AttachType.Link Then
            Dim aRow = New AttachmentsManager.LinkRow()
            With aRow
                .CompName = computerName
                .UserId = Settings.HostingEnvironment.BOS.UserId
                .UserName = Settings.HostingEnvironment.BOS.UserName
                .LastModifyDate = Now
                .IsNew = True
            End With
            mLinksList.Add(aRow)
            newRowHandle = mLinksList.Count - 1
            added = True
        End If


        If added Then
            ' The new row is focused in its first visible column, Description. Because sorting and
            ' grouping are off, the list index of the new row equals its visible index.
            mGrid.RefreshData()

            IsChanged = True
            Dim rowHandle = mGrid.GetRowHandleByVisibleIndex(newRowHandle)
            mGrid.RefreshRow(rowHandle)
            mTableView.MoveFocusedRow(mGrid.GetRowVisibleIndexByHandle(rowHandle))
            mGrid.CurrentColumn = mTableView.VisibleColumns(0)

            ' The editor is opened through the dispatcher at Loaded priority, so queued work of
            ' higher priority, such as binding and rendering the new row, runs before ShowEditor
            ' is called.
            Dispatcher.Invoke(New Action(AddressOf MyShowEditor), System.Windows.Threading.DispatcherPriority.Loaded)
        End If
        Return added
    End Function

    ''' <summary>
    ''' Opens the cell editor on the focused cell and selects its whole text, so typing replaces the
    ''' current value.
    ''' </summary>
    Private Sub MyShowEditor()
        mTableView.ShowEditor()
        If Not mTableView.ActiveEditor Is Nothing Then
            mTableView.ActiveEditor.SelectAll()
        End If

    End Sub

    ''' <summary>
    ''' A pending cell edit is committed before deleting, so it is not lost or applied to another
    ''' row. A negative focused handle means no data row is focused, and nothing happens. The row
    ''' leaves only the bound list; the database changes at the next save, when InnerSave rebuilds
    ''' the manager's list.
    ''' </summary>
    Private Sub DeleteRow()
        mTableView.CommitEditing()
        mTableView.HideEditor()
        Dim rowHandle As Integer = mTableView.FocusedRowHandle
        If rowHandle >= 0 Then
            mTableView.DeleteRow(rowHandle)
            mGrid.RefreshData()
            IsChanged = True
        End If
    End Sub

    ''' <summary>
    ''' Works on the focused file row. A row added but not yet saved, whose source file still
    ''' exists, is opened straight from its original path. Otherwise the file is exported from the
    ''' database to a path the user chooses in the export folder. When a file of that name already
    ''' exists there and the user answers Yes, Explorer opens the folder and nothing is exported.
    ''' Whatever path remains at the end is opened with Process.Start.
    ''' </summary>
    Private Sub FileSaveAs()
        If mAttachType = AttachType.File Then
            Dim attreg As AttachmentsManager.FileRow = mGrid.GetFocusedRow

            If attreg IsNot Nothing Then
                Dim defpath As String = ""
                If IsChanged AndAlso attreg.IsNew AndAlso Not String.IsNullOrWhiteSpace(attreg.FileNameWithPath) Then
                    If System.IO.File.Exists(attreg.FileNameWithPath) Then
                        defpath = attreg.FileNameWithPath
                    End If
                Else

                    Dim vdir As String = Settings.GetExportDirectory()
                    Dim filename As String = attreg.FileName
                    Dim localName As String = AttachmentFileName(filename)
                    ' AttachmentFileName keeps only the last path part of the stored name, so the
                    ' default target is always directly inside the export folder.
                    defpath = vdir & Path.DirectorySeparatorChar & localName

                    If System.IO.File.Exists(defpath) AndAlso MessageBox.Show(String.Format(Core.Resources.FileAlreadyExists, defpath) & vbCrLf &
                         Core.Resources.ExploreFileFolder, Me.Title, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes, Me) = MessageBoxResult.Yes Then
                        System.Diagnostics.Process.Start("explorer.exe", vdir)
                        defpath = ""
                    Else
                        Try
                            defpath = ""
                            Dim d As New Microsoft.Win32.SaveFileDialog
                            d.InitialDirectory = vdir
                            d.FileName = localName
                            d.AddExtension = True
                            d.OverwritePrompt = True
                            d.Title = Core.Resources.FileSaveAs
                            d.ValidateNames = True
                            ' The export happens only when the user confirms the save dialog, and
                            ' only then is the chosen folder remembered as ExportDirectory.
                            If d.ShowDialog() Then
                                defpath = d.FileName
                                mAttachmentsManager.ExportFromDBToFile(defpath, filename)
                                Dim key As Microsoft.Win32.RegistryKey
                                key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(SettingsHelper.RegistryKey)
                                key.SetValue("ExportDirectory", System.IO.Path.GetDirectoryName(defpath))
                                key.Close()
                            End If
                            d = Nothing
                        Catch oEx As IO.IOException
                            If oEx.Message Like "The process cannot access the file * because it is being used by another process." Then
                                Dim ex As New ASException(String.Format(Core.Resources.ApplicationCannotAccessTheFile, defpath))
                                Settings.HostingEnvironment.ErrorHandler(ex)
                            Else
                                Settings.HostingEnvironment.ErrorHandler(oEx)
                            End If
                        Catch ex As Exception
                            Settings.HostingEnvironment.ErrorHandler(ex)
                        End Try
                    End If
                End If
                If Not String.IsNullOrWhiteSpace(defpath) Then
                    Try
                        ' When the exported file cannot be opened, for example because no
                        ' application is registered for its extension, the user is told the export
                        ' succeeded and where the file is.
                        System.Diagnostics.Process.Start(defpath)
                    Catch ex As Exception
                        MessageBox.Show(Core.Resources.ExportOk & " " & defpath, Core.Resources.FileSaveAs)
                    End Try
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Exports every file row into one folder the user picks. The export reads from the database,
    ''' so unsaved changes must first be confirmed and saved, and answering No or a failed save
    ''' cancels the whole export.
    ''' </summary>
    Private Sub FileSaveAsAll()
        If mAttachType = AttachType.File AndAlso mFilesList.Count > 0 Then
            mTableView.CommitEditing()
            mTableView.HideEditor()
            Dim filePath As String = ""
            Try
                If IsChanged Then
                    If MessageBox.Show(Core.Resources.ForActionMustSaveDoc, Core.Resources.AttachedFiles, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) <> MessageBoxResult.Yes _
                OrElse Not SaveDocument() Then Exit Sub
                End If
                Dim d As New Forms.FolderBrowserDialog
                d.SelectedPath = Settings.GetExportDirectory()
                If d.ShowDialog() = Forms.DialogResult.OK Then
                    Dim path = d.SelectedPath
                    ' Each existing target file asks whether to continue. Yes overwrites that file
                    ' through the export, and No skips only that file. An exception stops the
                    ' loop, and filePath still holds the file being exported for the error
                    ' message.
                    For Each attreg In mFilesList
                        filePath = System.IO.Path.Combine(path, AttachmentFileName(attreg.FileName))
                        If Not System.IO.File.Exists(filePath) OrElse MessageBox.Show(String.Format(Core.Resources.FileAlreadyExists, filePath) & vbCrLf &
                                  Core.Resources.AskContinue, Me.Title, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes, Me) = MessageBoxResult.Yes Then
                            mAttachmentsManager.ExportFromDBToFile(filePath, attreg.FileName)
                        End If
                    Next
                    ' The chosen folder is remembered as ExportDirectory only after the loop
                    ' finishes without an exception.
                    Dim key As Microsoft.Win32.RegistryKey
                    key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(SettingsHelper.RegistryKey)
                    key.SetValue("ExportDirectory", path)
                    key.Close()
                End If
            Catch oEx As IO.IOException
                If oEx.Message Like "The process cannot access the file * because it is being used by another process." Then
                    Dim ex As New ASException(String.Format(Core.Resources.ApplicationCannotAccessTheFile, filePath))
                    Settings.HostingEnvironment.ErrorHandler(ex)
                Else
                    Settings.HostingEnvironment.ErrorHandler(oEx)
                End If
            Catch ex As Exception
                Settings.HostingEnvironment.ErrorHandler(ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Opens the focused attachment. A file row that is new and unsaved opens from its source path.
    ''' Any other file is exported into a temp folder named after the document's ISN and opened from
    ''' there. A link row is passed to Process.Start, and if that fails the user gets an
    ''' invalid-link message.
    ''' </summary>
    Private Sub ViewRow()
        Settings.CheckConnectionState()
        mTableView.CommitEditing()
        mTableView.HideEditor()
        If mAttachType = AttachType.File Then
            Dim attreg As AttachmentsManager.FileRow = mGrid.GetFocusedRow
            If attreg IsNot Nothing Then
                Dim defpath As String = ""
                If IsChanged AndAlso attreg.IsNew AndAlso Not String.IsNullOrWhiteSpace(attreg.FileNameWithPath) Then
                    If System.IO.File.Exists(attreg.FileNameWithPath) Then
                        defpath = attreg.FileNameWithPath
                    End If
                Else
                    Dim vdir As String = SettingsHelper.GetTempPath() & Doc.DocISN.ToString()
                    Dim filename As String = attreg.FileName
                    Dim localName As String = AttachmentFileName(filename)
                    If Not System.IO.Directory.Exists(vdir) Then
                        System.IO.Directory.CreateDirectory(vdir)
                    End If
                    defpath = vdir & Path.DirectorySeparatorChar & localName
                    ' A file already present in the temp folder is not exported again, so an
                    ' earlier exported copy is opened.
                    If Not System.IO.File.Exists(defpath) Then
                        Try
                            mAttachmentsManager.ExportFromDBToFile(defpath, filename)
                        Catch oEx As IO.IOException
                            If oEx.Message Like "The process cannot access the file * because it is being used by another process." Then
                                Dim ex As New ASException(String.Format(Core.Resources.ApplicationCannotAccessTheFile, defpath))
                                Settings.HostingEnvironment.ErrorHandler(ex)
                            Else
                                Settings.HostingEnvironment.ErrorHandler(oEx)
                            End If
                        Catch ex As Exception
                            Settings.HostingEnvironment.ErrorHandler(ex)
                        End Try
                    End If
                End If
                If Not String.IsNullOrWhiteSpace(defpath) Then
                    Try
                        System.Diagnostics.Process.Start(defpath)
                    Catch ex As Exception
                        MessageBox.Show(Core.Resources.ExportOk & " " & defpath, Core.Resources.View)
                    End Try
                End If
            End If
        ElseIf mAttachType = AttachType.Link Then
            Dim attreg As AttachmentsManager.LinkRow = mGrid.GetFocusedRow
            If attreg IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(attreg.Link) Then
                Try
                    System.Diagnostics.Process.Start(attreg.Link)
                Catch ex As Exception
                    MessageBox.Show(String.Format(Core.Resources.InvalidLink, attreg.Link), Core.Resources.View)
                End Try
            End If

        End If
    End Sub

    ''' <summary>
    ''' Reduces a stored name to its last path part, so a name such as "dir\report.pdf" becomes
    ''' "report.pdf" before it is joined to a folder. Null is treated as an empty string. Empty
    ''' names, whitespace-only names and names of only dots and spaces, such as "..", throw
    ''' ArgumentException.
    ''' </summary>
    Private Shared Function AttachmentFileName(ByVal fileName As String) As String
        Dim name As String = Path.GetFileName(If(fileName, ""))
        If String.IsNullOrWhiteSpace(name) OrElse name.Trim().Trim("."c).Length = 0 Then
            Throw New ArgumentException("Invalid file name: " & fileName)
        End If
        Return name
    End Function

    ''' <summary>
    ''' Commits any open cell edit, then replaces the manager's list with the grid's list, so
    ''' additions, deletions and edits all reach Store. Inside a transaction it takes an exclusive
    ''' lock keyed by the document ISN. It then checks that the document's timestamp still matches
    ''' the database and stores and commits. Any exception, including a changed timestamp, is
    ''' reported and returns False.
    ''' </summary>
    Private Function InnerSave() As Boolean

        mTableView.CommitEditing()
        mTableView.HideEditor()
        If mAttachType = AttachType.File Then
            mAttachmentsManager.FileList.Clear()
            For Each file As AttachmentsManager.FileRow In mFilesList
                mAttachmentsManager.FileList.Add(file)
            Next
        ElseIf mAttachType = AttachType.Link Then
            mAttachmentsManager.LinkList.Clear()
            For Each link As AttachmentsManager.LinkRow In mLinksList
                mAttachmentsManager.LinkList.Add(link)
            Next
        End If
        Try
            Settings.HostingEnvironment.BOS.BeginTrans()
            Settings.HostingEnvironment.BOS.AppLock("Attachment", Me.Doc.DocISN().ToString(), "", "Exclusive", "Transaction", 0, "public")

            ' When the document was changed elsewhere after it was loaded, saving stops with a
            ' message that names Caption.
            If (Not SettingsHelper.IsSameTS(Doc.TS, Doc.GetActualTS())) Then
                Throw New ASException(String.Format(Core.Resources.ObjectChangedWhenEdited, Caption))
            End If
            mAttachmentsManager.Store()
            Settings.HostingEnvironment.BOS.CommitTrans()
            Return True
        Catch ex As Exception
            Settings.HostingEnvironment.ErrorHandler(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the rows again through a new manager, so the grid shows what was stored, and clears
    ''' the unsaved flag.
    ''' </summary>
    Private Sub ReLoad()
        LoadData()
        mGrid.RefreshData()
        IsChanged = False
    End Sub

    ''' <summary>
    ''' The read-only check is repeated in each editing handler, so these actions are skipped in
    ''' read-only mode even if a handler is reached. Exceptions go to the host's ErrorHandler
    ''' instead of leaving the event.
    ''' </summary>
    Private Sub BarButtonSave_ItemClick(ByVal sender As Object, ByVal e As ItemClickEventArgs) Handles BarButtonSave.ItemClick
        Try
            If Not IsReadOnly Then
                SaveDocument()
            End If
        Catch ex As Exception
            Settings.HostingEnvironment.ErrorHandler(ex)
        End Try
    End Sub

    Private Sub BarButtonSaveAndClose_ItemClick(ByVal sender As Object, ByVal e As ItemClickEventArgs) Handles BarButtonSaveAndClose.ItemClick
        Try
            If Not IsReadOnly Then
                SaveAndCloseDocument()
            End If

        Catch ex As Exception
            Settings.HostingEnvironment.ErrorHandler(ex)
        End Try
    End Sub

    Private Sub BarButtonAdd_ItemClick(ByVal sender As Object, ByVal e As ItemClickEventArgs) Handles BarButtonAdd.ItemClick
        Try
            If Not IsReadOnly Then
                AddRow()
            End If

        Catch ex As Exception
            Settings.HostingEnvironment.ErrorHandler(ex)
        End Try
    End Sub

    Private Sub BarButtonDelete_ItemClick(ByVal sender As Object, ByVal e As ItemClickEventArgs) Handles BarButtonDelete.ItemClick
        Try
            If Not IsReadOnly Then
                DeleteRow()
            End If
        Catch ex As Exception
            Settings.HostingEnvironment.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Viewing works in read-only mode too, because the handler does not check IsReadOnly.
    ''' </summary>
    Private Sub BarButtonView_ItemClick(ByVal sender As Object, ByVal e As ItemClickEventArgs) Handles BarButtonView.ItemClick
        Try

            ViewRow()

        Catch ex As Exception
            Settings.HostingEnvironment.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Exporting is not blocked in read-only mode. The button is visible for every file-mode
    ''' window.
    ''' </summary>
    Private Sub BarButtonFileSaveAs_ItemClick(ByVal sender As Object, ByVal e As ItemClickEventArgs) Handles BarButtonFileSaveAs.ItemClick
        Try
            FileSaveAs()
        Catch ex As Exception
            Settings.HostingEnvironment.ErrorHandler(ex)
        End Try
    End Sub

    Private Sub BarButtonFileSaveAsAll_ItemClick(ByVal sender As Object, ByVal e As ItemClickEventArgs) Handles BarButtonFileSaveAsAll.ItemClick
        Try
            FileSaveAsAll()
        Catch ex As Exception
            Settings.HostingEnvironment.ErrorHandler(ex)
        End Try
    End Sub

    Private Sub BarButtonClose_ItemClick(ByVal sender As Object, ByVal e As ItemClickEventArgs) Handles BarButtonClose.ItemClick
        Try
            CloseDocument()
        Catch ex As Exception
            Settings.HostingEnvironment.ErrorHandler(ex)
        End Try
    End Sub

    Private Sub BarButtonHelp_ItemClick(ByVal sender As Object, ByVal e As ItemClickEventArgs) Handles BarButtonHelp.ItemClick
        Try
            Settings.HostingEnvironment.ShowHelp(HelpID)
        Catch ex As Exception
            Settings.HostingEnvironment.ErrorHandler(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Saves and closes. SaveAndCloseDocument itself skips the save in read-only mode and only
    ''' closes.
    ''' </summary>
    Protected Friend Sub OnGridControlEnterPressed(ByVal sender As Object, ByVal e As EventArgs)
        Try
            SaveAndCloseDocument()
        Catch ex As Exception
            Settings.HostingEnvironment.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Closes the window the same way as the Close button, including the unsaved-changes question.
    ''' </summary>
    Protected Friend Sub OnGridEscapePressed(sender As Object, e As EventArgs)
        Try
            CloseDocument()
        Catch ex As Exception
            Settings.HostingEnvironment.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Kept in a shared property because the handler is registered per class, not per window.
    ''' </summary>
    Private Shared Property TextChangedHandler As RoutedEventHandler

    ''' <summary>
    ''' The grid gets focus on the first activation only. Clearing FirstActivation turns on change
    ''' tracking: until then TextChanged, GridRowsChanged and GridCellValueChanged ignore changes,
    ''' so loading the data does not mark the window dirty.
    ''' </summary>
    Private Sub AttachmentsWindow_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        If (FirstActivation) Then
            mGrid.Focus()
            FirstActivation = False
        End If

    End Sub

    ''' <summary>
    ''' Class-level handler for value changes of any ImageEdit in the application. It finds the
    ''' window that holds the sender and marks it changed only when that window is an
    ''' AttachmentsWindow, is not already changed and has been activated once.
    ''' </summary>
    Private Shared Sub TextChanged(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim win = TryCast(Window.GetWindow(sender), AttachmentsWindow)
        If Not IsNothing(win) AndAlso Not win.IsChanged AndAlso Not win.FirstActivation Then
            win.IsChanged = True
        End If
    End Sub

    ''' <summary>
    ''' RegisterClassHandler attaches the handlers to the control types for the whole application,
    ''' not to this window. That is why the handlers look up their window with Window.GetWindow
    ''' before they touch IsChanged.
    ''' </summary>
    Private Shared Sub SetEvents()
        TextChangedHandler = New RoutedEventHandler(AddressOf TextChanged)
        EventManager.RegisterClassHandler(GetType(ImageEdit), ImageEdit.EditValueChangedEvent, TextChangedHandler)
        GridRowsChangedHandler = New RoutedEventHandler(AddressOf GridRowsChanged)
        EventManager.RegisterClassHandler(GetType(DocumentGridControl), DocumentGridControl.VisibleRowsCountChanged,
                                          GridRowsChangedHandler)
    End Sub

    ''' <summary>
    ''' Minimizing or expanding the ribbon, or moving the quick access toolbar, resizes the ribbon.
    ''' A resize in which either setting differs from the last known values saves the settings at
    ''' once. Example: with both fields True, expanding the ribbon gives IsMinimized False, which
    ''' differs, so StoreSettings runs and mRibbonIsMinimized becomes False. Resizes during
    ''' RestoreSettings are ignored.
    ''' </summary>
    Private Sub Ribbon_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Ribbon.SizeChanged
        If Not mRestoringSettings Then
            Dim CoveredStoreSettings As Boolean = False
            CoveredStoreSettings = Not (mRibbonIsMinimized = Ribbon.IsMinimized)
            If Not CoveredStoreSettings Then
                If mRibbonToolbarShowAbove Then
                    CoveredStoreSettings = Ribbon.ToolbarShowMode <> RibbonQuickAccessToolbarShowMode.ShowAbove
                Else
                    CoveredStoreSettings = Ribbon.ToolbarShowMode <> RibbonQuickAccessToolbarShowMode.ShowBelow
                End If
            End If
            If CoveredStoreSettings Then
                StoreSettings()
            End If
            mRibbonIsMinimized = Ribbon.IsMinimized
            mRibbonToolbarShowAbove = Ribbon.ToolbarShowMode = RibbonQuickAccessToolbarShowMode.ShowAbove
        End If
    End Sub

    ''' <summary>
    ''' With a live connection, closing asks about unsaved changes only when ForceClose is False,
    ''' IsChanged is True and the user's QuestWhenCloseWind setting is on. Answering No cancels the
    ''' close. A minimized window is restored first so the question can be seen. Settings are stored
    ''' only when the close goes ahead. Without a connection the window closes with no question and
    ''' no stored settings, and the failure is logged with the database name.
    ''' </summary>
    Private Sub AttachmentsWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        Dim Sos As BusinessObjectsServerBase = Nothing
        Dim Env = Settings.HostingEnvironment()
        If Env IsNot Nothing Then
            Sos = Env.BOS
        End If
        If Not IsNothing(Sos) AndAlso Sos.CheckConnectionState() Then
            If Not ForceClose AndAlso IsChanged AndAlso Sos.CoreParams.QuestWhenCloseWind(Sos.UserId) Then
                If WindowState = WindowState.Minimized Then
                    WindowState = WindowState.Normal
                End If
                If MessageBox.Show(Core.Resources.QuestionWhenCloseWindow, Title, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes, Me) = MessageBoxResult.No Then
                    e.Cancel = True
                End If
            End If
            If Not e.Cancel Then
                StoreSettings()
            End If
        Else
            If Env IsNot Nothing Then
                Dim vBas = If(Not IsNothing(Sos), Sos.DatabaseName, "")
                Settings.GibraltarLogInformation(Core.Resources.SQLServerCommunicationFail & " AttachmentsWindow_Closing",
                                                              String.Format("Database {0}", vBas), "System.Info")
            End If
        End If
    End Sub

    Private Sub AttachmentsWindow_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        MouseEvents.FlushMouseMessages()
    End Sub

    ''' <summary>
    ''' Preview handling runs before the grid sees the key. Ctrl+F4 closes through the normal
    ''' Closing checks, and Ctrl+Enter saves and closes. Plain Escape closes only while no cell
    ''' editor is open, so Escape inside an edit still reaches the grid.
    ''' </summary>
    Private Sub AttachmentsWindow_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown
        Try
            If e.Key = Key.F4 AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
                e.Handled = True
                Me.Close()
            ElseIf e.Key = Key.Enter AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
                e.Handled = True
                SaveAndCloseDocument()
            ElseIf Keyboard.Modifiers = ModifierKeys.None AndAlso e.Key = Key.Escape AndAlso Not mTableView.IsEditing Then
                e.Handled = True
                OnGridEscapePressed(Me, New EventArgs)
            End If
        Catch ex As Exception
            Settings.HostingEnvironment.ErrorHandler(ex)
        End Try
    End Sub

    Private Sub mTableView_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles mTableView.PreviewMouseDoubleClick

        ' The handle is Integer.MinValue or InvalidRowHandle when the double-click is not on a
        ' data row, for example on a header or on empty space. Such clicks open nothing.
        Dim hInfo = mTableView.GetRowHandleByMouseEventArgs(e)

        If hInfo <> Integer.MinValue AndAlso hInfo <> GridControl.InvalidRowHandle Then
            Try
                ViewRow()
            Catch ex As Exception
                Settings.HostingEnvironment.ErrorHandler(ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Registered without metadata, so IsChanged starts as False for each new window.
    ''' </summary>
    Public Shared ReadOnly IsChangedProperty As DependencyProperty _
    = DependencyProperty.Register(
            "IsChanged",
            GetType(Boolean),
            GetType(AttachmentsWindow)
    )

    ''' <summary>
    ''' The setter raises PropertyChanged before storing the value, so a listener that reads
    ''' IsChanged inside that event still gets the previous value. The notifier on the dependency
    ''' property fires after SetValue and sees the new one.
    ''' </summary>
    Public Property IsChanged As Boolean
        Get
            Return GetValue(IsChangedProperty)
        End Get
        Set(ByVal value As Boolean)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsChanged"))
            SetValue(IsChangedProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The document whose attachments are shown. It must be set before ShowDialog, because LoadData
    ''' and InnerSave use its ISN and InnerSave compares its timestamp.
    ''' </summary>
    Protected Friend Doc As PersistableObject
    ''' <summary>
    ''' Passed to the AttachmentsManager and used in the message shown when the document was changed
    ''' during editing.
    ''' </summary>
    Protected Friend Caption As String = ""
    Protected IsReadOnly As Boolean
    Protected isDialog As Boolean = False
    ''' <summary>
    ''' Suffix of the registry key that holds the window layout. Left empty, nothing is read or
    ''' written, and the defaults are used every time.
    ''' </summary>
    Friend RegistryKey As String = ""
    ''' <summary>
    ''' Set by SaveAndCloseDocument so the Closing handler does not ask about unsaved changes after
    ''' a successful save.
    ''' </summary>
    Protected ForceClose As Boolean = False
    ''' <summary>
    ''' True until the window is first activated. Change tracking ignores every change while it is
    ''' True.
    ''' </summary>
    Private FirstActivation As Boolean = True
    ''' <summary>
    ''' Last known ribbon state, compared in Ribbon_SizeChanged to tell when the user changed the
    ''' layout and it must be stored.
    ''' </summary>
    Private mRibbonToolbarShowAbove As Boolean = True
    Private mRibbonIsMinimized As Boolean = True
    ''' <summary>
    ''' True only while RestoreSettings sets the ribbon, so Ribbon_SizeChanged does not react to it.
    ''' </summary>
    Private mRestoringSettings As Boolean = False
    Private BarManager As BarManager

    Private WithEvents BarButtonSave As BarButtonItem
    Private WithEvents BarButtonSaveAndClose As BarButtonItem
    Private WithEvents BarButtonAdd As BarButtonItem
    Private WithEvents BarButtonDelete As BarButtonItem
    Private WithEvents BarButtonClose As BarButtonItem
    Private WithEvents BarButtonView As BarButtonItem
    Private WithEvents BarButtonFileSaveAs As BarButtonItem
    Private WithEvents BarButtonFileSaveAsAll As BarButtonItem
    Private WithEvents BarButtonHelp As BarButtonItem

    Private WithEvents Ribbon As RibbonControl

    Private RibbonPageHome As RibbonPage

    Private RibbonPageOperations As RibbonPageGroup

    Private IsChangedNotifier As PropertyChangeNotifier

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Private mAttachmentsManager As AttachmentsManager
    ''' <summary>
    ''' Fixed by the constructor. It chooses the columns, the bound list, the visible buttons, the
    ''' default size and part of the registry path.
    ''' </summary>
    Private mAttachType As AttachType
    Private WithEvents mGrid As GridControl
    Private WithEvents mTableView As TableView
    ''' <summary>
    ''' Grid rows in file mode. It is Nothing in link mode and is replaced on each LoadData.
    ''' </summary>
    Private mFilesList As BindingList(Of AttachmentsManager.FileRow)
    ''' <summary>
    ''' Grid rows in link mode. It is Nothing in file mode and is replaced on each LoadData.
    ''' </summary>
    Private mLinksList As BindingList(Of AttachmentsManager.LinkRow)

    Private Shared Property GridRowsChangedHandler As RoutedEventHandler


    ''' <summary>
    ''' Class-level handler for DocumentGridControl row-count changes. It marks the containing
    ''' AttachmentsWindow changed once that window has been activated, whether or not it was already
    ''' changed.
    ''' </summary>
    Private Shared Sub GridRowsChanged(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim win = TryCast(Window.GetWindow(sender), AttachmentsWindow)
        If Not IsNothing(win) AndAlso Not win.FirstActivation Then
            win.IsChanged = True
        End If
    End Sub


    ''' <summary>
    ''' Ignored before the first activation. In Link or Doc mode, an edit of the Link or baseISN
    ''' column flags the row as new unless the new value is non-empty and equal, after trimming, to
    ''' the old one. Example: "abc " replacing "abc" leaves the row alone, while "abd" or an empty
    ''' value sets IsNew. Any accepted edit in any column marks the window changed.
    ''' </summary>
    Protected Friend Sub GridCellValueChanged(ByVal sender As Object, ByVal e As CellValueChangedEventArgs)
        If Not FirstActivation Then
            If mAttachType = AttachType.Link OrElse mAttachType = AttachType.Doc Then
                Dim baseRow As AttachmentsManager.BaseRow = DirectCast(mGrid.GetRow(e.RowHandle), AttachmentsManager.BaseRow)
                If baseRow IsNot Nothing Then
                    If e.Column.Name = "Link" OrElse e.Column.Name = "baseISN" Then
                        If e.Value IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(e.Value.ToString()) AndAlso e.OldValue IsNot Nothing AndAlso e.OldValue.ToString().Trim() = e.Value.ToString().Trim() Then
                        Else
                            baseRow.IsNew = True
                        End If
                    End If
                End If
            End If
            IsChanged = True
        End If
    End Sub


End Class
