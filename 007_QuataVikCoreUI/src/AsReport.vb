' AsReport is an abstract base for reports shown in an AsReportViewer panel. It holds named filter
' parameters and turns them into a multi-line title. It builds a context menu from the standard
' viewer commands plus functions that subclasses add, and sends menu clicks and default-action
' requests either to the viewer's standard command items or to stored delegates. Show runs the
' optional dialog, sets the panel caption and tooltip, then queues ShowProgressWindow on the host
' dispatcher; UpdateData takes the same path after setting IsUpdate. The menu is shared state:
' MyContextMenu points at ReportPanel.ReportContextMenu, and UserFunctions maps item captions to
' delegates, both cleared before each rebuild.
Imports QuataVik.Core.ConstantsSys
Imports DevExpress.Xpf.Bars
Imports DevExpress.XtraReports.UI
Imports System.Windows

Public MustInherit Class AsReport
    ''' <summary>
    ''' One filter parameter as stored in Parameters. ComposeTitle reads every property to render
    ''' it, and a Value of Nothing or a whitespace string renders as Resources.All.
    ''' </summary>
    Protected Class ReportViewerParameter
        Public Property Name As String = ""
        Public Property Caption As String = ""
        Public Property Value As Object = Nothing
        Public Property Format As String = ""
        Public Property IncludeCaptionToolTip As Boolean = True
        Public Property DataView As IDataView = Nothing
    End Class

    Public MustOverride Function Caption() As String
    Public Property ReportPanel As AsReportViewer
    Public Event StatusChanged(ByVal sender As Object, ByVal msg As String)
    ''' <summary>
    ''' Keyed by the trimmed parameter name. AddParameter uses Dictionary.Add, so a second parameter
    ''' with the same name throws ArgumentException. ComposeTitle walks Values in the dictionary's
    ''' enumeration order.
    ''' </summary>
    Protected ReadOnly Parameters As Dictionary(Of String, ReportViewerParameter)
    ''' <summary>
    ''' Keyed by menu item caption. ExecuteUserFunction and ExecuteDefaultFunction look delegates up
    ''' by the clicked item's Content or the default function name, so captions must be unique
    ''' within one menu build.
    ''' </summary>
    Protected UserFunctions As Dictionary(Of String, ContextMenuFunction)
    ''' <summary>
    ''' Set to ReportPanel.ReportContextMenu by GetContextMenu, ClearMenu or AddContextMenuFunction.
    ''' AddContextMenuSeparator does nothing while this is Nothing.
    ''' </summary>
    Protected MyContextMenu As PopupMenu
    Public MustOverride ReadOnly Property Name As String

    ''' <summary>
    ''' When True, Show calls ShowDialog and goes on only if it returns True; when False, the dialog
    ''' is skipped entirely.
    ''' </summary>
    Public Overridable Property DialogSupported As Boolean
    Private mAllowOperation As Boolean = True
    Public Overridable Property AllowRefresh As Boolean = True
    Public Property HelpId As String = ""

    Public Sub New()
        UserFunctions = New Dictionary(Of String, ContextMenuFunction)
        Parameters = New Dictionary(Of String, ReportViewerParameter)
        ' The viewer is created with a reference back to this report, so it exists before any
        ' derived constructor code runs.
        ReportPanel = New AsReportViewer(Me)
    End Sub

    Public Overloads Overridable Sub Refresh()
        If AllowRefresh Then
        End If
    End Sub

    Public ReadOnly Property RowsCount As Integer
        Get
            ' Delegates to the viewer panel, which owns the rendered rows.
            Return ReportPanel.RowsCount()
        End Get
    End Property

    ''' <summary>
    ''' Default returns True so Show proceeds. Show always passes False for IsRefreshMode.
    ''' </summary>
    Public Overridable Function ShowDialog(UseParamValues As Boolean, IsRefreshMode As Boolean) As Boolean
        Return True
    End Function

    Public Property AllowOperation As Boolean
        Get
            Return mAllowOperation
        End Get
        Set(value As Boolean)
            mAllowOperation = value
        End Set
    End Property

    ''' <summary>
    ''' Each Allow* property defaults to False. FillMenuFromRibbon adds a standard command link only
    ''' when its property returns True, and ExecuteDefaultFunction checks AllowEdit and AllowView.
    ''' </summary>
    Public Overridable ReadOnly Property AllowAdd As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overridable ReadOnly Property AllowEdit As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overridable ReadOnly Property AllowView As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overridable ReadOnly Property AllowDelete As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overridable ReadOnly Property AllowCreateCopy As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overridable ReadOnly Property AllowPreview As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overridable ReadOnly Property AllowDocumentHistory As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' The row commands default to doing nothing; subclasses override the ones whose Allow*
    ''' property they enable.
    ''' </summary>
    Public Overridable Sub Add(RowInfo As Object)

    End Sub
    Public Overridable Sub Edit(RowInfo As Object)

    End Sub
    Public Overridable Sub View(RowInfo As Object)

    End Sub
    Public Overridable Sub Delete(RowInfo As Object)

    End Sub
    Public Overridable Sub CreateCopy(RowInfo As Object)

    End Sub
    Public Overridable Sub DocumentHistory(RowInfo As Object)

    End Sub

    ''' <summary>
    ''' The result decides what Preview and both export methods do. An XtraReportTemplate is shown
    ''' or exported, Nothing shows the not-found message, and any other object has its ToString
    ''' passed to Process.Start, for example a file path opened with its associated application.
    ''' </summary>
    Public Overridable Function CreatePreview(RowInfo As Object) As Object
        Return Nothing
    End Function

    Public Sub Preview(RowInfo As Object)
        Dim FilePath = CreatePreview(RowInfo)
        ' TryCast yields Nothing both for a non-template and for Nothing, so the template test
        ' must come first and the Nothing test second.
        Dim XtraReportTemplate As XtraReportTemplate = TryCast(FilePath, XtraReportTemplate)
        If Not IsNothing(XtraReportTemplate) Then
            XtraReportTemplate.ShowPreview
        ElseIf IsNothing(FilePath) Then
            MessageBox.Show(My.Resources.PrintTemplateNotFound)
        Else
            System.Diagnostics.Process.Start(FilePath.ToString)
        End If
    End Sub
    
    Public Sub ExportExcel(RowInfo As Object)
        Dim FilePath = CreatePreview(RowInfo)
        Dim XtraReportTemplate As XtraReportTemplate = TryCast(FilePath, XtraReportTemplate)
        If Not IsNothing(XtraReportTemplate) Then
            ' Only a report template is exported. Any other result but Nothing is opened through
            ' the shell, just as in Preview.
            DocumentPrint(XtraReportTemplate, PrintMode.ExportToExcel, 0, "", True, "")
        ElseIf IsNothing(FilePath) Then
            MessageBox.Show(My.Resources.PrintTemplateNotFound)
        Else
            System.Diagnostics.Process.Start(FilePath.ToString)
        End If
    End Sub

    Public Sub ExportWord(RowInfo As Object)
        Dim FilePath = CreatePreview(RowInfo)
        Dim XtraReportTemplate As XtraReportTemplate = TryCast(FilePath, XtraReportTemplate)
        If Not IsNothing(XtraReportTemplate) Then
            ' Same branching as ExportExcel, but the template is exported through the Word print
            ' mode.
            DocumentPrint(XtraReportTemplate, PrintMode.ExportToWord, 0, "", True, "")
        ElseIf IsNothing(FilePath) Then
            MessageBox.Show(My.Resources.PrintTemplateNotFound)
        Else
            System.Diagnostics.Process.Start(FilePath.ToString)
        End If
    End Sub

    ''' <summary>
    ''' Name of the default command. An empty string means the edit command. FillMenuFromRibbon
    ''' compares this with a bar item's BarItemName, while FillMenu and ExecuteDefaultFunction
    ''' compare it with an item's Content.
    ''' </summary>
    Protected Overridable Function GetDefaultFunction() As String
        Return ""
    End Function

    ''' <summary>
    ''' The first line of the composed title and the viewer's tooltip.
    ''' </summary>
    Public Overridable Function CaptionToolTip() As String
        Return Caption()
    End Function

    Public Overridable Function ReportTitle() As String
        Return ComposeTitle()
    End Function
    ''' <summary>
    ''' Example: CaptionToolTip "Sales" with one parameter captioned "Date", Value Nothing and
    ''' Format "dd/MM/yyyy" gives "Sales", a new line, then "   Date  - " followed by
    ''' Resources.CompareOpEmpty. A parameter whose IncludeCaptionToolTip is False adds no line.
    ''' </summary>
    Public Function ComposeTitle() As String
        Dim sb As New System.Text.StringBuilder
        sb.Append(CaptionToolTip)
        Dim CodeValues As Dictionary(Of String, String)
        For Each param In Parameters.Values
            If param.IncludeCaptionToolTip Then
                sb.AppendLine()
                sb.Append(Space(3))
                sb.Append(param.Caption)
                sb.Append("  - ")
                ' String values are tested first. A whitespace string means no filter and prints
                ' Resources.All.
                If TypeOf param.Value Is String Then
                    If String.IsNullOrWhiteSpace(param.Value.ToString) Then
                        sb.Append(Resources.All)
                    Else
                        If IsNothing(param.DataView) Then
                            sb.Append("""")
                            sb.Append(param.Value.ToString)
                            sb.Append("""")
                        Else
                            ' The DataView translates a stored code into its display text.
                            ' Example: Value "A1" whose dictionary maps "A1" to a store name
                            ' prints that name; if the dictionary is Nothing or lacks the key, the
                            ' code is printed in quotes as "A1".
                            CodeValues = param.DataView.GetKeyValuesDict
                            If CodeValues Is Nothing OrElse Not CodeValues.ContainsKey(param.Value.ToString) Then
                                sb.Append("""")
                                sb.Append(param.Value.ToString)
                                sb.Append("""")

                            Else
                                sb.Append(CodeValues(param.Value.ToString))
                            End If
                        End If

                    End If
                ElseIf IsNothing(param.Value) Then
                    ' An empty date parameter reads as the empty comparison rather than as All.
                    If StringExtension.Inlist(param.Format, "dd/MM/yy", "dd/MM/yyyy") Then
                        sb.Append(Resources.CompareOpEmpty)
                    Else
                        sb.Append(Resources.All)
                    End If
                Else
                    If TypeOf param.Value Is Boolean Then
                        sb.Append(If(CBool(param.Value), Resources.Yes, Resources.No))
                    Else
                        If String.IsNullOrWhiteSpace(param.Format) Then
                            sb.Append(param.Value.ToString)
                        Else
                            ' VB Format applies the stored pattern, so a date with "dd/MM/yy"
                            ' prints as day/month/two-digit year.
                            sb.Append(Format(param.Value, param.Format))
                        End If
                    End If
                End If
            End If
        Next
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Clears the menu and user functions, then adds standard links in a fixed order: add, edit,
    ''' preview, delete, copy, history. The link whose BarItemName equals the default function, or
    ''' the edit button's name when none is set, gets the DefButtonTemplate from application
    ''' resources.
    ''' </summary>
    Protected Sub FillMenuFromRibbon()
        Dim ContextMenuItem As BarButtonItemLink
        Dim FuncName As String
        FuncName = GetDefaultFunction()
        If FuncName = "" Then FuncName = ReportPanel.bDataViewEdit.Name
        ClearMenu()
        If IsNothing(ReportPanel.ReportContextMenu) Then
            ReportPanel.ReportContextMenu = New PopupMenu()
        End If
        ' After ClearMenu this is the same collection as MyContextMenu.ItemLinks, so later
        ' separators and subclass items land after these links.
        Dim ItemLinks As BarItemLinkCollection = ReportPanel.ReportContextMenu.ItemLinks

        If AllowAdd Then
            ContextMenuItem = ReportPanel.bDataViewAdd.CreateLink
            If FuncName = ContextMenuItem.BarItemName Then
                ContextMenuItem.Item.ContentTemplate = DirectCast(System.Windows.Application.Current.Resources.Item("DefButtonTemplate"), DataTemplate)
            End If
            ItemLinks.Add(ContextMenuItem)
        End If
        If AllowEdit Then
            ContextMenuItem = ReportPanel.bDataViewEdit.CreateLink
            If FuncName = ContextMenuItem.BarItemName Then
                'Look for template
                ContextMenuItem.Item.ContentTemplate = DirectCast(System.Windows.Application.Current.Resources.Item("DefButtonTemplate"), DataTemplate)
            End If
            ItemLinks.Add(ContextMenuItem)
        End If
        If AllowPreview Then
            ContextMenuItem = ReportPanel.bDataViewDocument.CreateLink
            If FuncName = ContextMenuItem.BarItemName Then
                ContextMenuItem.Item.ContentTemplate = DirectCast(System.Windows.Application.Current.Resources.Item("DefButtonTemplate"), DataTemplate)
            End If
            ItemLinks.Add(ContextMenuItem)
        End If
        If AllowDelete Then
            ContextMenuItem = ReportPanel.bDataViewDelete.CreateLink
            If FuncName = ContextMenuItem.BarItemName Then
                'Look for template
                ContextMenuItem.Item.ContentTemplate = DirectCast(System.Windows.Application.Current.Resources.Item("DefButtonTemplate"), DataTemplate)
            End If
            ItemLinks.Add(ContextMenuItem)
        End If

        If AllowCreateCopy Then
            ContextMenuItem = ReportPanel.bDataViewCreateCopy.CreateLink
            If FuncName = ContextMenuItem.BarItemName Then
                ContextMenuItem.Item.ContentTemplate = DirectCast(System.Windows.Application.Current.Resources.Item("DefButtonTemplate"), DataTemplate)
            End If
            ItemLinks.Add(ContextMenuItem)
        End If

        ' Document history is never offered when SystemType is InternetTradeAdmin. When it is offered, a
        ' separator sets it apart from the other commands.
        If SettingsHelper.SystemType <> SystemTypes.InternetTradeAdmin AndAlso AllowDocumentHistory Then
            ContextMenuItem = ReportPanel.bDocumentHistory.CreateLink
            If FuncName = ContextMenuItem.BarItemName Then
                ContextMenuItem.Item.ContentTemplate = DirectCast(System.Windows.Application.Current.Resources.Item("DefButtonTemplate"), DataTemplate)
            End If
            AddContextMenuSeparator()
            ItemLinks.Add(ContextMenuItem)
        End If
    End Sub
    ''' <summary>
    ''' Builds the standard links, a separator, then the subclass items. A second pass highlights
    ''' any item whose Content equals GetDefaultFunction, so subclass items can be the default by
    ''' caption. Links without an item, such as separators, are skipped.
    ''' </summary>
    Public Sub FillMenu(RowInfo As Object)
        FillMenuFromRibbon()
        AddContextMenuSeparator()
        FillContextMenu(RowInfo)
        For Each item As BarItemLink In MyContextMenu.ItemLinks
            If Not IsNothing(item.Item) Then
                If item.Item.Content.ToString = GetDefaultFunction() Then
                    item.Item.ContentTemplate = DirectCast(System.Windows.Application.Current.Resources.Item("DefButtonTemplate"), DataTemplate)
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Hook for subclasses to call AddContextMenuFunction and AddContextMenuSeparator.
    ''' MyContextMenu is already set by ClearMenu when this runs.
    ''' </summary>
    Protected Overridable Sub FillContextMenu(RowInfo As Object)

    End Sub

    ''' <summary>
    ''' Registers a parameter for ComposeTitle. A blank name throws InvalidOperationException before
    ''' anything is stored. The name is trimmed, so "Date " and "Date" collide.
    ''' </summary>
    Protected Sub AddParameter(name As String, caption As String, defaultValue As Object, Optional format As String = "",
                               Optional IncludeCaptionToolTip As Boolean = True, Optional DataView As IDataView = Nothing)
        If String.IsNullOrWhiteSpace(name) Then
            Throw New InvalidOperationException("Parameter name is empty.")
        Else
            Dim rp As New ReportViewerParameter
            With rp
                .Name = Trim(name)
                .Caption = caption
                .Value = defaultValue
                .Format = format
                .IncludeCaptionToolTip = IncludeCaptionToolTip
                .DataView = DataView
            End With

            Parameters.Add(rp.Name, rp)

        End If
    End Sub

    ''' <summary>
    ''' Stores the operation context, then shows the report when either no dialog is needed or the
    ''' dialog returns True. The progress window is queued at ApplicationIdle on the host
    ''' dispatcher, so it opens only after pending UI work finishes.
    ''' </summary>
    Public Sub [Show](Optional UseParamValues As Boolean = False, Optional bOpenAsChild As Boolean = True)
        Try
            Settings.HostingEnvironment.BOS.CSBase.StoreOperationContext(Caption, Resources.ReportView)
            If (DialogSupported AndAlso ShowDialog(UseParamValues, False)) OrElse Not DialogSupported Then
                ReportPanel.Caption = Caption()
                ReportPanel.ToolTip = CaptionToolTip()
                ReportPanel.ShowInner = bOpenAsChild
                Settings.HostingEnvironment.Dispatcher.Invoke(
                New ShowProgressWindowDelegate(AddressOf ShowProgressWindow),
                System.Windows.Threading.DispatcherPriority.ApplicationIdle, Me)
            End If
            Settings.HostingEnvironment.BOS.CSBase.ClearOperationContext()
        Catch ex As Exception
            Settings.HostingEnvironment.ErrorHandler(ex)
        End Try
    End Sub

    'Обертка для вызова BeforeLoad в отдельном ператоре
    Public Sub BeforeLoadWrapper()
        ' Whatever BeforeShowReport does, the Finally block resets the cursor and adds a
        ' placeholder caption row when the panel has no rows, even after an exception.
        Try
            BeforeShowReport()
        Catch ex As Exception
            Settings.HostingEnvironment.ErrorHandler(ex)
        Finally
            System.Windows.Input.Mouse.OverrideCursor = Nothing
            If ReportPanel.RepRows.Count = 0 Then ReportPanel.AddString("Report is empty!", AsRepRowStyle.CaptionRow, Nothing, 0D)
        End Try
    End Sub
    Private Delegate Sub ShowProgressWindowDelegate([rep] As AsReport)
    ''' <summary>
    ''' Opens ReportLoadProgressWindow on a new thread set to STA, as WPF windows require. The
    ''' thread first takes the application's culture so the window's text matches the rest of the
    ''' UI. ShowDialog blocks that thread until the window closes, and InvokeShutdown then stops its
    ''' dispatcher so the thread can end.
    ''' </summary>
    Private Sub ShowProgressWindow([rep] As AsReport)
        Try
            Dim thread = New System.Threading.Thread(
                Sub()
                    SettingsHelper.SetCurrentThreadCulture(Settings.GetCurrentCultureName(False))
                    Dim win = New ReportLoadProgressWindow(Me)
                    win.ShowDialog
                    win.Dispatcher.InvokeShutdown()
                End Sub)

            thread.SetApartmentState(System.Threading.ApartmentState.STA)
            thread.Start
        Catch ex As Exception
            Settings.HostingEnvironment.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Listeners of StatusChanged receive this report as sender.
    ''' </summary>
    Public Sub ShowStatus(message As String)
        RaiseEvent StatusChanged(Me, message)
    End Sub

    ''' <summary>
    ''' Hook run by BeforeLoadWrapper before the report is shown. The default does nothing and
    ''' returns True.
    ''' </summary>
    Public Overridable Function BeforeShowReport() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Rebuilds the whole menu for the given row, then trims one separator from each end. Example:
    ''' if FillContextMenu adds nothing, the separator added by FillMenu ends up last and is
    ''' removed.
    ''' </summary>
    Public Sub GetContextMenu(RowInfo As Object)
        If IsNothing(ReportPanel.ReportContextMenu) Then
            ReportPanel.ReportContextMenu = New DevExpress.Xpf.Bars.PopupMenu()
        End If
        MyContextMenu = ReportPanel.ReportContextMenu
        MyContextMenu.ItemLinks.Clear()
        FillMenu(RowInfo)
        If Not IsNothing(MyContextMenu) AndAlso MyContextMenu.ItemLinks.Count > 0 AndAlso
            Not IsNothing(TryCast(MyContextMenu.ItemLinks(MyContextMenu.ItemLinks.Count - 1), BarItemLinkSeparator)) Then
            MyContextMenu.ItemLinks.RemoveAt(MyContextMenu.ItemLinks.Count - 1)
        End If
        If Not IsNothing(MyContextMenu) AndAlso MyContextMenu.ItemLinks.Count > 0 AndAlso
            Not IsNothing(TryCast(MyContextMenu.ItemLinks(0), BarItemLinkSeparator)) Then
            MyContextMenu.ItemLinks.RemoveAt(0)
        End If
    End Sub

    ''' <summary>
    ''' Resets the menu and the caption-to-delegate map. It also removes bar items tagged
    ''' "UserFunction" from the BarManager, which are the ones AddContextMenuFunction registered
    ''' with a delegate, so they do not pile up across rebuilds.
    ''' </summary>
    Public Sub ClearMenu()
        If IsNothing(ReportPanel.ReportContextMenu) Then
            ReportPanel.ReportContextMenu = New DevExpress.Xpf.Bars.PopupMenu()
        End If
        MyContextMenu = ReportPanel.ReportContextMenu
        MyContextMenu.ItemLinks.Clear()
        UserFunctions.Clear()

        'Потом удаляем "пользовательские" меню из краскивера ReportPanel
        With ReportPanel.BarManager.Items
            Dim I As Integer = 0
            'Цикл с шагом, чтобы не пропустить подряд размещенные меню
            Do While I < .Count
                ' Items with no tag or another tag are kept. The index stays put after a removal
                ' because the next item shifts into that slot.
                If IsNothing(.Item(I).Tag) OrElse Not .Item(I).Tag.ToString = "UserFunction" Then
                    I = I + 1
                Else
                    .RemoveAt(I)
                End If
            Loop
        End With

    End Sub
    ''' <summary>
    ''' Separators are trimmed from both ends of the menu later by GetContextMenu.
    ''' </summary>
    Public Sub AddContextMenuSeparator()
        If Not IsNothing(MyContextMenu) Then MyContextMenu.ItemLinks.Add(New BarItemLinkSeparator)
    End Sub

    Public Sub AddContextMenuFunction(ItemCaption As String, Func As ContextMenuFunction, Optional ImgSource As System.Windows.Media.ImageSource = Nothing,
                                      Optional IsRibbonFunction As Boolean = False, Optional IsEnabled As Boolean = True)
        ' Lets subclasses add items even before ClearMenu or GetContextMenu has run, by setting up
        ' and emptying the shared menu here.
        If IsNothing(MyContextMenu) Then
            If IsNothing(ReportPanel.ReportContextMenu) Then
                ReportPanel.ReportContextMenu = New DevExpress.Xpf.Bars.PopupMenu()
            End If
            MyContextMenu = ReportPanel.ReportContextMenu
            MyContextMenu.ItemLinks.Clear()
            UserFunctions.Clear()
        End If
        With MyContextMenu
            Dim bar As New BarButtonItem
            bar.IsEnabled = IsEnabled 'Returns True; can be changed, when implementing conditional (in)operability of menu-item
            bar.Content = ItemCaption.ToString
            If Not IsNothing(ImgSource) Then bar.Glyph = ImgSource
            ' The "SYS" or empty tag lasts only when no delegate is given. Items with a delegate
            ' are retagged "UserFunction" so ClearMenu can find and remove them.
            If IsRibbonFunction Then
                bar.Tag = "SYS"
            Else
                bar.Tag = ""
            End If
            If Not IsNothing(Func) Then
                ' Dictionary.Add throws on a repeated caption before the item is registered or
                ' linked. Items without a delegate get no click handler and are not added to the
                ' BarManager.
                UserFunctions.Add(ItemCaption, Func)
                bar.Tag = "UserFunction"
                ReportPanel.BarManager.Items.Add(bar)
                AddHandler bar.ItemClick, AddressOf ExecuteUserFunction
            End If
            .ItemLinks.Add(bar.CreateLink)
        End With
    End Sub

    Public Function ActiveRowInfo() As Object
        Return ReportPanel.ActiveRowInfo
    End Function

    ''' <summary>
    ''' Resolves the clicked item by its caption. If the caption matches one of the viewer's
    ''' standard commands, that command's item is clicked instead of the delegate. Otherwise the
    ''' delegate is wrapped in ReportMenuItem and run synchronously on the panel dispatcher with the
    ''' active row. Unknown captions only return focus to the panel.
    ''' </summary>
    Public Sub ExecuteUserFunction(sender As Object, e As RoutedEventArgs)
        Try
            Dim bar As BarButtonItem
            bar = TryCast(sender, BarButtonItem)
            If UserFunctions.ContainsKey(bar.Content) AndAlso Not IsNothing(UserFunctions(bar.Content)) Then
                Dim BarContent As String = bar.Content.ToString
                If BarContent = ReportPanel.AddFunction.Item.Content.ToString Then
                    ReportPanel.AddFunction.Item.PerformClick()
                ElseIf BarContent = ReportPanel.EditFunction.Item.Content.ToString Then
                    ReportPanel.EditFunction.Item.PerformClick()
                ElseIf BarContent = ReportPanel.CreateCopyFunction.Item.Content.ToString Then
                    ReportPanel.CreateCopyFunction.Item.PerformClick()
                ElseIf BarContent = ReportPanel.DeleteFunction.Item.Content.ToString Then
                    ReportPanel.DeleteFunction.Item.PerformClick()
                ElseIf BarContent = ReportPanel.PreviewFunction.Item.Content.ToString Then
                    ReportPanel.PreviewFunction.Item.PerformClick()
                ElseIf SettingsHelper.SystemType <> SystemTypes.InternetTradeAdmin AndAlso bar.Content.ToString = ReportPanel.DocumentHistoryFunction.Item.Content.ToString Then
                    ReportPanel.DocumentHistoryFunction.Item.PerformClick()
                Else
                    Dim func As New ReportMenuItem(UserFunctions(bar.Content))
                    If Not IsNothing(func) Then
                        ReportPanel.Dispatcher.Invoke(func.Invoker, ReportPanel.ActiveRowInfo())
                    End If
                End If
            Else
                ReportPanel.SetFocus()
            End If
        Catch ex As Exception
            Settings.HostingEnvironment.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the menu first so UserFunctions holds this row's delegates. An empty default falls
    ''' back to the edit caption, unless neither edit nor view is allowed, in which case nothing
    ''' happens.
    ''' </summary>
    Public Sub ExecuteDefaultFunction()
        FillMenu(ReportPanel.ActiveRowInfo)
        Dim DefFunction As String = GetDefaultFunction()
        If DefFunction = "" Then
            If Not AllowView AndAlso Not AllowEdit Then Return
            DefFunction = ReportPanel.EditFunction.Item.Content.ToString
        End If
        Try
            If DefFunction = ReportPanel.AddFunction.Item.Content.ToString Then
                ReportPanel.AddFunction.Item.PerformClick()
            ElseIf DefFunction = ReportPanel.EditFunction.Item.Content.ToString Then
                ' The edit command falls back to view. Example: AllowEdit False and AllowView True
                ' opens the row with ReportPanel.View.
                If AllowEdit Then
                    ReportPanel.Edit()
                Else
                    If AllowView Then
                        ReportPanel.View()
                    End If
                End If
            ElseIf DefFunction = ReportPanel.CreateCopyFunction.Item.Content.ToString Then
                ReportPanel.CreateCopyFunction.Item.PerformClick()
            ElseIf DefFunction = ReportPanel.DeleteFunction.Item.Content.ToString Then
                ReportPanel.DeleteFunction.Item.PerformClick()
            ElseIf DefFunction = ReportPanel.PreviewFunction.Item.Content.ToString Then
                ReportPanel.PreviewFunction.Item.PerformClick()
            ElseIf SettingsHelper.SystemType <> SystemTypes.InternetTradeAdmin AndAlso DefFunction = ReportPanel.DocumentHistoryFunction.Item.Content.ToString Then
                ReportPanel.DocumentHistoryFunction.Item.PerformClick()
            Else
                ' A default that matches no standard command and no registered caption does
                ' nothing.
                If UserFunctions.ContainsKey(DefFunction) Then
                    Dim func As New ReportMenuItem(UserFunctions(DefFunction))
                    If Not IsNothing(func) Then
                        ReportPanel.Dispatcher.Invoke(func.Invoker, ReportPanel.ActiveRowInfo())
                    End If
                End If
            End If
        Catch ex As Exception
            Settings.HostingEnvironment.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' UpdateData sets this to True before reloading; Show leaves it unchanged.
    ''' </summary>
    Public Property IsUpdate As Boolean
    Public Property IsCanceled As Boolean = False
    ''' <summary>
    ''' Reloads through the same idle-priority progress window path as Show, without the dialog or
    ''' the caption and tooltip setup.
    ''' </summary>
    Public Sub UpdateData()
        Try
            IsUpdate = True
            Settings.HostingEnvironment.Dispatcher.Invoke(
                New ShowProgressWindowDelegate(AddressOf ShowProgressWindow),
                System.Windows.Threading.DispatcherPriority.ApplicationIdle, Me)
        Catch ex As Exception
            Settings.HostingEnvironment.ErrorHandler(ex)
        End Try

    End Sub
End Class
