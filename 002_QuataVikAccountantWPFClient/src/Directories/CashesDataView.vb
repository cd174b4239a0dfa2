' Lists the cash desks in a grid and lets the user create, copy, edit, view, delete, rename and
' export them. The constructor gets a cashes data provider, optionally filtered by currency, and
' defines the grid columns. The Add, CreateCopy, Edit and View overrides each build a nested
' CashDesksEditDialog in the matching mode, and that dialog's WindowValidation handler writes the
' record back through the same provider. Delete and the "edit only code" context action act on the
' row focused in Main.CurrentViewPanel. Each write is wrapped in a Main.BOS BeginTrans/CommitTrans
' pair, and the panel is then refreshed or updated. The class also acts as a drop-down source,
' keyed by cash desk code.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories

Namespace Directories

    Public Class CashesDataView
        Inherits DataView(Of CashesRow, BusinessObjectsServer)

#Region " Constructors "
        ''' <summary>
        ''' An empty CurrCode is passed through to GetCashesDataProvider unchanged. Column keys
        ''' match CashesRow property names; the second argument is the localized header.
        ''' </summary>
        Public Sub New(Optional ByVal CurrCode As String = "")
            MyBase.DataProvider = Main.BOS.Data().GetCashesDataProvider(CurrCode)

            With Me.Columns
                .Add("Code", Core.Resources.Code)
                .Add("Caption", Core.Resources.Name)
                .Add("Curr", Core.Resources.Curr)
                .Add("SyntAcc", Core.Resources.Account)
                .Add("IsDefault", Core.Resources.Fixed)
                .Add("NextNumIn", Core.Resources.DocNextCashInNumbers)
                .Add("NextNumOut", Core.Resources.DocNextCashOutNumbers)
            End With

        End Sub
#End Region

