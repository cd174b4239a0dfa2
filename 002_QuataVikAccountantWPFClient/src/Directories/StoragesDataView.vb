' Directory view for storages: sets the grid columns and default sort, and routes add, copy, edit
' and view through one dialog builder whose save handlers write through StoragesDataProvider
' inside BeginTrans/CommitTrans. A failed save is passed to Settings.ErrorHandler and marked
' invalid, so the dialog stays open. A context function changes only a storage's code in a
' separate dialog. The view also builds export objects and serves as a dropdown whose value is the
' 3-character Code, with Caption as the comment. The IsDefault column, dialog field and sort exist
' only under the Armenia localization.
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports System.Data
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Core.Exchange
Imports QuataVik.Accountant.BusinessObjects.Exchange


Namespace Directories
    Public Class StoragesDataView
        Inherits DataView(Of StoragesRow, BusinessObjectsServer)

        Public Sub New()
            ' Every later cast of DataProvider to StoragesDataProvider relies on this provider
            ' being assigned here.
            DataProvider = Main.BOS.Data.GetStoragesDataProvider()
            With Me.Columns
                .Add("Code", Core.Resources.Code)
                .Add("Caption", Core.Resources.Name)
                .Add("Response", Core.Resources.Stockkeeper)
                .Add("Address", Core.Resources.Address)
                If QuataVik.Core.SettingsHelper.Localization = QuataVik.Core.Localizations.Armenia Then
                    .Add("IsDefault", Core.Resources.Fixed)
                End If

            End With
        End Sub

        Public Overrides Function Caption() As String
            Return Core.Resources.Storages
        End Function

        Public Overrides ReadOnly Property Name() As String
            Get
                Return "Storages"
            End Get
        End Property

        Public Overrides ReadOnly Property HelpID() As String
            Get
                Return "Warehouse_Lists_Storages"
            End Get
        End Property

        ''' <summary>
        ''' Add, edit, delete, copy and export all follow the base AllowOperation flag, while
        ''' viewing is always allowed.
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

        Public Overrides ReadOnly Property AllowDelete() As Boolean
            Get
                Return MyBase.AllowOperation
            End Get
        End Property

        Public Overrides ReadOnly Property AllowCreateCopy() As Boolean
            Get
                Return MyBase.AllowOperation
            End Get
        End Property

        Public Overrides ReadOnly Property AllowExport() As Boolean
            Get
                Return MyBase.AllowOperation
            End Get
        End Property


        Protected Overrides Sub BeforeLoadData(ByVal dvp As DataViewPanel)
            With dvp
                ' The default sort is applied only when the user has not sorted; under Armenia,
                ' default storages come first, then rows go by ascending Code.
                If Not .IsSorted Then
                    'Armenian 
                    If QuataVik.Core.SettingsHelper.Localization = QuataVik.Core.Localizations.Armenia Then
                        .ColumnSortOrder("IsDefault") = DevExpress.Data.ColumnSortOrder.Descending
                    End If
                    .ColumnSortOrder("Code") = DevExpress.Data.ColumnSortOrder.Ascending
                End If
            End With

        End Sub

        Public Overrides Sub Add()
            ShowEditDialog(DialogWindowMode.NewMode)
        End Sub

        ''' <summary>
        ''' Copy opens the dialog in new mode but prefills every field except Code from the focused
        ''' row, so saving goes through AddValidation with a new code.
        ''' </summary>
        Public Overrides Sub CreateCopy()
            ShowEditDialog(DialogWindowMode.NewMode, True)
        End Sub

        Public Overrides Sub Edit()
            ShowEditDialog(DialogWindowMode.EditMode)
        End Sub

        Public Overrides Sub View()
            ShowEditDialog(DialogWindowMode.ViewMode)
        End Sub

        Public Overrides Sub Delete()
            If CurrentViewPanel Is Nothing Then Exit Sub
            Dim dr As StoragesRow = CType(CurrentViewPanel.FocusedRow(), StoragesRow)
            If dr Is Nothing Then Exit Sub
            Dim DP As StoragesDataProvider
            DP = DataProvider
            ' ValidateDelete runs before the confirmation is shown, so its check is applied before
            ' the user is asked anything.
            DP.ValidateDelete(dr.Code)
            ' The confirmation defaults to No; only an explicit Yes deletes.
            If MessageBox.Show(String.Format(Core.Resources.ConfRecordDel, dr.Code), CommonConst.ProgramName, System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question, System.Windows.MessageBoxResult.No) = System.Windows.MessageBoxResult.Yes Then
                BOS.BeginTrans()
                ' The row's TS is passed along with the code to the provider's Delete.
                DP.Delete(dr.Code, dr.TS)
                BOS.CommitTrans()
                ' Update with True tells the panel the row with this Code was removed.
                CurrentViewPanel.Update(dr.Code, True)
            End If
        End Sub

        Private Sub ShowEditDialog(ByVal mode As DialogWindowMode, Optional ByVal forCreateCopy As Boolean = False)
            Dim C As StoragesRow = Nothing
            Dim oWindow As DialogWindow = New DialogWindow
            oWindow.Caption = Core.Resources.Storage
            oWindow.Mode = mode
            oWindow.HelpId = Me.HelpID

            Dim txtCode As TextEditExt = oWindow.AddStringControl("Code", Core.Resources.Code)
            ' Code is the key passed to Edit, so it is locked in edit and view; changing it is
            ' done only through the code-only dialog.
            txtCode.IsReadOnly = (mode = DialogWindowMode.EditMode OrElse mode = DialogWindowMode.ViewMode)
            ' TrimEditValueChanged is attached so the typed code is trimmed as it is edited.
            AddHandler txtCode.EditValueChanged, New DevExpress.Xpf.Editors.EditValueChangedEventHandler(AddressOf Core.UI.CommonEventHandlers.TrimEditValueChanged)

            Dim txtCaption As TextEditExt = oWindow.AddStringControl("Caption", Core.Resources.Name, 50)
            txtCaption.IsReadOnly = (mode = DialogWindowMode.ViewMode)

            oWindow.AddStringControl("Response", Core.Resources.Stockkeeper, 50).IsReadOnly = (mode = DialogWindowMode.ViewMode)
            oWindow.AddStringControl("Address", Core.Resources.Address, 255).IsReadOnly = (mode = DialogWindowMode.ViewMode)
            'Armenian
            If QuataVik.Core.SettingsHelper.Localization = QuataVik.Core.Localizations.Armenia Then
                oWindow.AddBooleanControl("IsDefault", Core.Resources.Fixed).IsReadOnly = (mode = DialogWindowMode.ViewMode)
            End If

            ' Edit, view and copy prefill from the focused row; with no panel or no focused row
            ' the fields stay empty.
            If mode = DialogWindowMode.EditMode OrElse mode = DialogWindowMode.ViewMode OrElse forCreateCopy Then
                If CurrentViewPanel IsNot Nothing Then
                    C = CType(CurrentViewPanel.FocusedRow(), StoragesRow)
                End If
                If C IsNot Nothing AndAlso C IsNot Nothing Then
                    If Not forCreateCopy Then
                        oWindow.Value("Code") = C.Code
                    End If
                    oWindow.Value("Caption") = C.Caption
                    oWindow.Value("Response") = C.Response
                    oWindow.Value("Address") = C.Address
                    'Armenian
                    If QuataVik.Core.SettingsHelper.Localization = QuataVik.Core.Localizations.Armenia Then
                        oWindow.Value("IsDefault") = C.IsDefault
                    End If

                End If
            End If

            ' New mode, including copies, saves through AddValidation; edit mode stores the row's
            ' TS for EditValidation; view mode attaches no handler, so nothing is written from it.
            If mode = DialogWindowMode.NewMode Then
                AddHandler oWindow.WindowValidation, New DialogWindow.WindowValidationEventHandler(AddressOf AddValidation)
            ElseIf mode = DialogWindowMode.EditMode Then
                If C IsNot Nothing Then
                    oWindow.Properties.Add("TS", C.TS)
                End If
                AddHandler oWindow.WindowValidation, New DialogWindow.WindowValidationEventHandler(AddressOf EditValidation)
                ' Focus goes to Caption because Code is read-only in edit mode.
                oWindow.SetFocusOnActivation = txtCaption
            End If

            oWindow.ShowDialog()
        End Sub

        ''' <summary>
        ''' Runs when the dialog is saved; on any exception, isValid is set to False, which keeps
        ''' the dialog open with focus on Code.
        ''' </summary>
        Private Sub AddValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
            Try
                Dim DP As StoragesDataProvider = DataProvider
                With dialog
                    Dim Code As String = CType(.Value("Code"), String)
                    ' Outside Armenia no IsDefault field exists, so every storage is added with
                    ' IsDefault False.
                    Dim IsDefault As Boolean = False
                    'Armenian
                    If QuataVik.Core.SettingsHelper.Localization = QuataVik.Core.Localizations.Armenia Then
                        IsDefault = CType(.Value("IsDefault"), Boolean)
                    End If

                    BOS.BeginTrans()
                    DP.Add(Code, CType(.Value("Caption"), String), CType(.Value("Response"), String), CType(.Value("Address"), String), IsDefault)
                    BOS.CommitTrans()

                    If CurrentViewPanel IsNot Nothing Then
                        ' A default storage triggers a full Refresh of the panel; otherwise only
                        ' the row with this Code is updated.
                        If IsDefault Then
                            CurrentViewPanel.Refresh()
                        Else
                            CurrentViewPanel.Update(Code)
                        End If
                    End If
                End With
            Catch ex As Exception
                Settings.ErrorHandler(ex)
                args.isValid = False
                args.SetFocusWhenInvalidSave = dialog.GetUIElement("Code")
            End Try

        End Sub

        ''' <summary>
        ''' Same flow as AddValidation but calls Edit with the TS stored at dialog build time, and
        ''' on failure leaves focus where it was.
        ''' </summary>
        Private Sub EditValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
            Try
                Dim DP As StoragesDataProvider = DataProvider
                With dialog
                    Dim Code As String = CType(.Value("Code"), String)
                    Dim IsDefault As Boolean = False
                    'Armenian
                    If QuataVik.Core.SettingsHelper.Localization = QuataVik.Core.Localizations.Armenia Then
                        IsDefault = CType(.Value("IsDefault"), Boolean)
                    End If
                    BOS.BeginTrans()
                    ' Code comes from the locked field, so an edit always targets the row that was
                    ' focused when the dialog opened.
                    DP.Edit(Code, CType(.Value("Caption"), String), CType(.Value("Response"), String), CType(.Value("Address"), String), IsDefault, CType(dialog.Properties("TS"), Byte()))
                    BOS.CommitTrans()

                    If CurrentViewPanel IsNot Nothing Then
                        If IsDefault Then
                            CurrentViewPanel.Refresh()
                        Else
                            CurrentViewPanel.Update(Code)
                        End If
                    End If
                End With
            Catch ex As Exception
                Settings.ErrorHandler(ex)
                args.isValid = False
            End Try
        End Sub

        ''' <summary>
        ''' The code-change function is offered only when a row is focused and editing is allowed.
        ''' </summary>
        Protected Overrides Sub InitContextFunctions()
            If CurrentViewPanel Is Nothing Then Exit Sub
            With CurrentViewPanel
                If Not IsNothing(.FocusedRow) Then
                    If AllowEdit Then
                        .AddContextFunction("ContextFunctions", "EditOnlyCode", Core.Resources.EditCodeOfDirectories, AddressOf myFuncEditOnlyCode, , , True)
                    End If
                End If
            End With
        End Sub

        Private Sub myFuncEditOnlyCode()
            If CurrentViewPanel Is Nothing Then Exit Sub
            Dim dr As StoragesRow = CType(CurrentViewPanel.FocusedRow, StoragesRow)
            If dr Is Nothing Then Exit Sub
            Dim DP As StoragesDataProvider
            DP = DataProvider
            ' The same ValidateDelete check as in Delete runs before the code-change dialog opens.
            DP.ValidateDelete(dr.Code)

            Dim Wnd As QuataVik.Core.UI.DialogWindow = New QuataVik.Core.UI.DialogWindow() With _
            {.Caption = Core.Resources.EditCodeOfDirectories + " - " + Core.Resources.Storage}

            With Wnd
                ' The old code is shown read-only in a dropdown over a fresh StoragesDataView.
                .AddDropDownControl("OldCode", Core.Resources.OldCode, New StoragesDataView(), True).IsReadOnly = True
                ' The new code is limited to 3 characters, matching ValueMemberLength.
                Dim eNewCode As QuataVik.Core.UI.TextEditExt = .AddStringControl("NewCode", Core.Resources.NewCode, 3, True)
                .Value("OldCode") = dr.Code
                .SetFocusOnActivation = eNewCode
                .Properties.Add("TS", dr.TS)
                AddHandler .WindowValidation, AddressOf EditOnlyCodeValidation
                .ShowDialog()
            End With
        End Sub

        Private Sub EditOnlyCodeValidation(ByVal dialog As QuataVik.Core.UI.DialogWindow, ByVal args As QuataVik.Core.UI.DialogWindowValidationArgs)
            Try
                Dim DP As BusinessObjects.Directories.StoragesDataProvider = CType(DataProvider, BusinessObjects.Directories.StoragesDataProvider)
                Dim NewCode As String = CType(dialog.Value("NewCode"), String).Trim
                Dim OldCode As String = CType(dialog.Value("OldCode"), String).Trim
                ' Both codes are trimmed first, so "01 " and "01" count as equal; equality raises
                ' ASException, handled by the catch below with focus on NewCode.
                If (NewCode = OldCode) Then
                    Throw New ASException(Core.Resources.NewCodeEqualToOldCode)
                End If
                BOS.BeginTrans()
                DP.EditOnlyStorageCode(OldCode, NewCode, CType(dialog.Properties("TS"), Byte()))
                BOS.CommitTrans()
                If CurrentViewPanel IsNot Nothing Then
                    ' A full Refresh is used because the row's key has changed, so updating by
                    ' either code alone would not locate it.
                    CurrentViewPanel.Refresh()
                End If
            Catch ex As Exception
                Settings.ErrorHandler(ex)
                args.isValid = False
                args.SetFocusWhenInvalidSave = dialog.GetUIElement("NewCode")
            End Try
        End Sub


        ''' <summary>
        ''' Returns a one-element array with a single Storage built from the row; text fields are
        ''' trimmed, while Code and IsDefault are copied as they are.
        ''' </summary>
        Public Overrides Function PrepareToExport(ByVal row As StoragesRow) As ExchangeBase()
            Dim ExpObjs(0) As ExchangeBase
            With ExpObjs
                .SetValue(New Storage() With {.Code = row.Code, .Name = row.Caption.Trim, .Response = row.Response.Trim, .Address = row.Address.Trim, .IsDefault = row.IsDefault}, 0)
            End With
            Return ExpObjs
        End Function
        Protected Overrides ReadOnly Property DropDownSupported() As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Dropdown values are 3 characters long, the same length the code-change dialog allows.
        ''' </summary>
        Protected Overrides Function ValueMemberLength() As Short
            Return 3
        End Function

        ''' <summary>
        ''' ValueMember and CommentMember read the row at the same Index in Data, giving Code as the
        ''' value and Caption as its description.
        ''' </summary>
        Protected Overrides Function ValueMember(ByVal Index As Integer) As String
            Return Data(Index).Code
        End Function

        Protected Overrides Function CommentMember(ByVal Index As Integer) As String
            Return Data(Index).Caption
        End Function
    End Class
End Namespace
