' A directory grid and its dialogs for the first analytic group records: code (flat or tree form),
' caption, accumulative flag and parent. Add, copy, edit and view all go through one dialog
' builder, and delete and the code-only change use their own paths. Each write runs inside
' Main.BOS.BeginTrans/CommitTrans and then updates or refreshes Main.CurrentViewPanel. Every
' action starts from that panel's focused row. Saving happens in the dialogs' WindowValidation
' handlers, which report any exception and set the validation result to invalid.
Imports QuataVik.Core.UI
Imports DevExpress.Xpf.LayoutControl
Imports DevExpress.Xpf.Editors
Namespace Directories
    Public Class AnalyticGroup1DataView
        Inherits DataView(Of BusinessObjects.Directories.AnalyticGroup1Row, BusinessObjects.BusinessObjectsServer)
        ''' <summary>
        ''' ShowAsTree only picks which code column is shown: CodeForTree when True, plain Code when
        ''' False. The other three columns are the same either way.
        ''' </summary>
        Public Sub New(Optional ShowAsTree As Boolean = True)
            MyBase.New()
            ' Every action below casts this provider to AnalyticGroup1DataProvider, so the grid
            ' must be built with it.
            Me.DataProvider = Main.BOS.Data.GetAnalyticGroup1DataProvider()
            With Me.Columns
                If ShowAsTree Then
                    .Add("CodeForTree", Resources.Code)
                Else
                    .Add("Code", Resources.Code)
                End If
                .Add("Caption", Resources.Name)
                .Add("Accumulative", BusinessObjects.Resources.Resources.AccumulativGroup)
                .Add("Parent", Resources.Parent)
            End With
        End Sub
        ''' <summary>
        ''' Name returns a fixed key, separate from the localized Caption shown to the user.
        ''' </summary>
        Public Overrides ReadOnly Property Name() As String
            Get
                Return "AnalyticGroups1"
            End Get
        End Property
        Public Overrides Function Caption() As String
            Return BusinessObjects.Resources.Resources.AnalyticGroup1
        End Function
        Public Overrides ReadOnly Property HelpID() As String
            Get
                Return "Accounting_Lists_AnalyticalDimension1"
            End Get
        End Property
        ''' <summary>
        ''' Add, edit, copy, delete and export all follow the base AllowOperation flag. Viewing is
        ''' always allowed.
        ''' </summary>
        Public Overrides ReadOnly Property AllowAdd() As Boolean
            Get
                Return MyBase.AllowOperation
            End Get
        End Property
        Public Overrides ReadOnly Property AllowEdit() As Boolean
            Get
                Return MyBase.AllowOperation
            End Get
        End Property
        Public Overrides ReadOnly Property AllowView() As Boolean
            Get
                Return True
            End Get
        End Property
        Public Overrides ReadOnly Property AllowCreateCopy() As Boolean
            Get
                Return MyBase.AllowOperation
            End Get
        End Property
        Public Overrides ReadOnly Property AllowDelete() As Boolean
            Get
                Return MyBase.AllowOperation
            End Get
        End Property
        ''' <summary>
        ''' Add and CreateCopy both open NewMode and differ only in forCreateCopy, which preloads
        ''' the focused row's values except its code.
        ''' </summary>
        Public Overrides Sub Add()
            ShowStandardEditDialog(DialogWindowMode.NewMode, False)
        End Sub
        Public Overrides Sub CreateCopy()
            ShowStandardEditDialog(DialogWindowMode.NewMode, True)
        End Sub
        Public Overrides Sub Edit()
            ShowStandardEditDialog(DialogWindowMode.EditMode, False)
        End Sub
        Public Overrides Sub View()
            ShowStandardEditDialog(DialogWindowMode.ViewMode, False)
        End Sub
        ''' <summary>
        ''' ValidateDelete runs before the confirmation prompt, so an exception there stops the
        ''' delete before the user is asked. The prompt defaults to No.
        ''' </summary>
        Public Overrides Sub Delete()
            Dim row As BusinessObjects.Directories.AnalyticGroup1Row
            row = Main.CurrentViewPanel.FocusedRow()
            If row IsNot Nothing Then
                Dim dataProvider As BusinessObjects.Directories.AnalyticGroup1DataProvider = Me.DataProvider
                Dim code As String = CType(row, BusinessObjects.Directories.CodeCaptionPairsRow).Code
                dataProvider.ValidateDelete(code)
                If MessageBox.Show(String.Format(Resources.ConfRecordDel, code.Trim()), BusinessObjects.Common.CommonConst.ProgramName,
                Windows.MessageBoxButton.YesNo, Windows.MessageBoxImage.Question, Windows.MessageBoxResult.No) = Windows.MessageBoxResult.Yes Then
                    Main.BOS.BeginTrans()
                    ' The row's TS bytes are passed with the code so the provider receives the
                    ' version the grid last loaded.
                    dataProvider.Delete(code, CType(row, BusinessObjects.Directories.CodeCaptionPairsRow).TS)
                    Main.BOS.CommitTrans()
                    ' The deleted code is passed to the panel's Update to sync the grid.
                    Main.CurrentViewPanel.Update(code, True)
                End If
            End If
        End Sub
        ''' <summary>
        ''' Builds the dialog for all four modes. The mode decides which fields are editable, where
        ''' the values come from, and which save handler, if any, is attached.
        ''' </summary>
        Private Sub ShowStandardEditDialog(ByVal mode As DialogWindowMode, Optional forCreateCopy As Boolean = False)
            Dim row As BusinessObjects.Directories.AnalyticGroup1Row = Nothing
            Dim dataProvider As BusinessObjects.Directories.AnalyticGroup1DataProvider = Me.DataProvider
            Dim dialog As New DialogWindow(Nothing)
            With dialog
                .Caption = BusinessObjects.Resources.Resources.AnalyticGroup1
                .Mode = mode
                .HelpId = Me.HelpID
                ' The code field allows 12 characters, the same width used when the next suggested
                ' code is computed after a save.
                Dim code As TextEditExt = .AddStringControl("Code", Resources.Code, 12, True, False)
                ' In NewMode, which also covers copying, the code is editable and prefilled from
                ' the stored next-code parameter. In edit and view it is locked.
                code.IsReadOnly = (mode = DialogWindowMode.EditMode OrElse mode = DialogWindowMode.ViewMode)
                If mode = DialogWindowMode.NewMode Then
                    code.EditValue = Main.BOS.Params.NextAnalyticGroup1
                End If
                Dim name As TextEditExt = .AddStringControl("Caption", Resources.Name, 255, True, False)
                name.IsReadOnly = (mode = DialogWindowMode.ViewMode)
                Dim accumulativeGroup As CheckEditExt = .AddBooleanControl("Accumulative", BusinessObjects.Resources.Resources.AccumulativGroup, False)
                ' The parent list is an AnalyticGroup1ListDataView filtered with
                ' ChartOfAccountsNodeType.InnerNode.
                .AddDropDownControl("Parent", Resources.Parent, New AnalyticGroup1ListDataView("", BusinessObjects.Directories.ChartOfAccountsNodeType.InnerNode, True), False, False, False, True, -1)
                If mode = DialogWindowMode.EditMode OrElse mode = DialogWindowMode.ViewMode OrElse forCreateCopy Then
                    row = Main.CurrentViewPanel.FocusedRow()
                    If row IsNot Nothing Then
                        Dim parentCode As String = ""
                        ' The parent is looked up through the cache, and the cache row's Code is
                        ' what goes into the dialog. If no cached row is found, the parent field
                        ' stays empty.
                        If Not String.IsNullOrWhiteSpace(row.Parent) Then
                            Dim parentRow As BusinessObjects.Directories.AnalyticGroup1CacheRow
                            parentRow = Main.BOS.Cache.AnalyticGroup1.GetAnalyticGroup1ByCode(row.Parent, True)
                            If parentRow IsNot Nothing Then parentCode = parentRow.Code
                        End If
                        ' A copy keeps the suggested next code rather than the source row's code.
                        If Not forCreateCopy Then .Value("Code") = CType(row, BusinessObjects.Directories.CodeCaptionPairsRow).Code
                        .Value("Caption") = CType(row, BusinessObjects.Directories.CodeCaptionPairsRow).Caption
                        .Value("Parent") = parentCode
                        .Value("Accumulative") = row.Accumulative
                    End If
                Else
                    ' For a plain Add the focused row gives context. If it is accumulative, it
                    ' becomes the new record's parent: focused "A01" with Accumulative True gives
                    ' Parent "A01". Otherwise the parent is blank. Its caption is copied and the
                    ' accumulative flag starts False.
                    If Not IsNothing(Main.CurrentViewPanel.FocusedRow()) Then
                        row = CType(Main.CurrentViewPanel.FocusedRow(), BusinessObjects.Directories.AnalyticGroup1Row)
                        If row IsNot Nothing Then
                            If row.Accumulative Then
                                .Value("Parent") = CType(row, BusinessObjects.Directories.CodeCaptionPairsRow).Code
                            Else
                                .Value("Parent") = ""
                            End If
                            .Value("Caption") = CType(row, BusinessObjects.Directories.CodeCaptionPairsRow).Caption
                            .Value("Accumulative") = False
                        End If
                    End If
                End If

                ' ViewMode attaches no handler, so nothing is saved from a view dialog.
                If mode = DialogWindowMode.NewMode Then
                    AddHandler .WindowValidation, AddressOf AddStandardValidation
                ElseIf mode = DialogWindowMode.EditMode Then
                    ' The accumulative checkbox is locked when GetAnalyticCodeUsage returns True
                    ' for this code with argument 1.
                    accumulativeGroup.IsReadOnly = Main.BOS.CS.GetAnalyticCodeUsage(CStr(dialog.Value("Code")), 1)
                    If row IsNot Nothing Then
                        ' TS and the original parent are stored on the dialog because
                        ' EditStandardValidation reads them from Properties, not from the grid.
                        dialog.Properties.Add("TS", CType(row, BusinessObjects.Directories.CodeCaptionPairsRow).TS)
                        dialog.Properties.Add("ParentOld", row.Parent)
                    End If
                    AddHandler .WindowValidation, AddressOf EditStandardValidation
                    ' The code is read-only in edit mode, so focus starts on the name.
                    .SetFocusOnActivation = name
                End If
                .ShowDialog()
            End With
        End Sub
        ''' <summary>
        ''' Save handler for NewMode, covering both Add and CreateCopy.
        ''' </summary>
        Private Sub AddStandardValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
            Try
                Dim dataProvider As BusinessObjects.Directories.AnalyticGroup1DataProvider = Me.DataProvider
                With dialog
                    Dim code As String = DirectCast(.Value("Code"), String)
                    Dim caption As String = DirectCast(.Value("Caption"), String)
                    ' Only the parent is trimmed here. Code and caption are passed as entered.
                    Dim parent As String = DirectCast(.Value("Parent"), String).Trim()
                    Dim accumulative As Boolean = DirectCast(.Value("Accumulative"), Boolean)
                    Main.BOS.BeginTrans()
                    dataProvider.Add(code, caption, parent, accumulative)
                    ' The next suggested code is derived from the code just saved, at width 12,
                    ' inside the same transaction as the insert.
                    Main.BOS.Params.NextAnalyticGroup1 = QuataVik.Core.StringExtension.NextDocNum(code, 12)
                    Main.BOS.CommitTrans()
                    Main.CurrentViewPanel.Refresh(False)
                End With
            Catch ex As Exception
                ' On any failure the error is reported, the dialog's validation fails and focus is
                ' sent to the Code field.
                Core.UI.Settings.ErrorHandler(ex)
                args.isValid = False
                args.SetFocusWhenInvalidSave = dialog.GetUIElement("Code")
            End Try
        End Sub
        ''' <summary>
        ''' Save handler for EditMode. It uses the TS and ParentOld values stored when the dialog
        ''' was built.
        ''' </summary>
        Private Sub EditStandardValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
            Try
                Dim dataProvider As BusinessObjects.Directories.AnalyticGroup1DataProvider = Me.DataProvider
                With dialog
                    Dim code As String = DirectCast(.Value("Code"), String)
                    Dim caption As String = DirectCast(.Value("Caption"), String)
                    Dim parent As String = DirectCast(.Value("Parent"), String).Trim()
                    Dim parentOld As String = DirectCast(dialog.Properties("ParentOld"), String).Trim()
                    Dim accumulative As Boolean = DirectCast(.Value("Accumulative"), Boolean)
                    Main.BOS.BeginTrans()
                    ' The provider gets both the new and the old parent, plus the TS bytes
                    ' captured when the dialog opened.
                    dataProvider.Edit(code, caption, accumulative, parent, parentOld, CType(dialog.Properties("TS"), Byte()))
                    Main.BOS.CommitTrans()
                    ' With an unchanged parent, only that row is updated in place. A changed
                    ' parent moves the row in the tree, so the grid is refreshed first.
                    If parentOld = parent.Trim Then
                        Main.CurrentViewPanel.Update(code, True)
                    Else
                        Main.CurrentViewPanel.Refresh(False)
                        Dim refresh As Boolean = True
                        Dim rows = Main.CurrentViewPanel.MatchedRows(code)
                        ' After the refresh, exactly one matching row whose parent equals the new
                        ' parent means an in-place update is enough. Otherwise the grid is
                        ' refreshed again and the row is refocused by its code.
                        If rows.Count = 1 AndAlso CType(rows(0), BusinessObjects.Directories.AnalyticGroup1Row).Parent.Trim = parent.Trim Then
                            refresh = False
                            Main.CurrentViewPanel.Update(code, True)
                        End If
                        If refresh Then
                            Main.CurrentViewPanel.Refresh(False)
                            Main.CurrentViewPanel.FocusRowByValue(code)
                        End If
                    End If
                End With
            Catch ex As Exception
                Core.UI.Settings.ErrorHandler(ex)
                args.isValid = False
            End Try
        End Sub
        ''' <summary>
        ''' Offered only when a row is focused and editing is allowed, judged at the moment the
        ''' context functions are built.
        ''' </summary>
        Protected Overrides Sub InitContextFunctions()
            With Main.CurrentViewPanel
                If Not IsNothing(.FocusedRow) AndAlso AllowEdit Then
                    .AddContextFunction("ContextFunctions", "EditOnlyCode", Core.Resources.EditCodeOfDirectories, AddressOf myFuncEditOnlyCode, "", "", True, True)
                End If
            End With
        End Sub
        ''' <summary>
        ''' Changes only a record's code. ValidateEditOnlyCode runs before the dialog opens, so a
        ''' rejected code shows no dialog.
        ''' </summary>
        Private Sub myFuncEditOnlyCode()
            Dim row As BusinessObjects.Directories.AnalyticGroup1Row = Nothing
            row = CType(Main.CurrentViewPanel.FocusedRow(), BusinessObjects.Directories.AnalyticGroup1Row)
            If row IsNot Nothing Then
                Dim dataProvider As BusinessObjects.Directories.AnalyticGroup1DataProvider = DirectCast(Me.DataProvider, BusinessObjects.Directories.AnalyticGroup1DataProvider)
                dataProvider.ValidateEditOnlyCode(CType(row, BusinessObjects.Directories.CodeCaptionPairsRow).Code)
                Dim dialog As New DialogWindow(Nothing) With {.Caption = String.Concat(Core.Resources.EditCodeOfDirectories, " - ", BusinessObjects.Resources.Resources.AnalyticGroup1)}
                ' The old-code dropdown uses ChartOfAccountsNodeType.All and is read-only, serving
                ' only to display the current code.
                dialog.AddDropDownControl("OldCode", Core.Resources.OldCode, New AnalyticGroup1ListDataView("", BusinessObjects.Directories.ChartOfAccountsNodeType.All, True), True, False, False, True, -1).IsReadOnly = True
                Dim newCode As TextEditExt = dialog.AddStringControl("NewCode", Core.Resources.NewCode, 12, True, False)
                dialog.Value("OldCode") = CType(row, BusinessObjects.Directories.CodeCaptionPairsRow).Code
                dialog.SetFocusOnActivation = newCode
                dialog.Properties.Add("TS", CType(row, BusinessObjects.Directories.CodeCaptionPairsRow).TS)
                ' Path and TS travel to EditOnlyCodeValidation through the dialog's Properties.
                dialog.Properties.Add("Path", row.Path)
                AddHandler dialog.WindowValidation, AddressOf EditOnlyCodeValidation
                dialog.ShowDialog()
            End If
        End Sub
        Private Sub EditOnlyCodeValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
            Try
                Dim dataProvider As BusinessObjects.Directories.AnalyticGroup1DataProvider = Me.DataProvider
                Dim newCode As String = DirectCast(dialog.Value("NewCode"), String).Trim()
                Dim oldCode As String = DirectCast(dialog.Value("OldCode"), String).Trim()
                ' Both codes are trimmed before comparing, so "A01 " against "A01" counts as
                ' equal. The resulting ASException lands in the Catch below and sends focus to
                ' NewCode.
                If newCode = oldCode Then Throw New Core.ASException(Core.Resources.NewCodeEqualToOldCode)
                Main.BOS.BeginTrans()
                dataProvider.EditOnlyAnalytic1Code(oldCode, newCode, DirectCast(dialog.Properties("Path"), String), CType(dialog.Properties("TS"), Byte()))
                Main.BOS.CommitTrans()
                ' The whole grid is refreshed after the code change.
                Main.CurrentViewPanel.Refresh(False)
            Catch ex As Exception
                QuataVik.Core.UI.Settings.ErrorHandler(ex)
                args.isValid = False
                args.SetFocusWhenInvalidSave = dialog.GetUIElement("NewCode")
            End Try
        End Sub
#Region "ExchangeWithWebSite"
        Public Overrides ReadOnly Property AllowExport As Boolean
            Get
                Return MyBase.AllowOperation
            End Get
        End Property
        ''' <summary>
        ''' Returns a one-element array. Code, name and parent are trimmed before export, and the
        ''' accumulative flag is copied as is.
        ''' </summary>
        Public Overrides Function PrepareToExport(ByVal row As BusinessObjects.Directories.AnalyticGroup1Row) As QuataVik.Core.Exchange.ExchangeBase()
            Dim exchangeObject(0) As QuataVik.Core.Exchange.ExchangeBase
            Dim analyticGroup As New BusinessObjects.Exchange.AnalyticGroups1()
            analyticGroup.Code = CType(row, BusinessObjects.Directories.CodeCaptionPairsRow).Code.Trim
            analyticGroup.Name = CType(row, BusinessObjects.Directories.CodeCaptionPairsRow).Caption.Trim
            analyticGroup.Accumulative = row.Accumulative
            analyticGroup.Parent = row.Parent.Trim
            exchangeObject(0) = analyticGroup
            Return exchangeObject
        End Function
#End Region
    End Class
End Namespace
