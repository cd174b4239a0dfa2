' Lists settlement bank accounts of partners, either for every partner or, when a partner ID is
' passed, for one partner only, and edits them through a nested dialog. The constructor sets
' bShowPartColumn from whether an ID was given. That flag then decides the grid columns, the
' caption, the default sort and the delete prompt, and, once copied into the dialog, whether the
' partner is picked from a drop-down or fixed to MyintPartID. Add, CreateCopy, Edit and View each
' open the dialog in a matching mode, and the dialog's validation handler saves the row. Saving
' and deleting both run the same sequence: a provider call inside a transaction, a partner
' directory log entry, then a grid update.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.BusinessObjects.Directories

Namespace Directories
    Public Class PartnerAccountsInBankDataView
        Inherits DataView(Of PartnerAccountsInBankRow, BusinessObjectsServer)

        ''' <summary>
        ''' True when no partner ID was given (the -1 default), so rows of all partners are shown
        ''' and the partner columns are added. The nested dialog copies this flag.
        ''' </summary>
        Private bShowPartColumn As Boolean
        ''' <summary>
        ''' Partner whose accounts are listed, or -1 for all partners. It is passed to the data
        ''' provider, and the dialog stores it as the PartID property that is read back when saving.
        ''' </summary>
        Private MyintPartID As Integer

        ''' <summary>
        ''' Example: New() keeps intPartID at -1, so the grid shows PartCode, PartCaption,
        ''' SettlAccount, Caption and IsDefault. New(7) shows only the last three columns, and the
        ''' caption names partner 7.
        ''' </summary>
        Public Sub New(Optional ByVal intPartID As Integer = -1)
            MyintPartID = intPartID
            DataProvider = BOS.Data.GetPartnerAccountsInBankDataProvider(MyintPartID)

            bShowPartColumn = (intPartID = -1)

            With Columns
                If bShowPartColumn Then
                    .Add("PartCode", Core.Resources.Partner)
                    .Add("PartCaption", Core.Resources.PartnerName)
                End If
                .Add("SettlAccount", Core.Resources.SettlementAccount)
                .Add("Caption", Core.Resources.Name)
                .Add("IsDefault", Core.Resources.Fixed)
            End With
        End Sub

        ''' <summary>
        ''' In single-partner mode the partner is looked up in the cache. If it is not found, empty
        ''' strings replace its code and caption, so the title still builds and ends in ", - ".
        ''' </summary>
        Public Overrides Function Caption() As String
            If bShowPartColumn Then
                Return BusinessObjects.Resources.Resources.PartnersAccountsInBank
            Else
                Dim pr As PartnersCacheRow = BOS.Cache.Partners.GetPartnerByID(MyintPartID, True)
                Return QuataVik.Core.Resources.PartnerAccountsInBank & ", " & If(pr Is Nothing, "", pr.PartCode) & " - " & If(pr Is Nothing, "", pr.Caption)
            End If
        End Function

        Public Overrides ReadOnly Property Name() As String
            Get
                Return "PartAccInBank"
            End Get
        End Property

        ''' <summary>
        ''' Add, edit, delete and copy all follow the base AllowOperation value, while viewing is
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

        Public Overrides ReadOnly Property LoadingIndication() As LoadIndication
            Get
                Return LoadIndication.Allways
            End Get
        End Property

        Public Overrides ReadOnly Property HelpID As String
            Get
                Return "Accounting_Lists_PartnerSettlementAccounts"
            End Get
        End Property

        ''' <summary>
        ''' Sets a default sort only when the user has not sorted the grid. The order is partner
        ''' code ascending when that column exists, then IsDefault descending so that rows flagged
        ''' True come first, then account number ascending.
        ''' </summary>
        Protected Overrides Sub BeforeLoadData(ByVal dvp As DataViewPanel)
            With dvp
                If Not .IsSorted Then
                    If bShowPartColumn Then .ColumnSortOrder("PartCode") = DevExpress.Data.ColumnSortOrder.Ascending
                    .ColumnSortOrder("IsDefault") = DevExpress.Data.ColumnSortOrder.Descending
                    .ColumnSortOrder("SettlAccount") = DevExpress.Data.ColumnSortOrder.Ascending
                End If
            End With
        End Sub

        ''' <summary>
        ''' Add and CreateCopy both open the dialog in NewMode. CreateCopy passes True, so the
        ''' focused row's caption and default flag are copied but its account number is left empty.
        ''' </summary>
        Public Overrides Sub Add()
            Call New PartnerAccountsInBankEditDialog(DialogWindowMode.NewMode, Me).Invoke()
        End Sub

        Public Overrides Sub CreateCopy()
            Call New PartnerAccountsInBankEditDialog(DialogWindowMode.NewMode, Me).Invoke(True)
        End Sub

        ''' <summary>
        ''' Edit and View rely on the dialog reading the panel's focused row.
        ''' </summary>
        Public Overrides Sub Edit()
            Call New PartnerAccountsInBankEditDialog(DialogWindowMode.EditMode, Me).Invoke()
        End Sub

        Public Overrides Sub View()
            Call New PartnerAccountsInBankEditDialog(DialogWindowMode.ViewMode, Me).Invoke()
        End Sub

        ''' <summary>
        ''' Does nothing when there is no panel or no focused row. ValidateDelete runs before the
        ''' prompt, so if it throws, the user is never asked. The delete and its commit happen only
        ''' on a Yes answer, and No is the default button.
        ''' </summary>
        Public Overrides Sub Delete()
            If CurrentViewPanel Is Nothing Then Exit Sub
            Dim par As PartnerAccountsInBankRow = CurrentViewPanel.FocusedRow
            If par Is Nothing Then Exit Sub

            With DirectCast(DataProvider, PartnerAccountsInBankDataProvider)
                .ValidateDelete(par.PartID, par.IsDefault)

                ' The prompt names the account, prefixed by the partner code when all partners are
                ' listed, e.g. "P01 - 1234".
                If MessageBox.Show(String.Format(Core.Resources.ConfRecordDel, If(bShowPartColumn, par.PartCode & " - " & par.SettlAccount, par.SettlAccount)), _
                     CommonConst.ProgramName, System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question, System.Windows.MessageBoxResult.No) = System.Windows.MessageBoxResult.Yes Then
                    BOS.BeginTrans()
                    .Delete(par.PartID, par.SettlAccount, par.IsDefault, par.TS)
                    BOS.CommitTrans()
                    ' The log entry is written after the commit, against the partner, as an Edited
                    ' operation on that partner.
                    Call New Partner(BOS, par.PartID, True).WriteToDirLog(par.PartID, _
                        QuataVik.Core.Resources.SettlementAccount & QuataVik.Core.Resources.CaptionDelete, DirectoriesLogOp.Edited)
                    ' Only the deleted row is refreshed in the grid, found by its key of partner
                    ' ID and account number.
                    Dim key As New PartnerAccountsInBankRow.PartnerAccountsInBankRowKey
                    key.PartID = par.PartID
                    key.SettlAccount = par.SettlAccount
                    CurrentViewPanel.Update(key, True)
                End If
            End With
        End Sub

