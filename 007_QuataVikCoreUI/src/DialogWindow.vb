' A DevExpress-based WPF dialog that subclasses fill with named input controls through the Add…
' methods. Each control is wrapped in a layout item and registered under its uppercase name. The
' default Value property reads and writes those controls by name through a type-by-type switch,
' and MoveValue repeats that switch to turn values into strings and back for per-user storage. On
' Loaded the window restores remembered values and registry settings. OK, Next or Ctrl+Enter run
' OnValidationWindow, which checks each control, raises WindowValidation, and then saves values
' and settings before it closes or raises NextPressed. Controls must be added before the window
' loads, because LoadValues, first-activation focus and the Alt+D command all work from the
' registered collections.
Imports System.ComponentModel
Imports DevExpress.Xpf.Core
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports DevExpress.Xpf.LayoutControl
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Editors

''' <summary>
''' Base type for all dialogs.
''' </summary>
Public Class DialogWindow
    Inherits DXWindow
    ''' <summary>
    ''' Next, OK and Cancel sit in the bottom button row built by the constructor. Next starts
    ''' collapsed and only SetButtonsContent, through the Mode setter, can show it.
    ''' </summary>
    Protected WithEvents NextButton As Button
    Protected WithEvents OkButton As Button
    ''' <summary>
    ''' Left-hand cell of the button row. WriteToStatusBar and every grid added by AddGridControl
    ''' write their messages here.
    ''' </summary>
    Protected WithEvents txtStatus As TextBlock
    Protected WithEvents CancelButton As Button
    ''' <summary>
    ''' Root container of the dialog body. Every Add… call, AddLayoutItem included, places its item
    ''' here when its container argument is Nothing.
    ''' </summary>
    Public WithEvents LayoutControl As LayoutControl
    ''' <summary>
    ''' Registered controls keyed by uppercase name, plus the "SpecialDate_" keys that
    ''' AddSpecialDateButton adds. Value, validation, value storage and the Alt+D command all find
    ''' controls only through this dictionary.
    ''' </summary>
    Private mControls As Dictionary(Of String, Control)
    ''' <summary>
    ''' Layout item of each registered control, under the same key as in mControls. The Closed
    ''' handler empties each item's Content.
    ''' </summary>
    Private mLayoutItems As Dictionary(Of String, LayoutItem)
    ''' <summary>
    ''' Uppercase names of the controls added with storeValue True, in the order they were added.
    ''' LoadValues, StoreValues and ClearValuesButtonClick walk this list, and each entry must also
    ''' be a key of mControls.
    ''' </summary>
    Private mStoreValueNames As List(Of String)
    ''' <summary>
    ''' The values the storable controls held before LoadValues applied any remembered values.
    ''' ClearValuesButtonClick writes them back, so "clear" means "back to the dialog's own
    ''' defaults", not empty.
    ''' </summary>
    Private mCleanValues As Dictionary(Of String, String)
    ''' <summary>
    ''' Control that gets focus the first time the window is activated. AddInCollections sets it to
    ''' the first control registered unless a caller assigned one earlier, and a caller may
    ''' overwrite it any time before activation.
    ''' </summary>
    Public SetFocusOnActivation As Control
    ''' <summary>
    ''' True until the first Activated event has been handled, so focusing and WindowActivated
    ''' happen only once per window.
    ''' </summary>
    Private FirstActivation As Boolean
    ''' <summary>
    ''' Free-form bag exposed through Properties for callers to keep extra data with the window.
    ''' This class only creates it.
    ''' </summary>
    Private mProperties As Dictionary(Of String, Object)

    Private mMode As DialogWindowMode
    Private mCaption As String
    ''' <summary>
    ''' Read only in the Loaded handler, so it has to be set before the window is shown to change
    ''' the button heights.
    ''' </summary>
    Private mTouchMode As Boolean
    ''' <summary>
    ''' Stays Nothing until AddStoreValuesButton runs. AllowStoreValues tests this field, so it
    ''' switches the whole remembered-values feature on or off.
    ''' </summary>
    Private WithEvents StoreValuesButton As Primitives.ToggleButton
    Private WithEvents ClearValuesButton As Button
    ''' <summary>
    ''' Becomes the window's Content and wraps the dock panel that holds the layout control and the
    ''' button row.
    ''' </summary>
    Protected BarManager As BarManager
    ''' <summary>
    ''' Name of this dialog's subkey under the application key plus "\Dialog Windows\". When it is
    ''' blank, RestoreSettings and StoreSettings skip the registry completely.
    ''' </summary>
    Protected RegistryKey As String = ""

    ''' <summary>
    ''' Raised once, from the first Activated event, after the initial focus has been set.
    ''' </summary>
    Public Event WindowActivated(ByVal window As DialogWindow)
    ''' <summary>
    ''' Raised by CustomWindowValidation only after every registered control has passed its own
    ''' check. Handlers report failure through the args object.
    ''' </summary>
    Public Event WindowValidation(ByVal window As DialogWindow, ByVal args As DialogWindowValidationArgs)
    ''' <summary>
    ''' Raised after a successful Next validation, in place of setting DialogResult, so the window
    ''' stays open for another entry.
    ''' </summary>
    Public Event NextPressed(ByVal window As DialogWindow)

    ''' <summary>
    ''' Empty in this class. Subclasses override it to act on magnetic-card data handed to the
    ''' dialog.
    ''' </summary>
    Public Overridable Sub OnMagneticCardReader(ByVal MCRData As String)
    End Sub

    ''' <summary>
    ''' Empty in this class. Subclasses override it to act on scanner data handed to the dialog.
    ''' </summary>
    Public Overridable Sub OnScanner(ByVal ScannerData As String)
    End Sub

    ''' <summary>
    ''' Passed unchanged to the hosting environment's ShowHelp when F1 is pressed.
    ''' </summary>
    Public Property HelpId As String

    ''' <summary>
    ''' Builds the fixed chrome: a dock panel whose bottom row holds the status text and the Next,
    ''' OK and Cancel buttons, and whose remaining space holds the scrolling layout control. It then
    ''' creates the empty collections. With no owner given, the hosting environment is cast to
    ''' Window and used as the owner.
    ''' </summary>
    Public Sub New(Optional ByVal Owner As Window = Nothing)

        Me.WindowStartupLocation = WindowStartupLocation.CenterOwner
        Me.ShowInTaskbar = False
        Me.ResizeMode = ResizeMode.NoResize
        Me.ShowIcon = False
        ' The window sizes to its content in both directions and cannot be resized, so its size
        ' grows with every control the subclass adds.
        Me.SizeToContent = SizeToContent.Width Or SizeToContent.Height
        Me.UseLayoutRounding = True

        Dim dp As DockPanel = New DockPanel()
        ' LastChildFill lets the layout control, added after the docked grid, take all the
        ' remaining space above the buttons.
        dp.LastChildFill = True

        Dim ButtonsGrid As Grid = New Grid
        dp.Children.Add(ButtonsGrid)
        DockPanel.SetDock(ButtonsGrid, Dock.Bottom)

        ' Columns 0 and 4 are star-sized and split the spare width equally, which keeps the three
        ' auto-sized button columns 1–3 centred. For example, 600 px of window and 330 px of
        ' buttons leave 135 px for each side column, and the status text uses the left one.
        Dim ColDef1 As ColumnDefinition = New ColumnDefinition With {
        .Width = New GridLength(1, GridUnitType.Star)
    }
        Dim ColDef2 As ColumnDefinition = New ColumnDefinition With {
        .Width = New GridLength(1, GridUnitType.Auto)
    }
        Dim ColDef3 As ColumnDefinition = New ColumnDefinition With {
        .Width = New GridLength(1, GridUnitType.Auto)
    }
        Dim ColDef4 As ColumnDefinition = New ColumnDefinition With {
        .Width = New GridLength(1, GridUnitType.Auto)
    }
        Dim ColDef5 As ColumnDefinition = New ColumnDefinition With {
        .Width = New GridLength(1, GridUnitType.Star)
    }

        ButtonsGrid.ColumnDefinitions.Add(ColDef1)
        ButtonsGrid.ColumnDefinitions.Add(ColDef2)
        ButtonsGrid.ColumnDefinitions.Add(ColDef3)
        ButtonsGrid.ColumnDefinitions.Add(ColDef4)
        ButtonsGrid.ColumnDefinitions.Add(ColDef5)

        Dim RowDef As RowDefinition = New RowDefinition With {
            .Height = New GridLength(1, GridUnitType.Auto)
        }

        ButtonsGrid.RowDefinitions.Add(RowDef)

        Me.NextButton = New Button

        Me.NextButton.HorizontalAlignment = Windows.HorizontalAlignment.Center
        ' The caption is reset from the same resource by SetButtonsContent whenever Mode changes.
        Me.NextButton.Content = QuataVik.Core.Resources.NextWord
        Me.NextButton.MinWidth = 100.0
        Me.NextButton.Margin = New Thickness(15.0, 0.0, 15.0, 5.0)
        Me.NextButton.UseLayoutRounding = True

        Grid.SetRow(Me.NextButton, 0)
        Grid.SetColumn(Me.NextButton, 1)
        ' Hidden by default; only the NewModeWithNext mode makes it visible.
        Me.NextButton.Visibility = Visibility.Collapsed
        ButtonsGrid.Children.Add(Me.NextButton)

        Me.OkButton = New Button

        Me.OkButton.HorizontalAlignment = Windows.HorizontalAlignment.Center
        Me.OkButton.Content = QuataVik.Core.Resources.Ok
        Me.OkButton.MinWidth = 100.0
        Me.OkButton.Margin = New Thickness(15.0, 0.0, 15.0, 5.0)
        Me.OkButton.UseLayoutRounding = True

        Grid.SetRow(Me.OkButton, 0)
        Grid.SetColumn(Me.OkButton, 2)
        ButtonsGrid.Children.Add(Me.OkButton)

        Me.CancelButton = New Button

        Me.CancelButton.HorizontalAlignment = Windows.HorizontalAlignment.Center
        Me.CancelButton.Content = QuataVik.Core.Resources.Cancel
        Me.CancelButton.MinWidth = 100.0
        ' IsCancel lets Escape click this button, and a window shown with ShowDialog then closes
        ' with DialogResult False.
        Me.CancelButton.IsCancel = True
        Me.CancelButton.Margin = New Thickness(15.0, 0.0, 15.0, 5.0)
        Me.CancelButton.UseLayoutRounding = True

        Grid.SetRow(Me.CancelButton, 0)
        Grid.SetColumn(Me.CancelButton, 3)
        ButtonsGrid.Children.Add(Me.CancelButton)

        Me.txtStatus = New TextBlock

        With Me.txtStatus
            .Name = "txtStatus"
            .Margin = New Thickness(5.0, 5.0, 5.0, 5.0)
            .HorizontalAlignment = Windows.HorizontalAlignment.Left
            .VerticalAlignment = Windows.VerticalAlignment.Center
            .UseLayoutRounding = True
            ' The status text starts empty until WriteToStatusBar or a grid row writes to it.
            .Text = ""

        End With
        Grid.SetRow(Me.txtStatus, 0)
        Grid.SetColumn(Me.txtStatus, 0)
        ButtonsGrid.Children.Add(Me.txtStatus)

        Me.LayoutControl = New LayoutControl

        With Me.LayoutControl
            .VerticalAlignment = Windows.VerticalAlignment.Stretch
            .UseLayoutRounding = True
            .Orientation = Orientation.Vertical
            ' Automatic scroll bars keep tall forms usable, because the window itself cannot be
            ' resized.
            .ScrollBars = DevExpress.Xpf.Core.ScrollBars.Auto
        End With

        dp.Children.Add(Me.LayoutControl)

        Me.BarManager = New BarManager
        ' The bar manager wraps the whole dock panel and is set as the window content, so every
        ' control lives inside it.
        Me.BarManager.Child = dp
        Me.Content = Me.BarManager

        ' Start-up state for the first-activation focus logic in DialogWindow_Activated.
        FirstActivation = True
        SetFocusOnActivation = Nothing

        mControls = New Dictionary(Of String, Control)
        mProperties = New Dictionary(Of String, Object)
        mLayoutItems = New Dictionary(Of String, LayoutItem)
        mStoreValueNames = New List(Of String)
        mCleanValues = New Dictionary(Of String, String)
        ' mMode must be set before Caption, because the Caption setter chooses the title suffix
        ' from mMode.
        mMode = DialogWindowMode.None
        Me.Caption = ""
        ' Fonts are applied by Settings.SetFonts before any control is added.
        Settings.SetFonts(Me)

        ' An explicit owner wins. Otherwise the hosting environment object is cast to Window, and
        ' WindowStartupLocation.CenterOwner centres the dialog on it.
        If Owner Is Nothing Then
            Me.Owner = CType(Settings.HostingEnvironment(), Window)
        Else
            Me.Owner = Owner
        End If
    End Sub

    ''' <summary>
    ''' Empties the Content of every registered layout item once the window has closed. The controls
    ''' stay in mControls, so Value and the Get… helpers can still read them after ShowDialog
    ''' returns.
    ''' </summary>
    Private Sub DialogWindow_Closed(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Closed
        If (mLayoutItems IsNot Nothing) Then
            For Each li As LayoutItem In mLayoutItems.Values
                li.Content = Nothing
            Next
        End If
    End Sub

    ''' <summary>
    ''' Runs once the controls exist. Touch mode raises the three bottom buttons to 40 px,
    ''' remembered values are loaded, registry settings are restored, and the class-wide Alt+D
    ''' binding is made sure to exist.
    ''' </summary>
    Private Sub DialogWindow_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        If Me.TouchMode Then
            Me.NextButton.Height = 40.0
            Me.OkButton.Height = 40.0
            Me.CancelButton.Height = 40.0
        End If

        ' LoadValues runs before RestoreSettings, so a subclass's RestoreSettings override sees
        ' controls that already hold any remembered values.
        LoadValues()
        RestoreSettings()
        RegisterDatesCommand()

    End Sub

    ''' <summary>
    ''' Shared across every DialogWindow in the process. Once it is set, later calls to
    ''' RegisterDatesCommand do nothing.
    ''' </summary>
    Shared bnd As CommandBinding
    ''' <summary>
    ''' Registers one class-wide command binding for every DateEditControl: Alt+D runs
    ''' ShowSpecialDates for the focused date control. Calling it again is harmless, because the
    ''' shared bnd field guards against registering twice.
    ''' </summary>
    Public Shared Sub RegisterDatesCommand()
        If IsNothing(bnd) Then
            Dim rc As New RoutedCommand()
            rc.InputGestures.Add(New KeyGesture(Key.D, ModifierKeys.Alt))
            bnd = New CommandBinding(rc, AddressOf ShowSpecialDates)
            CommandManager.RegisterClassCommandBinding(GetType(DateEditControl), bnd)
        End If
    End Sub


    ''' <summary>
    ''' The dictionary is returned directly, so callers add and remove entries in place.
    ''' </summary>
    Public ReadOnly Property Properties() As Dictionary(Of String, Object)
        Get
            Return mProperties
        End Get
    End Property

    ''' <summary>
    ''' Stores the plain caption and rebuilds Title from it: the bare caption in None mode,
    ''' otherwise the caption plus a New, Edit or View suffix resource. DeleteMode has no Case, so
    ''' in that mode Title keeps whatever text it already had.
    ''' </summary>
    Public Property Caption() As String
        Get
            Return mCaption
        End Get
        Set(ByVal value As String)
            mCaption = value
            Select Case mMode
                Case DialogWindowMode.None
                    Me.Title = value
                Case DialogWindowMode.NewMode, DialogWindowMode.NewModeWithNext
                    Me.Title = [value] & QuataVik.Core.Resources.CaptionNew
                Case DialogWindowMode.EditMode
                    Me.Title = [value] & QuataVik.Core.Resources.CaptionEdit
                Case DialogWindowMode.ViewMode
                    Me.Title = [value] & QuataVik.Core.Resources.CaptionView
            End Select

        End Set

    End Property

    ''' <summary>
    ''' Changing the mode refreshes both the title suffix and the visibility and captions of the
    ''' bottom buttons.
    ''' </summary>
    Public Property Mode() As DialogWindowMode
        Get
            Return mMode
        End Get
        Set(ByVal value As DialogWindowMode)
            mMode = value
            ' Assigning Caption to itself reruns the Caption setter so that Title picks up the
            ' suffix for the new mode. For example, with Caption "Customer", setting EditMode
            ' gives "Customer" plus the Edit suffix.
            Me.Caption = Me.Caption
            SetButtonsContent()

        End Set
    End Property


    ''' <summary>
    ''' Adjusts the bottom buttons to mMode. View mode leaves only the Cancel button, relabelled
    ''' "OK", which still closes through IsCancel. Every other mode shows OK, labelled Delete in
    ''' DeleteMode, and shows Next only in NewModeWithNext.
    ''' </summary>
    Private Sub SetButtonsContent()
        If mMode = DialogWindowMode.ViewMode Then
            Me.NextButton.Visibility = System.Windows.Visibility.Collapsed
            Me.OkButton.Visibility = System.Windows.Visibility.Collapsed
            Me.CancelButton.Content = "OK"
        Else
            ' In DeleteMode the confirming button reads Delete, but it still runs the same
            ' OkButton_Click validation path.
            Me.OkButton.Content = If(mMode = DialogWindowMode.DeleteMode, QuataVik.Core.Resources.Delete, QuataVik.Core.Resources.Ok)
            Me.OkButton.Visibility = System.Windows.Visibility.Visible
            Me.CancelButton.Content = QuataVik.Core.Resources.Cancel
            Me.NextButton.Content = QuataVik.Core.Resources.NextWord
            If mMode = DialogWindowMode.NewModeWithNext Then
                Me.NextButton.Visibility = System.Windows.Visibility.Visible
            Else
                Me.NextButton.Visibility = System.Windows.Visibility.Collapsed
            End If

        End If

    End Sub

    ''' <summary>
    ''' Only the Loaded handler reads this value, so setting it later has no effect on the buttons.
    ''' </summary>
    Public Property TouchMode() As Boolean
        Get
            Return mTouchMode
        End Get
        Set(ByVal value As Boolean)
            mTouchMode = value
        End Set
    End Property

    ''' <summary>
    ''' True once AddStoreValuesButton has created the toggle. LoadValues, StoreValues and the
    ''' Ctrl+S and Ctrl+D keys all check it first.
    ''' </summary>
    Public ReadOnly Property AllowStoreValues() As Boolean
        Get
            Return Not StoreValuesButton Is Nothing
        End Get
    End Property

    ''' <summary>
    ''' Gives False when the dialog has no store-values toggle, and otherwise the toggle's checked
    ''' state.
    ''' </summary>
    Public ReadOnly Property StoreValuesIsChecked As Boolean
        Get
            If StoreValuesButton IsNot Nothing Then
                Return StoreValuesButton.IsChecked.Value
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the layout group that received the store and clear buttons, by going from the toggle
    ''' up to its layout item and then to that item's parent group. Gives Nothing when
    ''' AddStoreValuesButton has not run.
    ''' </summary>
    Protected Function ButtonsContainer() As LayoutGroup
        If StoreValuesButton Is Nothing Then Return Nothing
        Return CType(CType(StoreValuesButton.Parent, LayoutItem).Parent, LayoutGroup)
    End Function


    ''' <summary>
    ''' Overload that puts the text editor in the root layout control. The other arguments are
    ''' passed through unchanged.
    ''' </summary>
    Public Function AddStringControl(ByVal name As String, ByVal Caption As String, Optional ByVal length As Short = 0, Optional ByVal IsRequired As Boolean = False, Optional ByVal storeValue As Boolean = False) As TextEditExt
        Return AddStringControl(Nothing, name, Caption, length, IsRequired, storeValue)
    End Function

    ''' <summary>
    ''' Adds a labelled text editor with a maximum length and a required flag. Like the other typed
    ''' Add… methods, it checks the name first, creates the layout item, names the control in upper
    ''' case, registers it through AddInCollections, and hands it to TabValidationHelper.
    ''' </summary>
    Public Function AddStringControl(ByVal container As LayoutGroup, ByVal name As String, ByVal Caption As String, Optional ByVal length As Short = 0, Optional ByVal IsRequired As Boolean = False, Optional ByVal storeValue As Boolean = False) As TextEditExt
        ' The duplicate check comes before AddLayoutItem, so a repeated name throws
        ' InvalidOperationException before anything is added to the layout.
        CheckControlExistence(name)
        Dim li As LayoutItemWithRequired = AddLayoutItem(container, Caption)
        Dim xControl As TextEditExt = New TextEditExt
        ' Names are kept in upper case, which makes every lookup case-insensitive: "amount" and
        ' "Amount" are the same control. A WPF Name must also be a valid identifier, so a name
        ' with spaces throws here.
        xControl.Name = name.ToUpper()
        ' Links the control's required state to the layout item through CommonEventHandlers, so
        ' the item can reflect it.
        CommonEventHandlers.AddIsRequiredBinding(xControl, li)
        xControl.IsRequired = IsRequired
        xControl.MaxLength = length
        xControl.MinWidth = 5.0
        ' The width comes from SizeCalculator.WidthForString for the same length that limits
        ' input, so the box is sized to its MaxLength.
        xControl.Width = SizeCalculator.WidthForString(length)
        li.Content = xControl
        ' Registration comes last: the control is already named and placed, and AddInCollections
        ' keys both dictionaries by that uppercase Name.
        AddInCollections(xControl, li, storeValue)
        TabValidationHelper.RegisterControl(xControl)
        Return xControl

    End Function

    ''' <summary>
    ''' Adds a named button under a layout item whose label is labelCaption, while caption becomes
    ''' the button's own text. The button is registered for lookup and focus, but it is never
    ''' stored, never validated, and never given to TabValidationHelper.
    ''' </summary>
    Public Function AddButton(ByVal container As LayoutGroup, ByVal name As String, Optional ByVal imageURI As String = "",
                              Optional ByVal caption As String = "", Optional ByVal labelCaption As String = "",
                              Optional ByVal tooltip As String = "", Optional ByVal isTabStop As Boolean = False,
                              Optional ByVal horizontalAlignment As HorizontalAlignment = HorizontalAlignment.Left,
                              Optional ByVal imgWidth As Double = 16.0, Optional imgHeight As Double = 16.0) As Button

        CheckControlExistence(name)
        Dim xControl As New Button
        ' The layout item is created with labelCaption and then aligned with the
        ' horizontalAlignment argument, which overrides the Left that AddLayoutItem sets.
        Dim li As LayoutItemWithRequired = AddLayoutItem(container, labelCaption)
        li.HorizontalAlignment = horizontalAlignment
        xControl.Name = name.ToUpper()
        If Not String.IsNullOrWhiteSpace(tooltip) Then xControl.ToolTip = tooltip
        xControl.IsTabStop = isTabStop
        ' With no image the button shows plain text. With an image it shows the image, followed by
        ' the caption when one is given.
        If String.IsNullOrWhiteSpace(imageURI) Then
            xControl.Content = caption
        Else

            Dim sp As New StackPanel()
            sp.Orientation = Orientation.Horizontal
            Dim imgSource As ImageSource = Settings.GetImage(imageURI, False, "")
            Dim img As New Image()
            img.Source = imgSource
            img.Width = imgWidth
            img.Height = imgHeight
            sp.Children.Add(img)

            If Not String.IsNullOrWhiteSpace(caption) Then
                Dim tb As New TextBlock()
                tb.Text = caption
                tb.Margin = New Thickness(3.0, 0.0, 0.0, 0.0)
                sp.Children.Add(tb)
            End If
            ' The negative side margins pull the image panel 7 px into the button's horizontal
            ' padding on each side.
            sp.Margin = New Thickness(-7.0, 0.0, -7.0, 0.0)

            xControl.Content = sp

        End If
        li.Content = xControl
        ' storeValue is always False for buttons, so they never enter mStoreValueNames.
        AddInCollections(xControl, li, False)
        Return xControl

    End Function

    ''' <summary>
    ''' Works like AddButton, but creates a DevExpress SplitButton and can attach a popup menu built
    ''' from popupItems. The layout item is created only after the button is fully set up.
    ''' </summary>
    Public Function AddSplitButton(ByVal container As LayoutGroup, ByVal name As String, Optional ByVal imageURI As String = "",
                              Optional ByVal caption As String = "", Optional ByVal labelCaption As String = "",
                              Optional ByVal tooltip As String = "", Optional ByVal isTabStop As Boolean = False,
                              Optional ByVal horizontalAlignment As HorizontalAlignment = HorizontalAlignment.Left,
                              Optional ByVal imgWidth As Double = 16.0, Optional ByVal imgHeight As Double = 16.0, Optional popupItems As IEnumerable(Of IBarItem) = Nothing, Optional showGlyphsInPopupMenu As Boolean = True) As DevExpress.Xpf.Core.SplitButton

        CheckControlExistence(name)
        Dim xControl As New DevExpress.Xpf.Core.SplitButton With {
            .IsTabStop = isTabStop,
            .Name = name.ToUpper()
        }
        xControl.ArrowPadding = New Thickness(2.0, 0.0, 2.0, 0.0)
        If Not String.IsNullOrWhiteSpace(tooltip) Then xControl.ToolTip = tooltip
        If String.IsNullOrWhiteSpace(imageURI) Then
            xControl.Content = caption
        Else
            ' The margins here are asymmetric (−10 left, −3 right) rather than AddButton's −7 on
            ' both sides, which leaves room on the right for the arrow part.
            Dim sp As New StackPanel With {
                .Orientation = Orientation.Horizontal,
                .Margin = New Thickness(-10.0, 0.0, -3.0, 0.0)
                }
            Dim img As New Image With {
                .Source = Settings.GetImage(imageURI, False, ""),
                .Width = imgWidth,
                .Height = imgHeight
                }
            sp.Children.Add(img)
            If Not String.IsNullOrWhiteSpace(caption) Then
                sp.Children.Add(New TextBlock With {
                    .Text = caption,
                    .Margin = New Thickness(3.0, 0.0, 0.0, 0.0)
                })

            End If
            xControl.Content = sp
        End If

        ' The popup menu is created only when items are passed. The glyph switch is applied per
        ' menu through the BarManager attached property.
        If popupItems IsNot Nothing Then
            Dim pm As New PopupMenu
            DevExpress.Xpf.Bars.BarManager.SetShowGlyphsInPopupMenus(pm, showGlyphsInPopupMenu)
            For Each item As IBarItem In popupItems
                pm.Items.Add(item)
            Next
            xControl.PopupContent = pm
        End If

        Dim li As LayoutItemWithRequired = AddLayoutItem(container, labelCaption)
        li.HorizontalAlignment = horizontalAlignment
        li.Content = xControl
        AddInCollections(xControl, li, False)
        Return xControl

    End Function

    ''' <summary>
    ''' The same construction as AddSplitButton, but with a DevExpress DropDownButton, whose whole
    ''' face opens the optional popup menu.
    ''' </summary>
    Public Function AddDropDownButton(ByVal container As LayoutGroup, ByVal name As String, Optional ByVal imageURI As String = "",
                              Optional ByVal caption As String = "", Optional ByVal labelCaption As String = "",
                              Optional ByVal tooltip As String = "", Optional ByVal isTabStop As Boolean = False,
                              Optional ByVal horizontalAlignment As HorizontalAlignment = HorizontalAlignment.Left,
                              Optional ByVal imgWidth As Double = 16.0, Optional ByVal imgHeight As Double = 16.0, Optional popupItems As IEnumerable(Of IBarItem) = Nothing, Optional showGlyphsInPopupMenu As Boolean = True) As DevExpress.Xpf.Core.DropDownButton

        CheckControlExistence(name)
        Dim xControl As New DevExpress.Xpf.Core.DropDownButton With {
            .IsTabStop = isTabStop,
            .Name = name.ToUpper()
        }
        xControl.ArrowPadding = New Thickness(2.0, 0.0, 2.0, 0.0)
        If Not String.IsNullOrWhiteSpace(tooltip) Then xControl.ToolTip = tooltip
        If String.IsNullOrWhiteSpace(imageURI) Then
            xControl.Content = caption
        Else
            Dim sp As New StackPanel With {
                .Orientation = Orientation.Horizontal,
                .Margin = New Thickness(-10.0, 0.0, -3.0, 0.0)
                }
            Dim img As New Image With {
                .Source = Settings.GetImage(imageURI, False, ""),
                .Width = imgWidth,
                .Height = imgHeight
                }
            sp.Children.Add(img)
            If Not String.IsNullOrWhiteSpace(caption) Then
                sp.Children.Add(New TextBlock With {
                    .Text = caption,
                    .Margin = New Thickness(3.0, 0.0, 0.0, 0.0)
                })

            End If
            xControl.Content = sp
        End If

        If popupItems IsNot Nothing Then
            Dim pm As New PopupMenu
            DevExpress.Xpf.Bars.BarManager.SetShowGlyphsInPopupMenus(pm, showGlyphsInPopupMenu)
            For Each item As IBarItem In popupItems
                pm.Items.Add(item)
            Next
            xControl.PopupContent = pm
        End If

        Dim li As LayoutItemWithRequired = AddLayoutItem(container, labelCaption)
        li.HorizontalAlignment = horizontalAlignment
        li.Content = xControl
        AddInCollections(xControl, li, False)
        Return xControl

    End Function


    ''' <summary>
    ''' Overload that puts the button editor in the root layout control. estimatedButtonsCount
    ''' defaults to 1.
    ''' </summary>
    Public Function AddButtonEditControl(ByVal name As String, ByVal Caption As String, ByVal length As Short, Optional ByVal IsRequired As Boolean = False, Optional ByVal estimatedButtonsCount As Short = 1, Optional ByVal storeValue As Boolean = False) As ButtonEditExt
        Return AddButtonEditControl(Nothing, name, Caption, length, IsRequired, estimatedButtonsCount, storeValue)
    End Function

    ''' <summary>
    ''' Adds a text editor with inline buttons. Its width is the string width for length plus 20 px
    ''' per expected button, so length 10 with two buttons is WidthForString(10) + 40.
    ''' </summary>
    Public Function AddButtonEditControl(ByVal container As LayoutGroup, ByVal name As String, ByVal Caption As String, ByVal length As Short, Optional ByVal IsRequired As Boolean = False, Optional ByVal estimatedButtonsCount As Short = 1, Optional ByVal storeValue As Boolean = False) As ButtonEditExt
        CheckControlExistence(name)
        Dim li As LayoutItemWithRequired = AddLayoutItem(container, Caption)
        Dim xControl As ButtonEditExt = New ButtonEditExt
        xControl.Name = name.ToUpper()
        CommonEventHandlers.AddIsRequiredBinding(xControl, li)
        xControl.IsRequired = IsRequired
        xControl.MaxLength = length

        xControl.MinWidth = 5.0
        ' The editor gets a reference to this window as its Owner.
        xControl.Owner = Me
        If Me.HorizontalAlignment <> Windows.HorizontalAlignment.Stretch Then
            xControl.Width = SizeCalculator.WidthForString(length) + 20 * estimatedButtonsCount
        End If
        xControl.Width = SizeCalculator.WidthForString(length) + 20 * estimatedButtonsCount
        li.Content = xControl
        AddInCollections(xControl, li, storeValue)
        TabValidationHelper.RegisterControl(xControl)
        Return xControl

    End Function

    Public Function AddPasswordControl(ByVal name As String, ByVal Caption As String, Optional ByVal length As Short = 0, Optional ByVal IsRequired As Boolean = False) As PasswordBoxEditExt
        Return AddPasswordControl(Nothing, name, Caption, length, IsRequired)
    End Function


    ''' <summary>
    ''' Adds a required-capable password editor. It is always registered with storeValue False, so
    ''' the value is never written to the remembered values.
    ''' </summary>
    Public Function AddPasswordControl(ByVal container As LayoutGroup, ByVal name As String, ByVal Caption As String, Optional ByVal length As Short = 0, Optional ByVal IsRequired As Boolean = False) As PasswordBoxEditExt
        CheckControlExistence(name)
        Dim li As LayoutItemWithRequired = AddLayoutItem(container, Caption)
        Dim xControl As PasswordBoxEditExt = New PasswordBoxEditExt
        xControl.Name = name.ToUpper()
        xControl.MaxLength = length
        xControl.MinWidth = 5.0
        CommonEventHandlers.AddIsRequiredBinding(xControl, li)
        xControl.IsRequired = IsRequired
        xControl.Width = SizeCalculator.WidthForString(length)
        li.Content = xControl
        ' MoveValue has no password branch, so storing is excluded here rather than left to the
        ' conversion code.
        AddInCollections(xControl, li, False)
        TabValidationHelper.RegisterControl(xControl)
        Return xControl

    End Function


    Public Function AddMonthYearControl(ByVal name As String, ByVal Caption As String, IsFirstMonthDay As Boolean, Optional ByVal IsRequired As Boolean = False, Optional ByVal storeValue As Boolean = False) As MonthYearControl
        Return AddMonthYearControl(Nothing, name, Caption, IsFirstMonthDay, IsRequired, storeValue)
    End Function

    ''' <summary>
    ''' Adds a month-and-year editor. IsFirstMonthDay is passed straight to the control, and the
    ''' width comes from SizeCalculator.WithForMontYear.
    ''' </summary>
    Public Function AddMonthYearControl(ByVal container As LayoutGroup, ByVal name As String, ByVal Caption As String, IsFirstMonthDay As Boolean, Optional ByVal IsRequired As Boolean = False, Optional ByVal storeValue As Boolean = False) As MonthYearControl
        CheckControlExistence(name)
        Dim li As LayoutItemWithRequired = AddLayoutItem(container, Caption)
        Dim xControl As MonthYearControl = New MonthYearControl
        xControl.Name = name.ToUpper()
        CommonEventHandlers.AddIsRequiredBinding(xControl, li)
        xControl.IsRequired = IsRequired
        xControl.IsFirstMonthDay = IsFirstMonthDay
        xControl.Width = SizeCalculator.WithForMontYear()
        li.Content = xControl
        AddInCollections(xControl, li, storeValue)
        TabValidationHelper.RegisterControl(xControl)
        Return xControl
    End Function

    ''' <summary>
    ''' Overload that puts the numeric editor in the root layout control. Currency formatting is on
    ''' unless UseCurrencyFormat is False.
    ''' </summary>
    Public Function AddNumericControl(ByVal name As String, ByVal Caption As String, ByVal length As Short, Optional ByVal precision As Short = 0, Optional ByVal IsRequired As Boolean = False, Optional ByVal AllowNegativeNumbers As Boolean = False, Optional ByVal UseCurrencyFormat As Boolean = True, Optional ByVal storeValue As Boolean = False) As PopupCalcEditExt
        Return AddNumericControl(Nothing, name, Caption, length, precision, IsRequired, AllowNegativeNumbers, UseCurrencyFormat, storeValue)
    End Function

    ''' <summary>
    ''' Adds a calculator-popup numeric editor. The mask, precision and width all derive from length
    ''' and precision, and negative numbers are refused unless AllowNegativeNumbers is True.
    ''' </summary>
    Public Function AddNumericControl(ByVal container As LayoutGroup, ByVal name As String, ByVal Caption As String, ByVal length As Short, Optional ByVal precision As Short = 0, Optional ByVal IsRequired As Boolean = False, Optional ByVal AllowNegativeNumbers As Boolean = False, Optional ByVal UseCurrencyFormat As Boolean = True, Optional ByVal storeValue As Boolean = False) As PopupCalcEditExt
        CheckControlExistence(name)
        Dim li As LayoutItemWithRequired = AddLayoutItem(container, Caption)
        Dim xControl As PopupCalcEditExt = New PopupCalcEditExt
        xControl.Name = name.ToUpper()
        CommonEventHandlers.AddIsRequiredBinding(xControl, li)
        ' length is widened to Integer to call the GetCurrencyFormat or GetNumberFormat extension,
        ' which builds the edit mask for that many digits with precision decimals.
        xControl.Mask = If(UseCurrencyFormat, CInt(length).GetCurrencyFormat(precision), CInt(length).GetNumberFormat(precision))
        xControl.Precision = precision
        xControl.IsRequired = IsRequired
        xControl.AllowNegativeNumbers = AllowNegativeNumbers
        xControl.Width = SizeCalculator.WidthForNumber(length)
        li.Content = xControl
        AddInCollections(xControl, li, storeValue)
        TabValidationHelper.RegisterControl(xControl)
        Return xControl
    End Function


    Public Function AddSpinEdit(ByVal name As String, ByVal Caption As String, Optional ByVal MinValue As Decimal = 0, Optional ByVal MaxValue As Decimal = 2, Optional ByVal MinWidth As Double = 50.0, Optional ByVal storeValue As Boolean = False) As SpinEditExt
        Return AddSpinEdit(Nothing, name, Caption, MinValue, MaxValue, MinWidth, storeValue)
    End Function

    ''' <summary>
    ''' Adds an integer spin editor limited to MinValue..MaxValue, which is 0..2 unless given. It is
    ''' sized by MinWidth only and, unlike the text editors, gets no required binding.
    ''' </summary>
    Public Function AddSpinEdit(ByVal container As LayoutGroup, ByVal name As String, ByVal Caption As String, Optional ByVal MinValue As Decimal = 0, Optional ByVal MaxValue As Decimal = 2, Optional ByVal MinWidth As Double = 50.0, Optional ByVal storeValue As Boolean = False) As SpinEditExt

        CheckControlExistence(name)
        Dim li As LayoutItemWithRequired = AddLayoutItem(container, Caption)
        Dim xControl As SpinEditExt = New SpinEditExt
        xControl.Name = name.ToUpper()
        ' IsFloatValue False keeps the spin editor on whole numbers, although Value still reads
        ' and writes it as Decimal.
        xControl.IsFloatValue = False
        xControl.MinValue = MinValue
        xControl.MaxValue = MaxValue


        xControl.IsReadOnly = False
        xControl.MinWidth = MinWidth
        ' Left content alignment keeps the narrow spinner beside its label instead of stretching
        ' across the item.
        li.HorizontalContentAlignment = HorizontalAlignment.Left

        li.Label = Caption

        li.Content = xControl


        AddInCollections(xControl, li, storeValue)
        TabValidationHelper.RegisterControl(xControl)
        Return xControl

    End Function

    ''' <summary>
    ''' Overload that puts the date editor in the root layout control.
    ''' </summary>
    Public Function AddDateControl(ByVal name As String, ByVal Caption As String, Optional ByVal UseLongDate As Boolean = False, Optional ByVal IsRequired As Boolean = False, Optional ByVal storeValue As Boolean = False) As DateEditControl
        Return AddDateControl(Nothing, name, Caption, UseLongDate, IsRequired, storeValue)
    End Function

    ''' <summary>
    ''' Adds a date editor whose width depends on UseLongDate. A date added here can be paired with
    ''' AddSpecialDateButton and reached with Alt+D once RegisterDatesCommand has run.
    ''' </summary>
    Public Function AddDateControl(ByVal container As LayoutGroup, ByVal name As String, Optional ByVal Caption As String = "", Optional ByVal UseLongDate As Boolean = False, Optional ByVal IsRequired As Boolean = False, Optional ByVal storeValue As Boolean = False) As DateEditControl
        CheckControlExistence(name)
        Dim li As LayoutItemWithRequired = AddLayoutItem(container, Caption)
        Dim xControl As DateEditControl = New DateEditControl
        xControl.Name = name.ToUpper()
        xControl.UseLongDate = UseLongDate
        xControl.IsRequired = IsRequired
        CommonEventHandlers.AddIsRequiredBinding(xControl, li)
        xControl.Width = SizeCalculator.WidthForDate(UseLongDate)
        li.Content = xControl
        AddInCollections(xControl, li, storeValue)
        TabValidationHelper.RegisterControl(xControl)
        Return xControl
    End Function

    ''' <summary>
    ''' Overload that puts the time editor in the root layout control.
    ''' </summary>
    Public Function AddTimeControl(ByVal name As String, ByVal Caption As String, Optional ByVal ShowSeconds As Boolean = False, Optional ByVal IsRequired As Boolean = False, Optional ByVal storeValue As Boolean = False) As TimeEditControl
        Return AddTimeControl(Nothing, name, Caption, ShowSeconds, IsRequired, storeValue)
    End Function

    ''' <summary>
    ''' Adds a time editor, with seconds when ShowSeconds is True. Its width comes from
    ''' SizeCalculator.WidthForTime for that choice.
    ''' </summary>
    Public Function AddTimeControl(ByVal container As LayoutGroup, ByVal name As String, ByVal Caption As String, Optional ByVal ShowSeconds As Boolean = False, Optional ByVal IsRequired As Boolean = False, Optional ByVal storeValue As Boolean = False) As TimeEditControl
        CheckControlExistence(name)
        Dim li As LayoutItemWithRequired = AddLayoutItem(container, Caption)
        Dim xControl As TimeEditControl = New TimeEditControl
        xControl.Name = name.ToUpper()
        xControl.ShowSeconds = ShowSeconds
        xControl.IsRequired = IsRequired
        CommonEventHandlers.AddIsRequiredBinding(xControl, li)

        xControl.Width = SizeCalculator.WidthForTime(ShowSeconds)
        li.Content = xControl
        AddInCollections(xControl, li, storeValue)
        TabValidationHelper.RegisterControl(xControl)
        Return xControl
    End Function

    ''' <summary>
    ''' Overload that puts the check editor in the root layout control and always makes it
    ''' two-state.
    ''' </summary>
    Public Function AddBooleanControl(ByVal name As String, ByVal Caption As String, Optional ByVal storeValue As Boolean = False) As CheckEditExt
        Return AddBooleanControl(Nothing, name, Caption, storeValue, False)
    End Function

    ''' <summary>
    ''' Adds a check editor that starts unchecked. It uses a read-only binding instead of the
    ''' required binding, because a check box has no empty state to require.
    ''' </summary>
    Public Function AddBooleanControl(ByVal container As LayoutGroup, ByVal name As String, ByVal caption As String, Optional ByVal storeValue As Boolean = False, Optional isThreeState As Boolean = False) As CheckEditExt
        CheckControlExistence(name)
        Dim li As LayoutItemWithRequired = AddLayoutItem(container, caption)
        Dim ed As New CheckEditExt
        CommonEventHandlers.AddIsReadonlyBinding(ed, li)
        ed.Name = name.ToUpper()
        ed.Focusable = True
        ed.IsChecked = False
        ' With isThreeState True the editor can hold Nothing. MoveValue stores that state as "0",
        ' because GetValueOrDefault gives False.
        ed.IsThreeState = isThreeState
        li.Content = ed

        AddInCollections(ed, li, storeValue)
        Return ed
    End Function

    ''' <summary>
    ''' Overload that puts the radio button in the root layout control.
    ''' </summary>
    Public Function AddRadioButton(ByVal name As String, ByVal Caption As String, ByVal GroupName As String, Optional ByVal storeValue As Boolean = False) As RadioButtonExt
        Return AddRadioButton(Nothing, name, Caption, GroupName, storeValue)
    End Function


    ''' <summary>
    ''' Adds a radio button. Radio buttons that share GroupName are mutually exclusive. Each one is
    ''' stored as "1" or "0" like a check box, but OnValidationWindow never checks it.
    ''' </summary>
    Public Function AddRadioButton(ByVal container As LayoutGroup, ByVal name As String, ByVal Caption As String, ByVal GroupName As String, Optional ByVal storeValue As Boolean = False) As RadioButtonExt
        CheckControlExistence(name)
        Dim li As LayoutItemWithRequired = AddLayoutItem(container, Caption)
        Dim xControl As RadioButtonExt = New RadioButtonExt
        ' Binds the layout item's IsReadOnly to the inverse of the radio button's IsEnabled, so
        ' disabling the button marks its item read-only.
        Dim myBinding As New Binding("IsEnabled")
        myBinding.Source = xControl
        myBinding.Mode = BindingMode.OneWay
        myBinding.Converter = New DevExpress.Xpf.Grid.InverseBooleanConverter
        li.SetBinding(LayoutItemWithRequired.IsReadOnlyProperty, myBinding)
        xControl.Name = name.ToUpper()
        xControl.Focusable = True
        xControl.IsChecked = False
        xControl.GroupName = GroupName
        li.Content = xControl
        AddInCollections(xControl, li, storeValue)
        Return xControl

    End Function

    ''' <summary>
    ''' Overload that draws the separator line in the root layout control.
    ''' </summary>
    Public Function AddLine() As Shapes.Rectangle
        Return AddLine(Nothing)
    End Function

    ''' <summary>
    ''' Adds a separator rectangle, shaped by SizeCalculator.ConfigureLine, inside a stretched,
    ''' unlabelled layout item. It has no name and is not registered, so Value and validation never
    ''' see it.
    ''' </summary>
    Public Function AddLine(ByVal container As LayoutGroup) As Shapes.Rectangle
        Dim li As LayoutItemWithRequired = AddLayoutItem(container, "")
        Dim line As New Shapes.Rectangle
        SizeCalculator.ConfigureLine(Me, line)
        li.HorizontalAlignment = HorizontalAlignment.Stretch
        li.Content = line
        Return line
    End Function


    ''' <summary>
    ''' Overload that puts the text block in the root layout control.
    ''' </summary>
    Public Function AddTextBlock(ByVal text As String, ByVal icon As TextBlockImage) As TextBlock
        Return AddTextBlock(Nothing, text, icon)
    End Function


    ''' <summary>
    ''' Adds a read-only message line, optionally preceded by an icon. The TextBlock itself is
    ''' returned even when it sits inside a StackPanel, so callers can change its text later. It is
    ''' not registered under any name.
    ''' </summary>
    Public Function AddTextBlock(ByVal container As LayoutGroup, ByVal text As String, ByVal icon As TextBlockImage) As TextBlock
        Dim li As LayoutItemWithRequired = AddLayoutItem(container, "")
        li.HorizontalAlignment = HorizontalAlignment.Stretch
        Dim tb As New TextBlock
        tb.Text = text
        ' TextBlockImage.None puts the bare text block in the item. Any other value builds an
        ' image-plus-text panel.
        If icon = TextBlockImage.None Then
            li.Content = tb
        Else
            Dim sp As New StackPanel
            sp.Orientation = Orientation.Horizontal
            Dim imgSource As ImageSource
            Dim imageI As New Image
            imageI.Stretch = Stretch.Fill
            imageI.HorizontalAlignment = HorizontalAlignment.Center
            imageI.VerticalAlignment = VerticalAlignment.Center
            Dim uri As String = ""
            ' Chooses the icon file by name. The Question icon uses a 16 px file while the others
            ' use 32 px files.
            Select Case icon
                Case TextBlockImage.Warning
                    uri = "warning_32.png"
                Case TextBlockImage.Error
                    uri = "error_32.png"
                Case TextBlockImage.Information
                    uri = "information_32.png"
                Case TextBlockImage.Question
                    uri = "question_16.png"
            End Select
            imgSource = Settings.GetImage(uri, False, "")
            imageI.Source = imgSource
            sp.Children.Add(imageI)
            tb.VerticalAlignment = VerticalAlignment.Center
            tb.Margin = New Thickness(5.0, 0.0, 0.0, 0.0)
            sp.Children.Add(tb)
            li.Content = sp

        End If
        ' Callers get the inner TextBlock in both branches, never the panel that wraps it.
        Return tb
    End Function

    ''' <summary>
    ''' Adds a combo box whose items are chart icons. The bar icon is index 0 and the stock icon is
    ''' index 1; the two pie icons, indexes 2 and 3, are added only when onlyBarsAndLines is False.
    ''' Value and stored values use SelectedIndex, so callers must map that index to a chart kind.
    ''' </summary>
    Public Function AddDiagramKind(ByVal container As LayoutGroup, ByVal name As String, Optional ByVal storeValue As Boolean = False, Optional ByVal onlyBarsAndLines As Boolean = False) As ComboBoxExt
        CheckControlExistence(name)
        Dim cb As New ComboBoxExt
        cb.Name = name.ToUpper()
        Dim li As LayoutItemWithRequired = AddLayoutItem(container, "")
        li.Label = QuataVik.Core.Resources.DiagramKind
        li.HorizontalAlignment = HorizontalAlignment.Left
        Dim imgSource As ImageSource
        Dim imageI As Image
        Dim lst As New List(Of Image)
        ' One binding ties each icon's opacity to the combo box's IsEnabled through
        ' BooleanToOpacity, so the icons fade along with the disabled control.
        Dim opacityBinding As New Binding("IsEnabled")
        opacityBinding.Source = cb
        opacityBinding.Converter = New Converters.BooleanToOpacity

        imgSource = Settings.GetImage("chart_bar_icon_16.png", False, "")
        imageI = New Image()
        imageI.Source = imgSource
        imageI.SetBinding(UIElement.OpacityProperty, opacityBinding)
        lst.Add(imageI)

        imgSource = Settings.GetImage("chart_stock_icon_16.png", False, "")
        imageI = New Image()
        imageI.Source = imgSource
        imageI.SetBinding(UIElement.OpacityProperty, opacityBinding)
        lst.Add(imageI)

        If onlyBarsAndLines = False Then
            imgSource = Settings.GetImage("pie_chart_icon_16.png", False, "")
            imageI = New Image()
            imageI.Source = imgSource
            imageI.SetBinding(UIElement.OpacityProperty, opacityBinding)
            lst.Add(imageI)

            imgSource = Settings.GetImage("chart_pie_icon_16.png", False, "")
            imageI = New Image()
            imageI.Source = imgSource
            imageI.SetBinding(UIElement.OpacityProperty, opacityBinding)
            lst.Add(imageI)
        End If

        cb.ItemsSource = lst
        ' Starts on the bar chart, so Value returns 0 until the user picks another icon.
        cb.SelectedIndex = 0
        li.Content = cb
        AddInCollections(cb, li, storeValue)
        Return cb
    End Function

    ''' <summary>
    ''' Overload for the root layout control. Its CodeLength argument is passed on as the CodeWidth
    ''' parameter of the full overload.
    ''' </summary>
    Public Function AddDropDownControl(ByVal name As String, ByVal Caption As String, ByVal idv As IDataView, Optional ByVal IsRequired As Boolean = False, Optional ByVal AllowAdditionButtons As Boolean = False, Optional ByVal storeValue As Boolean = False, Optional ByVal IsShowComment As Boolean = True, Optional ByVal CodeLength As Integer = -1) As DropDownControl
        Return AddDropDownControl(Nothing, name, Caption, idv, IsRequired, AllowAdditionButtons, storeValue, IsShowComment, CodeLength)
    End Function


    ''' <summary>
    ''' Overload that registers a caller-built control in the root layout control, without the
    ''' required binding.
    ''' </summary>
    Public Sub AddControl(ByVal name As String, ByVal Caption As String, ByVal myControl As Control, Optional ByVal storeValue As Boolean = False)
        AddControl(Nothing, name, Caption, myControl, storeValue, False)
    End Sub


    ''' <summary>
    ''' Registers a control the caller has already built. The control is renamed to the uppercase
    ''' name, optionally bound for the required state, and placed in an enabled, editable layout
    ''' item. Value and validation reach it only if its type is one of those they handle.
    ''' </summary>
    Public Sub AddControl(ByVal container As LayoutGroup, ByVal name As String, ByVal Caption As String, ByVal myControl As Control, Optional ByVal storeValue As Boolean = False, Optional AddLayoutItemBinding As Boolean = False)
        CheckControlExistence(name)
        Dim li As LayoutItemWithRequired = AddLayoutItem(container, Caption)
        myControl.Name = name.ToUpper()
        If AddLayoutItemBinding Then
            CommonEventHandlers.AddIsRequiredBinding(myControl, li)
        End If

        li.Content = myControl
        ' The item is forced enabled and editable, so any read-only state must be set on the
        ' control itself, or on the item after this call.
        li.IsEnabled = True
        li.IsReadOnly = False
        AddInCollections(myControl, li, storeValue)
    End Sub

    ''' <summary>
    ''' Places a control directly in the given container, with no layout item, name or registration.
    ''' Value, validation and focus never see it, and container must not be Nothing.
    ''' </summary>
    Public Sub AddControlWithoutName(container As LayoutGroup, myControl As Control)
        container.Children.Add(myControl)
    End Sub

    ''' <summary>
    ''' Adds a code drop-down bound to idv. It starts with an empty Code, and its width is taken
    ''' from the control's RecommendedWidth after CodeWidth, DataView and ShowComment have been set.
    ''' </summary>
    Public Function AddDropDownControl(ByVal container As LayoutGroup, ByVal name As String, ByVal Caption As String, ByVal idv As IDataView, Optional ByVal IsRequired As Boolean = False, Optional ByVal AllowAdditionButtons As Boolean = False, Optional ByVal storeValue As Boolean = False, Optional ByVal IsShowComment As Boolean = True, Optional ByVal CodeWidth As Integer = -1) As DropDownControl
        CheckControlExistence(name)
        Dim xControl As New DropDownControl
        Dim li As LayoutItemWithRequired = AddLayoutItem(container, Caption)
        xControl.Name = name.ToUpper()
        xControl.IsRequired = IsRequired
        CommonEventHandlers.AddIsRequiredBinding(xControl, li)
        xControl.AllowAdditionButtons = AllowAdditionButtons
        ' The default CodeWidth of −1 is passed to the control unchanged.
        xControl.CodeWidth = CodeWidth
        xControl.DataView = idv
        xControl.Owner = Me
        xControl.Code = ""
        xControl.ShowComment = IsShowComment
        xControl.Width = xControl.RecommendedWidth
        li.Content = xControl
        AddInCollections(xControl, li, storeValue)
        ' Tab validation is registered on the inner code editor, not on the composite control.
        TabValidationHelper.RegisterControl(xControl.InnerCodeEdit)
        Return xControl

    End Function

    ''' <summary>
    ''' Overload for the root layout control. length defaults to 50 and the alignment defaults to
    ''' Left.
    ''' </summary>
    Public Function AddDropDownCommentControl(ByVal name As String, ByVal Caption As String, ByVal idv As IDataView, ByVal IsRequired As Boolean, Optional ByVal storeValue As Boolean = False, Optional length As Short = 50, Optional ByVal HorizontalAlignment As HorizontalAlignment = Windows.HorizontalAlignment.Left) As DropDownCommentControl
        Return AddDropDownCommentControl(Nothing, name, Caption, idv, IsRequired, storeValue, length, HorizontalAlignment)
    End Function

    ''' <summary>
    ''' Adds a drop-down whose Text holds free text or a value picked from idv. The
    ''' HorizontalAlignment argument only decides whether a fixed width is set; it is not applied to
    ''' the control or to its layout item.
    ''' </summary>
    Public Function AddDropDownCommentControl(ByVal container As LayoutGroup, ByVal name As String, ByVal Caption As String, ByVal idv As IDataView, ByVal IsRequired As Boolean, Optional ByVal storeValue As Boolean = False, Optional length As Short = 50, Optional ByVal HorizontalAlignment As HorizontalAlignment = Windows.HorizontalAlignment.Left) As DropDownCommentControl
        CheckControlExistence(name)
        Dim xControl As New DropDownCommentControl
        Dim li As LayoutItemWithRequired = AddLayoutItem(container, Caption)
        xControl.Name = name.ToUpper
        xControl.IsRequired = IsRequired
        CommonEventHandlers.AddIsRequiredBinding(xControl, li)
        xControl.DataView = idv
        xControl.Owner = Me
        xControl.Text = ""
        xControl.MaxLength = length
        xControl.MinWidth = 5.0
        ' With Stretch no width is set, so the control can fill the item. Any other alignment gets
        ' the string width for length.
        If HorizontalAlignment <> Windows.HorizontalAlignment.Stretch Then
            xControl.Width = SizeCalculator.WidthForString(length)
        End If

        li.Content = xControl
        AddInCollections(xControl, li, storeValue)
        TabValidationHelper.RegisterControl(xControl.InnerCodeEdit)
        Return xControl

    End Function

    ''' <summary>
    ''' Overload that puts the grid in the root layout control.
    ''' </summary>
    Public Function AddGridControl(ByVal name As String) As DocumentGridControl
        Return AddGridControl(Nothing, name)
    End Function

    ''' <summary>
    ''' Adds a document grid directly to the container, with no layout item and no AddInCollections
    ''' call. It is therefore never chosen as SetFocusOnActivation and never stored, but Value
    ''' returns the grid itself and OnValidationWindow checks it.
    ''' </summary>
    Public Function AddGridControl(ByVal container As LayoutGroup, ByVal name As String) As DocumentGridControl
        CheckControlExistence(name)
        Dim xControl As New DocumentGridControl
        xControl.Name = name.ToUpper
        xControl.Owner = Me
        ' Row status messages go to the status text at the bottom left. Escape inside the grid
        ' closes the dialog with DialogResult False.
        AddHandler xControl.WriteToStatusBarForCurrentRow, New DocumentGridControl.WriteToStatusBarForCurrentRowEventHandler(AddressOf WriteToStatusBarForCurrentRow)
        AddHandler xControl.EscapePressed, New DocumentGridControl.EscapePressedEventHandler(AddressOf OnGridEscapePressed)
        If IsNothing(container) Then
            Me.LayoutControl.Children.Add(xControl)
        Else
            container.Children.Add(xControl)
        End If
        ' This direct Add throws on a duplicate key, just as AddInCollections does.
        ' CheckControlExistence above already reports the clearer error.
        mControls.Add(xControl.Name, xControl)
        TabValidationHelper.RegisterControl(xControl)
        Return xControl

    End Function


    ''' <summary>
    ''' Overload that puts the multi-select drop-down in the root layout control.
    ''' </summary>
    Public Function AddMultiSelectDropDownControl(ByVal name As String, ByVal Caption As String, ByVal idv As IDataView, Optional ByVal IsRequired As Boolean = False, Optional ByVal storeValue As Boolean = False) As MultiSelectDropDownControl
        Return AddMultiSelectDropDownControl(Nothing, name, Caption, idv, IsRequired, storeValue)
    End Function

    ''' <summary>
    ''' Adds a multi-select drop-down bound to idv. Its selection is read and written as a single
    ''' SelectedString, which starts empty.
    ''' </summary>
    Public Function AddMultiSelectDropDownControl(ByVal container As LayoutGroup, ByVal name As String, ByVal Caption As String, ByVal idv As IDataView, Optional ByVal IsRequired As Boolean = False, Optional ByVal storeValue As Boolean = False) As MultiSelectDropDownControl
        CheckControlExistence(name)
        Dim li As LayoutItemWithRequired = AddLayoutItem(container, Caption)
        Dim xControl As MultiSelectDropDownControl = New MultiSelectDropDownControl
        xControl.Name = name.ToUpper()
        xControl.IsRequired = IsRequired
        CommonEventHandlers.AddIsRequiredBinding(xControl, li)
        xControl.Owner = Me
        xControl.DataView = idv
        xControl.SelectedString = ""
        li.Content = xControl
        AddInCollections(xControl, li, storeValue)
        TabValidationHelper.RegisterControl(xControl.InnerCodeEdit)
        Return xControl

    End Function

    ''' <summary>
    ''' Overload that puts the combo box in the root layout control, with Left alignment by default.
    ''' </summary>
    Public Function AddComboBoxControl(name As String, caption As String, length As Short, itemsSource As IEnumerable(Of String), Optional isRequired As Boolean = False, Optional storeValue As Boolean = False, Optional horizontalAlignment As HorizontalAlignment = HorizontalAlignment.Left) As ComboBoxEditExt
        Return AddComboBoxControl(Nothing, name, caption, length, itemsSource, isRequired, storeValue, horizontalAlignment)
    End Function

    ''' <summary>
    ''' Adds an editable combo box over a list of strings. Value and stored values use its Text, so
    ''' text typed in by the user counts as well as listed items.
    ''' </summary>
    Public Function AddComboBoxControl(container As LayoutGroup, name As String, caption As String, length As Short, itemsSource As IEnumerable(Of String), Optional isRequired As Boolean = False, Optional storeValue As Boolean = False, Optional horizontalAlignment As HorizontalAlignment = HorizontalAlignment.Left) As ComboBoxEditExt
        CheckControlExistence(name)
        Dim li As LayoutItemWithRequired = AddLayoutItem(container, caption)
        Dim xControl As ComboBoxEditExt = New ComboBoxEditExt
        xControl.Name = name.ToUpper()
        xControl.IsRequired = isRequired
        CommonEventHandlers.AddIsRequiredBinding(xControl, li)
        xControl.MaxLength = length
        xControl.MinWidth = 5.0
        xControl.Text = ""
        xControl.ItemsSource = itemsSource
        ' As in AddDropDownCommentControl, the alignment argument only skips the fixed width when
        ' it is Stretch.
        If horizontalAlignment <> Windows.HorizontalAlignment.Stretch Then
            xControl.Width = SizeCalculator.WidthForString(length)
        End If
        li.Content = xControl
        AddInCollections(xControl, li, storeValue)
        TabValidationHelper.RegisterControl(xControl)
        Return xControl
    End Function

    ''' <summary>
    ''' Adds the store-values toggle and the clear-values button, right-aligned in container. It
    ''' must be called before the window loads, so that LoadValues finds AllowStoreValues True.
    ''' </summary>
    Public Sub AddStoreValuesButton(ByVal container As LayoutGroup)
        ' The dialog's Name is the key under which StoreDialogValues and LoadDialogValues keep
        ' this user's values, so a blank name is rejected.
        If String.IsNullOrWhiteSpace(Me.Name) Then Throw New InvalidOperationException("Dialog name is empty")

        Dim li As LayoutItemWithRequired = AddLayoutItem(container, "")
        li.HorizontalAlignment = Windows.HorizontalAlignment.Right
        Me.StoreValuesButton = New System.Windows.Controls.Primitives.ToggleButton
        Me.StoreValuesButton.UseLayoutRounding = True
        Me.StoreValuesButton.IsTabStop = False
        li.Content = Me.StoreValuesButton
        Me.StoreValuesButton.ToolTip = QuataVik.Core.Resources.SaveValuesTooltip
        Dim imgSource As ImageSource = Settings.GetImage("save_16.png", False, "")
        Dim img As New Image()
        Dim sp As New StackPanel()
        img.Source = imgSource
        img.Width = 16.0
        img.Height = 16.0
        sp.Orientation = Orientation.Horizontal
        sp.Children.Add(img)
        sp.Margin = New Thickness(-7.0, 0.0, -7.0, 0.0)
        Me.StoreValuesButton.Content = sp

        ' The clear button sits in its own right-aligned layout item after the toggle. Neither
        ' button is registered in mControls.
        Dim li2 As LayoutItemWithRequired = AddLayoutItem(container, "")
        li2.HorizontalAlignment = Windows.HorizontalAlignment.Right
        Me.ClearValuesButton = New Button
        Me.ClearValuesButton.UseLayoutRounding = True
        Me.ClearValuesButton.IsTabStop = False
        li2.Content = Me.ClearValuesButton
        Me.ClearValuesButton.ToolTip = QuataVik.Core.Resources.ClearValuesTooltip
        imgSource = Settings.GetImage("eraser_16.png", False, "")
        img = New Image()
        sp = New StackPanel()
        img.Source = imgSource
        img.Width = 16.0
        img.Height = 16.0
        sp.Orientation = Orientation.Horizontal
        sp.Children.Add(img)
        sp.Margin = New Thickness(-7.0, 0.0, -7.0, 0.0)
        Me.ClearValuesButton.Content = sp

    End Sub

    ''' <summary>
    ''' Adds a button that opens the special-dates menu for a date control, or for a date range when
    ''' xPeriodEndControl is given. It requires a non-blank dialog Name, like AddStoreValuesButton.
    ''' </summary>
    Public Sub AddSpecialDateButton(ByVal container As LayoutGroup, ByVal xDateControl As DateEditControl, Optional ByVal xPeriodEndControl As DateEditControl = Nothing)
        If String.IsNullOrWhiteSpace(Me.Name) Then Throw New InvalidOperationException("Dialog name is empty")
        Dim li As LayoutItemWithRequired = AddLayoutItem(container, "")
        li.HorizontalContentAlignment = HorizontalAlignment.Left
        li.Margin = New Thickness(15.0, 0.0, 0.0, 0.0)

        Dim btnSpecialDate As New SpecialDateButton
        btnSpecialDate.DateControl = xDateControl
        btnSpecialDate.DatePeriodEndControl = xPeriodEndControl
        ' The tooltip advertises Alt+D, which RegisterDatesCommand binds for every
        ' DateEditControl.
        btnSpecialDate.ToolTip = QuataVik.Core.Resources.Dates & " (Alt+D)"
        xDateControl.ToolTip = QuataVik.Core.Resources.SpecialDateHotKeyMsg
        If Not IsNothing(xPeriodEndControl) Then
            xPeriodEndControl.ToolTip = QuataVik.Core.Resources.SpecialDateHotKeyMsg
        End If
        btnSpecialDate.IsTabStop = False


        li.Content = btnSpecialDate
        ' Keyed as "SpecialDate_" plus the date control's name and added straight to the
        ' dictionaries, so the button never becomes the first-focus control or a stored value. A
        ' second button for the same date control throws ArgumentException.
        mLayoutItems.Add("SpecialDate_" & xDateControl.Name, li)
        mControls.Add("SpecialDate_" & xDateControl.Name, btnSpecialDate)
    End Sub

    ''' <summary>
    ''' Creates a horizontal layout group in container, or in the root when container is Nothing.
    ''' The header is set only when it is not blank. The returned group is what the Add… methods
    ''' take as their container.
    ''' </summary>
    Public Function AddHorizontalLayoutGroup(Optional ByVal container As LayoutGroup = Nothing, Optional ByVal view As LayoutGroupView = LayoutGroupView.Group, Optional ByVal header As String = "") As LayoutGroup
        Dim group As New LayoutGroup
        group.View = view
        group.Orientation = Orientation.Horizontal
        If Not String.IsNullOrWhiteSpace(header) Then group.Header = header
        If container Is Nothing Then
            Me.LayoutControl.Children.Add(group)
        Else
            container.Children.Add(group)
        End If
        Return group
    End Function


    ''' <summary>
    ''' Same as AddHorizontalLayoutGroup, but the group stacks its children vertically.
    ''' </summary>
    Public Function AddVerticalLayoutGroup(Optional ByVal container As LayoutGroup = Nothing, Optional ByVal view As LayoutGroupView = LayoutGroupView.Group, Optional ByVal header As String = "") As LayoutGroup
        Dim group As New LayoutGroup
        group.View = view
        group.Orientation = Orientation.Vertical
        If Not String.IsNullOrWhiteSpace(header) Then group.Header = header
        If container Is Nothing Then
            Me.LayoutControl.Children.Add(group)
        Else
            container.Children.Add(group)
        End If
        Return group
    End Function

    ''' <summary>
    ''' Looks the control up by its uppercase name and returns Nothing when it is absent.
    ''' </summary>
    Public Function GetUIElement(ByVal name As String) As Control
        If mControls.ContainsKey(name.ToUpper) Then
            Return mControls.Item(name.ToUpper)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Removes the name from all four collections, so Value, validation and storage no longer see
    ''' the control. The control and its layout item stay in the layout, and SetFocusOnActivation is
    ''' left as it is.
    ''' </summary>
    Protected Sub RemoveUIElement(ByVal name As String)
        name = name.ToUpper
        If mControls.ContainsKey(name) Then
            mControls.Remove(name)
        End If
        If (mLayoutItems.ContainsKey(name)) Then
            mLayoutItems.Remove(name)
        End If
        If (mCleanValues.ContainsKey(name)) Then
            mCleanValues.Remove(name)
        End If
        If (mStoreValueNames.Contains(name)) Then
            mStoreValueNames.Remove(name)
        End If
    End Sub

    ''' <summary>
    ''' True once any control has been registered, including grids and special-date buttons.
    ''' </summary>
    Protected Friend Function HasControls() As Boolean
        If mControls.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Compares in upper case, matching the way every Add… method names and registers its control.
    ''' </summary>
    Protected Friend Sub CheckControlExistence(ByVal Name As String)
        If mControls.ContainsKey(Name.ToUpper) Then
            Throw New InvalidOperationException("Control """ & Name & """ already exists.")
        End If
    End Sub

    ''' <summary>
    ''' Adds a DevExpress tab control to container, or to the root when container is Nothing. Its
    ''' pages are added with AddTabedGroup.
    ''' </summary>
    Public Function AddTabControl(ByVal container As LayoutGroup) As DevExpress.Xpf.Core.DXTabControl
        Dim tabControl As New DevExpress.Xpf.Core.DXTabControl
        If container Is Nothing Then
            Me.LayoutControl.Children.Add(tabControl)
        Else
            container.Children.Add(tabControl)
        End If
        Return tabControl
    End Function

    ''' <summary>
    ''' Adds a tab page with the header text and returns a new LayoutControl as its content, to be
    ''' used as the container for that page's controls. The header template "TabHeaderDialog" must
    ''' exist as a component resource of DialogWindow, otherwise FindResource throws.
    ''' </summary>
    Public Function AddTabedGroup(ByVal tc As DevExpress.Xpf.Core.DXTabControl, ByVal header As String) As DevExpress.Xpf.LayoutControl.LayoutGroup
        Dim tabItem As New DevExpress.Xpf.Core.DXTabItem()
        tc.Items.Add(tabItem)
        tabItem.Header = header
        tabItem.HeaderTemplate = CType(FindResource(New ComponentResourceKey(GetType(DialogWindow), "TabHeaderDialog")), DataTemplate)
        ' Enter on a tab header moves focus into the page; see OnKeyDownEnterMoveNextTabItem.
        AddHandler tabItem.PreviewKeyDown, New KeyEventHandler(AddressOf OnKeyDownEnterMoveNextTabItem)
        Dim lc As LayoutControl = New LayoutControl
        ' The −15 margin on every side cancels padding around the page, so the controls line up
        ' with the tab edges.
        lc.Margin = New Thickness(-15.0, -15.0, -15.0, -15.0)
        lc.Orientation = Orientation.Vertical

        tabItem.Content = lc

        Return lc
    End Function

    ''' <summary>
    ''' Keeps the destination group at least as wide as the source's actual width, which lines up
    ''' two groups.
    ''' </summary>
    Public Sub BindWidth(ByVal lgDestinition As LayoutGroup, ByVal lgSource As LayoutGroup)
        Dim myBinding As New Binding("ActualWidth")
        Dim myBindingExpression As BindingExpression
        myBinding.Source = lgSource
        myBindingExpression = lgDestinition.SetBinding(LayoutGroup.MinWidthProperty, myBinding)
    End Sub

    ''' <summary>
    ''' Keeps the destination group at least as tall as the source's actual height.
    ''' </summary>
    Public Sub BindHeight(ByVal lgDestinition As LayoutGroup, ByVal lgSource As LayoutGroup)
        Dim myBinding As New Binding("ActualHeight")
        Dim myBindingExpression As BindingExpression
        myBinding.Source = lgSource
        myBindingExpression = lgDestinition.SetBinding(LayoutGroup.MinHeightProperty, myBinding)
    End Sub

    ''' <summary>
    ''' A plain Enter pressed while focus is on the tab item, but not inside its page content, moves
    ''' focus to the next element and marks the key handled. Enter inside the page is left to the
    ''' controls.
    ''' </summary>
    Public Sub OnKeyDownEnterMoveNextTabItem(ByVal sender As Object, ByVal e As KeyEventArgs)
        If e.Key = Key.Enter AndAlso Keyboard.Modifiers = ModifierKeys.None Then
            Dim tci As DXTabItem = CType(sender, DXTabItem)
            If Not CType(tci.Content, LayoutGroup).IsKeyboardFocusWithin Then
                tci.MoveFocus(New TraversalRequest(FocusNavigationDirection.Next))
                e.Handled = True
            End If
        End If


    End Sub


    ''' <summary>
    ''' Reads or writes a registered control's value by name, with a type-specific property: Code,
    ''' SelectedString, IsChecked, EditValue, Value, SelectedIndex or Text. The first TypeOf test
    ''' that matches wins, so the order of the tests decides which property is used. Reading an
    ''' unknown name gives Nothing; writing one throws.
    ''' </summary>
    Default Public Property Value(ByVal name As String) As Object
        Get
            If (mControls.ContainsKey(name.ToUpper)) Then
                Dim xControl As Control = mControls.Item(name.ToUpper)
                If TypeOf xControl Is DropDownControl Then
                    Return CType(xControl, DropDownControl).Code
                ElseIf TypeOf xControl Is MultiSelectDropDownControl Then
                    Return CType(xControl, MultiSelectDropDownControl).SelectedString
                ElseIf TypeOf xControl Is CheckEditExt Then
                    Return CType(xControl, CheckEditExt).IsChecked
                ElseIf TypeOf xControl Is RadioButtonExt Then
                    Return CType(xControl, RadioButtonExt).IsChecked
                ElseIf TypeOf xControl Is DateEditControl Then
                    Return CType(xControl, DateEditControl).EditValue
                ElseIf TypeOf xControl Is TimeEditControl Then
                    Return CType(xControl, TimeEditControl).EditValue
                ElseIf TypeOf xControl Is PopupCalcEditExt Then
                    Return CType(xControl, PopupCalcEditExt).Value
                ElseIf TypeOf xControl Is PasswordBoxEditExt Then
                    Return CType(xControl, PasswordBoxEditExt).Text
                ElseIf TypeOf xControl Is ButtonEditExt Then
                    Return CType(xControl, ButtonEditExt).Text
                ElseIf TypeOf xControl Is TextEditExt Then
                    Return CType(xControl, TextEditExt).Text
                ElseIf TypeOf xControl Is SpinEditExt Then
                    Return CType(xControl, SpinEditExt).Value
                ElseIf TypeOf xControl Is ComboBoxExt Then
                    Return CType(xControl, ComboBoxExt).SelectedIndex
                ElseIf TypeOf xControl Is DropDownCommentControl Then
                    Return CType(xControl, DropDownCommentControl).Text
                ElseIf TypeOf xControl Is MonthYearControl Then
                    Return CType(xControl, MonthYearControl).EditValue
                ElseIf TypeOf xControl Is ComboBoxEditExt Then
                    Return CType(xControl, ComboBoxEditExt).Text
                ElseIf TypeOf xControl Is DocumentGridControl Then
                    ' A grid returns the control itself, and the setter has no grid branch, so
                    ' assigning to a grid name does nothing.
                    Return CType(xControl, DocumentGridControl)
                End If
            End If
            Return Nothing
        End Get
        Set(ByVal value As Object)
            ' The setter uses DirectCast, so the runtime type must match exactly. A
            ' PopupCalcEditExt needs a Decimal, so a boxed Integer throws InvalidCastException. A
            ' ComboBoxExt needs an Integer index.
            If (mControls.ContainsKey(name.ToUpper)) Then
                Dim xControl As Control = mControls.Item(name.ToUpper)
                If TypeOf xControl Is DropDownControl Then
                    CType(xControl, DropDownControl).Code = DirectCast(value, String)
                ElseIf TypeOf xControl Is MultiSelectDropDownControl Then
                    CType(xControl, MultiSelectDropDownControl).SelectedString = DirectCast(value, String)
                ElseIf TypeOf xControl Is CheckEditExt Then
                    CType(xControl, CheckEditExt).IsChecked = DirectCast(value, Boolean)
                ElseIf TypeOf xControl Is RadioButtonExt Then
                    CType(xControl, RadioButtonExt).IsChecked = DirectCast(value, Boolean)
                ElseIf TypeOf xControl Is DateEditControl Then
                    ' Date controls take a Date? value. Time controls, in contrast, take their
                    ' EditValue as a String.
                    CType(xControl, DateEditControl).EditValue = DirectCast(value, Date?)
                ElseIf TypeOf xControl Is TimeEditControl Then
                    CType(xControl, TimeEditControl).EditValue = DirectCast(value, String)
                ElseIf TypeOf xControl Is PopupCalcEditExt Then
                    CType(xControl, PopupCalcEditExt).Value = DirectCast(value, Decimal)
                ElseIf TypeOf xControl Is PasswordBoxEditExt Then
                    CType(xControl, PasswordBoxEditExt).Text = DirectCast(value, String)
                ElseIf TypeOf xControl Is ButtonEditExt Then
                    CType(xControl, ButtonEditExt).Text = DirectCast(value, String)
                ElseIf TypeOf xControl Is TextEditExt Then
                    CType(xControl, TextEditExt).Text = DirectCast(value, String)
                ElseIf TypeOf xControl Is SpinEditExt Then
                    CType(xControl, SpinEditExt).Value = DirectCast(value, Decimal)
                ElseIf TypeOf xControl Is ComboBoxExt Then
                    CType(xControl, ComboBoxExt).SelectedIndex = DirectCast(value, Integer)
                ElseIf TypeOf xControl Is DropDownCommentControl Then
                    CType(xControl, DropDownCommentControl).Text = DirectCast(value, String)
                ElseIf TypeOf xControl Is ComboBoxEditExt Then
                    CType(xControl, ComboBoxEditExt).Text = DirectCast(value, String)
                ElseIf TypeOf xControl Is MonthYearControl Then
                    CType(xControl, MonthYearControl).EditValue = DirectCast(value, Date?)
                End If
            Else
                ' Unlike the getter, writing to an unregistered name raises an error.
                Throw New InvalidOperationException("Control """ & name & """ absent.")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Value of a date or time control.
    ''' </summary>
    Public Property dt(ByVal name As String) As Object
        Get
            ' Delegates to Value in both directions, so the same type rules and the same
            ' unknown-name behaviour apply.
            Return Value(name)
        End Get
        Set(ByVal value As Object)
            Me.Value(name) = value
        End Set
    End Property

    ''' <summary>
    ''' The control registered under the name, late bound; Nothing for an unknown name.
    ''' </summary>
    Public ReadOnly Property dxi(ByVal name As String) As Object
        Get
            Dim xControl As Control = Nothing
            ' TryGetValue leaves xControl as Nothing when the uppercase name is missing.
            mControls.TryGetValue(name.ToUpper, xControl)
            Return xControl
        End Get
    End Property

    Public Function GetDateValue(ByVal name As String) As Date?
        ' Converts Value to Date?, which gives Nothing for an unknown name.
        Return CType(Value(name), Date?)
    End Function

    Public Function GetStringValue(ByVal name As String) As String
        ' Converts Value with CStr, so it is meant for controls whose Value is text.
        Return CStr(Value(name))
    End Function

    ''' <summary>
    ''' A control with no value gives 0.
    ''' </summary>
    Public Function GetdecValue(ByVal name As String) As Decimal
        Dim v As Object = Value(name)
        ' Only a missing value becomes 0. Any other value is converted with CDec.
        Return If(v Is Nothing, 0D, CDec(v))
    End Function

    ''' <summary>
    ''' OK and Next both run OnValidationWindow. Errors it throws, such as the empty-required-grid
    ''' exception, are passed to the host's ErrorHandler instead of escaping the click.
    ''' </summary>
    Private Sub OkButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles OkButton.Click

        Try
            OnValidationWindow(True)
        Catch ex As Exception
            Settings.HostingEnvironment().ErrorHandler(ex)
        End Try


    End Sub

    Private Sub NextButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles NextButton.Click
        Try
            ' False tells OnValidationWindow to raise NextPressed on success instead of closing.
            OnValidationWindow(False)
        Catch ex As Exception
            Settings.HostingEnvironment().ErrorHandler(ex)
        End Try
    End Sub

    Private Sub StoreValuesButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles StoreValuesButton.Click
        StoreValuesButtonClick()
    End Sub

    Private Sub ClearValuesButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ClearValuesButton.Click
        ClearValuesButtonClick()
    End Sub

    ''' <summary>
    ''' Saves only the toggle's new state for this user and dialog. The values argument is Nothing,
    ''' and the current values are sent on the next successful validation by StoreValues.
    ''' </summary>
    Private Sub StoreValuesButtonClick()
        Try
            Settings.CheckConnectionState()
            Settings.HostingEnvironment().BOS().CSBase().StoreDialogValues(CInt(Settings.HostingEnvironment().BOS().UserId), Me.Name, StoreValuesButton.IsChecked.Value, Nothing)
        Catch ex As Exception
            Settings.HostingEnvironment().ErrorHandler(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Writes the saved defaults from mCleanValues back into every storable control, then gives
    ''' OnLoadValues the same dictionary so subclasses can reset their own entries.
    ''' </summary>
    Private Sub ClearValuesButtonClick()
        Try
            For Each s As String In mStoreValueNames
                MoveValue(mControls(s), mCleanValues, False)
            Next
            OnLoadValues(mCleanValues)
        Catch ex As Exception
            Settings.HostingEnvironment().ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shared last step of the Add… methods. The first control registered becomes the first-focus
    ''' control unless one was set before. The control is keyed by its Name in both dictionaries,
    ''' and a storable control is also listed for value storage.
    ''' </summary>
    Protected Sub AddInCollections(ByVal xControl As Control, ByVal li As LayoutItem, ByVal storeValue As Boolean)
        If SetFocusOnActivation Is Nothing Then
            SetFocusOnActivation = xControl
        End If

        ' Dictionary.Add throws on a repeated name, which is a second guard behind
        ' CheckControlExistence.
        mControls.Add(xControl.Name, xControl)
        mLayoutItems.Add(xControl.Name, li)
        If storeValue Then
            mStoreValueNames.Add(xControl.Name)
        End If

    End Sub

    ''' <summary>
    ''' Validates every registered control in the dictionary's enumeration order. The first one that
    ''' fails its DoValidate gets focus and stops the process, without raising WindowValidation.
    ''' Once all pass, the custom validation decides whether to save values and settings and then
    ''' close (OK) or raise NextPressed (Next).
    ''' </summary>
    Protected Sub OnValidationWindow(ByVal OKPressed As Boolean)
        For Each c As Control In mControls.Values
            If TypeOf c Is DropDownControl Then
                Dim dd As DropDownControl = CType(c, DropDownControl)
                If dd.DoValidate Then
                    Continue For
                Else
                    SetFocus(dd)
                End If
                ' The Exit Sub is reached only when validation failed, because Continue For skips
                ' it on success. Types that have no branch, such as radio buttons and ComboBoxExt,
                ' are not validated here.
                Exit Sub
            ElseIf TypeOf c Is DateEditControl Then
                Dim d As DateEditControl = CType(c, DateEditControl)
                If d.DoValidate Then
                    Continue For
                Else
                    SetFocus(d)
                End If
                Exit Sub
            ElseIf TypeOf c Is TimeEditControl Then
                Dim d As TimeEditControl = CType(c, TimeEditControl)
                If d.DoValidate Then
                    Continue For
                Else
                    SetFocus(d)
                End If
                Exit Sub
            ElseIf TypeOf c Is PopupCalcEditExt Then
                Dim d As PopupCalcEditExt = CType(c, PopupCalcEditExt)
                If d.DoValidate Then
                    Continue For
                Else
                    SetFocus(d)
                End If
                Exit Sub
            ElseIf TypeOf c Is CheckEditExt Then
                Dim d As CheckEditExt = CType(c, CheckEditExt)
                If d.DoValidate Then
                    Continue For
                Else
                    SetFocus(d)
                End If
                Exit Sub
            ElseIf TypeOf c Is MultiSelectDropDownControl Then
                Dim d As MultiSelectDropDownControl = CType(c, MultiSelectDropDownControl)
                If d.DoValidate Then
                    Continue For
                Else
                    SetFocus(d)
                End If
                Exit Sub
            ElseIf TypeOf c Is PasswordBoxEditExt Then
                Dim d As PasswordBoxEditExt = CType(c, PasswordBoxEditExt)
                If d.DoValidate Then
                    Continue For
                Else
                    SetFocus(d)
                End If
                Exit Sub
            ElseIf TypeOf c Is ButtonEditExt Then
                Dim d As ButtonEditExt = CType(c, ButtonEditExt)
                If d.DoValidate Then
                    Continue For
                Else
                    SetFocus(d)
                End If
                Exit Sub
            ElseIf TypeOf c Is TextEditExt Then
                Dim d As TextEditExt = CType(c, TextEditExt)
                If d.DoValidate Then
                    Continue For
                Else
                    SetFocus(d)
                End If
                Exit Sub
            ElseIf TypeOf c Is SpinEditExt Then
                Dim d As SpinEditExt = CType(c, SpinEditExt)
                If d.DoValidate Then
                    Continue For
                Else
                    SetFocus(d)
                End If
                Exit Sub
            ElseIf TypeOf c Is DropDownCommentControl Then
                Dim dc As DropDownCommentControl = CType(c, DropDownCommentControl)
                If dc.DoValidate Then
                    Continue For
                Else
                    SetFocus(dc)
                End If
                Exit Sub
            ElseIf TypeOf c Is ComboBoxEditExt Then
                Dim d As ComboBoxEditExt = CType(c, ComboBoxEditExt)
                If d.DoValidate Then
                    Continue For
                Else
                    SetFocus(d)
                End If
                Exit Sub

            ElseIf TypeOf c Is MonthYearControl Then
                Dim d As MonthYearControl = CType(c, MonthYearControl)
                If d.DoValidate Then
                    Continue For
                Else
                    SetFocus(d)
                End If
                Exit Sub

            ElseIf TypeOf c Is DocumentGridControl Then
                ' Pending cell edits are committed first, so the row count and validation state
                ' below include what was just typed.
                Dim docGrid As DocumentGridControl = CType(c, DocumentGridControl)
                docGrid.View.CommitEditing()
                ' A required grid with no visible rows is focused and reported by throwing, and
                ' the click or key handler passes the exception to ErrorHandler. A grid that only
                ' has a validation error is focused without a message.
                If docGrid.IsRequired AndAlso docGrid.Grid.VisibleRowCount = 0 Then
                    SetFocus(docGrid)
                    Throw New ASException(String.Format(QuataVik.Core.Resources.NamedListIsEpmty, docGrid.Caption))
                ElseIf docGrid.HasValidationError Then
                    SetFocus(docGrid)
                    Exit Sub
                End If
            End If
        Next


        ' Reached only when every control passed. A subclass override or a WindowValidation
        ' handler now fills in args.
        Dim args As New DialogWindowValidationArgs
        CustomWindowValidation(args)

        ' Values and settings are saved before the window closes or Next is raised. StoreValues
        ' and StoreSettings catch their own errors, so a storage failure does not stop the dialog
        ' from closing.
        If args.isValid Then
            StoreValues()
            StoreSettings()

            If OKPressed Then
                ' Setting DialogResult closes a window shown with ShowDialog.
                Me.DialogResult = True
            Else
                ' The window stays open after Next. Handlers typically save the entry and reset
                ' the controls.
                RaiseEvent NextPressed(Me)
            End If
        Else
            ' In VB a Nothing string compares equal to "", so a missing message shows no box
            ' either way.
            If args.ErrorContent <> "" Then
                MessageBox.Show(args.ErrorContent, QuataVik.Core.Resources.ErrorWord, MessageBoxButton.OK, MessageBoxImage.Error)
            End If

            If args.SetFocusWhenInvalidSave IsNot Nothing Then
                SetFocus(args.SetFocusWhenInvalidSave)
            End If
        End If


    End Sub

    ''' <summary>
    ''' The default raises WindowValidation. An override that does not call MyBase stops that event
    ''' from being raised.
    ''' </summary>
    Protected Overridable Sub CustomWindowValidation(ByVal eventArg As DialogWindowValidationArgs)
        RaiseEvent WindowValidation(Me, eventArg)
    End Sub

    ''' <summary>
    ''' Runs from Loaded and only when the store-values toggle exists. It loads this user's saved
    ''' values for the dialog, records each storable control's current value in mCleanValues as its
    ''' default, and then applies the saved values. The toggle is checked exactly when saved values
    ''' exist.
    ''' </summary>
    Protected Sub LoadValues()
        If AllowStoreValues Then
            Dim storage As Dictionary(Of String, String) = Settings.HostingEnvironment().BOS().CSBase().LoadDialogValues(CInt(Settings.HostingEnvironment().BOS().UserId), Me.Name)
            StoreValuesButton.IsChecked = storage IsNot Nothing
            ' Subclasses can add their own default entries to mCleanValues before the control
            ' defaults are recorded.
            OnStoreValues(mCleanValues)
            For i As Integer = 0 To mStoreValueNames.Count - 1
                Dim s As String = mStoreValueNames(i)
                ' The default is captured before the saved value overwrites it, so the Clear
                ' button can later bring the control back to it.
                MoveValue(mControls(s), mCleanValues, True)
                If storage IsNot Nothing Then MoveValue(mControls(s), storage, False)
            Next
            ' OnLoadValues is called only when saved values exist, so subclasses can restore the
            ' custom entries they added in OnStoreValues.
            If storage IsNot Nothing Then OnLoadValues(storage)

        End If
    End Sub

    ''' <summary>
    ''' After a successful validation, builds a fresh name-to-string dictionary from every storable
    ''' control and lets OnStoreValues add custom entries. It then sends the dictionary with the
    ''' toggle state to StoreDialogValues. Errors go to ErrorHandler and do not block closing.
    ''' </summary>
    Private Sub StoreValues()
        If AllowStoreValues Then
            Dim storage As Dictionary(Of String, String) = New Dictionary(Of String, String)
            For Each s As String In mStoreValueNames
                MoveValue(mControls(s), storage, True)
            Next
            ' Subclasses add extra entries here, usually with StoreValue, under names that do not
            ' clash with control names.
            OnStoreValues(storage)
            Try
                Settings.CheckConnectionState()
                Settings.HostingEnvironment().BOS().CSBase().StoreDialogValues(CInt(Settings.HostingEnvironment().BOS().UserId), Me.Name, StoreValuesButton.IsChecked.Value, storage)
            Catch ex As Exception
                Settings.HostingEnvironment().ErrorHandler(ex)
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Converts one control's value to or from its string form in storage. When direction is True,
    ''' the value is written under the control's name and replaces any existing entry. When
    ''' direction is False, the string is applied to the control, but only if the name is present.
    ''' Control types with no branch store an empty string and ignore loading.
    ''' </summary>
    Protected Sub MoveValue(ByVal xControl As Control, ByVal storage As Dictionary(Of String, String), ByVal direction As Boolean)
        Dim value As String = ""
        If direction Then
            If TypeOf xControl Is DropDownControl Then
                value = CType(xControl, DropDownControl).Code
            ElseIf TypeOf xControl Is MultiSelectDropDownControl Then
                value = CType(xControl, MultiSelectDropDownControl).SelectedString
            ElseIf TypeOf xControl Is CheckEditExt Then
                ' Check editors and radio buttons are stored as "1" or "0". A three-state editor's
                ' Nothing becomes "0".
                value = If(CType(xControl, CheckEditExt).IsChecked.GetValueOrDefault() = True, "1", "0")
            ElseIf TypeOf xControl Is RadioButtonExt Then
                value = If(CType(xControl, RadioButtonExt).IsChecked.GetValueOrDefault() = True, "1", "0")
            ElseIf TypeOf xControl Is DateEditControl Then
                Dim t As Nullable(Of Date) = CType(xControl, DateEditControl).EditValue
                If t IsNot Nothing Then
                    ' Dates go through FormatYYYYMMDD and come back through YYYYMMDDToDate below.
                    ' An empty date is stored as "" and restored as Nothing.
                    value = t.Value.FormatYYYYMMDD()
                Else
                    value = ""
                End If

            ElseIf TypeOf xControl Is PopupCalcEditExt Then
                ' Numbers are written with Decimal.ToString and read back with Decimal.TryParse,
                ' both in the current culture, so "12.5" written under one culture is parsed under
                ' the same rules.
                value = CType(xControl, PopupCalcEditExt).Value.ToString
            ElseIf TypeOf xControl Is TimeEditControl Then
                value = Convert.ToString(CType(xControl, TimeEditControl).EditValue)
            ElseIf TypeOf xControl Is ButtonEditExt Then
                value = CType(xControl, ButtonEditExt).Text
            ElseIf TypeOf xControl Is TextEditExt Then
                value = CType(xControl, TextEditExt).Text
            ElseIf TypeOf xControl Is SpinEditExt Then
                value = CType(xControl, SpinEditExt).Value.ToString
            ElseIf TypeOf xControl Is ComboBoxExt Then
                ' The combo box keeps its selected index, for example "2" for the first pie icon
                ' in AddDiagramKind.
                value = CType(xControl, ComboBoxExt).SelectedIndex.ToString
            ElseIf TypeOf xControl Is DropDownCommentControl Then
                value = CType(xControl, DropDownCommentControl).Text
            ElseIf TypeOf xControl Is ComboBoxEditExt Then
                value = CType(xControl, ComboBoxEditExt).Text
            ElseIf TypeOf xControl Is MonthYearControl Then
                Dim t As Nullable(Of Date) = DirectCast(CType(xControl, MonthYearControl).EditValue, Date?)
                If t IsNot Nothing Then
                    value = t.Value.FormatYYYYMMDD()
                Else
                    value = ""
                End If
            End If
            ' Entries that already exist are overwritten, so LoadValues can refresh mCleanValues
            ' on a later call without a duplicate-key error.
            If storage.ContainsKey(xControl.Name) Then
                storage(xControl.Name) = value
            Else
                storage.Add(xControl.Name, value)
            End If
        Else
            ' A name that is missing from storage leaves the control untouched, so values saved
            ' before a control was added do no harm.
            If storage.ContainsKey(xControl.Name) Then
                value = storage(xControl.Name)
                If TypeOf xControl Is DropDownControl Then
                    CType(xControl, DropDownControl).Code = value
                ElseIf TypeOf xControl Is MultiSelectDropDownControl Then
                    CType(xControl, MultiSelectDropDownControl).SelectedString = value
                ElseIf TypeOf xControl Is CheckEditExt Then
                    ' Only the exact string "1" checks the control. "0", "" or any other text
                    ' unchecks it.
                    CType(xControl, CheckEditExt).IsChecked = value = "1"
                ElseIf TypeOf xControl Is RadioButtonExt Then
                    CType(xControl, RadioButtonExt).IsChecked = value = "1"
                ElseIf TypeOf xControl Is DateEditControl Then
                    If String.IsNullOrWhiteSpace(value) Then
                        CType(xControl, DateEditControl).EditValue = Nothing
                    Else
                        ' A blank string clears the date. Any other text goes through
                        ' YYYYMMDDToDate.
                        CType(xControl, DateEditControl).EditValue = value.YYYYMMDDToDate
                    End If
                ElseIf TypeOf xControl Is PopupCalcEditExt Then
                    Dim decValue As Decimal
                    ' Unparseable text leaves the current number in place instead of throwing. The
                    ' same applies to spin editors and to the combo-box index below.
                    If Decimal.TryParse(value, decValue) Then
                        CType(xControl, PopupCalcEditExt).Value = decValue
                    End If
                ElseIf TypeOf xControl Is ButtonEditExt Then
                    CType(xControl, ButtonEditExt).Text = value
                ElseIf TypeOf xControl Is TextEditExt Then
                    CType(xControl, TextEditExt).Text = value
                ElseIf TypeOf xControl Is TimeEditControl Then
                    CType(xControl, TimeEditControl).EditValue = value
                ElseIf TypeOf xControl Is SpinEditExt Then
                    Dim decValue As Decimal
                    If Decimal.TryParse(value, decValue) Then
                        CType(xControl, SpinEditExt).Value = decValue
                    End If
                ElseIf TypeOf xControl Is ComboBoxExt Then
                    Dim intValue As Integer
                    If Integer.TryParse(value, intValue) Then
                        CType(xControl, ComboBoxExt).SelectedIndex = intValue
                    End If

                ElseIf TypeOf xControl Is DropDownCommentControl Then
                    CType(xControl, DropDownCommentControl).Text = value
                ElseIf TypeOf xControl Is ComboBoxEditExt Then
                    CType(xControl, ComboBoxEditExt).Text = value
                ElseIf TypeOf xControl Is MonthYearControl Then
                    If String.IsNullOrWhiteSpace(value) Then
                        CType(xControl, MonthYearControl).EditValue = Nothing
                    Else
                        CType(xControl, MonthYearControl).EditValue = value.YYYYMMDDToDate
                    End If
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Empty hook. LoadValues calls it with the saved values, and ClearValuesButtonClick with the
    ''' defaults, after the controls have been updated.
    ''' </summary>
    Public Overridable Sub OnLoadValues(ByVal storage As Dictionary(Of String, String))
    End Sub

    ''' <summary>
    ''' Empty hook. Subclasses add their own string entries to the dictionary: the defaults from
    ''' LoadValues, or the values about to be saved from StoreValues.
    ''' </summary>
    Public Overridable Sub OnStoreValues(ByVal storage As Dictionary(Of String, String))
    End Sub

    ''' <summary>
    ''' Helper for OnStoreValues overrides that stores an extra value under Name, replacing any
    ''' existing entry. A String is kept as it is, and True or False become "1" or "0", matching
    ''' MoveValue. Any other type, and Nothing, is stored as "".
    ''' </summary>
    Protected Sub StoreValue(ByVal storage As Dictionary(Of String, String), ByVal Name As String, ByVal value As Object)
        Dim strValue As String = ""
        If TypeOf value Is String Then
            If value IsNot Nothing Then strValue = CStr(value)
        ElseIf TypeOf value Is Boolean Then
            strValue = If(CBool(value) = True, "1", "0")
        End If
        If storage.ContainsKey(Name) Then
            storage(Name) = strValue
        Else
            storage.Add(Name, strValue)
        End If
    End Sub

    ''' <summary>
    ''' On the first activation only, focuses SetFocusOnActivation, raises WindowActivated, and
    ''' clears the flag. Every branch ends in SetFocus with SelectAll left at True.
    ''' </summary>
    Private Sub DialogWindow_Activated(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Activated
        If FirstActivation Then
            ' When no control was registered and none was assigned, nothing is focused, but
            ' WindowActivated is still raised.
            If Me.SetFocusOnActivation IsNot Nothing Then
                If TypeOf Me.SetFocusOnActivation Is DropDownControl Then
                    Dim dd As DropDownControl = CType(Me.SetFocusOnActivation, DropDownControl)
                    SetFocus(dd)
                ElseIf TypeOf Me.SetFocusOnActivation Is DateEditControl Then
                    Dim d As DateEditControl = CType(Me.SetFocusOnActivation, DateEditControl)
                    SetFocus(d)
                ElseIf TypeOf Me.SetFocusOnActivation Is TimeEditControl Then
                    Dim d As TimeEditControl = CType(Me.SetFocusOnActivation, TimeEditControl)
                    SetFocus(d)
                ElseIf TypeOf Me.SetFocusOnActivation Is PopupCalcEditExt Then
                    Dim d As PopupCalcEditExt = CType(Me.SetFocusOnActivation, PopupCalcEditExt)
                    SetFocus(d)
                ElseIf TypeOf Me.SetFocusOnActivation Is SpinEditExt Then
                    Dim d As SpinEditExt = CType(Me.SetFocusOnActivation, SpinEditExt)
                    SetFocus(d)

                ElseIf TypeOf Me.SetFocusOnActivation Is CheckEditExt Then
                    Dim d As CheckEditExt = CType(Me.SetFocusOnActivation, CheckEditExt)
                    SetFocus(d)
                ElseIf TypeOf Me.SetFocusOnActivation Is RadioButtonExt Then
                    Dim d As RadioButtonExt = CType(Me.SetFocusOnActivation, RadioButtonExt)
                    SetFocus(d)
                ElseIf TypeOf Me.SetFocusOnActivation Is MultiSelectDropDownControl Then
                    Dim d As MultiSelectDropDownControl = CType(Me.SetFocusOnActivation, MultiSelectDropDownControl)
                    SetFocus(d)
                ElseIf TypeOf Me.SetFocusOnActivation Is PasswordBoxEditExt Then
                    Dim d As PasswordBoxEditExt = CType(Me.SetFocusOnActivation, PasswordBoxEditExt)
                    SetFocus(d)
                ElseIf TypeOf Me.SetFocusOnActivation Is ButtonEditExt Then
                    Dim d As ButtonEditExt = CType(Me.SetFocusOnActivation, ButtonEditExt)
                    SetFocus(d)
                ElseIf TypeOf Me.SetFocusOnActivation Is TextEditExt Then
                    Dim d As TextEditExt = CType(Me.SetFocusOnActivation, TextEditExt)
                    SetFocus(d)
                ElseIf TypeOf Me.SetFocusOnActivation Is DropDownCommentControl Then
                    Dim d As DropDownCommentControl = CType(Me.SetFocusOnActivation, DropDownCommentControl)
                    SetFocus(d)
                ElseIf TypeOf Me.SetFocusOnActivation Is ComboBoxEditExt Then
                    Dim d As ComboBoxEditExt = CType(Me.SetFocusOnActivation, ComboBoxEditExt)
                    SetFocus(d)

                ElseIf TypeOf Me.SetFocusOnActivation Is MonthYearControl Then
                    Dim d As MonthYearControl = CType(Me.SetFocusOnActivation, MonthYearControl)
                    SetFocus(d)

                Else
                    SetFocus(Me.SetFocusOnActivation)
                End If
            End If
            RaiseEvent WindowActivated(Me)
            FirstActivation = False
        End If
    End Sub

    ''' <summary>
    ''' Focuses a control, first switching to the tab that contains it. Composite drop-downs focus
    ''' their inner code editor, and date controls focus their inner control. SelectAll, True by
    ''' default, selects the existing text so that typing replaces it. Check editors and radio
    ''' buttons only take focus.
    ''' </summary>
    Protected Sub SetFocus(ByVal FocusableControl As Control, Optional ByVal SelectAll As Boolean = True)
        If FocusableControl IsNot Nothing Then
            ' The tab must be switched first, because a control on a hidden tab page cannot take
            ' keyboard focus.
            FocusingParentTab(FocusableControl)

            If TypeOf FocusableControl Is DropDownControl Then
                Dim dd As DropDownControl = CType(FocusableControl, DropDownControl)
                dd.InnerCodeEdit.Focus()
                If SelectAll Then
                    dd.InnerCodeEdit.SelectAll()
                End If
            ElseIf TypeOf FocusableControl Is DateEditControl Then
                Dim d As DateEditControl = CType(FocusableControl, DateEditControl)
                d.InnerControl.Focus()
                If SelectAll Then
                    d.SelectAll()
                End If
            ElseIf TypeOf FocusableControl Is TimeEditControl Then
                Dim d As TimeEditControl = CType(FocusableControl, TimeEditControl)
                d.Focus()
                If SelectAll Then
                    d.SelectAll()
                End If
            ElseIf TypeOf FocusableControl Is PopupCalcEditExt Then
                Dim d As PopupCalcEditExt = CType(FocusableControl, PopupCalcEditExt)
                d.Focus()
                If SelectAll Then
                    d.SelectAll()
                End If
            ElseIf TypeOf FocusableControl Is SpinEditExt Then
                Dim d As SpinEditExt = CType(FocusableControl, SpinEditExt)
                d.Focus()
                If SelectAll Then
                    d.SelectAll()
                End If

            ElseIf TypeOf FocusableControl Is CheckEditExt Then
                CType(FocusableControl, CheckEditExt).Focus()
            ElseIf TypeOf FocusableControl Is RadioButtonExt Then
                CType(FocusableControl, RadioButtonExt).Focus()
            ElseIf TypeOf FocusableControl Is MultiSelectDropDownControl Then
                Dim d As MultiSelectDropDownControl = CType(FocusableControl, MultiSelectDropDownControl)
                d.InnerCodeEdit.Focus()
                If SelectAll Then
                    d.InnerCodeEdit.SelectAll()
                End If
            ElseIf TypeOf FocusableControl Is PasswordBoxEditExt Then
                Dim d As PasswordBoxEditExt = CType(FocusableControl, PasswordBoxEditExt)
                d.Focus()
                If SelectAll Then
                    d.SelectAll()
                End If
            ElseIf TypeOf FocusableControl Is ButtonEditExt Then
                Dim d As ButtonEditExt = CType(FocusableControl, ButtonEditExt)
                d.Focus()
                If SelectAll Then
                    d.SelectAll()
                End If
            ElseIf TypeOf FocusableControl Is TextEditExt Then
                Dim d As TextEditExt = CType(FocusableControl, TextEditExt)
                d.Focus()
                If SelectAll Then
                    d.SelectAll()
                End If
            ElseIf TypeOf FocusableControl Is DropDownCommentControl Then
                Dim d As DropDownCommentControl = CType(FocusableControl, DropDownCommentControl)
                d.InnerCodeEdit.Focus()
                If SelectAll Then
                    d.InnerCodeEdit.SelectAll()
                End If

            ElseIf TypeOf FocusableControl Is ComboBoxEditExt Then
                Dim d As ComboBoxEditExt = CType(FocusableControl, ComboBoxEditExt)
                d.Focus()
                If SelectAll Then
                    d.SelectAll()
                End If

            ElseIf TypeOf FocusableControl Is MonthYearControl Then
                Dim d As MonthYearControl = CType(FocusableControl, MonthYearControl)
                d.Focus()
                If SelectAll Then
                    d.SelectAll()
                End If

            Else
                FocusableControl.Focus()
            End If
        End If
    End Sub

    ''' <summary>
    ''' When the control is not visible, walks up the logical tree to the root, keeping the last
    ''' DXTabItem it meets, which is the outermost one, and selects that tab in its owning tab
    ''' control. Inner nested tabs are not switched.
    ''' </summary>
    Protected Friend Sub FocusingParentTab(ByVal FocusableControl As Control)
        If FocusableControl.IsVisible = False Then
            Dim parent As DependencyObject = LogicalTreeHelper.GetParent(FocusableControl)
            Dim tabItem As DXTabItem = Nothing
            ' The loop does not stop at the first tab item, so later matches overwrite earlier
            ' ones.
            While parent IsNot Nothing
                If TypeOf parent Is DXTabItem Then
                    tabItem = CType(parent, DXTabItem)
                End If
                parent = LogicalTreeHelper.GetParent(parent)
            End While
            If tabItem IsNot Nothing Then
                CType(tabItem.Owner, DevExpress.Xpf.Core.DXTabControl).SelectedContainer = tabItem
            End If
        End If
    End Sub


    ''' <summary>
    ''' Keyboard shortcuts for the whole dialog, handled before the focused control sees them.
    ''' Ctrl+F4 closes, Ctrl+Enter confirms, Ctrl+S toggles remembering values, Ctrl+D restores the
    ''' defaults, and F1 opens help. Errors go to the host's ErrorHandler.
    ''' </summary>
    Private Sub DialogWindow_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown
        Try
            If e.Key = Key.F4 AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
                e.Handled = True
                Me.Close()
                Exit Sub
            ElseIf e.Key = Key.Enter AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
                e.Handled = True
                If Me.Mode = DialogWindowMode.ViewMode Then
                    Me.DialogResult = True
                Else
                    OnValidationWindow(Me.Mode <> DialogWindowMode.NewModeWithNext)
                End If
            ElseIf e.Key = Key.S AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
                ' Ctrl+S and Ctrl+D are handled only when the store-values toggle exists.
                ' Otherwise the keys pass on to the focused control.
                If AllowStoreValues Then
                    Me.StoreValuesButton.IsChecked = Not Me.StoreValuesButton.IsChecked
                    StoreValuesButtonClick()
                    e.Handled = True
                End If

            ElseIf e.Key = Key.D AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
                If AllowStoreValues Then
                    ClearValuesButtonClick()
                    e.Handled = True
                End If

            ElseIf e.Key = Key.F1 Then
                ' F1 is handled with any modifier keys, and HelpId is passed even when it was
                ' never set.
                e.Handled = True
                Settings.HostingEnvironment().ShowHelp(HelpId)
            End If

        Catch ex As Exception
            Settings.HostingEnvironment().ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Creates a labelled layout item in container, or in the root layout control, and aligns it
    ''' Left. Callers then set its Content and may override the alignment.
    ''' </summary>
    Protected Function AddLayoutItem(ByVal container As LayoutGroup, ByVal Caption As String) As LayoutItemWithRequired
        Dim li As New LayoutItemWithRequired
        li.Label = Caption
        If container Is Nothing Then
            Me.LayoutControl.Children.Add(li)
        Else
            container.Children.Add(li)
        End If
        ' The alignment is set after the item is added, and callers such as AddButton set it again
        ' afterwards, so their value wins.
        li.HorizontalAlignment = HorizontalAlignment.Left
        Return li
    End Function


    ''' <summary>
    ''' Handler for a grid's row status event. It shows the message in the bottom-left status text.
    ''' </summary>
    Private Sub WriteToStatusBarForCurrentRow(ByVal sender As Object, ByVal msg As String)
        txtStatus.Text = msg
    End Sub

    ''' <summary>
    ''' Replaces the status text, so an empty message clears it.
    ''' </summary>
    Public Sub WriteToStatusBar(msg As String)
        txtStatus.Text = msg
    End Sub

    ''' <summary>
    ''' Closes the dialog with False. Assigning DialogResult works only when the window was shown
    ''' with ShowDialog.
    ''' </summary>
    Private Sub OnGridEscapePressed(ByVal sender As Object, ByVal e As EventArgs)
        Me.DialogResult = False
    End Sub

    ''' <summary>
    ''' Alt+D handler registered for every DateEditControl. It finds the DialogWindow that holds the
    ''' sender and opens the menu of the first special-date button whose start or end date control
    ''' has the sender's name. Date controls in other windows, or with no matching button, are
    ''' ignored.
    ''' </summary>
    Private Shared Sub ShowSpecialDates(sender As Object, e As ExecutedRoutedEventArgs)
        Dim dateControl As DateEditControl = TryCast(sender, DateEditControl)
        If Not IsNothing(dateControl) Then
            Dim dialog As DialogWindow = TryCast(Window.GetWindow(dateControl), DialogWindow)
            If Not IsNothing(dialog) Then
                For Each ctrl As Control In dialog.mControls.Values
                    ' The type must be exactly SpecialDateButton, so a subclass of it would not
                    ' match.
                    If ctrl.GetType Is GetType(SpecialDateButton) Then
                        Dim specialDateButton As SpecialDateButton = CType(ctrl, SpecialDateButton)
                        ' Controls are matched by Name, not by reference, so the uppercase name
                        ' given to the date control is what counts.
                        If specialDateButton.DateControl.Name = dateControl.Name OrElse (Not IsNothing(specialDateButton.DatePeriodEndControl) AndAlso specialDateButton.DatePeriodEndControl.Name = dateControl.Name) Then
                            specialDateButton.ShowDatesMenu()
                            Exit Sub
                        End If
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' When RegistryKey is set, opens the dialog's subkey under the current user read-only and
    ''' passes it to the overridable RestoreSettings. A missing key does nothing, and any exception
    ''' is silently ignored.
    ''' </summary>
    Protected Sub RestoreSettings()
        If Not String.IsNullOrWhiteSpace(RegistryKey) Then
            Try
                ' The path is the application's key from SettingsHelper, then "\Dialog Windows\",
                ' then this dialog's RegistryKey.
                Dim rk As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(SettingsHelper.RegistryKey & "\Dialog Windows\" & RegistryKey, False)
                If rk IsNot Nothing Then
                    RestoreSettings(rk)
                    rk.Close()
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Empty hook. Overrides read their own values from the open key, which is closed again after
    ''' they return.
    ''' </summary>
    Protected Overridable Sub RestoreSettings(ByVal rk As Microsoft.Win32.RegistryKey)

    End Sub

    ''' <summary>
    ''' Runs after a successful validation. It creates or opens the same subkey with write access
    ''' and passes it to the overridable StoreSettings. Errors are ignored so that closing is never
    ''' blocked.
    ''' </summary>
    Protected Sub StoreSettings()
        If Not String.IsNullOrWhiteSpace(RegistryKey) Then
            Try
                ' CreateSubKey creates any missing keys along the path, so the first save works on
                ' a clean profile.
                Dim rk As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(SettingsHelper.RegistryKey & "\Dialog Windows\" & RegistryKey)
                If rk IsNot Nothing Then
                    StoreSettings(rk)
                    rk.Close()
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Empty hook. Overrides write their values into the key that RestoreSettings will read back
    ''' the next time the dialog loads.
    ''' </summary>
    Protected Overridable Sub StoreSettings(ByVal rk As Microsoft.Win32.RegistryKey)

    End Sub

End Class
