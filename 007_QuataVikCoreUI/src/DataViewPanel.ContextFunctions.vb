' Registers extra command buttons for a data grid panel and builds the grid's right-click menu
' from them. AddRibbonFunction and AddContextFunction create BarButtonItems, store each one under
' its code in DwpFunctions, and place a link in CategoryRibbon or ContextRibbon. Every click goes
' through ExecuteUserFunction, which finds the entry by the button's Name and queues its Invoker
' on the dispatcher. Each time the menu opens, ShowGridMenu clears it and refills it in order:
' enabled standard buttons, category ribbon items, context functions freshly rebuilt through idv,
' then filter commands. The file also supplies a custom filter dropdown for one column, an
' append-style value filter and automatic column best-fitting.
Imports System.Windows
Imports System.Windows.Media
Imports DevExpress.Spreadsheet
Imports DevExpress.Office.Utils
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Utils.Themes
Imports System.Data.SqlClient
Imports DevExpress.Xpf.Ribbon
Imports System.Windows.Threading
Imports DevExpress.Xpf.Editors
Imports System.Windows.Controls
Imports DevExpress.Xpf.Grid

Partial Public Class DataViewPanel
    Inherits DevExpress.Xpf.Docking.DocumentPanel


    ''' <summary>
    ''' Indexed by function code. Reading returns the button's IsEnabled, or False for an unknown
    ''' code. Writing is ignored for unknown codes and for entries whose IsRibbonItem is True, so
    ''' only the other entries can be switched this way.
    ''' </summary>
    Default Public Property AllowExecuteContextFunction(sItem As String) As Boolean
        Get
            If DwpFunctions.ContainsKey(sItem) Then
                Return DwpFunctions(sItem).BtnItem.IsEnabled
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If DwpFunctions.ContainsKey(sItem) AndAlso Not DwpFunctions(sItem).IsRibbonItem Then DwpFunctions(sItem).BtnItem.IsEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' Stores the button Name, which equals the code given at registration. An unknown code leaves
    ''' DefaultFunction unchanged.
    ''' </summary>
    Private Sub SetDefaultFunction(sItem As String)
        If DwpFunctions.ContainsKey(sItem) Then
            DefaultFunction = DwpFunctions(sItem).BtnItem.Name
        End If
    End Sub

    ''' <summary>
    ''' Registers a command on CategoryRibbon. Calls made after CategoryRibbon.FillingCompleted is
    ''' True return without effect. sCode is both the DwpFunctions key and the button Name, and
    ''' ExecuteUserFunction relies on that match to find the entry on click.
    ''' </summary>
    Friend Sub AddRibbonFunction(sGroup As String, sCode As String, sCaption As String, FuncRef As ButtonClickFunction,
                                 Optional ByVal sSmallImage As String = "", Optional ByVal sLargeImage As String = "", Optional bShowInContextMenu As Boolean = False)
        Dim bItem As BarButtonItem
        If CategoryRibbon.FillingCompleted = True Then
            Exit Sub
        End If
        bItem = New BarButtonItem
        bItem.Content = sCaption
        bItem.Name = sCode
        ' An image is applied only when a name is given and Settings.GetImage returns something,
        ' so a missing image leaves the button text-only.
        If Not String.IsNullOrWhiteSpace(sSmallImage) Then

            Dim Temp As ImageSource = Settings.GetImage(sSmallImage, False, "")
            If Temp IsNot Nothing Then
                bItem.Glyph = Temp
            End If
        End If

        If Not String.IsNullOrWhiteSpace(sLargeImage) Then
            Dim Temp As ImageSource = Settings.GetImage(sLargeImage, False, "")
            If Temp IsNot Nothing Then
                bItem.LargeGlyph = Temp
            End If
        End If
        DwpFunctions.Add(sCode, New DwpMenuItem(bItem, True, FuncRef, bShowInContextMenu, False, True))
        AddHandler bItem.ItemClick, AddressOf ExecuteUserFunction
        CategoryRibbon.AddFunction(sGroup, bItem.CreateLink)
    End Sub

    ''' <summary>
    ''' Registers a command on ContextRibbon, the set that ShowGridMenu rebuilds on each opening.
    ''' Once ContextRibbon.FillingCompleted is True, calls return without effect. sGroup decides
    ''' placement: items of the first group go straight into the menu, and other groups, except one
    ''' named Root, become submenus.
    ''' </summary>
    Public Sub AddContextFunction(sGroup As String, sCode As String, sCaption As String, FuncRef As ButtonClickFunction,
                                 Optional ByVal sSmallImage As String = "", Optional ByVal sLargeImage As String = "", Optional ByVal bStoreOpContext As Boolean = False, Optional ByVal IsEnabled As Boolean = True)
        Dim bItem As BarButtonItem
        If ContextRibbon.FillingCompleted = True Then
            Exit Sub
        End If
        bItem = New BarButtonItem
        bItem.Content = sCaption
        bItem.Name = sCode
        If Not String.IsNullOrWhiteSpace(sSmallImage) Then

            Dim Temp As ImageSource = Settings.GetImage(sSmallImage, False, "")
            If Temp IsNot Nothing Then
                bItem.Glyph = Temp
            End If
        End If

        If Not String.IsNullOrWhiteSpace(sLargeImage) Then
            Dim Temp As ImageSource = Settings.GetImage(sLargeImage, False, "")
            If Temp IsNot Nothing Then
                bItem.LargeGlyph = Temp
            End If
        End If
        ' ClearContextFunctions removes every entry whose IsRibbonItem is False before idv
        ' registers the context functions again.
        DwpFunctions.Add(sCode, New DwpMenuItem(bItem, False, FuncRef, True, bStoreOpContext, IsEnabled))
        AddHandler bItem.ItemClick, AddressOf ExecuteUserFunction
        ContextRibbon.AddFunction(sGroup, bItem.CreateLink)
    End Sub

    Public Sub AddContextSeparator(sGroup As String)
        ContextRibbon.AddSeparator(sGroup)
    End Sub

    ''' <summary>
    ''' In ShowGridMenu, the caption of each group other than the first and Root becomes the caption
    ''' of its submenu.
    ''' </summary>
    Public Sub AddContextMenuGroup(sGroup As String, sCaption As String, Optional ByVal sSmallImage As String = "")
        ContextRibbon.AddGroup(sGroup, sCaption, sSmallImage)
    End Sub

    ''' <summary>
    ''' Shared click handler for every button registered in this file.
    ''' </summary>
    Private Sub ExecuteUserFunction(sender As Object, e As ItemClickEventArgs)
        Dim bItem As BarButtonItem
        Dim Temp As DataViewPanel

        ' The current view panel is captured first so it can be put back if anything below throws.
        Temp = Settings.HostingEnvironment().CurrentViewPanel
        Try
            ' When the grid is bound to a DataTable, the click does nothing.
            If Not IsNothing(TryCast(Grid.ItemsSource, DataTable)) Then
                Exit Sub
            End If

            bItem = TryCast(sender, BarButtonItem)
            If IsNothing(bItem) Then
                Exit Sub
            End If
            ' The open context menu is closed and the grid view refocused before the function is
            ' queued, so the popup is gone when the function runs.
            If Not IsNothing(ShownGridMenu) Then
                ShownGridMenu.ClosePopup()
                CType(Grid.View, DataViewBase).Focus()
            End If

            If DwpFunctions.ContainsKey(bItem.Name) Then

                ' The window caption is handed to the entry before it runs. BeginInvoke queues
                ' Invoker to run after this handler returns, so exceptions it raises at that point
                ' are not caught by the Catch below.
                DwpFunctions(bItem.Name).WindowCaption = Me.idv.Caption
                Dispatcher.BeginInvoke(DwpFunctions(bItem.Name).Invoker)
            End If
        Catch ex As Exception
            Settings.HostingEnvironment().CurrentViewPanel = Temp
            Settings.HostingEnvironment.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only the EntryExists column gets a custom list: an empty item with no image, followed by
    ''' three icon items whose edit values are resource strings. Other columns keep the default
    ''' filter popup.
    ''' </summary>
    Private Sub xView_ShowFilterPopup(sender As [Object], e As FilterPopupEventArgs) Handles xView.ShowFilterPopup
        Dim ComboVals As New List(Of Object)
        Dim sField As String
        Dim stemp As CustomComboBoxItem
        Dim noteIcon As Image
        sField = e.Column.FieldName
        Select Case sField
            Case "EntryExists"
                ' A separate Image is created for each item because a WPF element can be shown in
                ' only one place at a time.
                noteIcon = New Image()
                noteIcon.Width = 16
                noteIcon.Height = 16
                noteIcon.Source = Settings.GetImage("warning_circle_16.png", False, "")

                stemp = New CustomComboBoxItem With {
                    .DisplayValue = Nothing,
                    .EditValue = ""
                        }
                ComboVals.Add(stemp)

                stemp = New CustomComboBoxItem With {
                    .DisplayValue = noteIcon,
                    .EditValue = My.Resources.EntriesManual
                        }
                ComboVals.Add(stemp)

                noteIcon = New Image() With {
                    .Width = 16,
                    .Height = 16,
                    .Source = Settings.GetImage("bullet_yellow_16.png", False, "")
                    }

                stemp = New CustomComboBoxItem With {
                    .DisplayValue = noteIcon,
                    .EditValue = My.Resources.EntriesSystemAndDraft
                        }
                ComboVals.Add(stemp)

                noteIcon = New Image() With {
                    .Width = 16,
                    .Height = 16,
                    .Source = Settings.GetImage("accept_16.png", False, "")
                    }

                stemp = New CustomComboBoxItem With {
                    .DisplayValue = noteIcon,
                    .EditValue = My.Resources.System
                        }
                ComboVals.Add(stemp)
                e.ComboBoxEdit.ItemsSource = ComboVals
        End Select

    End Sub

    ''' <summary>
    ''' Rebuilds the grid context menu from scratch on every opening. Each block after the standard
    ''' buttons is preceded by a separator when it has something to show.
    ''' </summary>
    Private Sub ShowGridMenu(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles GridContextMenu.Opening
        ' Static, so it keeps its value between openings of this panel's menu. It alternates
        ' between 0 and 1 on each opening that reaches the end of the Try.
        Static bg As Integer
        Dim idx As Integer
        idx = Grid.View.FocusedRowHandle

        ' A negative handle while rows exist means the focused row is not a data row. The handler
        ' then returns before Clear, so the menu keeps the links from its previous opening. With
        ' an empty grid, the menu is still built.
        If (idx < 0 AndAlso Grid.VisibleRowCount > 0) Then
            Exit Sub
        End If

        Try

            Dim ri As BarButtonItemLink
            Dim CurRibbon As AsRibbon

            ' Recorded so that ExecuteUserFunction can close this menu before running a function.
            ShownGridMenu = GridContextMenu

            GridContextMenu.Placement = Primitives.PlacementMode.MousePoint

            Dim DfltFunc As String
            DfltFunc = idv.GetDefaultFunction()
            ' When idv gives no default, the Edit button becomes the default and is highlighted.
            If String.IsNullOrWhiteSpace(DfltFunc) Then
                DefaultFunction = bDataViewEdit.Name
                DfltFunc = DefaultFunction
            End If

            With GridContextMenu.ItemLinks

                .Clear()

                ' Each standard button appears only while its link is enabled. The one named as
                ' default gets DefButtonTemplate from the application resources.
                ri = bDataViewAdd.CreateLink
                If ri.IsEnabled Then
                    If DfltFunc = ri.BarItemName Then
                        ri.Item.ContentTemplate = CType(Application.Current.Resources("DefButtonTemplate"), DataTemplate)
                    End If
                    .Add(ri)
                End If

                ri = bDataViewEdit.CreateLink
                If ri.IsEnabled Then
                    If DfltFunc = ri.BarItemName Then
                        ri.Item.ContentTemplate = CType(Application.Current.Resources("DefButtonTemplate"), DataTemplate)
                    End If
                    .Add(ri)
                End If

                ri = bDataViewDocument.CreateLink
                If ri.IsEnabled Then
                    If DfltFunc = ri.BarItemName Then
                        ri.Item.ContentTemplate = CType(Application.Current.Resources("DefButtonTemplate"), DataTemplate)
                    End If
                    .Add(ri)
                End If

                ri = bDataViewDelete.CreateLink
                If ri.IsEnabled Then
                    If DfltFunc = ri.BarItemName Then
                        ri.Item.ContentTemplate = CType(Application.Current.Resources("DefButtonTemplate"), DataTemplate)
                    End If
                    .Add(ri)
                End If

                ri = bDataViewCreateCopy.CreateLink
                If ri.IsEnabled Then
                    If DfltFunc = ri.BarItemName Then
                        ri.Item.ContentTemplate = CType(Application.Current.Resources("DefButtonTemplate"), DataTemplate)
                    End If
                    .Add(ri)
                End If

                ' bDocumentHistory may be Nothing. When it is present and enabled, it is set apart
                ' by its own separator.
                If Not IsNothing(bDocumentHistory) Then
                    ri = bDocumentHistory.CreateLink
                    If ri.IsEnabled Then
                        .Add(New BarItemLinkSeparator())
                        If DfltFunc = ri.BarItemName Then
                            ri.Item.ContentTemplate = CType(Application.Current.Resources("DefButtonTemplate"), DataTemplate)
                        End If
                        .Add(ri)
                    End If
                End If


                CurRibbon = CategoryRibbon
                If CurRibbon.IsEmpty = False Then
                    For Each Grp In CurRibbon.Groups
                        ' Groups with no enabled, menu-visible buttons are skipped entirely, so no
                        ' empty separator is added.
                        If Me.CountVisibleItems(Grp) > 0 Then
                            .Add(New BarItemLinkSeparator())
                            For Each bbLnk As BarButtonItemLink In Grp.ItemLinks
                                If bbLnk.IsEnabled AndAlso DwpFunctions(bbLnk.Item.Name).ShowInContextMenu Then

                                    If DfltFunc = bbLnk.BarItemName Then
                                        bbLnk.Item.ContentTemplate = CType(Application.Current.Resources("DefButtonTemplate"), DataTemplate)
                                    End If
                                    BarManager.Items.Add(bbLnk.Item) 'чтобы работал ControlIsAllowed и т.п.
                                    .Add(bbLnk)
                                End If
                            Next
                        End If
                    Next
                End If

                ' Context functions are rebuilt on each opening. ContextRibbon is replaced,
                ' non-ribbon entries are removed from DwpFunctions, and idv registers the current
                ' set. FillingCompleted then makes AddContextFunction ignore further calls until
                ' the next opening.
                ContextRibbon.FillingCompleted = False
                Me.ClearContextFunctions()
                idv.InitContextFunctions()
                ContextRibbon.FillingCompleted = True

                CurRibbon = ContextRibbon
                If CurRibbon.IsEmpty = False Then
                    ' Items of the first group go straight into the menu, keeping its separators.
                    ' Unlike category items, they are not filtered by IsEnabled or
                    ' ShowInContextMenu, and each one gets a fresh link.
                    If CountVisibleItems(CurRibbon.Groups(0)) > 0 Then
                        .Add(New BarItemLinkSeparator())
                        For Each Obj As BarItemLink In CurRibbon.Groups(0).ItemLinks
                            If TypeOf (Obj) Is BarItemLinkSeparator Then
                                .Add(New BarItemLinkSeparator())
                            Else
                                If DfltFunc = Obj.BarItemName Then
                                    Obj.Item.ContentTemplate = CType(Application.Current.Resources("DefButtonTemplate"), DataTemplate)
                                End If
                                BarManager.Items.Add(Obj.Item) 'чтобы работал ControlIsAllowed и т.п.
                                .Add(CType(Obj, BarItemLinkBase).Item.CreateLink)
                            End If
                        Next
                    End If

                    ' Each remaining group, except one named Root, becomes a submenu that takes
                    ' the group's caption and glyph and holds its items and separators.
                    For Each Grp In CurRibbon.Groups
                        If Grp.Name <> "Root" Then
                            If Me.CountVisibleItems(Grp) > 0 Then
                                .Add(New BarItemLinkSeparator())
                                Dim bs2 As New BarSubItem
                                bs2.Content = Grp.Caption
                                bs2.Glyph = Grp.Glyph
                                BarManager.Items.Add(bs2)
                                For Each Obj As BarItemLink In Grp.ItemLinks
                                    If TypeOf (Obj) Is BarItemLinkSeparator Then
                                        bs2.ItemLinks.Add(New BarItemLinkSeparator())
                                    Else
                                        bs2.ItemLinks.Add(CType(Obj, BarItemLinkBase).Item)
                                        BarManager.Items.Add(CType(Obj, BarItemLinkBase).Item) 'чтобы работал ControlIsAllowed и т.п.
                                    End If
                                Next
                                .Add(bs2.CreateLink)
                            End If
                        End If
                    Next

                End If

                If bInGrid Or bInFilterPanel Then
                    .Add(New BarItemLinkSeparator())
                End If

                If bInGrid Then
                    ri = cmdFilterCurrent.CreateLink
                    ' The trimmed display text of the current cell fills the placeholder of the
                    ' FilterBy resource format.
                    ri.Item.Content = String.Format(My.Resources.FilterBy, CurrentCellDisplayText.Trim())
                    ri.Item.ContentTemplate = CType(Me.Resources("FilterTemplate"), DataTemplate)
                    .Add(ri)
                    ' Trace: on the first opening bg is 0, so bInGrid stays True and bg becomes 1.
                    ' On the next opening bg is 1, so the item is shown once more, bInGrid is
                    ' cleared and bg returns to 0. A flag set once therefore lasts for two
                    ' openings.
                    If bg <> 0 Then
                        bInGrid = False
                    End If
                End If

                If bInFilterPanel Then

                    ri = cmdCopyFilter.CreateLink
                    .Add(ri)
                    If bg <> 0 Then
                        bInFilterPanel = False
                    End If
                End If

                If bg = 0 Then
                    bg = 1
                Else
                    bg = 0
                End If

            End With

        Catch ex As Exception
            Settings.HostingEnvironment.ErrorHandler(ex)
        End Try
    End Sub

    Private Sub FilterByValue(sender As Object, e As ItemClickEventArgs)
        ' Nothing is filtered when there is no current value or no current column.
        If IsNothing(CurrentCellValue) Or CurrentColumnName = "" Then
            Exit Sub
        End If
        ' Single quotes are doubled for the filter criteria syntax, so a cell reading it's becomes
        ' 'it''s'.
        Dim sValue As String = CurrentCellValue.ToString.Replace("'", "''")
        ' An empty filter is replaced; otherwise the condition is appended. For example, "[Status]
        ' ='Open'" plus a Name cell "X" gives "([Status] ='Open') And [Name] ='X'".
        If Grid.FilterString = "" Then
            Grid.FilterString = "[" & CurrentColumnName & "] ='" & sValue & "'"
        Else
            Grid.FilterString = "(" & Grid.FilterString & ") And [" & CurrentColumnName & "] ='" & sValue & "'"
        End If
    End Sub

    ''' <summary>
    ''' Counts enabled button links whose DwpFunctions entry has ShowInContextMenu set. Separators
    ''' and other link kinds are not counted. ShowGridMenu skips a group whose count is zero.
    ''' </summary>
    Private Function CountVisibleItems(grp As RibbonPageGroup) As Integer
        Dim cnt As Integer
        cnt = 0
        For Each bbLnk As BarItemLink In grp.ItemLinks
            If TypeOf (bbLnk) Is BarButtonItemLink AndAlso bbLnk.IsEnabled AndAlso DwpFunctions(bbLnk.Item.Name).ShowInContextMenu Then
                cnt = cnt + 1
            End If
        Next
        Return cnt
    End Function

    ''' <summary>
    ''' Replaces ContextRibbon with a new AsRibbon and removes every DwpFunctions entry whose
    ''' IsRibbonItem is False. Ribbon entries stay registered.
    ''' </summary>
    Private Sub ClearContextFunctions()
        Dim i As Integer
        ContextRibbon = Nothing
        ContextRibbon = New AsRibbon()
        If Not IsNothing(Me.DwpFunctions) Then
            ' Iterates from the last index down, so removing an entry does not shift the indexes
            ' still to be visited.
            For i = Me.DwpFunctions.Count - 1 To 0 Step -1
                If Not Me.DwpFunctions(Me.DwpFunctions.Keys(i)).IsRibbonItem Then
                    Me.DwpFunctions.Remove(Me.DwpFunctions.Keys(i))
                End If
            Next
        End If


    End Sub

    ''' <summary>
    ''' Best-fits columns automatically, except during a refresh or when column widths were restored
    ''' from the register.
    ''' </summary>
    Public Sub FitColumns()
        If inRefresh = "Refresh" Or ColumnsWidthRestoredFromRegister Then Exit Sub
        ' Only views that implement IPanelView can best-fit.
        If IsNothing(TryCast(Grid.View, IPanelView)) Then Exit Sub

        For Each cl In Grid.Columns

            Dim oc = TryCast(cl, MyGridColumn)
            ' Columns of another type, and MyGridColumns without a specified width, are fitted.
            ' Explicitly specified widths are kept.
            If IsNothing(oc) OrElse oc.IsColumnWidthSpecified = False Then
                CType(Grid.View, IPanelView).BestFitColumn(cl)
            End If
        Next
    End Sub
End Class