#Region "DropDownControl support"

        ''' <summary>
        ''' Lets this view act as a drop-down source: the values are account numbers and the
        ''' comments are account captions.
        ''' </summary>
        Protected Overrides ReadOnly Property DropDownSupported() As Boolean
            Get
                Return True
            End Get
        End Property

        Protected Overrides Function ValueMemberLength() As Short
            ' Matches the 22-character limit that the dialog sets on the SettlAccount field.
            Return 22
        End Function

        Protected Overrides Function ValueMember(ByVal Index As Integer) As String
            Return Data(Index).SettlAccount
        End Function

        Protected Overrides Function CommentMember(ByVal Index As Integer) As String
            Return Data(Index).Caption
        End Function

#End Region

        ''' <summary>
        ''' Edits one account. It copies the flag and partner ID from the owning view and casts the
        ''' view's DataProvider to PartnerAccountsInBankDataProvider, so the owning view must use
        ''' that provider type.
        ''' </summary>
        Private Class PartnerAccountsInBankEditDialog
            Inherits DialogWindow

            Private provider As PartnerAccountsInBankDataProvider
            Private WithEvents TE_SettlAccount As TextEditExt
            Private TE_Caption As TextEditExt
            Private bShowPartColumn As Boolean
            Private MyintPartID As Integer

            Public Sub New(ByVal mode As DialogWindowMode, ByVal idv As PartnerAccountsInBankDataView)
                MyBase.New()

                Me.Mode = mode
                bShowPartColumn = idv.bShowPartColumn
                MyintPartID = idv.MyintPartID

                Caption = QuataVik.Core.Resources.PartnerAccountInBank
                If Not bShowPartColumn Then
                    Dim pr As PartnersCacheRow = BOS.Cache.Partners.GetPartnerByID(MyintPartID, True)
                    ' In single-partner mode, a partner missing from the cache aborts construction
                    ' with an ASException, so the dialog is never shown.
                    If pr Is Nothing Then Throw New ASException(String.Format(BusinessObjects.Resources.Resources.PartnerIDIsNotExist, MyintPartID))
                    Caption = Caption & ", " & pr.PartCode & " - " & pr.Caption
                End If

                provider = DirectCast(idv.DataProvider, PartnerAccountsInBankDataProvider)

                HelpId = idv.HelpID
            End Sub

            ''' <summary>
            ''' Builds the controls for the current mode and fills them from the focused row where
            ''' needed. It stores in Properties the values that validation reads back, then shows
            ''' the dialog.
            ''' </summary>
            Friend Overloads Sub Invoke(Optional ByVal forCreateCopy As Boolean = False)
                Dim formedPar As PartnerAccountsInBankRow = Nothing
                If CurrentViewPanel IsNot Nothing Then
                    formedPar = CurrentViewPanel.FocusedRow
                End If
                Dim CE_IsDefault As CheckEditExt
                With Me

                    If bShowPartColumn Then
                        ' The partner picker appears only when all partners are listed. It is
                        ' locked in Edit and View modes, so an existing account cannot be moved to
                        ' another partner here.
                        With CType(.AddDropDownControl("PartCode", Core.Resources.Partner, New PartnersDataView(ShowPartnersModeType.CodeCaption, True), True), DropDownControl)
                            If Not IsNothing(formedPar) Then
                                .Code = formedPar.PartCode
                            End If
                            .IsReadOnly = Mode = DialogWindowMode.EditMode OrElse Mode = DialogWindowMode.ViewMode
                        End With

                    End If

                    TE_SettlAccount = .AddStringControl("SettlAccount", Core.Resources.SettlementAccount, 22, True)
                    ' The account field then has two EditValueChanged handlers: the trimming
                    ' handler added here and TE_SettlAccount_EditValueChanged through Handles.
                    AddHandler TE_SettlAccount.EditValueChanged, AddressOf CommonEventHandlers.TrimEditValueChanged
                    TE_SettlAccount.IsReadOnly = Mode = DialogWindowMode.ViewMode

                    TE_Caption = .AddStringControl("Caption", Core.Resources.Name, 50, True)
                    TE_Caption.IsReadOnly = Mode = DialogWindowMode.ViewMode

                    CE_IsDefault = .AddBooleanControl("IsDefault", Core.Resources.Fixed)
                    CE_IsDefault.IsReadOnly = Mode = DialogWindowMode.ViewMode


                    ' Edit, View and copy fill the controls from the focused row, but a copy skips
                    ' the account number. If that row is already the default, the check box is
                    ' locked so it cannot be cleared here.
                    If Mode = DialogWindowMode.EditMode OrElse Mode = DialogWindowMode.ViewMode OrElse forCreateCopy Then
                        If Not IsNothing(formedPar) Then
                            If Not forCreateCopy Then
                                .Value("SettlAccount") = formedPar.SettlAccount
                            End If
                            .Value("Caption") = formedPar.Caption

                            With CE_IsDefault
                                .IsChecked = formedPar.IsDefault
                                If formedPar.IsDefault Then
                                    .IsReadOnly = True
                                End If
                            End With
                        End If
                    End If
                    ' For new entries, including copies, the default box is locked when there is
                    ' no focused row in all-partner mode, or when the count for the partner is
                    ' zero or less. Any locked box is then forced on. Example: a partner with 0
                    ' accounts leaves the box locked and checked. In all-partner mode the count
                    ' uses the focused row's partner, and AddValidation repeats the check for the
                    ' partner actually typed.
                    If Not (Mode = DialogWindowMode.EditMode OrElse Mode = DialogWindowMode.ViewMode) Then
                        With CE_IsDefault
                            If bShowPartColumn AndAlso IsNothing(formedPar) Then
                                .IsReadOnly = True
                            Else
                                .IsReadOnly = BOS.CS.CountPartnerAccountsInBank(If(bShowPartColumn, formedPar.PartID, MyintPartID)) <= 0
                            End If
                            If .IsReadOnly Then .IsChecked = True
                        End With

                    End If
                    ' Validation reads these values back. PartID is stored in single-partner mode.
                    ' In Edit mode, TS and the original account number let the provider locate the
                    ' stored row even if the number was changed.
                    If Not bShowPartColumn Then
                        Properties.Add("PartID", MyintPartID)
                    End If
                    If Mode = DialogWindowMode.EditMode Then
                        If Not IsNothing(formedPar) Then
                            Properties.Add("TS", formedPar.TS)
                            Properties.Add("OldSettlAccount", formedPar.SettlAccount)
                        End If
                        SetFocusOnActivation = TE_SettlAccount
                    End If
                End With

                ShowDialog()
            End Sub

            ''' <summary>
            ''' Fills the caption with the bank caption looked up from the typed account. This
            ''' happens only outside View mode and only when the lookup returns non-blank text.
            ''' Errors go to the shared handler instead of escaping the event.
            ''' </summary>
            Private Sub TE_SettlAccount_EditValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles TE_SettlAccount.EditValueChanged
                Try
                    If Not Mode = DialogWindowMode.ViewMode Then
                        If Not String.IsNullOrWhiteSpace(TE_SettlAccount.Text) Then
                            Dim strBankCaption As String = BOS.CS.GetBankCaptionBySettlementAccount(TE_SettlAccount.Text)
                            If Not String.IsNullOrWhiteSpace(strBankCaption) Then
                                TE_Caption.EditValue = strBankCaption
                                TE_Caption.DoValidate()
                            End If
                        End If
                    End If
                Catch ex As Exception
                    Settings.ErrorHandler(ex)
                End Try
            End Sub

            ''' <summary>
            ''' Saves when the window validates: New mode adds and Edit mode edits, while View mode
            ''' saves nothing. Any exception is reported and marks the window invalid so it stays
            ''' open; in New mode, focus also moves to the account field.
            ''' </summary>
            Private Sub PartnerAccountsInBankEditDialog_WindowValidation(ByVal window As DialogWindow, ByVal args As DialogWindowValidationArgs) Handles Me.WindowValidation
                Try
                    If Mode = DialogWindowMode.NewMode Then
                        AddValidation()
                    ElseIf Mode = DialogWindowMode.EditMode Then
                        EditValidation()
                    End If
                Catch exc As Exception
                    Settings.ErrorHandler(exc)
                    args.isValid = False
                    If Mode = DialogWindowMode.NewMode Then args.SetFocusWhenInvalidSave = TE_SettlAccount
                End Try
            End Sub

            ''' <summary>
            ''' Resolves the partner from the typed code in all-partner mode, or from the stored
            ''' PartID otherwise. In all-partner mode it also forces IsDefault on when that
            ''' partner's count is zero or less. It then adds the row in a transaction and logs the
            ''' addition.
            ''' </summary>
            Private Sub AddValidation()
                Dim SettlAccount As String = CStr(Value("SettlAccount"))
                Dim Caption As String = CStr(Value("Caption"))
                Dim IsDefault As Boolean = CBool(Value("IsDefault"))
                Dim intPartID As Integer

                If bShowPartColumn Then
                    Dim PartCode As String = CStr(Value("PartCode")).Trim
                    Dim pr As PartnersCacheRow = BOS.Cache.Partners.GetPartnerByCode(PartCode, True)
                    If pr Is Nothing Then Throw New ASException(String.Format(BusinessObjects.Resources.Resources.PartnerCodeIsNotExist, PartCode))
                    intPartID = pr.PartID
                    If Not IsDefault Then
                        Dim cou As Integer = BOS.CS.CountPartnerAccountsInBank(intPartID)
                        If cou <= 0 Then IsDefault = True
                    End If
                Else
                    intPartID = CInt(Properties("PartID"))
                End If

                BOS.BeginTrans()
                provider.Add(intPartID, SettlAccount, Caption, IsDefault)
                BOS.CommitTrans()

                Call New Partner(BOS, intPartID, True).WriteToDirLog(intPartID, QuataVik.Core.Resources.SettlementAccount & QuataVik.Core.Resources.CaptionNew, DirectoriesLogOp.Edited)

                ' When the new row is the default, the whole panel is refreshed. Otherwise only
                ' the new row is updated, by its key.
                If CurrentViewPanel Is Nothing Then Exit Sub
                If IsDefault Then
                    CurrentViewPanel.Refresh(False)
                Else
                    Dim key As New PartnerAccountsInBankRow.PartnerAccountsInBankRowKey
                    key.PartID = intPartID
                    key.SettlAccount = SettlAccount
                    CurrentViewPanel.Update(key, True)
                End If
            End Sub

            ''' <summary>
            ''' Resolves the partner the same way as AddValidation but never forces the default. The
            ''' original account number and TS from Properties identify the stored row.
            ''' </summary>
            Private Sub EditValidation()
                Dim SettlAccount As String = CStr(Value("SettlAccount"))
                Dim Caption As String = CStr(Value("Caption"))
                Dim IsDefault As Boolean = CBool(Value("IsDefault"))
                Dim OldSettlAccount As String = CType(Properties("OldSettlAccount"), String)
                Dim IntPartID As Integer

                If bShowPartColumn Then
                    Dim PartCode As String = CStr(Value("PartCode")).Trim
                    Dim pr As PartnersCacheRow = BOS.Cache.Partners.GetPartnerByCode(PartCode, True)
                    If pr Is Nothing Then Throw New ASException(String.Format(BusinessObjects.Resources.Resources.PartnerCodeIsNotExist, PartCode))
                    IntPartID = pr.PartID
                Else
                    IntPartID = CInt(Properties("PartID"))
                End If

                BOS.BeginTrans()
                provider.Edit(IntPartID, SettlAccount, OldSettlAccount, Caption, IsDefault, CType(Properties("TS"), Byte()))
                BOS.CommitTrans()

                Call New Partner(BOS, IntPartID, True).WriteToDirLog(IntPartID, QuataVik.Core.Resources.SettlementAccount & QuataVik.Core.Resources.CaptionEdit, DirectoriesLogOp.Edited)

                If CurrentViewPanel Is Nothing Then Exit Sub
                ' A non-default edit updates two keys: the old account number, for the row as it
                ' was, and the new one, because the number may have changed.
                If IsDefault Then
                    CurrentViewPanel.Refresh(False)
                Else
                    Dim key As New PartnerAccountsInBankRow.PartnerAccountsInBankRowKey
                    key.PartID = IntPartID
                    key.SettlAccount = OldSettlAccount
                    CurrentViewPanel.Update(key, True)
                    key.PartID = IntPartID
                    key.SettlAccount = SettlAccount
                    CurrentViewPanel.Update(key, True)
                End If
            End Sub

        End Class

    End Class
End Namespace
