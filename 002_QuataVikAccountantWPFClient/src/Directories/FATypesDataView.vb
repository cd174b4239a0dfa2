' Shows the fixed-asset type directory as a grid and drives its add, copy, edit, view and delete
' actions. The constructor connects a FATypesDataProvider over BOS and sets up the grid columns.
' Add, CreateCopy, Edit and View all go through ShowEditDialog. It builds one DialogWindow, fills
' it from the focused row where the mode calls for it, and attaches AddValidation or
' EditValidation as the save handler. Those handlers and Delete wrap each provider call in
' BOS.BeginTrans/CommitTrans and then update or refresh the grid. PrepareToExport maps one row to
' an FAType exchange object.
Imports System.Windows
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.WPFClient.Main
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core.Exchange
Imports QuataVik.Accountant.BusinessObjects.Exchange

Namespace Directories
    Public Class FATypesDataView

        Inherits DataView(Of FATypesRow, BusinessObjectsServer)

        ''' <summary>
        ''' ShowAsTree only changes which field the code column binds to: "CodeForTree" when true,
        ''' which is the default, or plain "Code" when false. The other six columns are the same
        ''' either way.
        ''' </summary>
        Public Sub New(Optional ByVal ShowAsTree As Boolean = True)
            MyBase.DataProvider = New BusinessObjects.Directories.FATypesDataProvider(BOS)
            With MyBase.Columns
                If ShowAsTree Then
                    .Add("CodeForTree", Core.Resources.Code)
                Else
                    .Add("Code", Core.Resources.Code)
                End If
                .Add("Caption", Core.Resources.Name)
                .Add("Parent", Core.Resources.Parent)
                .Add("BalAcc", BusinessObjects.Resources.Resources.FAFirstCostAcc)
                .Add("DepAcc", BusinessObjects.Resources.Resources.FAAmortAcc)
                .Add("UsLife", BusinessObjects.Resources.Resources.FADeadline)
                .Add("FAGroup", BusinessObjects.Resources.Resources.FAGroup)
            End With
        End Sub

        Public Overrides Function Caption() As String
            Return BusinessObjects.Resources.Resources.FATypes
        End Function

        Public Overrides ReadOnly Property Name As String
            Get
                Return "FATypes"
            End Get
        End Property

        Public Overrides ReadOnly Property HelpID As String
            Get
                Return "FixedAssets_Lists_FATypes"
            End Get
        End Property

        ''' <summary>
        ''' The ascending Code sort is applied only when the panel has no sort yet, so a sort the
        ''' user already chose survives a reload.
        ''' </summary>
        Protected Overrides Sub BeforeLoadData(ByVal dvp As DataViewPanel)
            With dvp
                If Not .IsSorted Then
                    .ColumnSortOrder("Code") = DevExpress.Data.ColumnSortOrder.Ascending
                End If
            End With
        End Sub

        ''' <summary>
        ''' Add, edit, delete, copy and export all follow the base AllowOperation flag. Viewing is
        ''' always allowed, whatever that flag says.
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

        Public Overrides Sub Add()
            ShowEditDialog(DialogWindowMode.NewMode)
        End Sub

        ''' <summary>
        ''' A copy opens a new-mode dialog filled from the focused row but with Code left empty, so
        ''' the copy must get a code of its own.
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

        ''' <summary>
        ''' Does nothing when there is no panel or no focused row. The provider's ValidateDelete
        ''' runs before the user is asked anything.
        ''' </summary>
        Public Overrides Sub Delete()

            If CurrentViewPanel Is Nothing Then Return

            Dim row = CType(CurrentViewPanel.FocusedRow(), FATypesRow)
            If row Is Nothing Then Return

            Dim faTypesProvider = DirectCast(MyBase.DataProvider, FATypesDataProvider)
            With row
                faTypesProvider.ValidateDelete(.Code)
                ' The prompt defaults to No, and any answer other than Yes leaves the record in
                ' place.
                If Core.UI.MessageBox.Show(String.Format(Core.Resources.ConfRecordDel, .Code), Common.CommonConst.ProgramName, MessageBoxButton.YesNo,
                                   MessageBoxImage.Question, MessageBoxResult.No) <> MessageBoxResult.Yes Then Return

                ' The row's code and TS value, as read from the grid, are handed to the provider's
                ' Delete inside a transaction.
                BOS.BeginTrans()
                faTypesProvider.Delete(.Code, .TS)
                BOS.CommitTrans()

                CurrentViewPanel.Update(.Code, True)
            End With
        End Sub

        ''' <summary>
        ''' Serves all four dialog modes. Mode decides which controls are read-only, what is
        ''' pre-filled and which save handler is attached. View mode gets no save handler.
        ''' </summary>
        Private Sub ShowEditDialog(ByVal mode As DialogWindowMode, Optional forCreateCopy As Boolean = False)
            Dim row As FATypesRow = Nothing
            ' One list view feeds both the BalAcc and the DepAcc drop-downs. It offers leaf
            ' accounts only, and includes partner-identified accounts only when
            ' BOS.Params.ShowPartIdentAccounts is set.
            Dim dvBalAcc As New ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.Leaf, If(BOS.Params.ShowPartIdentAccounts, ChartOfAccountsPartnerIdentType.All, ChartOfAccountsPartnerIdentType.AllExceptPartnerIdent), "", "", False, True)

            Dim dialog As New DialogWindow(Nothing)
            With dialog
                .Caption = BusinessObjects.Resources.Resources.FAType
                .Mode = mode
                .HelpId = HelpID
                ' Code is limited to 3 characters, and every change to it is passed through the
                ' shared trim handler.
                Dim code = .AddStringControl("Code", Core.Resources.Code, 3, True, False)
                ' Code is locked in edit and view modes because EditValidation sends it as the key
                ' of the record being changed.
                code.IsReadOnly = (mode = DialogWindowMode.EditMode Or mode = DialogWindowMode.ViewMode)
                AddHandler code.EditValueChanged, AddressOf CommonEventHandlers.TrimEditValueChanged
                Dim captionEdit = .AddStringControl("Caption", Core.Resources.Name, 50, True, False)
                captionEdit.IsReadOnly = (mode = DialogWindowMode.ViewMode)
                .AddDropDownControl("BalAcc", BusinessObjects.Resources.Resources.FAFirstCostAcc, dvBalAcc, False, False, False, True, -1).IsReadOnly = (mode = DialogWindowMode.ViewMode)
                .AddDropDownControl("DepAcc", BusinessObjects.Resources.Resources.FAAmortAcc, dvBalAcc, False, False, False, True, -1).IsReadOnly = (mode = DialogWindowMode.ViewMode)
                .AddNumericControl("UsLife", BusinessObjects.Resources.Resources.FADeadline, 4, 0, False, False, True, False).IsReadOnly = (mode = DialogWindowMode.ViewMode)
                .AddDropDownControl("FAGroup", BusinessObjects.Resources.Resources.FAGroup, New FAGroupsDataView, False, False, False, True, -1).IsReadOnly = (mode = DialogWindowMode.ViewMode)
                .AddDropDownControl("Parent", Core.Resources.Parent, New FATypesListDataView("", True), False, False, False, True, -1).IsReadOnly = (mode = DialogWindowMode.ViewMode)

                ' Edit, view and copy pre-fill the dialog from the focused row. The parent is
                ' looked up by code in BOS.Cache.FATypes. If the row has no parent or the lookup
                ' returns Nothing, the parent is left blank.
                If (mode = DialogWindowMode.EditMode Or mode = DialogWindowMode.ViewMode) Or forCreateCopy Then
                    If CurrentViewPanel IsNot Nothing Then
                        row = CType(CurrentViewPanel.FocusedRow(), FATypesRow)
                    End If
                    If row IsNot Nothing Then
                        Dim parent = ""
                        If Not String.IsNullOrWhiteSpace(row.Parent) Then
                            Dim parentRow = BOS.Cache.FATypes.GetFATypeByCode(row.Parent, True)
                            If parentRow IsNot Nothing Then
                                parent = parentRow.Code
                            End If
                        End If

                        If Not forCreateCopy Then
                            .Value("Code") = row.Code
                        End If
                        .Value("Caption") = row.Caption
                        .Value("BalAcc") = row.BalAcc
                        .Value("DepAcc") = row.DepAcc
                        ' UsLife goes into the dialog as a Decimal for the numeric control.
                        ' AddValidation and EditValidation read it back with CShort.
                        .Value("UsLife") = CDec(row.UsLife)
                        .Value("FAGroup") = row.FAGroup
                        .Value("Parent") = parent
                    End If
                ElseIf Not IsNothing(CurrentViewPanel.FocusedRow()) Then
                    row = CType(CurrentViewPanel.FocusedRow(), FATypesRow)
                    If row IsNot Nothing Then
                        .Value("Parent") = row.Code
                        .Value("Caption") = row.Caption
                    End If
                End If

                ' Edit mode keeps the row's TS and its original Parent in the dialog's Properties
                ' so that EditValidation can pass them on. Focus starts on Caption because Code is
                ' locked.
                If mode = DialogWindowMode.NewMode Then
                    AddHandler .WindowValidation, AddressOf AddValidation
                ElseIf mode = DialogWindowMode.EditMode Then
                    If row IsNot Nothing Then
                        .Properties.Add("TS", row.TS)
                        .Properties.Add("ParentOld", row.Parent)
                    End If
                    AddHandler .WindowValidation, AddressOf EditValidation
                    .SetFocusOnActivation = captionEdit
                End If
                .ShowDialog()
            End With
        End Sub

        ''' <summary>
        ''' Reads the dialog values, trims Parent, converts UsLife to Short and adds the record
        ''' inside a transaction, then refreshes the whole grid. Any exception is passed to the
        ''' error handler, marks the save invalid and moves focus back to Code.
        ''' </summary>
        Private Sub AddValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
            Try
                Dim faTypesProvider = DirectCast(MyBase.DataProvider, FATypesDataProvider)
                With dialog
                    Dim code As String = DirectCast(.Value("Code"), String)
                    BOS.BeginTrans()
                    faTypesProvider.Add(code,
                                     DirectCast(.Value("Caption"), String),
                                     DirectCast(.Value("BalAcc"), String),
                                     DirectCast(.Value("DepAcc"), String),
                                     CShort(.Value("UsLife")),
                                     CStr(.Value("FAGroup")),
                                     CStr(.Value("Parent")).Trim())
                    BOS.CommitTrans()

                    If CurrentViewPanel IsNot Nothing Then
                        CurrentViewPanel.Refresh(False)
                    End If
                End With
            Catch ex As Exception
                Core.UI.Settings.ErrorHandler(ex)
                args.isValid = False
                args.SetFocusWhenInvalidSave = dialog.GetUIElement("Code")
            End Try
        End Sub

        ''' <summary>
        ''' Calls the provider's Edit with the locked code, the new and old parent and the stored
        ''' TS. Any exception is passed to the error handler and marks the save invalid.
        ''' </summary>
        Private Sub EditValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
            Try
                Dim faTypesProvider = DirectCast(MyBase.DataProvider, FATypesDataProvider)
                With dialog
                    Dim code As String = DirectCast(.Value("Code"), String)
                    Dim newParent As String = DirectCast(.Value("Parent"), String).Trim()
                    Dim parentOld As String = DirectCast(.Properties("ParentOld"), String).Trim()

                    BOS.BeginTrans()
                    faTypesProvider.Edit(code,
                                      DirectCast(.Value("Caption"), String),
                                      DirectCast(.Value("BalAcc"), String),
                                      DirectCast(.Value("DepAcc"), String),
                                      CShort(.Value("UsLife")),
                                      CStr(.Value("FAGroup")),
                                      newParent,
                                      parentOld,
                                      DirectCast(.Properties("TS"), Byte()))
                    BOS.CommitTrans()

                    If CurrentViewPanel IsNot Nothing Then
                        ' If the parent did not change, only the row is updated in place.
                        ' Otherwise the grid is refreshed. If exactly one row then matches the
                        ' code and already shows the new parent, that row alone is updated. In
                        ' every other case the grid is refreshed again and focus moves to the
                        ' code. For example, a move from parent "A" to "B" takes the refresh path.
                        If parentOld = newParent.Trim() Then
                            CurrentViewPanel.Update(code, True)
                        Else
                            CurrentViewPanel.Refresh(False)
                            Dim refresh As Boolean = True
                            Dim rowList = CurrentViewPanel.MatchedRows(code)
                            If rowList.Count = 1 Then
                                Dim row = DirectCast(rowList(0), FATypesRow)
                                If row.Parent.Trim() = newParent.Trim() Then
                                    refresh = False
                                    CurrentViewPanel.Update(code, True)
                                End If
                            End If
                            If refresh Then
                                CurrentViewPanel.Refresh(False)
                                CurrentViewPanel.FocusRowByValue(code)
                            End If
                        End If
                    End If
                End With
            Catch ex As Exception
                Core.UI.Settings.ErrorHandler(ex)
                args.isValid = False
            End Try
        End Sub

        ''' <summary>
        ''' Returns a one-element array. Caption and Parent are trimmed, and the other fields are
        ''' copied as they are; i stays 0.
        ''' </summary>
        Public Overrides Function PrepareToExport(row As FATypesRow) As Core.Exchange.ExchangeBase()
            Dim exch(0) As Core.Exchange.ExchangeBase
            With exch
                Dim i = 0
                Dim fat As New FAType
                fat.Code = row.Code
                fat.Name = row.Caption.Trim
                fat.BalanceAccount = row.BalAcc
                fat.DepreciationAccount = row.DepAcc
                fat.UseLife = row.UsLife
                fat.FAGroup = row.FAGroup
                fat.Parent = row.Parent.Trim
                .SetValue(fat, i)
            End With
            Return exch
        End Function
    End Class
End Namespace
