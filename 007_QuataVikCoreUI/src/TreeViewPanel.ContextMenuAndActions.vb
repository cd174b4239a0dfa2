' Builds the ribbon pages and the tree's right-click menu for this panel, and runs its data
' actions (add, edit, view, delete, copy, refresh, export, print) by handing them to itv.
' InitializeContextAndCategoryFunctions creates CategoryRibbon and an empty ContextRibbon. Later,
' ExecuteDefaultFunction and TreeContextMenu_Opening each call ResetContextFunctions, which swaps
' in a new ContextRibbon and drops non-ribbon entries from DwpFunctions, then let itv refill it.
' After that they either invoke the default function or build the menu. Action methods store an
' operation context in CSBase and close ShownGridMenu before delegating, and the permission
' properties forward to itv on every read.
Imports QuataVik.Cloud.Client
Imports DevExpress.Data.Extensions
Imports DevExpress.Mvvm.Native
Imports DevExpress.XtraPrinting.Native
Imports DevExpress.Xpf.Ribbon
Imports DevExpress.Xpf.Map
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Bars
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Data


Partial Public Class TreeViewPanel
    Inherits DevExpress.Xpf.Docking.DocumentPanel





    ' -----------------------------------------------------------------------------------
    ' Ribbon
    ' -----------------------------------------------------------------------------------




    ''' <summary>
    ''' Заполнение контекстной панели и вызов функции по умолчанию
    ''' </summary>
    Private Sub ExecuteDefaultFunction()

        Try
            ' itv names the default function; a blank name falls back to the edit button's name.
            DefaultFunction = itv.GetDefaultFunction()
            If String.IsNullOrWhiteSpace(DefaultFunction) Then
                DefaultFunction = bDataViewEdit.Name
                ' A Return inside Try still runs the Finally block, so the operation context is
                ' cleared on this early exit too.
                If Not AllowEdit And Not AllowView Then Return
            End If

            ' начинаем заполнение контекстных кнопок
            ContextRibbon.FillingCompleted = False

            ' очищаем контекстное меню
            ResetContextFunctions()
            ' заполняем контекстные функции представления
            itv.InitContextFunctions()

            ' заканчиваем заполнение контекстных кнопок
            ContextRibbon.FillingCompleted = True


            ' Functions registered in DwpFunctions, either by the refill above or kept as ribbon
            ' items, win over the built-in names. BeginInvoke queues the invoker on the UI thread,
            ' so it runs after this method and its Finally have finished.
            If DwpFunctions.ContainsKey(DefaultFunction) Then

                Dispatcher.BeginInvoke(DwpFunctions(DefaultFunction).Invoker)

            Else
                ' Вызываем по умолчанию одну из стандартных функций представления
                If DefaultFunction = AddFunction.Item.Name Then
                    Add()
                End If
                ' When the default is edit but editing is not allowed, viewing is used instead:
                ' with AllowEdit False and AllowView True, View() runs; with both False, nothing
                ' runs.
                If DefaultFunction = EditFunction.Item.Name Then
                    If AllowEdit Then
                        Edit()
                    Else
                        If AllowView Then
                            View()
                        End If
                    End If
                End If
                If DefaultFunction = DeleteFunction.Item.Name Then Delete()
                If DefaultFunction = CreateCopyFunction.Item.Name Then CreateCopy()
                ' The preview default is opened in print-preview mode.
                If DefaultFunction = PreviewFunction.Item.Name Then PreviewDoc(PrintMode.PrintPreview)
                If DefaultFunction = DocumentHistoryFunction.Item.Name Then DocumentHistory()


            End If

        Catch ex As Exception
            ' Failures are reported to the host's error handler and not rethrown to the caller.
            Settings.HostingEnvironment().ErrorHandler(ex)
        Finally
            ' Clears the operation context that the action methods store with
            ' StoreOperationContext, on success and on failure.
            Settings.HostingEnvironment.BOS.CSBase.ClearOperationContext()
        End Try

    End Sub


    ''' <summary>
    ''' Блок функций заполнения контекстной панели
    ''' </summary>
    ''' <remarks>Процедура вызывается при загрузке окна и обновлении</remarks>
    Private Sub InitializeContextAndCategoryFunctions()

        ' Начальное добавление на Ribbon-панель

        ' функции отчетной области приложения
        CategoryRibbon = New AsRibbon
        ' The category page takes the panel caption, and then itv adds its functions to it.
        CategoryRibbon.Caption = Caption
        itv.InitPanelRibbonFunctions()

        ' The page is attached only when itv put something into it; empty groups are pruned first.
        If Not CategoryRibbon.IsEmpty Then

            CategoryRibbon.DeleteEmptyGroups()

            If Not RibbonDefaultPageCategory.Pages.Contains(CategoryRibbon) Then
                ' Inserted at Count - 1, that is, before the current last page, so the last page
                ' stays last. With 3 pages, the new one goes to index 2 and the old third page
                ' moves to fourth. This needs at least one existing page.
                RibbonDefaultPageCategory.Pages.Insert(RibbonDefaultPageCategory.Pages.Count - 1, CategoryRibbon)
                ' Binding to this panel's IsActive shows the page only while this document panel
                ' is active.
                CategoryRibbon.SetBinding(RibbonPage.IsVisibleProperty, New Binding("IsActive") With {.Source = Me})
            End If

        End If
        ' Marked complete whether or not the page was attached.
        CategoryRibbon.FillingCompleted = True

        ' функции контекстного меню
        ContextRibbon = New AsRibbon
        ' ContextRibbon starts empty; it is filled later, when the default function runs or when
        ' the tree menu opens.
        ContextRibbon.FillingCompleted = True

    End Sub


    ''' <summary>
    ''' Rebuilds the tree's context menu every time it opens. It adds the standard buttons first,
    ''' then flagged category-ribbon functions, then the freshly refilled context ribbon: group 0
    ''' inline and the other groups as submenus.
    ''' </summary>
    Private Sub TreeContextMenu_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs)

        ' No menu is built when no row is focused (negative handle) while rows are visible; with
        ' an empty tree, the menu is still built.
        If Tree.View.FocusedRowHandle < 0 AndAlso Tree.VisibleRowCount > 0 Then Return

        ' Recorded so that the action methods can close this popup through
        ' ShownGridMenu?.ClosePopup().
        ShownGridMenu = TreeContextMenu


        ' Same fallback as ExecuteDefaultFunction, but without the permission check, since it is
        ' only used to highlight a button.
        Dim defFunction As String = itv.GetDefaultFunction()
        If String.IsNullOrWhiteSpace(defFunction) Then defFunction = bDataViewEdit.Name


        ' Menu contents do not carry over between openings; every link is added again below.
        TreeContextMenu.ItemLinks.Clear()

        Try

            Dim nItem As BarItemLink

            ' -------------------------------------------------------------
            ' Стандартная функциональность дерева - добавление, изменение, удаление, копирование

            ' CreateLink - создание копии кнопки для добавления в контекстное меню
            ' После добавления кнопки в панель управления внутри контекстного меню
            ' сходства уже не будет, это две разные кнопки даже если они ссылаются на одну операцию

            nItem = bDataViewAdd.CreateLink()

            ' Only enabled buttons are added; disabled ones are left out, not shown greyed.
            If nItem.IsEnabled Then

                ' The button matching the default function gets DefButtonTemplate from the
                ' application resources to mark it.
                If defFunction = nItem.BarItemName Then nItem.Item.ContentTemplate = Application.Current.Resources("DefButtonTemplate")

                TreeContextMenu.ItemLinks.Add(nItem)

            End If


            nItem = bDataViewEdit.CreateLink()

            If nItem.IsEnabled Then

                If defFunction = nItem.BarItemName Then nItem.Item.ContentTemplate = Application.Current.Resources("DefButtonTemplate")

                TreeContextMenu.ItemLinks.Add(nItem)

            End If

            nItem = bDataViewDelete.CreateLink()

            If nItem.IsEnabled Then

                If defFunction = nItem.BarItemName Then nItem.Item.ContentTemplate = Application.Current.Resources("DefButtonTemplate")

                TreeContextMenu.ItemLinks.Add(nItem)

            End If

            nItem = bDataViewDocument.CreateLink()

            If nItem.IsEnabled Then

                If defFunction = nItem.BarItemName Then nItem.Item.ContentTemplate = Application.Current.Resources("DefButtonTemplate")

                TreeContextMenu.ItemLinks.Add(nItem)

            End If

            nItem = bDataViewCreateCopy.CreateLink()

            If nItem.IsEnabled Then

                If defFunction = nItem.BarItemName Then nItem.Item.ContentTemplate = Application.Current.Resources("DefButtonTemplate")

                TreeContextMenu.ItemLinks.Add(nItem)

            End If

            ' bDocumentHistory is cast to BarItem before CreateLink is called.
            nItem = CType(bDocumentHistory, BarItem).CreateLink

            If nItem.IsEnabled Then
                If defFunction = nItem.BarItemName Then nItem.Item.ContentTemplate = Application.Current.Resources("DefButtonTemplate")
                TreeContextMenu.ItemLinks.Add(nItem)
            End If

            ' -------------------------------------------------------------------------
            ' Вспомагательные функции из панели, относящейся к текущей открытой таблице
            ' То есть DocumentRibbon

            If Not CategoryRibbon.IsEmpty() Then

                ' A category group adds a separator only before its first item that is both
                ' enabled and flagged ShowInContextMenu, so a group with no such items adds
                ' nothing.
                For Each grp As RibbonPageGroup In CategoryRibbon.Groups

                    Dim first As Boolean = False

                    For Each item As BarButtonItemLink In grp.ItemLinks

                        ' здесь добавляются только те функции, у которых флаг показа в контекстном меню
                        ' Для основной ленты этот флаг недействителен
                        If item.IsEnabled AndAlso DwpFunctions(item.Item.Name).ShowInContextMenu Then

                            If Not first Then
                                TreeContextMenu.ItemLinks.Add(New BarItemLinkSeparator)
                                first = True
                            End If

                            If defFunction = item.BarItemName Then item.Item.ContentTemplate = Application.Current.Resources("DefButtonTemplate")

                            ' The item is registered with BarManager and then added to the menu as
                            ' the item itself, not as a new link.
                            BarManager.Items.Add(item.Item)
                            TreeContextMenu.ItemLinks.Add(item.Item)

                        End If

                    Next

                Next

            End If


            ' -------------------------------------------------------------
            ' Заполнение контекстного Ribbon

            ' очищаем контекстное меню
            ResetContextFunctions()

            ' The context ribbon is reset and refilled on every opening, so its functions reflect
            ' the state at the moment the menu opens.
            ContextRibbon.FillingCompleted = False
            ' заполняем контекстные функции представления
            itv.InitContextFunctions()
            ContextRibbon.FillingCompleted = True


            If Not ContextRibbon.IsEmpty Then

                ' Group 0 is the main set. Its buttons go straight into the menu after a
                ' separator, but only if at least one of its buttons counts as visible.
                If CountVisibleItemsOfAsRibbonGroup(ContextRibbon.Groups.Item(0)) > 0 Then

                    ' это линия-разделитель и основной набор кнопок
                    ShownGridMenu.ItemLinks.Add(New BarItemLinkSeparator)

                    ' -------------------------------------------------------------
                    ' Добавляем кнопки из группы 0, каждая на отельной строке контекстного меню
                    For Each item As BarItemLink In ContextRibbon.Groups.Item(0).ItemLinks

                        ' Separators inside group 0 are copied as new separators and not reused.
                        If TypeOf item Is BarItemLinkSeparator Then

                            ShownGridMenu.ItemLinks.Add(New BarItemLinkSeparator)

                        Else

                            If defFunction = item.BarItemName Then item.Item.ContentTemplate = Application.Current.Resources("DefButtonTemplate")

                            BarManager.Items.Add(item.Item)

                            ' Group 0 buttons are added as new links to their items; submenu
                            ' entries below add the items themselves.
                            ShownGridMenu.ItemLinks.Add(item.Item.CreateLink)

                        End If

                    Next

                End If

                ' ->вывод остальных групп в виде подменю

                For Each grp As RibbonPageGroup In ContextRibbon.Groups

                    ' Every group becomes a submenu unless it is named "Root" or has no countable
                    ' items. Group 0 is passed over here only if its name is "Root".
                    If grp.Name <> "Root" AndAlso CountVisibleItemsOfAsRibbonGroup(grp) > 0 Then

                        ' Создание подменю
                        ShownGridMenu.ItemLinks.Add(New BarItemLinkSeparator)

                        ' The submenu takes the group's caption and glyph and is registered with
                        ' BarManager like the other items.
                        Dim sm As New BarSubItem With {.Content = grp.Caption, .Glyph = grp.Glyph}
                        BarManager.Items.Add(sm)

                        For Each item As BarItemLink In grp.ItemLinks
                            If TypeOf item Is BarItemLinkSeparator Then
                                sm.ItemLinks.Add(New BarItemLinkSeparator)
                            Else
                                sm.ItemLinks.Add(item.Item)
                                BarManager.Items.Add(item.Item)
                            End If
                        Next

                        ' The submenu is added to the menu after its separator, as a link.
                        ShownGridMenu.ItemLinks.Add(sm.CreateLink())

                    End If

                Next

            End If

        Catch ex As Exception

            ' Errors go to the host handler; whatever was added before the failure stays in the
            ' menu.
            Settings.HostingEnvironment().ErrorHandler(ex)

        End Try


    End Sub


    ''' <summary>
    ''' Сбрасывает контекстную панель к начальному состоянию
    ''' </summary>
    ''' <remarks>В том числе и те, которые добавляются функции отчетной части</remarks>
    Private Sub ResetContextFunctions()

        ' The old context ribbon is replaced by a new empty one, not cleared in place.
        ContextRibbon = New AsRibbon

        ' DwpFunctions may be Nothing here; then only the ribbon is replaced.
        If Not IsNothing(DwpFunctions) Then
            ' Iterates indexes from the end so that each Remove leaves the indexes not yet visited
            ' valid. Entries with IsRibbonItem stay: 5 entries, 2 of them ribbon items, leave 2.
            For i = DwpFunctions.Count - 1 To 0 Step -1
                If Not DwpFunctions(DwpFunctions.Keys(i)).IsRibbonItem Then
                    DwpFunctions.Remove(DwpFunctions.Keys(i))
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Подсчет количества кнопок, которые будут отображаться в контекстном меню
    ''' </summary>
    ''' <param name="grp">Анализируемая группа на ленте</param>
    ''' <returns>Количество кнопок (элементов выполнения операции)</returns>
    Private Function CountVisibleItemsOfAsRibbonGroup(grp As RibbonPageGroup) As Integer

        Dim cnt As Integer = 0
        For Each item As BarItemLink In grp.ItemLinks
            ' Counts only enabled button links whose function is flagged ShowInContextMenu;
            ' separators and other link types are not counted. A group with one enabled flagged
            ' button, a separator and a disabled button gives 1. Each counted button's name must
            ' be a key in DwpFunctions.
            If TypeOf item Is BarButtonItemLink AndAlso item.IsEnabled AndAlso DwpFunctions(item.Item.Name).ShowInContextMenu Then
                cnt += 1
            End If
        Next
        Return cnt

    End Function



    ''' <summary>
    ''' Блок свойств, которые определяйт права доступа к таблицам
    ''' </summary>
    Default Public Property [AllowExecuteContextFunction](functionName As String) As Boolean
        Get

            ' Reports the enabled state of a registered function's button, and False for unknown
            ' names.
            If DwpFunctions.ContainsKey(functionName) Then
                Return DwpFunctions(functionName).BtnItem.IsEnabled
            Else
                Return False
            End If


        End Get
        Set(ByVal value As Boolean)

            ' Unknown names and ribbon items are ignored, so only functions that
            ' ResetContextFunctions removes can be switched; the state is lost when those entries
            ' are next removed.
            If DwpFunctions.ContainsKey(functionName) AndAlso Not DwpFunctions(functionName).IsRibbonItem Then
                DwpFunctions(functionName).BtnItem.IsEnabled = value
            End If

        End Set
    End Property

    ''' <summary>
    ''' Access flags are read from itv on every call and are not cached.
    ''' </summary>
    Public ReadOnly Property AllowAdd() As Boolean
        Get
            Return itv.AllowAdd
        End Get
    End Property

    Public ReadOnly Property AllowEdit() As Boolean
        Get
            Return itv.AllowEdit
        End Get
    End Property

    Public ReadOnly Property AllowDelete() As Boolean
        Get
            Return itv.AllowDelete
        End Get
    End Property

    Public ReadOnly Property AllowView() As Boolean
        Get
            Return itv.AllowView
        End Get
    End Property

    Public ReadOnly Property AllowCreateCopy() As Boolean
        Get
            Return itv.AllowCreateCopy
        End Get
    End Property

    Public ReadOnly Property AllowDocumentHistory() As Boolean
        Get
            Return itv.AllowDocumentHistory
        End Get
    End Property

    Public ReadOnly Property AllowExport() As Boolean
        Get
            Return itv.AllowExport
        End Get
    End Property

    Public ReadOnly Property AllowPreview() As Boolean
        Get
            Return itv.AllowPreview
        End Get
    End Property

    Public ReadOnly Property DialogSupported() As Boolean
        Get
            Return itv.DialogSupported
        End Get
    End Property

    ''' <summary>
    ''' Название отчета для вывода на печать или в почту
    ''' </summary>
    ''' <returns>строка, отображаемая на самом отчете при выводе</returns>
    ''' <remarks>Вообще используется при выводах только одного отчета.</remarks>
    Public ReadOnly Property ReportTitle() As String
        Get
            Return itv.ReportTitle
        End Get
    End Property

    Public ReadOnly Property HelpID() As String
        Get
            Return itv.HelpID
        End Get
    End Property

    ''' <summary>
    ''' Добавление элемента данных в справочник
    ''' </summary>
    Public Sub Add()
        ' Unlike the other actions, Add needs no current tree item. It checks the connection,
        ' stores the operation context, closes any open tree menu and delegates to itv.
        Settings.CheckConnectionState()
        Settings.HostingEnvironment().BOS().CSBase().StoreOperationContext(itv.Caption(), Core.Resources.NewAdd)
        ShownGridMenu?.ClosePopup()
        itv.Add()
    End Sub


    ''' <summary>
    ''' Редактирование элемента данных в справочнике
    ''' </summary>
    Public Sub Edit()

        ' Without a current tree item, the call returns silently before any connection check or
        ' context change.
        If Tree.CurrentItem Is Nothing Then Return
        Settings.CheckConnectionState()
        Settings.HostingEnvironment().BOS().CSBase().StoreOperationContext(itv.Caption(), Core.Resources.Edit)
        ShownGridMenu?.ClosePopup()
        ' Edit is called through the IDataView interface.
        CType(itv, IDataView).Edit()

    End Sub

    ''' <summary>
    ''' Просмотр элемента данных в справочнике
    ''' </summary>
    Public Sub View()

        ' Same sequence as Edit, ending with itv.View().
        If Tree.CurrentItem Is Nothing Then Return
        Settings.CheckConnectionState()
        Settings.HostingEnvironment().BOS().CSBase().StoreOperationContext(itv.Caption(), Core.Resources.View)
        ShownGridMenu?.ClosePopup()
        itv.View()

    End Sub

    ''' <summary>
    ''' Удаление элемента данных в справочнике
    ''' </summary>
    Public Sub Delete()

        ' Same guard and sequence as Edit, ending with itv.Delete().
        If Tree.CurrentItem Is Nothing Then Return
        Settings.CheckConnectionState()
        Settings.HostingEnvironment().BOS().CSBase().StoreOperationContext(itv.Caption(), Core.Resources.View)
        ShownGridMenu?.ClosePopup()
        itv.Delete()

    End Sub

    ''' <summary>
    ''' Создание копии элемента данных в справочнике
    ''' </summary>
    Public Sub CreateCopy()

        ' Same guard as Edit; the copy is made by itv.CreateCopy().
        If Tree.CurrentItem Is Nothing Then Return
        Settings.CheckConnectionState()
        Settings.HostingEnvironment().BOS().CSBase().StoreOperationContext(itv.Caption(), Core.Resources.Copy)
        ShownGridMenu?.ClosePopup()
        itv.CreateCopy()

    End Sub

    ''' <summary>
    ''' Формирует вызов модального окна
    ''' </summary>
    Public Sub ShowDialog()

        ' Only a True result from the dialog reloads the data and updates the ribbon item states.
        If itv.ShowDialog(True, True) Then
            Refresh()
            SetRibbonItemsStates()
        End If

    End Sub

    ''' <summary>
    ''' Обновляем данные в таблицах.в зависимости от настроек делаем это в фоновом режиме
    ''' или всем окном с созданием фонового потока. В данном случае мы не выполняем отдельного
    ''' центрального потока вывода на экран плавающего окна ожидания. 
    ''' </summary>
    Public Sub Refresh()

        ' The operation context stored here is cleared at the end of the method.
        Settings.CheckConnectionState()
        Settings.HostingEnvironment().BOS().CSBase().StoreOperationContext(itv.Caption(), Core.Resources.Refresh)

        ' признак прохождения обновления
        inRefresh = True

        ' BeforeLoadData runs before either loading path.
        itv.BeforeLoadData(Me)

        ' With LoadIndication.Allways, loading is handed to itv.ShowProgressWindow. Otherwise data
        ' loads synchronously between BeginDataUpdate and EndDataUpdate, and the Finally keeps
        ' those two paired even when loading throws.
        If itv.LoadingIndication = LoadIndication.Allways Then
            itv.ShowProgressWindow(Me)
        Else

            Tree.BeginDataUpdate()
            Try
                itv.LoadData()
                itv.AfterLoadData(Me)
            Finally
                ' при обновлении таблицы снимаем выделение со строк
                ClearSelection()
                Tree.EndDataUpdate()
            End Try

        End If


        ' Details are filled and columns fitted after either loading path.
        FillDetail()
        FitColumns()

        ' признак пройденного обновления
        inRefresh = False

        ' The expand/collapse toggle is reset to unchecked after each reload.
        bExpandCollapseNodes.IsChecked = False
        Settings.HostingEnvironment.BOS.CSBase.ClearOperationContext()

    End Sub


    ''' <summary>
    ''' exportFormat is both the dialog's default extension and the format switch: "XLS" in any case
    ''' writes .xls, and any other value writes .xlsx.
    ''' </summary>
    Public Sub ExportToExcel(ByVal exportFormat As String, Optional ByVal fileName As String = "c:\tmp\export", Optional SheetName As String = "Sheet1")

        Dim frm As New Microsoft.Win32.SaveFileDialog With {.DefaultExt = exportFormat, .Filter = "Excel Workbooks|*.xls;*.xlsx", .AddExtension = True, .OverwritePrompt = True, .Title = "Save file", .ValidateNames = True}

        ' itv's trimmed name is the suggested file name; the fileName argument is used only when
        ' that name is blank.
        If itv.Name.Trim = "" Then
            frm.FileName = fileName
        Else
            frm.FileName = itv.Name.Trim
        End If

        ' A cancelled dialog returns False, and nothing is exported.
        If frm.ShowDialog().Value Then

            'Имя файла, выбранное пользователем
            fileName = frm.FileName

            Dim report = CreateReport(False, False)
            ' If no report can be built, the method returns without a message.
            If report Is Nothing Then Return

            ' The selection is cleared before export.
            Tree.UnselectAll()

            Try
                If exportFormat.ToUpper = "XLS" Then
                    Dim xlsOptions = New DevExpress.XtraPrinting.XlsExportOptions()
                    xlsOptions.ShowGridLines = False
                    xlsOptions.ExportMode = DevExpress.XtraPrinting.XlsExportMode.SingleFile
                    xlsOptions.SheetName = SheetName
                    ' TextExportMode.Value writes cell values rather than formatted display text;
                    ' the XLSX branch below uses the same options.
                    xlsOptions.TextExportMode = DevExpress.XtraPrinting.TextExportMode.Value
                    report.ExportToXls(fileName, xlsOptions)
                Else
                    Dim xlsOptions = New DevExpress.XtraPrinting.XlsxExportOptions()
                    xlsOptions.ShowGridLines = False
                    xlsOptions.ExportMode = DevExpress.XtraPrinting.XlsxExportMode.SingleFile
                    xlsOptions.SheetName = SheetName
                    xlsOptions.TextExportMode = DevExpress.XtraPrinting.TextExportMode.Value
                    report.ExportToXlsx(fileName, xlsOptions)

                End If

                Try
                    ' Opens the exported file with its associated program; if that fails, a
                    ' message with the file path is shown instead.
                    Process.Start(fileName)
                Catch ex As Exception
                    MessageBox.Show(QuataVik.Core.UI.Resources.ExportOk & " " & fileName, QuataVik.Core.UI.Resources.FileExport)
                End Try

            Catch exIO As IO.IOException

                ' Matches the exception message text with Like; a match is reported as a readable
                ' file-in-use error naming the file, and any other IOException is passed on
                ' unchanged.
                If exIO.Message Like "The process cannot access the file * because it is being used by another process." Then
                    Settings.HostingEnvironment().ErrorHandler(New ASException(String.Format(Core.Resources.ApplicationCannotAccessTheFile, fileName)))
                Else
                    Settings.HostingEnvironment().ErrorHandler(exIO)
                End If

            Catch ex As Exception
                Settings.HostingEnvironment().ErrorHandler(ex)
            End Try
        End If

    End Sub


    ''' <summary>
    ''' Просмотр таблицы дерева 
    ''' </summary>
    Public Sub PreviewTree()

        ' The tree report gets an empty string argument and itv's name as its export name, then
        ' builds a grouped report of this panel.
        Dim txl As New AsTableReportTree("") With {.ExportName = itv.Name}
        txl.CreateGroupedReport(Me, True, True)

    End Sub

    ''' <summary>
    ''' Печать таблицы дерева
    ''' </summary>
    Public Sub PrintTree()

        Try
            ' Printing builds the report with a second flag of True, where export passes False;
            ' errors are shown in a message box rather than sent to the host handler.
            Dim report = CreateReport(False, True)
            DevExpress.Xpf.Printing.PrintHelper.Print(report)
        Catch ex As Exception
            MessageBox.Show(Core.Resources.ErrorWord & " - " & ex.Message, Core.Resources.Print, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

End Class
