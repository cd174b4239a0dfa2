' Builds a document window's editing form at runtime. Each Add method creates an editor and wraps
' it with AddLayoutItem in a LayoutItemWithRequired, placed in the given group or in the root
' LayoutControl when no group is passed. It then records the editor through AddControl, which
' keeps the caption and layout item in the Controls list, chooses default focus targets and hooks
' EditValueChanged for BaseEdit editors. Most editors are also registered with TabValidationHelper
' and bound to their layout item through CommonEventHandlers. Buttons accumulate in mAddedButtons,
' and grids that support dialog mode accumulate in mAddedGridsWithSupportDialogMode. The last
' three methods close the window, or run InnerSave with a new StoreRequest and then close or
' reload it.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports QuataVik.Appl.Public
Imports QuataVik.Core.Appl.Public
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid
Imports QuataVik.Core.Platform

Partial Public MustInherit Class PODocumentWindow(Of T As PersistableObject)
    Inherits DevExpress.Xpf.Ribbon.DXRibbonWindow
    Implements IDocumentWindow, System.ComponentModel.INotifyPropertyChanged

#Region "Privati"

#End Region

#Region "IDocumentWindow"

#Region "Controlli INTERFACCIA"

    ''' <summary>
    ''' Creates a multi-line text editor. AddLayoutItem must run before AddControl, because
    ''' AddControl writes the caption into the layout item's Label. A stretched item gets no fixed
    ''' width, so it can fill its group. Any other alignment takes its width from the same length
    ''' that limits the input.
    ''' </summary>
    Public Function AddMemoControl(container As DevExpress.Xpf.LayoutControl.LayoutGroup, Caption As String, IsRequired As Boolean, length As Short, Optional HorizontalAlignment As HorizontalAlignment = HorizontalAlignment.Left) As MemoEditControl

        Dim MemoControl As New MemoEditControl
        Dim li As LayoutItemWithRequired = AddLayoutItem(container, MemoControl, HorizontalAlignment)

        AddControl(MemoControl, Caption, li)
        CommonEventHandlers.AddIsRequiredBinding(MemoControl, li)

        MemoControl.IsRequired = IsRequired
        ' The same length value both caps the typed characters and, at the width step below, sizes
        ' the box, so changing one changes the other.
        MemoControl.MaxLength = length
        MemoControl.Owner = Me
        MemoControl.DropDownCaption = Caption
        ' A minimum width of 32 keeps the editor from shrinking to nothing when the layout
        ' squeezes a stretched item.
        MemoControl.MinWidth = 32

        If HorizontalAlignment <> HorizontalAlignment.Stretch Then
            MemoControl.Width = SizeCalculator.WidthForString(length)
        End If
        ' The handler is attached only after the editor has been configured, so the setup
        ' assignments above do not reach ControlValueChanged through this subscription.
        AddHandler MemoControl.EditValueChanged, AddressOf ControlValueChanged
        TabValidationHelper.RegisterControl(MemoControl)
        Return MemoControl

    End Function

    ''' <summary>
    ''' Creates a date editor. Unlike the text editors, its width is always fixed by WidthForDate,
    ''' even when the item is stretched, so a stretched alignment affects only the layout item.
    ''' UseLongDate selects both the display form and the width.
    ''' </summary>
    Public Function AddDateControl(container As DevExpress.Xpf.LayoutControl.LayoutGroup, Caption As String, Optional IsRequired As Boolean = False, Optional UseLongDate As Boolean = False, Optional HorizontalAlignment As HorizontalAlignment = HorizontalAlignment.Left) As DateEditControl

        Dim DateControl As New DateEditControl
        Dim li As LayoutItemWithRequired = AddLayoutItem(container, DateControl, HorizontalAlignment)

        AddControl(DateControl, Caption, li)
        CommonEventHandlers.AddIsRequiredBinding(DateControl, li)

        DateControl.UseLongDate = UseLongDate
        DateControl.IsRequired = IsRequired
        ' in ogni caso così allineo le cose
        DateControl.Width = SizeCalculator.WidthForDate(UseLongDate)
        ' The wrapper's InnerControl, not the wrapper itself, is what the tab validation helper
        ' tracks for this editor.
        TabValidationHelper.RegisterControl(DateControl.InnerControl)
        AddHandler DateControl.EditValueChanged, AddressOf ControlValueChanged
        Return DateControl

    End Function

    ''' <summary>
    ''' Creates a time editor. Every parameter after the container is optional, so with the defaults
    ''' the layout item gets an empty label and no seconds field. WidthForTime(ShowSeconds) fixes
    ''' the width whatever the alignment.
    ''' </summary>
    Public Function AddTimeControl(container As DevExpress.Xpf.LayoutControl.LayoutGroup, Optional Caption As String = "", Optional IsRequired As Boolean = False, Optional ShowSeconds As Boolean = False, Optional HorizontalAlignment As HorizontalAlignment = HorizontalAlignment.Left) As TimeEditControl

        Dim TimeControl As New TimeEditControl
        Dim li As LayoutItemWithRequired = AddLayoutItem(container, TimeControl, HorizontalAlignment)

        AddControl(TimeControl, Caption, li)
        CommonEventHandlers.AddIsRequiredBinding(TimeControl, li)

        TimeControl.ShowSeconds = ShowSeconds
        TimeControl.IsRequired = IsRequired

        TimeControl.Width = SizeCalculator.WidthForTime(ShowSeconds)

        TabValidationHelper.RegisterControl(TimeControl)
        AddHandler TimeControl.EditValueChanged, AddressOf ControlValueChanged
        Return TimeControl

    End Function

    ''' <summary>
    ''' Creates the exchange-rate editor. It is the one editor here whose changes go to
    ''' ExchRateChanged rather than ControlValueChanged. No width is set, so the control's own
    ''' sizing applies.
    ''' </summary>
    Public Function AddExchangeRateControl(container As DevExpress.Xpf.LayoutControl.LayoutGroup, Caption As String, IsRequired As Boolean, Optional HorizontalAlignment As HorizontalAlignment = HorizontalAlignment.Left) As ExchangeRateControl

        Dim ExchRateControl As New ExchangeRateControl
        Dim li As LayoutItemWithRequired = AddLayoutItem(container, ExchRateControl, HorizontalAlignment)

        AddControl(ExchRateControl, Caption, li)
        CommonEventHandlers.AddIsRequiredBinding(ExchRateControl, li)

        ExchRateControl.IsRequired = IsRequired

        ' The control holds two separate inner editors, a base and a rate, and each is registered
        ' on its own so that both take part in tab validation.
        TabValidationHelper.RegisterControl(ExchRateControl.InnerBaseControl)
        TabValidationHelper.RegisterControl(ExchRateControl.InnerRateControl)

        AddHandler ExchRateControl.EditValueChanged, AddressOf ExchRateChanged

        Return ExchRateControl

    End Function

    ''' <summary>
    ''' Creates a numeric editor. UseCurrencyFormat picks the mask builder, and both builders
    ''' receive length and precision. With the defaults (length 16, precision 0, currency format),
    ''' the mask comes from GetCurrencyFormat(16, 0) and the width from WidthForNumber(16). The
    ''' width is applied whatever the alignment.
    ''' </summary>
    Public Function AddNumericControl(container As DevExpress.Xpf.LayoutControl.LayoutGroup, Caption As String, Optional IsRequired As Boolean = False, Optional length As Short = 16, Optional precision As Short = 0, Optional AllowNegativeNumbers As Boolean = False, Optional UseCurrencyFormat As Boolean = True, Optional HorizontalAlignment As HorizontalAlignment = HorizontalAlignment.Left) As PopupCalcEditExt Implements IDocumentWindow.AddNumericControl

        Dim NumericControl As New PopupCalcEditExt
        Dim li As LayoutItemWithRequired = AddLayoutItem(container, NumericControl, HorizontalAlignment)

        AddControl(NumericControl, Caption, li)
        CommonEventHandlers.AddIsRequiredBinding(NumericControl, li)

        NumericControl.IsRequired = IsRequired
        NumericControl.AllowNegativeNumbers = AllowNegativeNumbers

        ' The mask string comes only from DecimalExtension, and Precision is set to the same value
        ' passed to the mask builder, so the two cannot disagree.
        NumericControl.Mask = If(UseCurrencyFormat, DecimalExtension.GetCurrencyFormat(length, precision), DecimalExtension.GetNumberFormat(length, precision))
        NumericControl.Precision = precision
        NumericControl.Width = SizeCalculator.WidthForNumber(length)

        TabValidationHelper.RegisterControl(NumericControl)

        AddHandler NumericControl.EditValueChanged, AddressOf ControlValueChanged

        Return NumericControl

    End Function

    ''' <summary>
    ''' Creates a checkbox. It is bound through AddIsReadonlyBinding rather than the required
    ''' binding, has no IsRequired setting and is not registered with TabValidationHelper. Its
    ''' changes are observed through the three check-state events instead of ControlValueChanged.
    ''' </summary>
    Public Function AddBooleanControl(container As DevExpress.Xpf.LayoutControl.LayoutGroup, caption As String, Optional horizontalAlignment As HorizontalAlignment = HorizontalAlignment.Left, Optional isThreeState As Boolean = False) As CheckEditExt

        Dim CheckControl As New CheckEditExt
        Dim li As LayoutItemWithRequired = AddLayoutItem(container, CheckControl, horizontalAlignment)

        AddControl(CheckControl, caption, li)
        CommonEventHandlers.AddIsReadonlyBinding(CheckControl, li)

        ' Il check deve arrivare il Tab
        CheckControl.Focusable = True

        ' The box starts unchecked even in three-state mode, so the indeterminate state is reached
        ' only by later user or code action.
        CheckControl.IsChecked = False
        CheckControl.IsThreeState = isThreeState

        ' All three handlers are attached after IsChecked has been initialised, so that initial
        ' assignment does not reach CheckEditChanged. Listening to Indeterminate as well covers
        ' the third state when isThreeState is True.
        AddHandler CheckControl.Checked, AddressOf CheckEditChanged
        AddHandler CheckControl.Unchecked, AddressOf CheckEditChanged
        AddHandler CheckControl.Indeterminate, AddressOf CheckEditChanged

        Return CheckControl

    End Function

    ''' <summary>
    ''' Creates a code-lookup drop-down. Every parameter is optional, and a missing container puts
    ''' it in the root LayoutControl. Owner is set to this window, and browse completion and value
    ''' changes both go to shared drop-down handlers.
    ''' </summary>
    Public Function AddDropDownControl(Optional container As DevExpress.Xpf.LayoutControl.LayoutGroup = Nothing, Optional Caption As String = "", Optional IsRequired As Boolean = False,
                                       Optional idv As IDataView = Nothing, Optional AllowAdditionButtons As Boolean = False,
                                       Optional HorizontalAlignment As HorizontalAlignment = HorizontalAlignment.Left) As DropDownControl Implements IDocumentWindow.AddDropDownControl

        Dim DropDownControl As New DropDownControl
        Dim li As LayoutItemWithRequired = AddLayoutItem(container, DropDownControl, HorizontalAlignment)

        AddControl(DropDownControl, Caption, li)
        CommonEventHandlers.AddIsRequiredBinding(DropDownControl, li)

        DropDownControl.IsRequired = IsRequired
        DropDownControl.AllowAdditionButtons = AllowAdditionButtons
        DropDownControl.DataView = idv
        DropDownControl.Owner = Me

        ' The code is cleared before the handlers below are attached, so this reset does not raise
        ' DropDownValueChanged through them.
        DropDownControl.Code = ""
        TabValidationHelper.RegisterControl(DropDownControl.InnerCodeEdit)

        AddHandler DropDownControl.BrowseEnd, AddressOf DropDownBrowseEnd
        AddHandler DropDownControl.EditValueChanged, AddressOf DropDownValueChanged

        ' Only for a stretched item is the inner comment editor's maximum width lifted to
        ' infinity, letting the description part grow with the layout item. Other alignments keep
        ' the control's own limit.
        If HorizontalAlignment = HorizontalAlignment.Stretch Then
            DropDownControl.InnerCommentEdit.MaxWidth = Double.PositiveInfinity
        End If
        Return DropDownControl

    End Function

    ''' <summary>
    ''' Creates a multi-selection variant of the lookup. It shares DropDownBrowseEnd and
    ''' DropDownValueChanged with the single drop-down, so those handlers receive both kinds of
    ''' sender.
    ''' </summary>
    Public Function AddMultiSelectDropDownControl(container As DevExpress.Xpf.LayoutControl.LayoutGroup, Caption As String, IsRequired As Boolean,
                                       idv As IDataView, Optional HorizontalAlignment As HorizontalAlignment = HorizontalAlignment.Left) As MultiSelectDropDownControl

        Dim MultiSelectDropDownControl As New MultiSelectDropDownControl
        Dim li As LayoutItemWithRequired = AddLayoutItem(container, MultiSelectDropDownControl, HorizontalAlignment)

        AddControl(MultiSelectDropDownControl, Caption, li)
        CommonEventHandlers.AddIsRequiredBinding(MultiSelectDropDownControl, li)

        MultiSelectDropDownControl.IsRequired = IsRequired
        MultiSelectDropDownControl.DataView = idv
        MultiSelectDropDownControl.Owner = Me

        ' The selection text is cleared before the change handler is attached, so the initial
        ' reset is not reported as an edit.
        MultiSelectDropDownControl.SelectedString = ""
        TabValidationHelper.RegisterControl(MultiSelectDropDownControl.InnerCodeEdit)

        AddHandler MultiSelectDropDownControl.BrowseEnd, AddressOf DropDownBrowseEnd
        AddHandler MultiSelectDropDownControl.EditValueChanged, AddressOf DropDownValueChanged

        Return MultiSelectDropDownControl

    End Function

    ''' <summary>
    ''' Creates a read-only message panel. Its layout item takes the vertical alignment as well, its
    ''' label stays empty and it is neither validated nor watched for changes.
    ''' </summary>
    Public Function AddInfoMessageControl(container As DevExpress.Xpf.LayoutControl.LayoutGroup, msg As String, Icon As String, Optional HorizontalAlignment As HorizontalAlignment = HorizontalAlignment.Left, Optional VerticalAlignment As VerticalAlignment = VerticalAlignment.Top) As InfoMessageControl

        Dim infoMsg As New InfoMessageControl
        Dim li As LayoutItemWithRequired = AddLayoutItem(container, infoMsg, HorizontalAlignment)
        li.VerticalAlignment = VerticalAlignment
        AddControl(infoMsg, "", li)
        infoMsg.Message = msg
        ' An icon is loaded through Settings.GetImage only when a non-blank name is given.
        ' Otherwise the control keeps whatever image it had by default.
        If Not String.IsNullOrWhiteSpace(Icon) Then
            Dim image As System.Windows.Media.ImageSource = Settings.GetImage(Icon, False, "")
            infoMsg.ImageSource = image
        End If
        Return infoMsg

    End Function

    ''' <summary>
    ''' Funzione che aggunge un bottone con immagine e testo
    ''' </summary>
    ''' <param name="container"></param>
    ''' <param name="imageURI"></param>
    ''' <param name="Caption"></param>
    ''' <param name="tooltip"></param>
    ''' <param name="IsTabStop"></param>
    ''' <param name="HorizontalAlignment"></param>
    ''' <returns></returns>
    Public Function AddButton(container As DevExpress.Xpf.LayoutControl.LayoutGroup,
                                      Optional imageURI As String = "",
                                      Optional Caption As String = "",
                                      Optional LabelCaption As String = "",
                                      Optional tooltip As String = "",
                                      Optional IsTabStop As Boolean = False,
                                      Optional HorizontalAlignment As HorizontalAlignment = HorizontalAlignment.Left) As System.Windows.Controls.Button Implements IDocumentWindow.AddButton

        ' Creates a button. LabelCaption becomes the layout item's label, while Caption is the
        ' text inside the button. With the default IsTabStop of False, Tab navigation skips
        ' buttons unless the caller asks otherwise.
        Dim button As New System.Windows.Controls.Button
        Dim li As LayoutItemWithRequired = AddLayoutItem(container, button, HorizontalAlignment)
        AddControl(button, LabelCaption, li)
        ' An empty tooltip is skipped, so no blank tooltip is assigned.
        If tooltip <> "" Then
            button.ToolTip = tooltip
        End If
        button.IsTabStop = IsTabStop
        ' StackPanel per combinare l'immagine e il testo
        If String.IsNullOrWhiteSpace(imageURI) Then
            button.Content = Caption
        Else
            ' With an image, the content is a 16 by 16 icon followed, only if Caption is
            ' non-blank, by the text with a 3-unit gap. The -7 side margins on the panel pull this
            ' content toward the button's edges.
            Dim stackPanel As New StackPanel With {
                .Orientation = System.Windows.Controls.Orientation.Horizontal
                }

            ' Aggiungi l'immagine
            Dim image As System.Windows.Media.ImageSource = Settings.GetImage(imageURI, False, "")
            Dim img As New System.Windows.Controls.Image With {
                .Source = image,
                .Width = 16,
                .Height = 16
                }

            stackPanel.Children.Add(img)

            ' Aggiungi il testo se fornito
            If Not String.IsNullOrWhiteSpace(Caption) Then
                Dim textBlock As New System.Windows.Controls.TextBlock With {
                    .Text = Caption,
                    .Margin = New Thickness(3, 0, 0, 0)
                    }
                stackPanel.Children.Add(textBlock)
            End If

            ' Applica il margine negativo allo StackPanel
            stackPanel.Margin = New Thickness(-7, 0, -7, 0)

            ' Imposta lo StackPanel come contenuto del pulsante
            button.Content = stackPanel
        End If
        ' The list is created lazily on the first button, and each button built here or by the
        ' split and drop-down variants is appended to it.
        If mAddedButtons Is Nothing Then
            mAddedButtons = New List(Of Button)
        End If
        mAddedButtons.Add(button)

        Return button

    End Function


    ''' <summary>
    ''' Creates a split button. Unlike AddButton, it builds the content and popup first and creates
    ''' the layout item only afterwards. The image size is configurable, and the panel uses -10 and
    ''' -3 side margins.
    ''' </summary>
    Public Function AddSplitButton(container As DevExpress.Xpf.LayoutControl.LayoutGroup,
                                      Optional imageURI As String = "",
                                      Optional caption As String = "",
                                      Optional labelCaption As String = "",
                                      Optional tooltip As String = "",
                                      Optional isTabStop As Boolean = False,
                                      Optional horizontalAlignment As HorizontalAlignment = HorizontalAlignment.Left,
                                      Optional imgWidth As Double = 16,
                                      Optional imgHeight As Double = 16,
                                      Optional popupItems As IEnumerable(Of DevExpress.Xpf.Bars.IBarItem) = Nothing,
                                      Optional showGlyphsInPopupMenu As Boolean = True) As DevExpress.Xpf.Core.SplitButton

        Dim button As New DevExpress.Xpf.Core.SplitButton With {
            .IsTabStop = isTabStop
        }
        ' This padding sets the horizontal space around the arrow part of the button.
        button.ArrowPadding = New Thickness(2, 0, 2, 0)

        ' Tooltip
        If Not String.IsNullOrWhiteSpace(tooltip) Then
            button.ToolTip = tooltip
        End If


        ' Se non c'è un'immagine, usa solo la label
        If String.IsNullOrWhiteSpace(imageURI) Then
            button.Content = caption
        Else
            ' StackPanel per combinare l'immagine e il testo
            Dim stackPanel As New StackPanel With {
                .Orientation = System.Windows.Controls.Orientation.Horizontal,
                .Margin = New Thickness(-10, 0, -3, 0)
            }

            ' Aggiungi immagine
            Dim img As New System.Windows.Controls.Image With {
                .Source = Settings.GetImage(imageURI, False, ""),
                .Width = imgWidth,
                .Height = imgHeight
            }
            stackPanel.Children.Add(img)

            ' Aggiungi testo se specificato
            If Not String.IsNullOrWhiteSpace(caption) Then
                Dim textBlock As New System.Windows.Controls.TextBlock With {
                    .Text = caption,
                    .Margin = New Thickness(3, 0, 0, 0)
                }
                stackPanel.Children.Add(textBlock)
            End If

            button.Content = stackPanel
        End If

        'Creiamo il PopupMenu se necessario
        If Not popupItems Is Nothing Then
            ' A popup menu is created whenever popupItems is not Nothing, so an empty sequence
            ' still yields an empty menu. The attached SetShowGlyphsInPopupMenus value decides
            ' whether item glyphs appear in it.
            Dim popupM As New DevExpress.Xpf.Bars.PopupMenu()
            DevExpress.Xpf.Bars.BarManager.SetShowGlyphsInPopupMenus(popupM, showGlyphsInPopupMenu)
            For Each i In popupItems
                popupM.Items.Add(i)
            Next
            button.PopupContent = popupM
        End If

        ' Layout
        Dim li As LayoutItemWithRequired = AddLayoutItem(container, button, horizontalAlignment)
        ' The label is assigned here, after the content and popup are complete, because AddControl
        ' is what writes it onto the layout item created just above.
        AddControl(button, labelCaption, li)

        ' Registrazione interna
        If mAddedButtons Is Nothing Then mAddedButtons = New List(Of Button)
        mAddedButtons.Add(button)

        Return button
    End Function


    ''' <summary>
    ''' Creates a drop-down button, built exactly as AddSplitButton builds its split button: content
    ''' first, then the optional popup, then the layout item and registration.
    ''' </summary>
    Public Function AddDropDownButton(container As DevExpress.Xpf.LayoutControl.LayoutGroup,
                                      Optional imageURI As String = "",
                                      Optional caption As String = "",
                                      Optional labelCaption As String = "",
                                      Optional tooltip As String = "",
                                      Optional isTabStop As Boolean = False,
                                      Optional horizontalAlignment As HorizontalAlignment = HorizontalAlignment.Left,
                                      Optional imgWidth As Double = 16,
                                      Optional imgHeight As Double = 16,
                                      Optional popupItems As IEnumerable(Of DevExpress.Xpf.Bars.IBarItem) = Nothing,
                                      Optional showGlyphsInPopupMenu As Boolean = True) As DevExpress.Xpf.Core.DropDownButton

        Dim button As New DevExpress.Xpf.Core.DropDownButton With {
            .IsTabStop = isTabStop
        }
        ' This is the same arrow padding as the split button, so both button kinds render alike.
        button.ArrowPadding = New Thickness(2, 0, 2, 0)

        ' Tooltip
        If Not String.IsNullOrWhiteSpace(tooltip) Then
            button.ToolTip = tooltip
        End If


        ' Se non c'è un'immagine, usa solo la label
        If String.IsNullOrWhiteSpace(imageURI) Then
            button.Content = caption
        Else
            ' StackPanel per combinare l'immagine e il testo
            Dim stackPanel As New StackPanel With {
                .Orientation = System.Windows.Controls.Orientation.Horizontal,
                .Margin = New Thickness(-10, 0, -3, 0)
            }

            ' Aggiungi immagine
            Dim img As New System.Windows.Controls.Image With {
                .Source = Settings.GetImage(imageURI, False, ""),
                .Width = imgWidth,
                .Height = imgHeight
            }
            stackPanel.Children.Add(img)

            ' Aggiungi testo se specificato
            If Not String.IsNullOrWhiteSpace(caption) Then
                Dim textBlock As New System.Windows.Controls.TextBlock With {
                    .Text = caption,
                    .Margin = New Thickness(3, 0, 0, 0)
                }
                stackPanel.Children.Add(textBlock)
            End If

            button.Content = stackPanel
        End If

        'Creiamo il PopupMenu se necessario
        If Not popupItems Is Nothing Then
            ' As with the split button, a non-Nothing but empty popupItems still produces an empty
            ' menu.
            Dim popupM As New DevExpress.Xpf.Bars.PopupMenu()
            DevExpress.Xpf.Bars.BarManager.SetShowGlyphsInPopupMenus(popupM, showGlyphsInPopupMenu)
            For Each i In popupItems
                popupM.Items.Add(i)
            Next
            button.PopupContent = popupM
        End If

        ' Layout
        Dim li As LayoutItemWithRequired = AddLayoutItem(container, button, horizontalAlignment)
        AddControl(button, labelCaption, li)

        ' Registrazione interna
        If mAddedButtons Is Nothing Then mAddedButtons = New List(Of Button)
        mAddedButtons.Add(button)

        Return button
    End Function

    ''' <summary>
    ''' Reads or writes the caption recorded for a control by AddControl. The control is matched by
    ''' reference identity in a linear scan of Controls. A control that never went through
    ''' AddControl raises InvalidOperationException on both get and set.
    ''' </summary>
    Protected Property [ControlCaption](myControl As Control) As String
        Get
            For Each ctrl In Controls
                If ctrl.Control Is myControl Then
                    Return ctrl.Caption
                End If
            Next
            Throw New InvalidOperationException("Invalid control")
        End Get


        Set(value As String)
            For Each ctrl In Controls
                If ctrl.Control Is myControl Then
                    ' The setter updates the descriptor and, when there is one, the layout item
                    ' label. A grid added with a Nothing layout item, for example, only has its
                    ' descriptor caption changed, so nothing visible moves.
                    ctrl.Caption = value
                    If ctrl.LayoutItem IsNot Nothing Then
                        ctrl.LayoutItem.Label = value
                    End If
                    Exit Property
                End If
            Next
            Throw New InvalidOperationException("Invalid control")
        End Set

    End Property

    ''' <summary>
    ''' Creates a drop-down with a free-text comment. With the default length of 50, input is capped
    ''' at 50 and, unless stretched, the width comes from WidthForString(50). MinWidth 5 allows
    ''' narrower layouts than the memo's 32.
    ''' </summary>
    Protected Function AddDropDownCommentControl(container As DevExpress.Xpf.LayoutControl.LayoutGroup, Caption As String, IsRequired As Boolean,
                                                 idv As IDataView, Optional length As Short = 50,
                                                 Optional HorizontalAlignment As HorizontalAlignment = HorizontalAlignment.Left) As DropDownCommentControl

        Dim DropDownControl As New DropDownCommentControl
        Dim li As LayoutItemWithRequired = AddLayoutItem(container, DropDownControl, HorizontalAlignment)

        AddControl(DropDownControl, Caption, li)
        CommonEventHandlers.AddIsRequiredBinding(DropDownControl, li)

        DropDownControl.IsRequired = IsRequired
        DropDownControl.DataView = idv

        ' in ogni caso così allineo le cose
        DropDownControl.MaxLength = length
        DropDownControl.MinWidth = 5

        DropDownControl.Owner = Me

        ' The text is cleared before the BrowseEnd and EditValueChanged handlers are attached, so
        ' the reset is not reported.
        DropDownControl.Text = ""
        If HorizontalAlignment <> HorizontalAlignment.Stretch Then
            DropDownControl.Width = SizeCalculator.WidthForString(length)
        End If
        TabValidationHelper.RegisterControl(DropDownControl.InnerCodeEdit)

        AddHandler DropDownControl.BrowseEnd, AddressOf DropDownBrowseEnd
        AddHandler DropDownControl.EditValueChanged, AddressOf DropDownValueChanged

        Return DropDownControl

    End Function

    ''' <summary>
    ''' Creates a combo box whose choices come from ItemsSource, which may be Nothing. Length
    ''' defaults to 0 and is used both as MaxLength and, when not stretched, for WidthForString.
    ''' Changes are routed to DropDownValueChanged rather than ControlValueChanged.
    ''' </summary>
    Public Function AddComboBoxControl(container As DevExpress.Xpf.LayoutControl.LayoutGroup, Caption As String, Optional length As Short = 0, Optional IsRequired As Boolean = False,
                                       Optional ItemsSource As IEnumerable(Of String) = Nothing,
                                       Optional HorizontalAlignment As HorizontalAlignment = HorizontalAlignment.Left) As ComboBoxEditExt


        Dim CBControl As New ComboBoxEditExt
        Dim li As LayoutItemWithRequired = AddLayoutItem(container, CBControl, HorizontalAlignment)

        AddControl(CBControl, Caption, li)
        CommonEventHandlers.AddIsRequiredBinding(CBControl, li)

        CBControl.IsRequired = IsRequired
        CBControl.MaxLength = length
        CBControl.MinWidth = 5
        CBControl.ItemsSource = ItemsSource
        If HorizontalAlignment <> HorizontalAlignment.Stretch Then
            CBControl.Width = SizeCalculator.WidthForString(length)
        End If

        AddHandler CBControl.EditValueChanged, AddressOf DropDownValueChanged
        TabValidationHelper.RegisterControl(CBControl)
        Return CBControl

    End Function

    ''' <summary>
    ''' Creates a color picker. Like the checkbox it uses the read-only binding rather than the
    ''' required one, and like the drop-downs it reports changes to DropDownValueChanged.
    ''' </summary>
    Public Function AddColorControl(container As DevExpress.Xpf.LayoutControl.LayoutGroup, Caption As String, Optional HorizontalAlignment As HorizontalAlignment = HorizontalAlignment.Left) As PopupColorEditExt

        Dim PopupColorEdit As New PopupColorEditExt
        Dim li As LayoutItemWithRequired = AddLayoutItem(container, PopupColorEdit, HorizontalAlignment)

        AddControl(PopupColorEdit, Caption, li)
        CommonEventHandlers.AddIsReadonlyBinding(PopupColorEdit, li)

        ' in ogni caso così allineo le cose
        If HorizontalAlignment <> HorizontalAlignment.Stretch Then
            ' A fixed width sized for 9 characters is applied unless the item is stretched.
            PopupColorEdit.Width = SizeCalculator.WidthForString(9)
        End If

        AddHandler PopupColorEdit.EditValueChanged, AddressOf DropDownValueChanged

        TabValidationHelper.RegisterControl(PopupColorEdit)

        Return PopupColorEdit

    End Function


    ''' <summary>
    ''' Aggiunge un DocumentGridControl e lo imposta in Dialog se richiesto
    ''' </summary>
    ''' <param name="container">Il contenitore nel quale verrà messo il controllo</param>
    ''' <param name="Caption">Il caption da mettere. Questo caption viene utilizzato anche come Caption interno per la Dialog</param>
    ''' <param name="HorizontalAlignment">L'allineamento orizzontale del controllo dentro il contenitore</param>
    ''' <param name="VerticalAlignment"></param>
    ''' <param name="IsSupportDialogMode"></param>
    ''' <returns></returns>
    Public Function AddGrid(Optional container As DevExpress.Xpf.LayoutControl.LayoutGroup = Nothing, Optional Caption As String = "", Optional HorizontalAlignment As HorizontalAlignment = HorizontalAlignment.Stretch, Optional VerticalAlignment As VerticalAlignment = VerticalAlignment.Stretch, Optional IsSupportDialogMode As Boolean = False) As DocumentGridControl

        ' Creates a grid. Unlike the editors, it is added to the container directly, without a
        ' LayoutItemWithRequired, so AddControl gets Nothing as its layout item and no label is
        ' shown. Alignment defaults to stretch in both directions.
        Dim grid As New DocumentGridControl(IsSupportDialogMode)
        If container Is Nothing Then
            LayoutControl.Children.Add(grid)
        Else
            container.Children.Add(grid)
        End If
        grid.HorizontalAlignment = HorizontalAlignment
        grid.VerticalAlignment = VerticalAlignment
        grid.Owner = Me
        grid.ToolTip = Caption ' We use the tooltip implementation inside the grid control
        grid.Caption = Caption
        ' Status-bar updates, Escape and Ctrl+Enter from the grid are forwarded to window-level
        ' handlers, and cell edits reach GridCellValueChanged through the grid's View.
        AddHandler grid.WriteToStatusBarForCurrentRow, AddressOf WriteToStatusBarForCurrentRow
        AddHandler grid.EscapePressed, AddressOf OnGridEscapePressed
        AddHandler grid.ControlEnterPressed, AddressOf OnGridControlEnterPressed
        AddControl(grid, "", Nothing)

        ' TabValidation
        TabValidationHelper.RegisterControl(grid)
        ' Only grids created with dialog support are collected, in a list built lazily on first
        ' use.
        If IsSupportDialogMode Then
            If mAddedGridsWithSupportDialogMode Is Nothing Then
                mAddedGridsWithSupportDialogMode = New List(Of DocumentGridControl)
            End If
            mAddedGridsWithSupportDialogMode.Add(grid)
        End If
        AddHandler grid.View.CellValueChanged, AddressOf GridCellValueChanged

        Return grid

    End Function

    ''' <summary>
    ''' Wraps a control as the Content of a new layout item with the requested horizontal alignment.
    ''' A Nothing container places the item in the root LayoutControl. The label is left empty here
    ''' and filled in later by AddControl.
    ''' </summary>
    Protected Friend Function AddLayoutItem(container As DevExpress.Xpf.LayoutControl.LayoutGroup, myControl As Control, HorizontalAlignment As HorizontalAlignment) As LayoutItemWithRequired

        Dim li As New LayoutItemWithRequired
        li.HorizontalAlignment = HorizontalAlignment
        li.Content = myControl

        If container Is Nothing Then
            LayoutControl.Children.Add(li)
        Else
            container.Children.Add(li)
        End If
        Return li

    End Function

    ''' <summary>
    ''' Creates a nested layout group, horizontal by default. The header is assigned only when
    ''' non-blank. Passing the returned group as container to the other Add methods nests their
    ''' items inside it.
    ''' </summary>
    Public Function AddLayoutGroup(Optional container As DevExpress.Xpf.LayoutControl.LayoutGroup = Nothing,
                                   Optional view As DevExpress.Xpf.LayoutControl.LayoutGroupView = DevExpress.Xpf.LayoutControl.LayoutGroupView.Group,
                                   Optional orientation As Orientation = Orientation.Horizontal,
                                   Optional header As String = "") As DevExpress.Xpf.LayoutControl.LayoutGroup Implements IDocumentWindow.AddLayoutGroup

        Dim group As New DevExpress.Xpf.LayoutControl.LayoutGroup()
        group.View = view
        group.Orientation = orientation
        If Not String.IsNullOrWhiteSpace(header) Then
            group.Header = header
        End If
        If container Is Nothing Then
            LayoutControl.Children.Add(group)
        Else
            container.Children.Add(group)
        End If
        Return group

    End Function

    ''' <summary>
    ''' Creates a tab control. The first one created is remembered as GeneralTabControl, and later
    ''' calls never replace it.
    ''' </summary>
    Public Function AddTabControl(Optional container As DevExpress.Xpf.LayoutControl.LayoutGroup = Nothing) As DevExpress.Xpf.Core.DXTabControl

        Dim tc As New DevExpress.Xpf.Core.DXTabControl
        If GeneralTabControl Is Nothing Then
            GeneralTabControl = tc
        End If

        If container Is Nothing Then
            LayoutControl.Children.Add(tc)
        Else
            container.Children.Add(tc)
        End If
        Return tc

    End Function

    ''' <summary>
    ''' Adds a tab whose content is a fresh vertical LayoutControl with -15 margins on all sides, so
    ''' the tab content sits closer to the tab's edges. The returned LayoutControl is passed as
    ''' container to fill the tab. The header template comes from a resource keyed on
    ''' IDocumentWindow and "TabHeader", and FindResource throws when no such resource is found.
    ''' </summary>
    Public Function AddTabedGroup(tc As DevExpress.Xpf.Core.DXTabControl, header As String, Optional ExtensionName As String = "") As DevExpress.Xpf.LayoutControl.LayoutGroup
        Dim ti As New DevExpress.Xpf.Core.DXTabItem
        tc.Items.Add(ti)
        ti.Header = header
        ti.Name = ExtensionName
        ti.HeaderTemplate = DirectCast(FindResource(New ComponentResourceKey(GetType(IDocumentWindow), "TabHeader")), DataTemplate)

        ' Each tab gets this handler so that Enter pressed on a tab header moves focus forward.
        AddHandler ti.PreviewKeyDown, AddressOf OnKeyDownEnterMoveNextTabItem

        Dim layoutC As New DevExpress.Xpf.LayoutControl.LayoutControl

        layoutC.Margin = New Thickness(-15, -15, -15, -15)
        layoutC.Orientation = Orientation.Vertical
        ti.Content = layoutC
        TabControls.Add(ti)

        Return layoutC

    End Function

    ''' <summary>
    ''' Handles Enter with no modifier keys only while keyboard focus is outside the tab's content,
    ''' such as on the header. It then moves focus to the next element and marks the key handled,
    ''' leaving Enter inside the content to other handlers. The cast assumes content built by
    ''' AddTabedGroup.
    ''' </summary>
    Public Sub OnKeyDownEnterMoveNextTabItem(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter AndAlso Keyboard.Modifiers = ModifierKeys.None Then
            Dim ti = DirectCast(sender, DevExpress.Xpf.Core.DXTabItem)
            Dim layoutC = DirectCast(ti.Content, DevExpress.Xpf.LayoutControl.LayoutGroup)
            If Not layoutC.IsKeyboardFocusWithin Then
                ti.MoveFocus(New TraversalRequest(FocusNavigationDirection.Next))
                e.Handled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Records a control in Controls with its caption and layout item, and copies the caption onto
    ''' the item's label when there is an item. The first control added becomes both the activation
    ''' focus target and the post-failed-save focus target. For example, if a memo is added before a
    ''' date, both point to the memo, and grids and buttons count as well.
    ''' </summary>
    Protected Overloads Sub AddControl(myControl As Control, Caption As String, li As LayoutItemWithRequired)

        Dim Ctrl As New ControlDescriptor
        Ctrl.Control = myControl
        Ctrl.Caption = Caption
        Ctrl.LayoutItem = li
        If li IsNot Nothing Then
            li.Label = Caption
        End If
        Controls.Add(Ctrl)
        If SetFocusOnActivation Is Nothing Then
            SetFocusOnActivation = myControl
        End If
        If SetFocusAfterInvalidSave Is Nothing Then
            SetFocusAfterInvalidSave = myControl
        End If
        ' Only controls that are BaseEdit get ControlValueChanged attached here. Other control
        ' types rely on whatever handlers their own Add method attaches.
        If TypeOf myControl Is BaseEdit Then
            AddHandler DirectCast(myControl, BaseEdit).EditValueChanged, AddressOf ControlValueChanged
        End If
    End Sub

    ''' <summary>
    ''' A dialog is ended by setting DialogResult to False, which in WPF closes a window shown with
    ''' ShowDialog. Any other window is closed directly.
    ''' </summary>
    Protected Sub CloseDocument()
        If isDialog Then
            Me.DialogResult = False
        Else
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Does nothing on a read-only document. The connection state is checked before InnerSave runs
    ''' with a new StoreRequest. On a failed save the window stays open. On success, ForceClose is
    ''' set before the window is closed or its DialogResult set to True, so the flag is already in
    ''' place when closing begins.
    ''' </summary>
    Protected Sub SaveAndCloseDocument()
        If Not IsReadOnly Then
            Settings.CheckConnectionState()
            Dim SRQ As New StoreRequest
            If InnerSave(SRQ) Then
                ForceClose = True
                If isDialog Then
                    Me.DialogResult = True
                Else
                    Me.Close()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Per documenti che non possono essere salvati senza alcune informazioni addizionali (bancali documenti UI ad esempio)
    ''' </summary>
    ''' <returns></returns>
    Protected Function SaveDocument(Optional isAsDraft As Boolean = False) As Boolean
        ' Saves without closing and returns whether InnerSave succeeded, or False on a read-only
        ' document. isAsDraft is passed on as MakeDraft.
        Dim RetVal As Boolean = False
        If Not IsReadOnly Then
            Settings.CheckConnectionState()
            Dim SRQ As New StoreRequest With {.MakeDraft = isAsDraft}
            RetVal = InnerSave(SRQ)
            ' Only after a successful save is the document reloaded, put back into edit mode and
            ' its dependent grids refreshed, in that order.
            If RetVal Then
                ReLoad()
                OnEdit()
                RefreshRequiredGrids()
            End If
            ' A failed save leaves IsChanged True and a successful one clears it. A read-only
            ' document skips this, so its IsChanged is left as it was.
            IsChanged = Not RetVal
        End If
        Return RetVal
    End Function

#End Region

#End Region

End Class
