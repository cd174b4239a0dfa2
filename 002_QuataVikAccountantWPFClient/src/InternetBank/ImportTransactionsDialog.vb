' A dialog that takes a period, settlement accounts and a currency, and on validation imports bank
' transactions from the internet bank. Validation first checks the period and asks for
' confirmation if transactions already exist. It then makes sure the bank login is complete and
' imports once per selected account, or once with no account. Each import runs in its own BOS
' transaction. Three fields shared by these methods (repViewer, ImportedTotalCount,
' CanceledByUser) are reset before the imports and then decide the ending: open a transactions
' view, keep the dialog open, report that nothing was found, or show the collected errors.
Imports QuataVik.Core.UI
Imports System.Windows
Imports System.Windows.Input
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects
Imports Microsoft.VisualBasic.CompilerServices
Imports System.Web.Services.Protocols
Imports QuataVik.Accountant.BusinessObjects.BankTransactions
Imports QuataVik.Core.GE.Common

Namespace InternetBank
Public Class ImportTransactionsDialog : Inherits DialogWindow

	Dim DC_DateBegin As DateEditControl
	Dim DC_DateEnd As DateEditControl
	''' <summary>
	''' WithEvents is needed for the Handles clause on MSDD_Accounts_EditValueChanged.
	''' </summary>
	Dim WithEvents MSDD_Accounts As MultiSelectDropDownControl
	Dim DD_CurrCode As DropDownControl

	Sub New()

		MyBase.New()

		Caption = Core.Resources.IBImportTransactions
		Name = "ImportTransactions"
		HelpId = "Bank_Operations_ImportOnlineTBC"

		'Layout
		Dim lg As DevExpress.Xpf.LayoutControl.LayoutGroup = AddHorizontalLayoutGroup()
		AddStoreValuesButton(lg)
		DC_DateBegin = AddDateControl(lg, "DateBegin", Core.Resources.DatePeriod)
		DC_DateBegin.EditValue = UI.Settings.HostingEnvironment.DateBegin
		DC_DateEnd = AddDateControl(lg, "DateEnd", "")
		DC_DateEnd.EditValue = UI.Settings.HostingEnvironment.DateEnd
		MSDD_Accounts = AddMultiSelectDropDownControl("Accounts", Core.Resources.SettlementAccounts, New AccountInBanksDataView(), False)
		DD_CurrCode = AddDropDownControl("CurrCode", Core.Resources.Curr, New Core.UI.Directories.CurrencyDataView(True), False)

	End Sub

	Private Sub MSDD_Accounts_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles MSDD_Accounts.EditValueChanged
		' An empty account selection clears the currency and makes it read-only and optional; any
		' selected account makes the currency required.
		If e.NewValue IsNot Nothing Then
			If String.IsNullOrWhiteSpace(e.NewValue.ToString) Then
				DD_CurrCode.IsRequired = False
				DD_CurrCode.IsReadOnly = True
				DD_CurrCode.Code = ""
			Else
				DD_CurrCode.IsRequired = True
				DD_CurrCode.IsReadOnly = False
			End If
		End If
	End Sub

	Private Sub ImportTransactionsDialog_WindowValidation(window As DialogWindow, args As DialogWindowValidationArgs) Handles MyBase.WindowValidation
		Dim DateBegin As Date = DC_DateBegin.EditValue
		Dim DateEnd As Date = DC_DateEnd.EditValue
		Settings.ValidateWrongPeriod(DateBegin, DateEnd)
		Dim CurrCode As String = DD_CurrCode.Code

		Dim accList As List(Of String) = MSDD_Accounts.SelectedList

		' At most one question is asked: the first account with existing transactions triggers it,
		' any answer other than No ends the checks, and No keeps the dialog open.
		If accList.Count > 0 Then
			For Each acc As String In accList
				If BankTransaction.Exists(BOS, acc, CurrCode, DateBegin, DateEnd, True) Then
					If UI.MessageBox.Show(
								String.Format(BusinessObjects.Resources.Resources.ExistsTransactionsImportedFromFileByAcc,
									DateBegin.FormatDDMMYY,
									DateEnd.FormatDDMMYY),
								   Core.Resources.IBImportTransactions,
								   MessageBoxButton.YesNo,
								   MessageBoxImage.Question,
								   MessageBoxResult.Yes,
								   Me) <> MessageBoxResult.No Then
						Exit For
					Else
						args.isValid = False
						Exit Sub
					End If
				End If
			Next
		Else
			' With no accounts chosen, the check covers every transaction imported from file in
			' the period.
			If BankTransaction.ExistsImportedFromFileByPeriod(BOS, DateBegin, DateEnd) Then
				If UI.MessageBox.Show(String.Format(BusinessObjects.Resources.Resources.ExistsTransactionsImportedFromFile,
					DateBegin.FormatDDMMYY,
					DateEnd.FormatDDMMYY),
					Core.Resources.IBImportTransactions,
					MessageBoxButton.YesNo,
					MessageBoxImage.Question,
					MessageBoxResult.Yes,
					Me) = MessageBoxResult.No Then
					args.isValid = False
					Exit Sub
				End If
			End If
		End If

		If Not Main.EnsureTBCAuthenticationCompleted(GEConst.TBCDialogMode.LoginPassword) Then
			args.isValid = False
			Exit Sub
		End If

		' These fields keep their values between validations, so they are cleared before each run.
		repViewer = Nothing
		ImportedTotalCount = 0
		CanceledByUser = False

		If accList.Count > 0 Then
			For Each acc As String In accList
				' Once a login dialog is declined, the remaining accounts are skipped.
				If Not CanceledByUser Then
					ImportTransactions(DateBegin, DateEnd, acc, CurrCode)
				End If

			Next
		Else
			ImportTransactions(DateBegin, DateEnd)
		End If


		Dim dv As BankTransactionsDataView
		If ImportedTotalCount > 0 Then
			dv = New BankTransactionsDataView(False)
			' The view is filtered by all selected accounts through SelectedString, with the same
			' currency and period.
			dv.Account = MSDD_Accounts.SelectedString
			dv.Curr = CurrCode
			dv.DateBegin = DateBegin
			dv.DateEnd = DateEnd
			dv.Show
		Else
			' Nothing imported: a cancel keeps the dialog open; if errors were collected there is
			' no exception and the error report is shown below; otherwise a "not found" message is
			' raised.
			If CanceledByUser Then
				args.isValid = False
				Exit Sub
			Else
				If repViewer Is Nothing OrElse Not repViewer.HasErrors Then
					Throw New QuataVik.Core.ASException(Core.Resources.IBTransactionsToImportNotFound, MessageBoxImage.Information)
				End If
			End If
		End If
		If repViewer IsNot Nothing AndAlso repViewer.HasErrors Then
			repViewer.Show()
		End If
	End Sub

	''' <summary>
	''' State shared between the validation handler and ImportTransactions; see the reset before the
	''' import loop.
	''' </summary>
	Dim repViewer As EnumerateErrorsReportViewer
	Dim ImportedTotalCount As Integer
	Dim CanceledByUser As Boolean
	''' <summary>
	''' The empty optional Account and CurrCode are used by the single call made when no account is
	''' selected.
	''' </summary>
	Private Sub ImportTransactions(DateBegin As Date, DateEnd As Date, Optional ByVal Account As String = "", Optional ByVal CurrCode As String = "")
		Try
			Mouse.OverrideCursor = Cursors.Wait
			' The import and BOS.TBCUserAuthenticated are committed together; a failure in either
			' rolls both back.
			BOS.BeginTrans()
			Dim ex As BusinessObjects.InternetBank.ExporterGE = New BusinessObjects.InternetBank.ExporterGE(BOS)
			ImportedTotalCount += ex.ImportTransactions(Account, CurrCode, DateBegin, DateEnd)
			BOS.TBCUserAuthenticated()
			BOS.CommitTrans()
		Catch ex As SoapHeaderException
			BOS.RollBackTrans()
			Mouse.OverrideCursor = Nothing
			' Credential faults reopen the login dialog in the matching mode and retry by calling
			' this method again, which starts a new transaction; declining sets CanceledByUser.
			' GENERAL_ERROR is recorded in a viewer created on first use, and the import moves on
			' to the next account.
			Select Case ex.Code.Name
				Case "CREDENTIALS_MUST_BE_CHANGED"
					UI.MessageBox.Show(Core.Resources.IBLoginFailedMustChangePassword, Core.Resources.InternetBank, MessageBoxButton.OK, MessageBoxImage.Error)
					If Main.EnsureTBCAuthenticationCompleted(GEConst.TBCDialogMode.ChangePassword) Then
						ImportTransactions(DateBegin, DateEnd, Account, CurrCode)
					Else
						CanceledByUser = True
					End If
				Case "INCORRECT_CREDENTIALS"
					UI.MessageBox.Show(Core.Resources.IBLoginFailedInvalidUsernamePassword, Core.Resources.InternetBank, MessageBoxButton.OK, MessageBoxImage.Error)
					If Main.EnsureTBCAuthenticationCompleted(GEConst.TBCDialogMode.LoginPassword) Then
						ImportTransactions(DateBegin, DateEnd, Account, CurrCode)
					Else
						CanceledByUser = True
					End If
				Case "OTP_FAILED"
					If Main.EnsureTBCAuthenticationCompleted(GEConst.TBCDialogMode.RequestToken) Then
						ImportTransactions(DateBegin, DateEnd, Account, CurrCode)
					Else
						CanceledByUser = True
					End If
				Case "GENERAL_ERROR"
					If repViewer Is Nothing Then
						repViewer = New EnumerateErrorsReportViewer(BusinessObjects.Resources.Resources.CBImportErrorsCaption, "ImportTransactionsErrors")
					End If
					repViewer.AddError(ex.Message)
				Case Else
					' An exception thrown here is not caught by the Catch below; only Finally
					' runs.
					Throw New QuataVik.Core.ASException(ex.Message)
			End Select
		Catch ex As Exception
			BOS.RollBackTrans()
			' Other failures are rolled back and rethrown with only the original message kept.
			Throw New Core.ASException(ex.Message)
		Finally
			' Resets the cursor on every path, including each retry.
			Mouse.OverrideCursor = Nothing
		End Try
	End Sub

End Class
End Namespace
