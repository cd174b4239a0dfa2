' Shows the second analytic group directory as a grid through the generic DataView base. Add,
' copy, edit and view all go through ShowStandardEditDialog, which fills the dialog from the
' focused row and attaches a validation handler that saves the change. Each handler wraps its data
' provider call in BeginTrans/CommitTrans and then updates or refreshes the current view panel. On
' an exception the handler reports it and marks the dialog invalid, so the dialog stays open. The
' builder passes edit state (TS, ParentOld, Path) to the handlers through dialog.Properties, and
' export maps one row to one exchange object.
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Editors

Namespace Directories
    ''' <summary>
    ''' Grid and dialog front end for AnalyticGroup2Row records, with DataProvider set to an
    ''' AnalyticGroup2DataProvider.
    ''' </summary>
    Public Class AnalyticGroup2DataView
        Inherits DataView(Of AnalyticGroup2Row, BusinessObjects.BusinessObjectsServer)


        ''' <summary>
        ''' ShowAsTree only chooses the key of the first column: CodeForTree when True (the
        ''' default), plain Code when False. The other three columns are the same in both cases.
        ''' </summary>
        Public Sub New(Optional ShowAsTree As Boolean = True)
            DataProvider = BOS.Data.GetAnalyticGroup2DataProvider()
            With Columns
                If ShowAsTree Then
                    .Add("CodeForTree", Core.Resources.Code)
                Else
                    .Add("Code", Core.Resources.Code)
                End If
                .Add("Caption", Core.Resources.Name)
                .Add("Accumulative", BusinessObjects.Resources.Resources.AccumulativGroup)
                .Add("Parent", Core.Resources.Parent)
            End With
        End Sub

        Public Overrides ReadOnly Property Name() As String
            Get
                Return "AnalyticGroups2"
            End Get
        End Property

        Public Overrides Function Caption() As String
            Return BusinessObjects.Resources.Resources.AnalyticGroup2
        End Function

        ''' <summary>
        ''' This value is also passed to the edit dialog as its HelpId, so the grid and its dialogs
        ''' share one help entry.
        ''' </summary>
        Public Overrides ReadOnly Property HelpID() As String
            Get
                Return "Accounting_Lists_AnalyticalDimension2"
            End Get
        End Property


#Region " Operations "

        ''' <summary>
        ''' Проверка на доступность операции
        ''' </summary>
        Public Overrides ReadOnly Property AllowAdd() As Boolean
            Get
                Return AllowOperation
            End Get
        End Property

        Public Overrides ReadOnly Property AllowEdit() As Boolean
            Get
                Return AllowOperation
            End Get
        End Property

        ''' <summary>
        ''' Viewing is always allowed, while add, edit, copy, delete and export all depend on
        ''' AllowOperation.
        ''' </summary>
        Public Overrides ReadOnly Property AllowView() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property AllowCreateCopy() As Boolean
            Get
                Return AllowOperation
            End Get
        End Property

        Public Overrides ReadOnly Property AllowDelete() As Boolean
            Get
                Return AllowOperation
            End Get
        End Property

#End Region

#Region " Operation Add "

        ''' <summary>
        ''' A plain add passes forCreateCopy False, so the builder may still prefill Parent and
        ''' Caption from the focused row but never copies its code.
        ''' </summary>
        Public Overrides Sub Add()
            ShowStandardEditDialog(DialogWindowMode.NewMode, False)
        End Sub

#End Region

#Region " Operation CreateCopy "

        ''' <summary>
        ''' A copy uses NewMode with forCreateCopy True. The builder fills Caption, Parent and
        ''' Accumulative from the focused row and leaves Code at the suggested next value.
        ''' </summary>
        Public Overrides Sub CreateCopy()
            ShowStandardEditDialog(DialogWindowMode.NewMode, True)
        End Sub

#End Region

#Region " Operation Edit "

        Public Overrides Sub Edit()
            ShowStandardEditDialog(DialogWindowMode.EditMode, False)
        End Sub

#End Region

#Region " Operation View "

        Public Overrides Sub View()
            ShowStandardEditDialog(DialogWindowMode.ViewMode, False)
        End Sub

#End Region

#Region " Operation Delete "

        Public Overrides Sub Delete()
            ' Nothing happens when no row is focused.
            Dim row As AnalyticGroup2Row = Main.CurrentViewPanel.FocusedRow
            If row IsNot Nothing Then
                Dim dp As AnalyticGroup2DataProvider = DataProvider
                Dim Code As String = row.Code
                ' Validation runs before the confirmation prompt, so the user is asked only after
                ' the provider's check has returned.
                dp.ValidateDelete(Code) 'Проверка возможности удаления

                ' The code is trimmed only for the message text. The default button is No, so
                ' pressing Enter does not delete.
                If MessageBox.Show(String.Format(Core.Resources.ConfRecordDel, Code.Trim()), BusinessObjects.Common.CommonConst.ProgramName, System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question, System.Windows.MessageBoxResult.No) = System.Windows.MessageBoxResult.Yes Then
                    BOS.BeginTrans()
                    ' The row's TS value, read when the row was loaded, is passed along with the
                    ' code.
                    dp.Delete(Code, row.TS)
                    BOS.CommitTrans()
                    ' The panel is updated for this code only after the commit.
                    Main.CurrentViewPanel.Update(Code, True)
                End If
            End If
        End Sub

#End Region

#Region " View Edit "

        ''' <summary>
        ''' Builds the shared dialog for all four modes. It adds the fields first, then prefills
        ''' them from the focused row, then attaches the validation handler for the mode. View mode
        ''' gets no handler, so nothing is saved.
        ''' </summary>
        Private Sub ShowStandardEditDialog(ByVal mode As DialogWindowMode, Optional ByVal forCreateCopy As Boolean = False)
            Dim row As AnalyticGroup2Row = Nothing
            Dim dp As AnalyticGroup2DataProvider = DataProvider

            Dim dlg As New DialogWindow(Nothing) With {
                    .Caption = BusinessObjects.Resources.Resources.AnalyticGroup2,
                    .Mode = mode,
                    .HelpId = HelpID
                }

            'Код
            With dlg.AddStringControl("Code", Core.Resources.Code, 12, True, False)
                ' The code can be changed only in NewMode, which covers both add and copy. To
                ' rename an existing code, use the separate EditOnlyCode context function.
                .IsReadOnly = mode = DialogWindowMode.EditMode OrElse mode = DialogWindowMode.ViewMode
                If mode = DialogWindowMode.NewMode Then
                    ' New entries start with the stored next code, which AddStandardValidation
                    ' moves forward after each successful add.
                    .EditValue = BOS.Params.NextAnalyticGroup2
                End If
            End With

            'Наименование
            Dim captionEditor = dlg.AddStringControl("Caption", Core.Resources.Name, 255, True, False)
            ' The name stays editable in both new and edit modes and is locked only in view mode.
            captionEditor.IsReadOnly = mode = DialogWindowMode.ViewMode

            'Признак группы
            Dim isGroupEditor = dlg.AddBooleanControl("Accumulative", BusinessObjects.Resources.Resources.AccumulativGroup, False)

            'Группировка
            dlg.AddDropDownControl("Parent", Core.Resources.Parent, New AnalyticGroup2ListDataView("", ChartOfAccountsNodeType.InnerNode, True), False, False, False, True, -1)

            If mode = DialogWindowMode.EditMode OrElse mode = DialogWindowMode.ViewMode OrElse forCreateCopy Then
                row = Main.CurrentViewPanel.FocusedRow
                If row IsNot Nothing Then
                    Dim parent As String = ""
                    If Not String.IsNullOrWhiteSpace(row.Parent) Then
                        ' The parent is looked up in the cache. If the lookup returns Nothing,
                        ' Parent is set to an empty string, and saving the dialog then stores the
                        ' entry at top level.
                        Dim parentInfo As AnalyticGroup2CacheRow = BOS.Cache.AnalyticGroup2.GetAnalyticGroup2ByCode(row.Parent, True)
                        If parentInfo IsNot Nothing Then parent = parentInfo.Code
                    End If
                    ' For a copy the code field keeps NextAnalyticGroup2, so the copy does not
                    ' clash with the source code.
                    If Not forCreateCopy Then dlg.Value("Code") = row.Code
                    dlg.Value("Caption") = row.Caption
                    dlg.Value("Parent") = parent
                    dlg.Value("Accumulative") = row.Accumulative
                End If

            Else
                ' A plain add with a focused row uses that row as context. If the row is a group
                ' (Accumulative), the new entry goes under it; otherwise Parent is blank and the
                ' entry goes to top level. For example, a focused group "10" gives Parent "10".
                If Not IsNothing(Main.CurrentViewPanel.FocusedRow) Then 'Открытие карточки добавления в дочернем справочнике
                    row = Main.CurrentViewPanel.FocusedRow
                    If Not row Is Nothing Then
                        If row.Accumulative Then
                            dlg.Value("Parent") = row.Code
                        Else
                            dlg.Value("Parent") = ""
                        End If

                        dlg.Value("Caption") = row.Caption
                        ' Even when the focused row is a group, the new entry starts as a
                        ' non-group.
                        dlg.Value("Accumulative") = False
                    End If
                End If
            End If

            If mode = DialogWindowMode.NewMode Then
                AddHandler dlg.WindowValidation, AddressOf AddStandardValidation
            ElseIf mode = DialogWindowMode.EditMode Then
                'Определим возможность редактирования признака группировки
                isGroupEditor.IsReadOnly = BOS.CS.GetAnalyticCodeUsage(CStr(dlg.Value("Code")), 2)

                If row IsNot Nothing Then
                    'Подготовка к проверкам
                    dlg.Properties.Add("TS", row.TS)
                    dlg.Properties.Add("ParentOld", row.Parent)
                End If
                AddHandler dlg.WindowValidation, AddressOf EditStandardValidation
                dlg.SetFocusOnActivation = captionEditor
            End If

            dlg.ShowDialog()
        End Sub

        ''' <summary>
        ''' Runs when the add or copy dialog is confirmed. It saves the new entry and moves the
        ''' next-code counter forward in the same transaction.
        ''' </summary>
        Private Sub AddStandardValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
            Try
                Dim dp As AnalyticGroup2DataProvider = DataProvider
                With dialog
                    Dim code As String = DirectCast(.Value("Code"), String)
                    Dim caption As String = DirectCast(.Value("Caption"), String)
                    ' Only the parent is trimmed here; code and caption go to dp.Add as entered.
                    Dim parent As String = DirectCast(.Value("Parent"), String).Trim
                    Dim isGroup As Boolean = DirectCast(.Value("Accumulative"), Boolean)
                    BOS.BeginTrans()
                    dp.Add(code, caption, parent, isGroup)
                    ' The next suggested code comes from the code just saved, with the same
                    ' 12-character width as the code field.
                    BOS.Params.NextAnalyticGroup2 = QuataVik.Core.StringExtension.NextDocNum(code, 12)
                    BOS.CommitTrans()
                    Main.CurrentViewPanel.Refresh(False)
                End With
            Catch ex As Exception
                ' The error is reported and isValid is set to False, so the dialog stays open with
                ' focus returned to the Code field.
                ErrorHandler(ex)
                args.isValid = False
                args.SetFocusWhenInvalidSave = dialog.GetUIElement("Code")
            End Try
        End Sub

        ''' <summary>
        ''' Runs when the edit dialog is confirmed. It saves the changes, then either updates the
        ''' row in place or reloads the panel, depending on whether the parent changed.
        ''' </summary>
        Private Sub EditStandardValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
            Try
                Dim dp As AnalyticGroup2DataProvider = DataProvider
                With dialog
                    Dim code As String = DirectCast(.Value("Code"), String)
                    Dim caption As String = DirectCast(.Value("Caption"), String)
                    Dim parent As String = DirectCast(.Value("Parent"), String).Trim
                    Dim parentOld As String = DirectCast(.Properties("ParentOld"), String).Trim
                    Dim isGroup As Boolean = DirectCast(.Value("Accumulative"), Boolean)
                    BOS.BeginTrans()
                    dp.Edit(code, caption, isGroup, parent, parentOld, CType(.Properties("TS"), Byte()))
                    BOS.CommitTrans()

                    ' If the parent is unchanged, the row keeps its place and an in-place update
                    ' is enough.
                    If parentOld = parent.Trim Then
                        Main.CurrentViewPanel.Update(code, True)
                    Else
                        ' A changed parent moves the row in the tree, so the panel is reloaded.
                        ' For example, moving code "105" from parent "1" to "2" reloads the panel;
                        ' if exactly one matched row now has Parent "2", it is updated in place,
                        ' otherwise the panel is reloaded again and focus goes back to "105".
                        Main.CurrentViewPanel.Refresh(False)
                        Dim needRefresh As Boolean = True
                        Dim rowSatisfyFilter As List(Of Object) = Main.CurrentViewPanel.MatchedRows(code)
                        If rowSatisfyFilter.Count = 1 Then
                            Dim row As AnalyticGroup2Row = rowSatisfyFilter(0)
                            Dim rowNewParent As String = row.Parent.Trim
                            If rowNewParent = parent.Trim Then
                                needRefresh = False : Main.CurrentViewPanel.Update(code, True)
                            End If
                        End If
                        If needRefresh Then Main.CurrentViewPanel.Refresh(False) : Main.CurrentViewPanel.FocusRowByValue(code)
                    End If
                End With
            Catch ex As Exception
                ErrorHandler(ex)
                ' Unlike the add and rename handlers, this one does not choose which field gets
                ' focus after a failure.
                args.isValid = False
            End Try
        End Sub

        ''' <summary>
        ''' Вызов редактирования только кода
        ''' </summary>
        Protected Overrides Sub InitContextFunctions()
            With Main.CurrentViewPanel
                If Not IsNothing(.FocusedRow) AndAlso AllowEdit Then
                    .AddContextFunction("ContextFunctions", "EditOnlyCode", Core.Resources.EditCodeOfDirectories,
                                        AddressOf myFuncEditOnlyCode, "", "", True, True)
                End If
            End With
        End Sub

        ''' <summary>
        ''' Процедура изменения только кода, вызывается из кнопки контекстного меню
        ''' </summary>
        Private Sub myFuncEditOnlyCode()
            ' Opens a rename dialog for the focused row's code. ValidateEditOnlyCode runs before
            ' the dialog is built.
            Dim analyticRow As AnalyticGroup2Row = Nothing
            analyticRow = Main.CurrentViewPanel.FocusedRow
            If analyticRow IsNot Nothing Then
                Dim Dp As AnalyticGroup2DataProvider = DataProvider
                Dp.ValidateEditOnlyCode(analyticRow.Code)

                Dim dlg As New DialogWindow(Nothing) With {
                        .Caption = Core.Resources.EditCodeOfDirectories & " - " & BusinessObjects.Resources.Resources.AnalyticGroup2
                    }
                ' The old code appears in a read-only drop-down that lists every node type, so any
                ' focused entry can be shown.
                Dim oldCodeEditor = dlg.AddDropDownControl("OldCode", Core.Resources.OldCode,
                                                                New AnalyticGroup2ListDataView("", ChartOfAccountsNodeType.All, True), True, False, False, True, -1)
                oldCodeEditor.IsReadOnly = True
                Dim NewCodeControl As TextEditExt = dlg.AddStringControl("NewCode", Core.Resources.NewCode, 12, True, False)

                dlg.Value("OldCode") = analyticRow.Code
                dlg.SetFocusOnActivation = NewCodeControl
                ' TS and Path are kept for EditOnlyAnalytic2Code, which receives them along with
                ' the old and new codes.
                dlg.Properties.Add("TS", analyticRow.TS)
                dlg.Properties.Add("Path", analyticRow.Path)

                AddHandler dlg.WindowValidation, AddressOf EditOnlyCodeValidation
                dlg.ShowDialog()
            End If
        End Sub

        ''' <summary>
        ''' Изменение только кода
        ''' </summary>
        ''' <param name="dialog">Диалоговое окно</param>
        ''' <param name="args">Аргумент события Validate</param>
        Private Sub EditOnlyCodeValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
            Try
                Dim Dp As AnalyticGroup2DataProvider = DataProvider
                Dim NewCode As String = DirectCast(dialog.Value("NewCode"), String).Trim
                Dim OldCode As String = DirectCast(dialog.Value("OldCode"), String).Trim
                ' The codes are compared after trimming, so "101 " and "101" count as equal. In
                ' that case the throw goes to the Catch block below, which reports the error and
                ' keeps the dialog open with focus on NewCode.
                If NewCode = OldCode Then Throw New ASException(Core.Resources.NewCodeEqualToOldCode)
                BOS.BeginTrans()
                Dp.EditOnlyAnalytic2Code(OldCode, NewCode, DirectCast(dialog.Properties("Path"), String), CType(dialog.Properties("TS"), Byte()))
                BOS.CommitTrans()
                ' The whole panel is reloaded after a rename rather than one row being updated.
                Main.CurrentViewPanel.Refresh(False)
            Catch ex As Exception
                ErrorHandler(ex)
                args.isValid = False
                args.SetFocusWhenInvalidSave = dialog.GetUIElement("NewCode")
            End Try
        End Sub

#End Region

#Region " Operations Export "

        Public Overrides ReadOnly Property AllowExport() As Boolean
            Get
                Return AllowOperation
            End Get
        End Property

        ''' <summary>
        ''' Returns a one-element array, since exchangeObjs(0) declares an upper bound of 0. The
        ''' row's code, caption and parent are trimmed before export.
        ''' </summary>
        Public Overrides Function PrepareToExport(ByVal row As AnalyticGroup2Row) As Core.Exchange.ExchangeBase()
            Dim exchangeObjs(0) As Core.Exchange.ExchangeBase
            With exchangeObjs
                Dim groups2 As New Accountant.BusinessObjects.Exchange.AnalyticGroups2
                groups2.Code = row.Code.Trim
                groups2.Name = row.Caption.Trim
                groups2.Accumulative = row.Accumulative
                groups2.Parent = row.Parent.Trim
                exchangeObjs(0) = groups2
            End With
            Return exchangeObjs
        End Function

#End Region

    End Class
End Namespace