#Region " Overrides "
        Public Overrides Function Caption() As String
            Return Core.Resources.Cashes
        End Function

        Public Overrides ReadOnly Property Name() As String
            Get
                Return "Cashes"
            End Get
        End Property

        Public Overrides ReadOnly Property HelpID() As String
            Get
                Return "Accounting_Lists_Cash"
            End Get
        End Property

        ''' <summary>
        ''' Add, Edit, Delete, CreateCopy and Export all follow the base class's AllowOperation.
        ''' View is always allowed, so a read-only user can still open a record in ViewMode.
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

        ''' <summary>
        ''' Applies a default sort only when the user has not sorted the panel. Rows with IsDefault
        ''' = True come first, because Descending puts True before False, and ties are ordered by
        ''' code.
        ''' </summary>
        Protected Overrides Sub BeforeLoadData(ByVal dvp As Core.UI.DataViewPanel)
            With dvp
                If Not .IsSorted Then
                    .ColumnSortOrder("IsDefault") = DevExpress.Data.ColumnSortOrder.Descending
                    .ColumnSortOrder("Code") = DevExpress.Data.ColumnSortOrder.Ascending
                End If
            End With
        End Sub

        Public Overrides Sub Add()
            Dim _dialog As New CashDesksEditDialog(Core.UI.DialogWindowMode.NewMode, Me)
            _dialog.Invoke()
        End Sub

        ''' <summary>
        ''' Opens the dialog in NewMode like Add, but Invoke(True) pre-fills every field from the
        ''' focused row except Code, so the user must supply a new key.
        ''' </summary>
        Public Overrides Sub CreateCopy()
            Dim _dialog As New CashDesksEditDialog(Core.UI.DialogWindowMode.NewMode, Me)
            _dialog.Invoke(True)
        End Sub

        Public Overrides Sub Edit()
            Dim _dialog As New CashDesksEditDialog(Core.UI.DialogWindowMode.EditMode, Me)
            _dialog.Invoke()
        End Sub

        Public Overrides Sub View()
            Dim _dialog As New CashDesksEditDialog(Core.UI.DialogWindowMode.ViewMode, Me)
            _dialog.Invoke()
        End Sub

        ''' <summary>
        ''' Returns silently if there is no panel or no focused row. ValidateDelete runs before the
        ''' confirmation prompt, so an exception from it stops the delete before any question is
        ''' shown.
        ''' </summary>
        Public Overrides Sub Delete()
            If Main.CurrentViewPanel Is Nothing Then Exit Sub

            Dim _row As CashesRow = Main.CurrentViewPanel.FocusedRow
            If _row Is Nothing Then Exit Sub

            Dim _bo As CashesDataProvider = Me.DataProvider
            Dim _code As String = _row.Code
            _bo.ValidateDelete(_code)
            ' The prompt's default button is No. The delete runs only on an explicit Yes.
            If Core.UI.MessageBox.Show(String.Format(Core.Resources.ConfRecordDel, _code), Common.CommonConst.ProgramName, _
                                     Windows.MessageBoxButton.YesNo, Windows.MessageBoxImage.Question, Windows.MessageBoxResult.No) = Windows.MessageBoxResult.Yes Then
                Main.BOS.BeginTrans()
                ' The row's TS value, read when the row was loaded, is passed along with the code.
                _bo.Delete(_code, _row.TS)
                Main.BOS.CommitTrans()
                ' Update(_code, True) refreshes only the affected row instead of reloading the
                ' whole grid.
                Main.CurrentViewPanel.Update(_code, True)
            End If
        End Sub

        ''' <summary>
        ''' Adds the rename-code action only when a row is focused and editing is allowed. With no
        ''' panel or no focused row, no action is added.
        ''' </summary>
        Protected Overrides Sub InitContextFunctions()
            If Not Main.CurrentViewPanel Is Nothing Then
                With Main.CurrentViewPanel
                    If Not IsNothing(.FocusedRow) AndAlso Me.AllowEdit Then
                        .AddContextFunction("ContextFunctions", "EditOnlyCode", Core.Resources.EditCodeOfDirectories, AddressOf myFuncEditOnlyCode, "", "", True, True)
                    End If
                End With
            End If
        End Sub

        ''' <summary>
        ''' Builds a small ad-hoc dialog to change only a cash desk's code. The same ValidateDelete
        ''' check as Delete runs first, and an exception from it keeps the dialog from opening. The
        ''' old code is shown read-only through a fresh CashesDataView drop-down. The new code is
        ''' limited to 8 characters, matching ValueMemberLength. TS is kept in the dialog's
        ''' Properties so the validation handler can send it to the provider.
        ''' </summary>
        Private Sub myFuncEditOnlyCode()
            If Main.CurrentViewPanel Is Nothing Then Exit Sub

            Dim _row As CashesRow = Main.CurrentViewPanel.FocusedRow
            If _row Is Nothing Then Exit Sub

            Dim _provider As CashesDataProvider = Me.DataProvider
            _provider.ValidateDelete(_row.Code)

            Dim _dlg As New Core.UI.DialogWindow(Nothing) With {.Caption = String.Concat(Core.Resources.EditCodeOfDirectories, " - ", Core.Resources.Cash)}
            _dlg.AddDropDownControl("OldCode", Core.Resources.OldCode, New CashesDataView(), True).IsReadOnly = True
            Dim _newCodeControl As Core.UI.TextEditExt = _dlg.AddStringControl("NewCode", Core.Resources.NewCode, 8, True)

            _dlg.Value("OldCode") = _row.Code
            _dlg.SetFocusOnActivation = _newCodeControl
            _dlg.Properties.Add("TS", _row.TS)
            AddHandler _dlg.WindowValidation, AddressOf EditOnlyCodeValidation
            _dlg.ShowDialog()
        End Sub

        ''' <summary>
        ''' Runs when the rename dialog is saved. Both codes are trimmed before they are compared.
        ''' For example, old "C01" and new "C01 " become equal and are rejected with
        ''' NewCodeEqualToOldCode.
        ''' </summary>
        Private Sub EditOnlyCodeValidation(ByVal dialog As Core.UI.DialogWindow, ByVal args As Core.UI.DialogWindowValidationArgs)
            Try
                Dim _provider As CashesDataProvider = Me.DataProvider
                Dim _newCode As String = CType(dialog.Value("NewCode"), String).Trim
                Dim _oldCode As String = CType(dialog.Value("OldCode"), String).Trim
                If _newCode = _oldCode Then
                    Throw New Core.ASException(Core.Resources.NewCodeEqualToOldCode)
                End If
                Main.BOS.BeginTrans()
                _provider.EditOnlyCashCode(_oldCode, _newCode, CType(dialog.Properties("TS"), Byte()))
                Main.BOS.CommitTrans()
                If Not Main.CurrentViewPanel Is Nothing Then Main.CurrentViewPanel.Refresh()
            Catch ex As Exception
                Core.UI.Settings.ErrorHandler(ex)
                args.isValid = False
                args.SetFocusWhenInvalidSave = dialog.GetUIElement("NewCode")
            End Try
        End Sub

        ''' <summary>
        ''' Returns a one-element array holding a CashDesk exchange object. Every string field is
        ''' trimmed, so padded database values export without trailing spaces.
        ''' </summary>
        Public Overrides Function PrepareToExport(ByVal row As CashesRow) As Core.Exchange.ExchangeBase()
            Dim _result(0) As Core.Exchange.ExchangeBase

            Dim _cs As New Exchange.CashDesk
            With _cs
                .Code = row.Code.Trim
                .Name = row.Caption.Trim
                .CurrencyCode = row.Curr.Trim
                .SyntAcc = row.SyntAcc.Trim
                .IsDefault = row.IsDefault
                .NextNumIn = row.NextNumIn.Trim
                .NextNumOut = row.NextNumOut.Trim
            End With

            _result(0) = _cs
            Return _result
        End Function

#End Region

#Region " DropDown "
        Protected Overrides ReadOnly Property DropDownSupported() As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Eight characters, the same limit as the Code field in the edit and rename dialogs.
        ''' </summary>
        Protected Overrides Function ValueMemberLength() As Short
            Return 8
        End Function

        ''' <summary>
        ''' The drop-down stores the row's Code and shows Caption as its descriptive text.
        ''' </summary>
        Protected Overrides Function ValueMember(ByVal Index As Integer) As String
            Return MyBase.Data(Index).Code
        End Function

        Protected Overrides Function CommentMember(ByVal Index As Integer) As String
            Return MyBase.Data(Index).Caption
        End Function
#End Region

#Region " Dialog "
        ''' <summary>
        ''' Edit form for one cash desk. Mode controls which fields are read-only and which
        ''' validation path runs on save. Invoke builds the controls and fills them in; the
        ''' WindowValidation handler then persists them.
        ''' </summary>
        Private Class CashDesksEditDialog
            Inherits Core.UI.DialogWindow

