' Shows a grid of debit/credit account pairs with a description and lets the user add, copy, edit,
' view, delete and export them. Add, CreateCopy, Edit and View all go through ShowEditDialog,
' which builds the dialog and attaches a validation handler. The record is written to the data
' provider only in that handler (AddValidation or EditValidation), inside a BOS transaction. The
' focused grid row is then refreshed by its key. The ME_Description field is shared between
' ShowEditDialog and the handlers, so the handlers read the memo of the dialog that was built
' last.
Imports System.Windows.Input
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Accountant.BusinessObjects.Directories

Namespace Directories
	Public Class AccCorrsDataView
        Inherits DataView(Of AccCorrsRow, BusinessObjectsServer)
		''' <summary>
		''' Assigned anew by every ShowEditDialog call; AddValidation and EditValidation read its
		''' Text instead of a dialog value, so it must belong to the dialog being validated.
		''' </summary>
		Private ME_Description As MemoEditControl

		Public Sub New()
			DataProvider = BOS.Data().GetAccCorrsDataProvider()
			' The column keys are the same names used through nameOf(AccCorrsRow...) elsewhere in
			' this class, so renaming a row property means changing these strings too.
			With Columns
				.Add("SyntAcc", Core.Resources.Debit)
				.Add("CorrSyntAcc", Core.Resources.Credit)
				.Add("Description", Core.Resources.Contents)
			End With
		End Sub

		Public Overrides Function Caption() As String
			Return BusinessObjects.Resources.Resources.AccCorrs
		End Function

		Public Overrides ReadOnly Property Name As String
			Get
				Return "AccCorrs"
			End Get
		End Property

		Public Overrides ReadOnly Property HelpID As String
			Get
				Return "Accounting_Lists_AccountsCorrespondence"
			End Get
		End Property

		''' <summary>
		''' Add, edit, delete, copy and export are all gated by AllowOperation, while AllowView is
		''' always True.
		''' </summary>
		Public Overrides ReadOnly Property AllowAdd As Boolean
			Get
				Return AllowOperation
			End Get
		End Property

		Public Overrides ReadOnly Property AllowEdit As Boolean
			Get
				Return AllowOperation
			End Get
		End Property

		Public Overrides ReadOnly Property AllowView As Boolean
			Get
				Return True
			End Get
		End Property

		Public Overrides ReadOnly Property AllowDelete As Boolean
			Get
				Return AllowOperation
			End Get
		End Property

		Public Overrides ReadOnly Property AllowCreateCopy As Boolean
			Get
				Return AllowOperation
            End Get
        End Property

        Protected Overrides Sub BeforeLoadData(ByVal dvp As DataViewPanel)
            With dvp
                ' The default order is applied only when the panel has no sort yet, so a sort the
                ' user chose is kept; rows are ordered by debit, then by credit within each debit.
                If Not .IsSorted Then
                    .ColumnSortOrder(nameOf(AccCorrsRow.SyntAcc)) = DevExpress.Data.ColumnSortOrder.Ascending
                    .ColumnSortOrder(nameOf(AccCorrsRow.CorrSyntAcc)) = DevExpress.Data.ColumnSortOrder.Ascending
                End If
            End With
        End Sub

        Public Overrides Sub Add()
            ShowEditDialog(DialogWindowMode.NewMode)
        End Sub

		Public Overrides Sub CreateCopy()
            ' A copy opens in NewMode, so it is saved through AddValidation as a new record, but
            ' forCreateCopy makes ShowEditDialog prefill it from the focused row.
            ShowEditDialog(DialogWindowMode.NewMode, True)
        End Sub

		Public Overrides Sub Edit()
			ShowEditDialog(DialogWindowMode.EditMode)
		End Sub

		Public Overrides Sub View()
			ShowEditDialog(DialogWindowMode.ViewMode)
		End Sub

		Protected Overrides Sub InitContextFunctions()
			If Main.CurrentViewPanel Is Nothing Then Return
			With Main.CurrentViewPanel
				' Group delete is offered only when deletion is allowed and at least one row is
				' selected.
				If AllowDelete AndAlso .GetSelectedAny() Then
					.AddContextFunction("ContextFunctions", "GroupDelete", Core.Resources.DeleteSelected, AddressOf DeleteSelectedRows, "groupDelete_16.png", "", False, True)
				End If
			End With
		End Sub

		Public Overrides Sub Delete()
			If Main.CurrentViewPanel Is Nothing Then Return

			Dim d = DirectCast(DataProvider, AccCorrsDataProvider)
			Dim row = DirectCast(Main.CurrentViewPanel.FocusedRow(), AccCorrsRow)
			' The dialog's default result is No, so only an explicit Yes goes on; the prompt names
			' the pair as debit and credit joined by " - ".
			If row Is Nothing OrElse MessageBox.Show(String.Format(Core.Resources.ConfRecordDel, row.SyntAcc & " - " & row.CorrSyntAcc), CommonConst.ProgramName, Windows.MessageBoxButton.YesNo, Windows.MessageBoxImage.Question, Windows.MessageBoxResult.No) <> Windows.MessageBoxResult.Yes Then Return

			BOS.BeginTrans()
			' The row's TS goes to the provider together with the debit/credit key.
			d.Delete(row.SyntAcc, row.CorrSyntAcc, row.TS)
            BOS.CommitTrans()
            Dim Key As New AccCorrsRow.AccCorrsRowKey With {
                    .SyntAcc = row.SyntAcc,
                    .CorrSyntAcc = row.CorrSyntAcc
                    }
            ' The grid is refreshed by the deleted pair's key instead of being reloaded in full.
            Main.CurrentViewPanel.Update(Key, True)
		End Sub

		Private Sub DeleteSelectedRows()
			Dim d = DirectCast(DataProvider, AccCorrsDataProvider)
			If MessageBox.Show(Core.Resources.ConfirmSelectedRowsDelete, CommonConst.ProgramName, Windows.MessageBoxButton.YesNo, Windows.MessageBoxImage.Question, Windows.MessageBoxResult.No) <> Windows.MessageBoxResult.Yes Then Return

			Mouse.OverrideCursor = Cursors.Wait

			' The selection is read only after the user confirms.
			Dim rows = Main.CurrentViewPanel.GetSelectedRows(Of AccCorrsRow)
			Try
				For Each row In rows
					' Each row gets its own transaction, so rows deleted before a failure stay
					' committed; the failing row is rolled back and the rethrow ends the loop.
					BOS.BeginTrans()
					Try
						d.Delete(row.SyntAcc, row.CorrSyntAcc, row.TS)
						BOS.CommitTrans()
					Catch
						BOS.RollBackTrans()
						Throw
					End Try
				Next
			Finally
				' Runs on success and on failure, so the grid shows whatever was actually removed
				' and the wait cursor is always cleared.
				Main.CurrentViewPanel.Refresh(False)
				Mouse.OverrideCursor = Nothing
			End Try
		End Sub

		Private Sub ShowEditDialog(ByVal mode As DialogWindowMode, Optional ByVal forCreateCopy As Boolean = False)
			Dim row As AccCorrsRow = Nothing
			' Both drop-downs share this one chart-of-accounts list, which is limited to Leaf
			' nodes and all partner identification types.
			Dim dvCh As ChartOfAccountsListDataView = New ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.Leaf, ChartOfAccountsPartnerIdentType.All, "", "", False, True)
			Dim dlg As DialogWindow = New DialogWindow(Nothing)
			dlg.Caption = BusinessObjects.Resources.Resources.AccCorr
			dlg.Mode = mode
			dlg.HelpId = HelpID

			Dim W = dlg.AddDropDownControl(nameOf(AccCorrsRow.SyntAcc), Core.Resources.Debit, dvCh, False, False, False, True, -1)
			W.IsRequired = True
			' Both fields are required and become read-only only in ViewMode; the memo below
			' follows the same rule.
			W.IsReadOnly = (mode = DialogWindowMode.ViewMode)
			W = dlg.AddDropDownControl(nameOf(AccCorrsRow.CorrSyntAcc), Core.Resources.Credit, dvCh, False, False, False, True, -1)
			W.IsRequired = True
			W.IsReadOnly = (mode = DialogWindowMode.ViewMode)

			ME_Description = New MemoEditControl
			ME_Description.Width = 500
			ME_Description.MaxLength = 4000
			ME_Description.IsReadOnly = (mode = DialogWindowMode.ViewMode)
			dlg.AddControl(nameOf(AccCorrsRow.Description), Core.Resources.Contents, ME_Description, False)

			' Edit, View and a copy are prefilled from the focused row; a plain Add starts empty,
			' and if no row is focused the fields stay empty.
			If mode = DialogWindowMode.EditMode OrElse mode = DialogWindowMode.ViewMode OrElse forCreateCopy Then
				If Main.CurrentViewPanel IsNot Nothing Then
                    row = DirectCast(Main.CurrentViewPanel.FocusedRow(), AccCorrsRow)
                End If
				If row IsNot Nothing Then
                    dlg(nameOf(AccCorrsRow.SyntAcc)) = row.SyntAcc
                    dlg(nameOf(AccCorrsRow.CorrSyntAcc)) = row.CorrSyntAcc
                    ME_Description.Text = row.Description
                End If
			End If

			' Only NewMode (which includes a copy) and EditMode get a save handler, so ViewMode
			' never writes.
			If mode = DialogWindowMode.NewMode Then
				AddHandler dlg.WindowValidation, AddressOf AddValidation
			ElseIf mode = DialogWindowMode.EditMode Then
				If row IsNot Nothing Then
                    ' The TS and the old key are kept in Properties because EditValidation needs
                    ' the record's original identity even after the user changes debit or credit.
                    dlg.Properties.Add(nameOf(AccCorrsRow.TS), row.TS)
                    dlg.Properties.Add(nameOf(AccCorrsRow.SyntAcc) & "Old", row.SyntAcc)
                    dlg.Properties.Add(nameOf(AccCorrsRow.CorrSyntAcc) & "Old", row.CorrSyntAcc)
                End If
                AddHandler dlg.WindowValidation, AddressOf EditValidation
			End If

			dlg.ShowDialog()
		End Sub

		''' <summary>
		''' When anything throws, the error is reported, IsValid=False keeps the dialog open, and
		''' focus moves to the debit field.
		''' </summary>
		Private Sub AddValidation(ByVal dialog As DialogWindow, args As DialogWindowValidationArgs)
			Try
				Dim d = DirectCast(DataProvider, AccCorrsDataProvider)
				With dialog
					Dim SyntAcc As String = DirectCast(.Value(nameOf(AccCorrsRow.SyntAcc)), String)
					Dim CorrSyntAcc As String = DirectCast(.Value(nameOf(AccCorrsRow.CorrSyntAcc)), String)
					Dim Description = ME_Description.Text
					BOS.BeginTrans()
					' The debit, credit and description are sent to the provider's Add inside the
					' transaction opened just above.
					d.Add(SyntAcc, CorrSyntAcc, Description)
					BOS.CommitTrans()
					If Main.CurrentViewPanel IsNot Nothing Then
                        Dim Key As New AccCorrsRow.AccCorrsRowKey With {
                                .SyntAcc = SyntAcc,
                                .CorrSyntAcc = CorrSyntAcc
                                }
                        ' Refreshing by the new key brings the added pair into the grid.
                        Main.CurrentViewPanel.Update(Key, True)
                    End If
				End With
			Catch ex As Exception
				Settings.ErrorHandler(ex)
				args.IsValid = False
				args.SetFocusWhenInvalidSave = dialog.GetUIElement(NameOf(AccCorrsRow.SyntAcc))
			End Try
		End Sub

		Private Sub EditValidation(ByVal dialog As DialogWindow, args As DialogWindowValidationArgs)
			Try
				Dim d = DirectCast(DataProvider, AccCorrsDataProvider)
				With dialog
					Dim SyntAcc As String = DirectCast(.Value(nameOf(AccCorrsRow.SyntAcc)), String)
					Dim CorrSyntAcc As String = DirectCast(.Value(nameOf(AccCorrsRow.CorrSyntAcc)), String)
					Dim Description = ME_Description.Text
					' These are the key values captured when the dialog opened, not the current
					' field values.
					Dim SyntAccOld As String = DirectCast(.Properties(nameOf(AccCorrsRow.SyntAcc) & "Old"), String)
					Dim CorrSyntAccOld As String = DirectCast(.Properties(nameOf(AccCorrsRow.CorrSyntAcc) & "Old"), String)
					BOS.BeginTrans()
                    ' The new key, the old key, the description and the stored TS all go to the
                    ' provider in one Edit call.
                    d.Edit(SyntAcc, CorrSyntAcc, SyntAccOld, CorrSyntAccOld, Description, DirectCast(.Properties(nameOf(AccCorrsRow.TS)), Byte()))
                    BOS.CommitTrans()
                    If Main.CurrentViewPanel IsNot Nothing Then
                        Dim Key As New AccCorrsRow.AccCorrsRowKey With {
                            .SyntAcc = SyntAccOld,
                            .CorrSyntAcc = CorrSyntAccOld
                            }
                        ' Both keys are refreshed because the key may have changed: changing pair
                        ' A-B to A-C updates the A-B position and then the A-C one, while an
                        ' unchanged key refreshes the same row twice.
                        Main.CurrentViewPanel.Update(Key, True)
                        Key.SyntAcc = SyntAcc
                        Key.CorrSyntAcc = CorrSyntAcc
                        Main.CurrentViewPanel.Update(Key, True)
                    End If
				End With
			Catch ex As Exception
				Settings.ErrorHandler(ex)
				args.IsValid = False
				args.SetFocusWhenInvalidSave = dialog.GetUIElement(NameOf(AccCorrsRow.SyntAcc))
			End Try
		End Sub

        Public Overrides ReadOnly Property AllowExport As Boolean
            Get
                Return AllowOperation
            End Get
        End Property

        ''' <summary>
        ''' Each row exports as one record: debit goes to Acc, credit to avr, and the
        ''' description is copied as is.
        ''' </summary>
        Public Overrides Function PrepareToExport(row As AccCorrsRow) As Core.Exchange.ExchangeBase()
            ' A one-element array, since each row maps to exactly one exchange record.
            Dim r(0) As Core.Exchange.ExchangeBase
            r(0) = New Accountant.BusinessObjects.Exchange.AccCorr With
                    {
                        .Acc = row.SyntAcc,
                        .avr = row.CorrSyntAcc,
                        .Description = row.Description
                    }

            Return r
        End Function
    End Class
End Namespace
