' Provides shared behaviour for the main ribbon window. Navigation commands dragged onto the
' ribbon become buttons on a Favorites page, and that page is saved as a comma-separated list of
' commands. The status bar shows text taken from the selected document panel. Toast notifications
' are also written to the history panel, and there is a dialog for report dates. Each favorite
' button keeps its NavigationCommand in Tag: Favorite_click runs it after access checks, and
' SaveFavoritesRibbon reads it back when saving. Several members are empty overridable stubs for
' derived windows to fill in.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Interop
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports DevExpress.Mvvm
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Ribbon
Imports Microsoft.Win32
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports QuataVik.Core.UI.Navigation
Imports QuataVik.Cloud.Client.AS7X


Partial Public MustInherit Class MainWindowBase
    Inherits DXRibbonWindow
#Region " Properties and members "

    ''' <summary>
    ''' These are declared WithEvents so that the Handles clauses below can attach to them;
    ''' btnRemoveFromFavorites.Tag is also used to pass state between the popup-menu handler and the
    ''' remove handler.
    ''' </summary>
    Public WithEvents btnRemoveFromFavorites As BarButtonItem
    ''' <summary>
    ''' These two items echo the selected panel's row texts; DocGroupPanels_SelectedItemChanged
    ''' fills them and LayoutManager_UnMerge clears them.
    ''' </summary>
    Protected WithEvents StatusBarCurrentRowInner As BarStaticItem
    Protected WithEvents StatusBarSelectedRowsInner As BarStaticItem
    Protected WithEvents StatusBarKeySerial As BarStaticItem
    ''' <summary>
    ''' The dock-hidden handler keeps the navigator panel at index 0 of this group and appends the
    ''' recents panel after it.
    ''' </summary>
    Public WithEvents AutoHideLeft As AutoHideGroup
    Public WithEvents DocGroupPanels As DocumentGroup
    Public WithEvents RecentsPanel As HistoryPanel
#End Region

#Region " Ribbon/Favorites "
    ''' <summary>
    ''' Add a Control into Favorites Group(Ribbon)
    ''' </summary>
    Private Sub AddCommandToFavorites(Title As String, nc As NavigationCommand, img As ImageSource)
        ' Favorites are matched by access name, not by caption, so adding the same command twice
        ' leaves a single link.
        Dim AccessName As String = UserAccessManager().GetCommandName(nc.Command)
        Dim barItemLink As BarButtonItemLink = FindBarItemByNameInFavorites(AccessName)
        If IsNothing(barItemLink) Then
            ' An existing BarManager item with this name is reused, so a command already on the
            ' ribbon is linked rather than duplicated.
            Dim btn As BarButtonItem = FindBarItemByName(BarManager, AccessName)

            If btn Is Nothing Then
                btn = New BarButtonItem
                btn.Content = Title
                ' Tag holds the NavigationCommand, which Favorite_click runs and
                ' SaveFavoritesRibbon serialises.
                btn.Tag = nc
                btn.Name = AccessName
                btn.Glyph = img
                AddHandler btn.ItemClick, AddressOf Favorite_click
                BarManager.Items.Add(btn)
            End If

            barItemLink = btn.CreateLink
            ' Links always go into the first group of the Favorites page; the code assumes that
            ' group exists.
            RibbonPageFavorites.Groups(0).ItemLinks.Add(barItemLink)
        End If
    End Sub

    Private Sub Favorite_click(sender As Object, e As ItemClickEventArgs)
        Dim nc As NavigationCommand = DirectCast(DirectCast(sender, BarButtonItem).Tag, NavigationCommand)
        ' Nothing runs unless BOS() is logged in; admins skip both the connection check and the
        ' access check.
        If BOS() IsNot Nothing AndAlso BOS().IsLoggedIn Then

            If Not BOS().IsAdmin Then
                ' A missing or failed connection aborts silently, while a failed access check
                ' shows a message.
                If BOS().Connection Is Nothing OrElse Not BOS().CheckConnectionState() Then
                    Exit Sub
                End If
                If Not NavigationBarsController().CheckUserAccess(nc.Command) Then
                    MessageBox.Show(Core.Resources.AccessDenied, "", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    Return
                End If
            End If

            NavigationBarsController().ExecuteCommand(nc)
        End If
    End Sub

    Private Sub SaveFavoritesRibbon()
        Dim s As String = ""
        ' Only button links whose item Tag is a NavigationCommand count; other links on the page
        ' are skipped.
        For Each BarItemLink As BarItemLinkBase In RibbonPageFavorites.Groups(0).ItemLinks
            If Not IsNothing(TryCast(BarItemLink, BarButtonItemLink)) Then
                Dim Link As BarButtonItemLink = TryCast(BarItemLink, BarButtonItemLink)
                If Not IsNothing(Link.Item.Tag) Then
                    Dim nc As NavigationCommand = TryCast(Link.Item.Tag, NavigationCommand)
                    If Not IsNothing(nc) Then
                        s &= "," & CType(nc.Command, String)
                    End If
                End If
            End If
        Next
        ' The leading comma is dropped; for example commands A and B build ",A,B", which is stored
        ' as "A,B". A list longer than 255 characters is cut to its first 254.
        If s.Length > 0 Then
            s = s.Substring(1)
            If s.Length > 255 Then
                s = s.Substring(0, 254)
            End If
        End If
        ' The result is stored per user under BOS().UserId; an empty string is stored when the
        ' page has no command links.
        BOS().CoreParams().StoreFavoriteRibbonParams(BOS().UserId, s)
    End Sub

    Private Sub CopyKeySerial(sender As Object, e As ItemClickEventArgs)
        If StatusBarKeySerial.IsVisible Then
            ' Only the last 8 characters of the status item's text are copied; for a longer text
            ' such as a caption followed by the key, the caption is dropped.
            Dim TextSerialNumber As String = CType(e.Item.Content, Object).ToString()
            TextSerialNumber = Right(TextSerialNumber, 8)
            System.Windows.Clipboard.SetText(TextSerialNumber)

            Dim vm As New ToastNotificationViewModel
            vm.Image = SettingsHelper.CreateCoreImageUri("accept_48.png", "")
            vm.HistoryItem = New HistoryItem(HistoryItem.ItemCategory.Notification)
            vm.Caption = Core.Resources.KeyNumCopedToBufer
            vm.Text = Core.Resources.KeyNumber & " - " & TextSerialNumber
            ' The support warning is added only when an update response exists and reports the key
            ' as out of support.
            If appUpdateResponse IsNot Nothing AndAlso Not appUpdateResponse.InSupport Then
                vm.Text &= vbNewLine & vbNewLine & Core.Resources.KeyNotInSupport
            End If
            With vm.HistoryItem
                .Description = vm.Text
                .Details = vm.Text
                .Icon = "accept_16.png"
                .Id = "Key"
            End With

            ' The notification is queued on the dispatcher and also recorded in history under the
            ' fixed Id "Key".
            Me.ShowNotificationAsync(vm)
        End If
    End Sub

    Public ReadOnly Property CheckOpenWindows As Boolean
        Get
            ' Returns True as soon as any open window is a document window or an import window,
            ' and False when there are none.
            For Each win As Window In Application.Current.Windows
                If TypeOf win Is IDocumentWindow OrElse TypeOf win Is ImportWindow Then
                    Return True
                End If
            Next
            Return False
        End Get
    End Property

    Private Sub btnAddToFavorites_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnAddToFavorites.ItemClick
        Dim nc As NavigationCommand = DirectCast(DirectCast(sender, BarButtonItem).Tag, NavigationCommand)
        ' The button is looked up by access name in BarManager; when none exists, nothing is
        ' added.
        Dim btn As BarButtonItem = FindBarItemByName(BarManager, UserAccessManager().GetCommandName(nc.Command))
        If Not IsNothing(btn) Then
            Dim BarItemLink As BarItemLink = btn.CreateLink()
            BarItemLink.RibbonStyle = DevExpress.Xpf.Bars.RibbonItemStyles.Default
            RibbonPageFavorites.Groups(0).ItemLinks.Add(BarItemLink)
        End If
    End Sub

    Private Sub btnRemoveFromFavorites_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btnRemoveFromFavorites.ItemClick
        Try
            If Not IsNothing(btnRemoveFromFavorites.Tag) Then
                ' Tag was set to the right-clicked link by Ribbon_RibbonPopupMenuShowing, so this
                ' removes exactly that link; any failure is swallowed.
                RibbonPageFavorites.Groups(0).ItemLinks.Remove(CType(btnRemoveFromFavorites.Tag, BarItemLink))
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnNewNotifications_ItemClick(sender As Object, e As ItemClickEventArgs) Handles StatusBarNewNotifications.ItemClick
        Try
            ShowRecentPanel()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub Ribbon_Drop(sender As Object, e As System.Windows.DragEventArgs) Handles Ribbon.Drop
        Try
            ' Only data in the "MyTreeViewItem" format is accepted; other drops are left unhandled
            ' for the default behaviour.
            If e.Data.GetDataPresent("MyTreeViewItem") Then
                Dim o As NavigationBarCommand = TryCast(e.Data.GetData("MyTreeViewItem"), NavigationBarCommand)
                ' Items with children are treated as groups. They are refused, but still marked
                ' handled so the drop does nothing.
                If o IsNot Nothing AndAlso o.HasItems Then
                    e.Handled = True
                    Exit Sub
                End If

                If Not IsNothing(o) Then
                    Dim nc As New NavigationCommand With {
                            .Command = o.Command,
                            .Subsystem = o.Subsystem,
                            .CommandType = o.CommandType,
                            .CommandTag = o.CommandTag
                        }
                    ' Only SystemCall commands become favorites; other command types are consumed
                    ' without being added.
                    If nc.CommandType = Core.MetaData.AWPCommandType.SystemCall Then
                        AddCommandToFavorites(o.ToolTip.ToString, nc, o.GetImage.Source)
                    End If
                End If
                e.Handled = True
            End If
        Catch ex As Exception
            ErrorHandler(ex)
        End Try
    End Sub

    Private Sub Ribbon_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles Ribbon.MouseLeftButtonDown
        Dim a As DevExpress.Xpf.Ribbon.RibbonPage = Ribbon.SelectedPage
        ' Remembers the page that was selected when the ribbon was clicked.
        mActiveRibbonPage = a
    End Sub


    Private Sub Ribbon_RibbonPopupMenuShowing(sender As Object, e As RibbonPopupMenuShowingEventArgs) Handles Ribbon.RibbonPopupMenuShowing
        ' The remove entry is offered only while the Favorites page is selected and a link was
        ' right-clicked.
        If RibbonPageFavorites.IsSelected Then
            Dim Link As BarItemLinkBase = e.Link
            If Not IsNothing(Link) Then
                ' The link is stored on the shared remove button so that its click handler knows
                ' which link to delete.
                btnRemoveFromFavorites.Tag = Link
                CType(e.Menu, PopupMenu).ItemLinks.Add(btnRemoveFromFavorites.CreateLink())
            End If
        End If
    End Sub

    Private Sub LayoutManager_DockItemHidden(sender As Object, e As DevExpress.Xpf.Docking.Base.ItemEventArgs) Handles LayoutManager.DockItemHidden
        If Not IsNothing(TryCast(sender, NavigatorPanel)) Then
            Dim objNavigatorPanel As NavigatorPanel = CType(sender, NavigatorPanel)
            ' When the navigator is hidden, it is put back at the front of the auto-hide group
            ' instead, and the recents panel, if docked elsewhere, is moved there too.
            If objNavigatorPanel.Parent IsNot Me.AutoHideLeft Then
                Me.AutoHideLeft.Insert(0, objNavigatorPanel)
            End If
            If Not IsNothing(RecentsPanel) AndAlso
                 Not IsNothing(RecentsPanel.Parent) AndAlso
                 RecentsPanel.Parent IsNot Me.AutoHideLeft Then
                Me.AutoHideLeft.Add(RecentsPanel)
                ' Recents takes the navigator's item width so that both auto-hide tabs match.
                RecentsPanel.ItemWidth = NavigatorPanel.NavPanel.ItemWidth
            End If
            ' Marking the event handled keeps the default hide from removing the panel from the
            ' layout.
            e.Handled = True
        ElseIf Not IsNothing(TryCast(sender, HistoryPanel)) Then
            Dim objHistoryPanel As HistoryPanel = CType(sender, HistoryPanel)
            ' This mirrors the navigator case for the history panel, and it pulls the navigator in
            ' at index 0 so the order stays navigator first.
            If objHistoryPanel.Parent IsNot Me.AutoHideLeft Then
                Me.AutoHideLeft.Add(objHistoryPanel)
            End If
            If Not IsNothing(NavigatorPanel.NavPanel) AndAlso
                Not IsNothing(NavigatorPanel.NavPanel.Parent) AndAlso
                NavigatorPanel.NavPanel.Parent IsNot Me.AutoHideLeft Then
                Me.AutoHideLeft.Insert(0, NavigatorPanel.NavPanel)
                RecentsPanel.ItemWidth = NavigatorPanel.NavPanel.ItemWidth
            End If
            e.Handled = True
        End If

    End Sub

    Private Sub LayoutManager_UnMerge(sender As Object, e As BarMergeEventArgs) Handles LayoutManager.UnMerge
        ' Unmerging clears the row texts so that no stale counts remain from the panel that was
        ' merged.
        StatusBarCurrentRowInner.Content = ""
        StatusBarSelectedRowsInner.Content = ""
    End Sub

    Private Sub DocGroupPanels_SelectedItemChanged(sender As Object, e As DevExpress.Xpf.Docking.Base.SelectedItemChangedEventArgs) Handles DocGroupPanels.SelectedItemChanged
        If Not IsNothing(e.Item) Then
            Dim objDataViewPanel As DataViewPanel = TryCast(e.Item, DataViewPanel)
            If Not IsNothing(objDataViewPanel) Then
                StatusBarSelectedRowsInner.Content = objDataViewPanel.StatusBarSelectedRowsContent()
                StatusBarCurrentRowInner.Content = objDataViewPanel.StatusBarCurrentRowContent()
                ' The grid is focused only when it has visible rows; report viewers update the
                ' status texts but never take focus.
                If objDataViewPanel.InnerGrid.VisibleRowCount > 0 Then
                    FocusManager.SetFocusedElement(Me, objDataViewPanel.InnerGrid)
                End If
            Else
                Dim objTreeViewPanel As TreeViewPanel = TryCast(e.Item, TreeViewPanel)
                If Not IsNothing(objTreeViewPanel) Then
                    StatusBarSelectedRowsInner.Content = objTreeViewPanel.StatusBarSelectedRowsContent()
                    StatusBarCurrentRowInner.Content = objTreeViewPanel.StatusBarCurrentRowContent()
                    If objTreeViewPanel.InnerTree.VisibleRowCount > 0 Then
                        FocusManager.SetFocusedElement(Me, objTreeViewPanel.InnerTree)
                    End If
                Else
                    ' For reports, the selected item is read from DocGroupPanels rather than from
                    ' the event args.
                    Dim report As AsReportViewer = TryCast(Me.DocGroupPanels.SelectedItem, AsReportViewer)
                    If Not IsNothing(report) Then
                        StatusBarSelectedRowsInner.Content = report.StatusBarSelectedRowsContent()
                        StatusBarCurrentRowInner.Content = report.StatusBarCurrentRowContent()
                    End If
                End If
            End If
        End If
    End Sub

#End Region


#Region " History "
    Public Sub WriteInHistory(itm As HistoryItem)
        ' Items go to RecentsController, which feeds the history panel.
        RecentsController.AddItem(itm)
    End Sub

    Public Overridable Sub HistoryItemClick(itm As HistoryItem)
    End Sub

    Public Property HistoryCategories As List(Of HistoryCategory)

    Public Function InitHistoryCategories() As List(Of HistoryCategory)
        ' Each call replaces the property with a fresh list holding the Document and Notification
        ' categories; AvailableCategories is the same list, not a copy.
        HistoryCategories = New List(Of HistoryCategory)
        Dim AvailableCategories As List(Of HistoryCategory) = HistoryCategories
        AvailableCategories.Add(New HistoryCategory() With {.ID = HistoryItem.ItemCategory.Document, .Icon = "doc_16.png", .ActionName = "View", .Caption = Core.Resources.Documents})
        AvailableCategories.Add(New HistoryCategory() With {.ID = HistoryItem.ItemCategory.Notification, .Icon = "notification_16.png", .ActionName = "View", .Caption = Core.Resources.Notifications})
        Return HistoryCategories
    End Function

#End Region

#Region " Toast Notifications "
    Public Sub ShowNotificationAsync(viewModel As ToastNotificationViewModel)
        ' BeginInvoke queues the work on the window's dispatcher, so callers on any thread can use
        ' this without waiting.
        Me.Dispatcher.BeginInvoke(New Action(Of ToastNotificationViewModel)(AddressOf ShowNotification), viewModel)
    End Sub

    Protected Sub ShowNotification(viewModel As ToastNotificationViewModel)
        ' When no user is logged in, the notification is neither shown nor written to history.
        If Not IsNothing(BOS()) AndAlso BOS().IsLoggedIn Then
            If viewModel.HistoryItem IsNot Nothing Then
                WriteInHistory(viewModel.HistoryItem)
            End If

            ' The continuation runs when the toast closes or is activated, and it receives the
            ' same view model.
            Settings.ToastNotificationService().CreateCustomNotification(viewModel) _
                        .ShowAsync().ContinueWith(Sub(t) OnNotificationShown(t, viewModel))
        End If

    End Sub

    Private Sub OnNotificationShown(task As Task(Of NotificationResult), model As ToastNotificationViewModel)
        If Not IsNothing(BOS()) AndAlso BOS().IsLoggedIn Then
            Try
                ' The continuation may not be on the UI thread. IsThreadModal is therefore read
                ' through Dispatcher.Invoke, so a click is not routed while a modal dialog is
                ' open. A faulted task makes Result throw, which goes to ErrorHandler.
                If task.Result = NotificationResult.Activated AndAlso Not Me.Dispatcher.Invoke(Function() ComponentDispatcher.IsThreadModal) AndAlso model.HistoryItem IsNot Nothing Then
                    Me.Dispatcher.BeginInvoke(New Action(Of HistoryItem)(AddressOf HistoryItemClick), model.HistoryItem)
                End If
            Catch ex As Exception
                ErrorHandler(ex)
            End Try
        End If
    End Sub
#End Region


#Region " Report dates "
    Private Sub ShowReportDates()
        ' The three date controls are named DateCurrent, DateStart and DateEnd; those names are
        ' the keys read back through dlg.Value.
        Dim dlg As New DialogWindow(Nothing)
        dlg.Caption = Core.Resources.Dates
        dlg.Name = "RepDates"
        Dim ctrl_DateCurrent As DateEditControl
        Dim ctrl_DateBegin As DateEditControl
        Dim ctrl_DateEnd As DateEditControl
        Dim LayoutGroup = dlg.AddHorizontalLayoutGroup()
        ctrl_DateCurrent = dlg.AddDateControl(LayoutGroup, "DateCurrent", Core.Resources.CurrentDate)
        ctrl_DateCurrent.EditValue = CurrentDate
        dlg.AddSpecialDateButton(LayoutGroup, ctrl_DateCurrent, Nothing)
        LayoutGroup = dlg.AddHorizontalLayoutGroup()
        ctrl_DateBegin = dlg.AddDateControl(LayoutGroup, "DateStart", Core.Resources.BeginOfPeriod)
        ctrl_DateBegin.EditValue = DateBegin
        LayoutGroup = dlg.AddHorizontalLayoutGroup()
        ctrl_DateEnd = dlg.AddDateControl(LayoutGroup, "DateEnd", Core.Resources.EndOfPeriod)
        ctrl_DateEnd.EditValue = DateEnd
        ' One special-date button drives the begin and end pair, while the first drives only the
        ' current date.
        dlg.AddSpecialDateButton(LayoutGroup, ctrl_DateBegin, ctrl_DateEnd)
        AddHandler dlg.WindowValidation, AddressOf ReportDatesValidation
        ' The dates are written back only when the dialog is confirmed; cancelling leaves
        ' CurrentDate, DateBegin and DateEnd unchanged.
        If dlg.ShowDialog Then
            CurrentDate = CDate(dlg.Value("DateCurrent"))
            DateBegin = CDate(dlg.Value("DateStart"))
            DateEnd = CDate(dlg.Value("DateEnd"))
        End If
    End Sub
    Private Sub ReportDatesValidation(dialog As DialogWindow, args As DialogWindowValidationArgs)
        Try
            ' ValidateWrongPeriod signals a bad start/end pair by throwing, and the catch turns
            ' that into an invalid dialog result.
            Settings.ValidateWrongPeriod(CDate(dialog.Value("DateStart")), CDate(dialog.Value("DateEnd")))
        Catch ex As Exception
            ErrorHandler(ex)
            args.isValid = False
            ' Focus goes to the current-date control, even though the check only covers the start
            ' and end dates.
            args.SetFocusWhenInvalidSave = dialog.GetUIElement("DateCurrent")
        End Try
    End Sub
#End Region

#Region " Measurement "
    Public Overridable Function GetMeasurementUnitsDataView() As IDataView
        ' The base returns Nothing; derived windows override this to supply the data.
        Return Nothing
    End Function
#End Region

#Region " Key "
    Public Overridable Function GetAppKeyCode() As String
        Return String.Empty
    End Function

#End Region

#Region " ActualnessDate "

    Public Overridable Sub RefreshActualnessDateStatusBar(IsActualnessDateCorrect As Boolean, Optional IsActualnessDateChanged As Boolean = True)
    End Sub

#End Region

#Region " Images and history panel "
    Public Function CompressImage(OriginalSource As MemoryStream) As Byte()
        Dim encoder As ImageCodecInfo = GetEncoder(ImageFormat.Jpeg)
        Dim qualityEncoder As System.Drawing.Imaging.Encoder = System.Drawing.Imaging.Encoder.Quality
        Dim eps As EncoderParameters = New EncoderParameters(1)
        ' JPEG quality is fixed at 30 out of 100.
        Dim epQuality As EncoderParameter = New EncoderParameter(qualityEncoder, 30L)
        eps.Param(0) = epQuality
        Using bmpSource As Bitmap = New Bitmap(OriginalSource)
            ' The aspect ratio is kept at a width of 200; for example an 800×600 source gives a
            ' coef of 0.75 and a 200×150 result. Smaller sources are enlarged to the same width.
            Dim coef As Double = bmpSource.Height / bmpSource.Width
            Using bmpCompressed As Bitmap = New Bitmap(bmpSource, 200, CInt(200 * coef))
                Using cms As MemoryStream = New MemoryStream()
                    bmpCompressed.Save(cms, encoder, eps)
                    cms.Position = 0
                    Return cms.ToArray
                End Using
            End Using
        End Using
    End Function

    Private Function GetEncoder(ByVal format As ImageFormat) As ImageCodecInfo
        ' The list of decoders is searched for a codec whose FormatID matches the format's Guid;
        ' Nothing is returned when there is no match.
        Dim codecs As ImageCodecInfo() = ImageCodecInfo.GetImageDecoders()
        Dim codec As ImageCodecInfo
        For Each codec In codecs
            If codec.FormatID = format.Guid Then
                Return codec
            End If
        Next codec
        Return Nothing
    End Function

    Private Sub ShowHistoryPanel()
        ' The key is opened read-only; when it is missing, the panel is shown by default.
        Dim key As RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(SettingsHelper.RegistryKey, False)

        If key Is Nothing Then
            ShowRecentPanel()
            Return
        End If

        ' A missing value also defaults to "1", so the panel is hidden only when "0" was saved
        ' explicitly.
        Dim isPanelShown As Boolean = CStr(key.GetValue("HistoryPanelState", "1")) = "1"
        key.Close()
        If isPanelShown Then
            ShowRecentPanel()
        End If
    End Sub

    Private Sub SaveHistoryPanelState()
        Dim key As RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(SettingsHelper.RegistryKey)
        ' The panel counts as shown while it has a layout parent; a closed or missing panel saves
        ' "0".
        If RecentsPanel IsNot Nothing AndAlso RecentsPanel.Parent IsNot Nothing Then
            key.SetValue("HistoryPanelState", "1")
        Else
            key.SetValue("HistoryPanelState", "0")
        End If
        key.Close()
    End Sub

    Private Sub MainWindowBase_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' The window cannot close while an auto-backup window exists.
        If AutoBackupWindow IsNot Nothing Then
            e.Cancel = True
        End If
    End Sub

    Public Function GetIconImage(size As Double) As BitmapFrame
        Dim decoder As BitmapDecoder
        Dim frame As BitmapFrame
        ' DelayCreation defers decoding of each frame until it is used.
        decoder = BitmapDecoder.Create(New Uri(SettingsHelper.AppIconPath), BitmapCreateOptions.DelayCreation, BitmapCacheOption.Default)
        For Each frame In decoder.Frames
            ' Only an exact width match is accepted, for example 32 for a 32-pixel frame; any
            ' other size returns Nothing.
            If frame.Width = size Then
                Return frame
            End If
        Next
        Return Nothing
    End Function
#End Region



    ''' <summary>
    ''' The bound value is ignored: the image always shows today's day of the month from the hosting
    ''' environment.
    ''' </summary>
    Private Class ConvertDateToImageSource
        Implements IValueConverter
        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
            ' For example, day 7 with parameter "Small" gives ".../Calendar/Date_07_16.png"; any
            ' other parameter gives the _32 variant.
            Return Settings.GetBaseUriPath("Calendar/") & "Date_" & Settings.HostingEnvironment().CurrentDate.ToString("dd") & $"_{If(CStr(parameter) = "Small", "16", "32")}.png"
        End Function
        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            ' Converting back throws, so this converter can only be used in one-way bindings.
            Throw New NotImplementedException
        End Function

    End Class

End Class