#Region " Declarations "
            ''' <summary>
            ''' Shared with the owning CashesDataView, so the dialog writes through the same
            ''' provider the grid reads from.
            ''' </summary>
            Private provider As CashesDataProvider
            ''' <summary>
            ''' Declared WithEvents so that a currency change can rebuild the account list in
            ''' DD_CurrCode_EditValueChanged.
            ''' </summary>
            Private WithEvents DD_CurrCode As Core.UI.DropDownControl
            Private DD_SyntAcc As Core.UI.DropDownControl

#End Region

#Region " Constructors "
            Public Sub New(ByVal mode As Core.UI.DialogWindowMode, ByVal idv As CashesDataView)
                MyBase.New()
                Me.Mode = mode
                Me.HelpId = idv.HelpID
                Me.Caption = Core.Resources.Cash
                Me.provider = idv.DataProvider
            End Sub
#End Region

#Region " Invoke "
            ''' <summary>
            ''' Controls are added in display order and then filled in. forCreateCopy pre-fills the
            ''' fields even though the mode is NewMode.
            ''' </summary>
            Friend Sub Invoke(Optional ByVal forCreateCopy As Boolean = False)
                Dim _row As CashesRow = Nothing

                Dim _code As Core.UI.TextEditExt = AddStringControl("Code", Core.Resources.Code, 8, True)
                ' The code is the record key. It can be typed only in NewMode; renaming an
                ' existing desk goes through the separate EditOnlyCode action.
                _code.IsReadOnly = MyBase.Mode = Core.UI.DialogWindowMode.EditMode OrElse MyBase.Mode = Core.UI.DialogWindowMode.ViewMode
                ' The shared TrimEditValueChanged handler is attached to the Code field.
                AddHandler _code.EditValueChanged, AddressOf Core.UI.CommonEventHandlers.TrimEditValueChanged
                Dim _caption As Core.UI.TextEditExt = AddStringControl("Caption", Core.Resources.Name, 50, True, False)
                _caption.IsReadOnly = MyBase.Mode = Core.UI.DialogWindowMode.ViewMode
                Me.DD_CurrCode = AddDropDownControl("CurrCode", Core.Resources.Curr, New Core.UI.Directories.CurrencyDataView(True), True)
                ' In EditMode, the currency is locked when the provider reports operations for
                ' this cash desk. With no focused row, it stays editable. In the other modes it is
                ' locked only for ViewMode.
                If MyBase.Mode = Core.UI.DialogWindowMode.EditMode Then
                    If Not Main.CurrentViewPanel Is Nothing Then _row = Main.CurrentViewPanel.FocusedRow
                    If Not _row Is Nothing Then
                        Me.DD_CurrCode.IsReadOnly = Me.provider.ExistOperationsWithCashDesk(_row.Code.Trim)
                    End If
                Else
                    Me.DD_CurrCode.IsReadOnly = MyBase.Mode = Core.UI.DialogWindowMode.ViewMode
                End If
                ' The account list shows partner-ident accounts only when the
                ' ShowPartIdentAccounts parameter is set. This first list has no currency filter;
                ' DD_CurrCode_EditValueChanged replaces it with a filtered one.
                Me.DD_SyntAcc = AddDropDownControl("SyntAcc", Core.Resources.Account, New ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.All, If(Main.BOS.Params().ShowPartIdentAccounts, ChartOfAccountsPartnerIdentType.All, ChartOfAccountsPartnerIdentType.AllExceptPartnerIdent), applyDefaultDataViewDefinition:=True))
                Me.DD_SyntAcc.IsReadOnly = MyBase.Mode = Core.UI.DialogWindowMode.ViewMode
                Dim _default As Core.UI.CheckEditExt = AddBooleanControl("IsDefault", Core.Resources.Fixed, False)
                _default.IsReadOnly = MyBase.Mode = Core.UI.DialogWindowMode.ViewMode

                Dim _nextNumIn As Core.UI.TextEditExt = AddStringControl("NextNumIn", Core.Resources.DocNextCashInNumbers, 13)
                _nextNumIn.IsReadOnly = MyBase.Mode = Core.UI.DialogWindowMode.ViewMode

                Dim _nextNumOut As Core.UI.TextEditExt = AddStringControl("NextNumOut", Core.Resources.DocNextCashOutNumbers, 13)
                _nextNumOut.IsReadOnly = MyBase.Mode = Core.UI.DialogWindowMode.ViewMode

                ' The ECR device and serial-port fields are added only for administrators. For
                ' other users, those controls never exist.
                If Main.BOS.IsAdmin Then
                    AddLine()
                    AddDropDownControl("ECRType", "ECR Type", New DirectoriesInner.ECRTypesDataView(), True)
                    AddDropDownControl("COMPort", "COM Port", New DirectoriesInner.AvailableCOMPortsDataView())
                    AddDropDownControl("BaudRate", "BaudRate", New DirectoriesInner.BaudRatesDataView())
                    AddDropDownControl("DataBit", "Data Bit", New DirectoriesInner.DataBitesDataView())
                    AddDropDownControl("Parity", "Parity", New DirectoriesInner.ParitiesDataView())
                    AddDropDownControl("StopBit", "Stop Bit", New DirectoriesInner.StopBitesDataView())
                    AddDropDownControl("ECRPrintMode", Core.Resources.ECRPrintMode, New DirectoriesInner.ECRPrintModesDataView())
                End If

                ' In Edit and View modes, and for a copy, the fields are pre-filled from the
                ' focused row. ECR connection values come from a new ECRInfo instance, not from
                ' the row. Only the print mode is read from the row.
                If MyBase.Mode = Core.UI.DialogWindowMode.EditMode OrElse MyBase.Mode = Core.UI.DialogWindowMode.ViewMode OrElse forCreateCopy Then
                    _row = Main.CurrentViewPanel.FocusedRow
                    If Not _row Is Nothing Then
                        If Not forCreateCopy Then Me.Value("Code") = _row.Code
                        Me.Value("Caption") = _row.Caption
                        Me.Value("CurrCode") = _row.Curr
                        Me.Value("SyntAcc") = _row.SyntAcc
                        Me.Value("IsDefault") = _row.IsDefault

                        Me.Value("NextNumIn") = _row.NextNumIn
                        Me.Value("NextNumOut") = _row.NextNumOut

                        Dim _Ecr As New Core.UI.GE.modECRConnector.ECRInfo
                        If Main.BOS.IsAdmin Then
                            Me.Value("ECRType") = _Ecr.ECRType
                            Me.Value("COMPort") = _Ecr.COMPort
                            Me.Value("BaudRate") = _Ecr.BaudRate
                            Me.Value("DataBit") = _Ecr.DataBits
                            Me.Value("Parity") = _Ecr.Parity
                            Me.Value("StopBit") = _Ecr.StopBits

                            If Not _row Is Nothing Then
                                Me.Value("ECRPrintMode") = _row.ECRPrintMode
                            End If

                        ElseIf MyBase.Mode = Core.UI.DialogWindowMode.EditMode Then
                            Me.Properties.Add("ECRType", _Ecr.ECRType)
                            Me.Properties.Add("COMPort", _Ecr.COMPort)
                            Me.Properties.Add("BaudRate", _Ecr.BaudRate)
                            Me.Properties.Add("DataBit", _Ecr.DataBits)
                            Me.Properties.Add("Parity", _Ecr.Parity)
                            Me.Properties.Add("StopBit", _Ecr.StopBits)

                            If Not _row Is Nothing Then
                                Me.Properties.Add("ECRPrintMode", _row.ECRPrintMode)
                            End If

                        End If

                    End If
                End If

                ' TS is recorded only in EditMode, for EditValidation to pass to provider.Edit.
                ' Focus starts on the name field because the code is read-only here.
                If MyBase.Mode = Core.UI.DialogWindowMode.EditMode Then
                    If Not _row Is Nothing Then Me.Properties.Add("TS", _row.TS)
                    Me.SetFocusOnActivation = _caption
                End If
                MyBase.ShowDialog()
            End Sub

            ''' <summary>
            ''' When the currency changes, the account drop-down is rebuilt to list only accounts
            ''' for the selected currency code. DoValidate then rechecks the current account against
            ''' the new list. The handler does nothing in ViewMode.
            ''' </summary>
            Private Sub DD_CurrCode_EditValueChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_CurrCode.EditValueChanged
                Try
                    If MyBase.Mode = Core.UI.DialogWindowMode.ViewMode Then Exit Sub
                    Me.DD_SyntAcc.DataView = New ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.All, If(Main.BOS.Params().ShowPartIdentAccounts, ChartOfAccountsPartnerIdentType.All, ChartOfAccountsPartnerIdentType.AllExceptPartnerIdent), "", Me.DD_CurrCode.Code, applyDefaultDataViewDefinition:=True)
                    Me.DD_SyntAcc.DoValidate()

                Catch ex As Exception
                    Core.UI.Settings.ErrorHandler(ex)
                End Try
            End Sub
#End Region

#Region " Validation "
            ''' <summary>
            ''' Dispatches a save by mode; ViewMode does nothing. Any exception is reported and sets
            ''' isValid = False, which keeps the dialog open. Focus goes back to Code only in
            ''' NewMode, where the key is the likely cause.
            ''' </summary>
            Private Sub CashDesksEditDialog_WindowValidation(window As Core.UI.DialogWindow, args As Core.UI.DialogWindowValidationArgs) Handles MyBase.WindowValidation
                Try
                    If MyBase.Mode = Core.UI.DialogWindowMode.NewMode Then
                        AddValidation()
                    ElseIf MyBase.Mode = Core.UI.DialogWindowMode.EditMode Then
                        EditValidation()
                    End If
                Catch ex As Exception
                    Core.UI.Settings.ErrorHandler(ex)
                    args.isValid = False
                    If MyBase.Mode = Core.UI.DialogWindowMode.NewMode Then args.SetFocusWhenInvalidSave = MyBase.GetUIElement("Code")
                End Try
            End Sub

            ''' <summary>
            ''' Reads all control values and inserts the record inside a transaction. For
            ''' administrators, the serial-port settings are written through ECRInfo.StoreSettings,
            ''' and only the print mode is taken into the provider call. The connection fields
            ''' passed to provider.Add stay empty strings in every case.
            ''' </summary>
            Private Sub AddValidation()
                Dim _code As String = Me.Value("Code")
                Dim _caption As String = Me.Value("Caption")
                Dim _currCode As String = Me.Value("CurrCode")
                Dim _synAcc As String = Me.Value("SyntAcc")
                Dim _default As Boolean = Me.Value("IsDefault")

                Dim _nextNumIn As String = Me.Value("NextNumIn")
                Dim _nextNumOut As String = Me.Value("NextNumOut")

                Dim _ECRType As String = ""
                Dim _COMPort As String = ""
                Dim _BaudRate As String = ""
                Dim _DataBit As String = ""
                Dim _Parity As String = ""
                Dim _StopBit As String = ""
                Dim _PrintMode As String = ""
                If Main.BOS.IsAdmin Then
                    Dim _ecr As New Core.UI.GE.modECRConnector.ECRInfo
                    With _ecr
                        .ECRType = Me.Value("ECRType")
                        .COMPort = Me.Value("COMPort")
                        .BaudRate = Me.Value("BaudRate")
                        .DataBits = Me.Value("DataBit")
                        .Parity = Me.Value("Parity")
                        .StopBits = Me.Value("StopBit")
                    End With
                    _ecr.StoreSettings()
                    _PrintMode = Me.Value("ECRPrintMode")
                End If


                Main.BOS.BeginTrans()

                Me.provider.Add(_code, _caption, _currCode, _synAcc, _default, _nextNumIn, _nextNumOut, _ECRType, _COMPort, _BaudRate, _DataBit, _Parity, _StopBit, _PrintMode)

                Main.BOS.CommitTrans()

                ' When the new desk is the default, the whole panel is reloaded so that every
                ' row's IsDefault is reread. Otherwise only the new row is updated.
                If Not Main.CurrentViewPanel Is Nothing Then
                    If _default Then
                        Main.CurrentViewPanel.Refresh()
                    Else
                        Main.CurrentViewPanel.Update(_code, True)
                    End If
                End If

            End Sub

            ''' <summary>
            ''' Mirrors AddValidation for an update, with one difference: for non-admin users, the
            ''' ECR values and print mode come from Properties, which Invoke filled in EditMode. The
            ''' TS captured when the dialog opened goes to provider.Edit, and the connection strings
            ''' passed to it remain empty.
            ''' </summary>
            Private Sub EditValidation()
                Dim _code As String = Me.Value("Code")
                Dim _caption As String = Me.Value("Caption")
                Dim _currCode As String = Me.Value("CurrCode")
                Dim _synAcc As String = Me.Value("SyntAcc")
                Dim _default As Boolean = Me.Value("IsDefault")

                Dim _nextNumIn As String = Me.Value("NextNumIn")
                Dim _nextNumOut As String = Me.Value("NextNumOut")

                Dim _ECRType As String = ""
                Dim _COMPort As String = ""
                Dim _BaudRate As String = ""
                Dim _DataBit As String = ""
                Dim _Parity As String = ""
                Dim _StopBit As String = ""
                Dim _PrintMode As String = ""
                If Main.BOS.IsAdmin Then
                    Dim _ecr As New Core.UI.GE.modECRConnector.ECRInfo
                    With _ecr
                        .ECRType = Me.Value("ECRType")
                        .COMPort = Me.Value("COMPort")
                        .BaudRate = Me.Value("BaudRate")
                        .DataBits = Me.Value("DataBit")
                        .Parity = Me.Value("Parity")
                        .StopBits = Me.Value("StopBit")
                    End With
                    _ecr.StoreSettings()

                    _PrintMode = Me.Value("ECRPrintMode")
                Else
                    Dim _ecr As New Core.UI.GE.modECRConnector.ECRInfo
                    With _ecr
                        .ECRType = Me.Properties("ECRType")
                        .COMPort = Me.Properties("COMPort")
                        .BaudRate = Me.Properties("BaudRate")
                        .DataBits = Me.Properties("DataBit")
                        .Parity = Me.Properties("Parity")
                        .StopBits = Me.Properties("StopBit")
                    End With
                    _ecr.StoreSettings()

                    _PrintMode = Me.Properties("ECRPrintMode")

                End If


                ' The transaction opens only after all values are read and the ECR settings are
                ' stored. An exception before this point leaves no transaction open.
                Main.BOS.BeginTrans()

                Me.provider.Edit(_code, _caption, _currCode, _synAcc, _default, _nextNumIn, _nextNumOut, _ECRType, _COMPort, _BaudRate, _DataBit, _Parity, _StopBit, _PrintMode, Me.Properties("TS"))

                Main.BOS.CommitTrans()

                ' A default desk triggers a full refresh. Any other desk updates only its own row.
                If Not Main.CurrentViewPanel Is Nothing Then
                    If _default Then
                        Main.CurrentViewPanel.Refresh()
                    Else
                        Main.CurrentViewPanel.Update(_code, True)
                    End If
                End If

            End Sub
#End Region

        End Class
#End Region

    End Class

End Namespace
