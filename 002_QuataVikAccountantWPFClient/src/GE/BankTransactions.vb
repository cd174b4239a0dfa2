' Imports a bank account statement from an XML file the user picks, then opens a view of the
' imported transactions. Import shows a file dialog that starts in the folder remembered in the
' per-user registry, loads the chosen file, and asks DefineXMLBankFormat for a code taken from the
' document's second top-level node. Each code from 1 to 4 selects its own statement class, and
' every branch runs the same steps: parse, check that the account and currency are configured,
' confirm before importing a period that already has transactions, import, then show the imported
' range. Problems are raised as ASException for the caller to report.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Core

Namespace GE
    Module BankTransactions
       
        ''' <summary>
        ''' Entry point of the import. Cancelling the dialog returns with no changes.
        ''' </summary>
        Public Sub [Import]()
            Dim dialog As Microsoft.Win32.OpenFileDialog = New Microsoft.Win32.OpenFileDialog()
            ' Opened read-only, so rk is Nothing when the key has never been created, for example
            ' before the first import.
            Dim rk As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(SettingsHelper.RegistryKey, False)
            If (rk IsNot Nothing) Then
                ' GetValue falls back to the current directory when the BTDirectory value is
                ' absent under an existing key.
                dialog.InitialDirectory = CStr(rk.GetValue("BTDirectory", System.IO.Directory.GetCurrentDirectory()))
            End If
            ' Also covers a remembered folder that has since been deleted or renamed; the dialog
            ' then starts in the current directory.
            If (rk Is Nothing OrElse Not System.IO.Directory.Exists(dialog.InitialDirectory)) Then
                dialog.InitialDirectory = System.IO.Directory.GetCurrentDirectory()
            End If
            If (rk IsNot Nothing) Then
                rk.Close()
            End If
            dialog.DefaultExt = ".xml"
            dialog.Filter = "XML Files (.xml)|*.xml"
            ' ShowDialog returns a Nullable(Of Boolean); GetValueOrDefault turns both False
            ' (cancel) and Nothing into False, so only a confirmed choice proceeds.
            If (dialog.ShowDialog().GetValueOrDefault()) Then
                System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait
                Dim filename As String = dialog.FileName
                ' CreateSubKey opens the key writable and creates it if absent. The folder is
                ' stored before the file is parsed, so it is remembered even if the import later
                ' fails.
                rk = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(SettingsHelper.RegistryKey)
                rk.SetValue("BTDirectory", System.IO.Path.GetDirectoryName(filename))
                rk.Close()
                Dim doc As System.Xml.XmlDocument = New System.Xml.XmlDocument()
                ' Malformed XML makes Load throw here, before any format is chosen.
                doc.Load(filename)
                ' 0 means unrecognised; 1 to 4 each select one of the branches below.
                Dim format As Integer = GE.BankTransactions.DefineXMLBankFormat(doc)
                If (format = 1) Then
                    ' Format 1 statement: identified by Account and Currency, with the period in
                    ' FilterDateFrom and FilterDateTo.
                    Dim accountStatement As BusinessObjects.GE.TBC.AccountStatement = BusinessObjects.GE.TBC.AccountStatement.Parse(doc)
                    ' The account and currency pair must match a configured bank account in the
                    ' cache; otherwise the import is refused before anything is written.
                    If (Main.BOS.Cache.AccountInBanks().GetAccountInBankBySettlementAccount(accountStatement.Account, accountStatement.Currency) Is Nothing) Then
                        Throw New ASException(String.Format(BusinessObjects.Resources.Resources.SettlAccWithCurNotExist, accountStatement.Account, accountStatement.Currency))
                    End If
                    ' Checks whether transactions already exist for this account, currency and
                    ' period, so the user can avoid importing the same statement twice.
                    If (BusinessObjects.BankTransactions.BankTransaction.Exists(Main.BOS, accountStatement.Account, accountStatement.Currency, accountStatement.FilterDateFrom, accountStatement.FilterDateTo, False)) Then
                        ' The wait cursor is cleared so the question is shown with the normal
                        ' pointer.
                        System.Windows.Input.Mouse.OverrideCursor = Nothing
                        ' Yes is the default button. Answering No leaves without importing, and
                        ' the cursor is already cleared.
                        If (QuataVik.Core.UI.MessageBox.Show(String.Format(BusinessObjects.Resources.Resources.BTExistsTransaction, accountStatement.Account, accountStatement.Currency, accountStatement.FilterDateFrom.FormatDDMMYY(), accountStatement.FilterDateTo.FormatDDMMYY()), QuataVik.Core.Resources.IBImportTransactions, System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question, System.Windows.MessageBoxResult.Yes, QuataVik.Core.UI.Settings.HostingEnvironment()) = System.Windows.MessageBoxResult.No) Then
                            Exit Sub
                        End If
                    End If
                    ' The wait cursor is set again for the import itself, because the question
                    ' above cleared it.
                    System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait
                    ' Import returns a count. A positive count opens the view. Zero or less is
                    ' reported as an informational ASException rather than an error.
                    If (BusinessObjects.GE.TBC.AccountStatement.Import(Main.BOS, accountStatement) > 0) Then
                        ' The view is filtered to the same account, currency and period used in
                        ' the duplicate check, so it shows exactly the range just imported.
                        Dim curd As BankTransactionsDataView = New BankTransactionsDataView(False) With {
                            .Account = accountStatement.Account,
                            .Curr = accountStatement.Currency,
                            .DateBegin = accountStatement.FilterDateFrom,
                            .DateEnd = accountStatement.FilterDateTo
                        }
                        curd.Show(False, True)
                    Else
                        Throw New ASException(QuataVik.Core.Resources.IBTransactionsToImportNotFound, System.Windows.MessageBoxImage.Information)
                    End If
                ElseIf (format = 2) Then
                    ' Format 2 follows the same steps, but its statement exposes the account as
                    ' SettlementAccount instead of Account.
                    Dim accountStatement As BusinessObjects.GE.BankOfGeorgia.AccountStatement = BusinessObjects.GE.BankOfGeorgia.AccountStatement.Parse(doc)
                    ' Same configured-account check as format 1, using SettlementAccount.
                    If (Main.BOS.Cache.AccountInBanks().GetAccountInBankBySettlementAccount(accountStatement.SettlementAccount, accountStatement.Currency) Is Nothing) Then
                        Throw New ASException(String.Format(BusinessObjects.Resources.Resources.SettlAccWithCurNotExist, accountStatement.SettlementAccount, accountStatement.Currency))
                    End If
                    ' Same duplicate-period check as format 1, with SettlementAccount as the
                    ' account.
                    If (BusinessObjects.BankTransactions.BankTransaction.Exists(Main.BOS, accountStatement.SettlementAccount, accountStatement.Currency, accountStatement.FilterDateFrom, accountStatement.FilterDateTo, False)) Then
                        System.Windows.Input.Mouse.OverrideCursor = Nothing
                        If (QuataVik.Core.UI.MessageBox.Show(String.Format(BusinessObjects.Resources.Resources.BTExistsTransaction, accountStatement.SettlementAccount, accountStatement.Currency, accountStatement.FilterDateFrom.FormatDDMMYY(), accountStatement.FilterDateTo.FormatDDMMYY()), QuataVik.Core.Resources.IBImportTransactions, System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question, System.Windows.MessageBoxResult.Yes, QuataVik.Core.UI.Settings.HostingEnvironment()) = System.Windows.MessageBoxResult.No) Then
                            Exit Sub
                        End If
                    End If
                    System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait
                    ' Same count rule as format 1: only a positive result opens the view.
                    If (BusinessObjects.GE.BankOfGeorgia.AccountStatement.Import(Main.BOS, accountStatement) > 0) Then
                        Dim curd As BankTransactionsDataView = New BankTransactionsDataView(False) With {
                            .Account = accountStatement.SettlementAccount,
                            .Curr = accountStatement.Currency,
                            .DateBegin = accountStatement.FilterDateFrom,
                            .DateEnd = accountStatement.FilterDateTo
                        }
                        curd.Show(False, True)
                    Else
                        Throw New ASException(QuataVik.Core.Resources.IBTransactionsToImportNotFound, System.Windows.MessageBoxImage.Information)
                    End If
                ElseIf (format = 3) Then
                    ' Format 3 names its period StartDate and EndDate instead of FilterDateFrom
                    ' and FilterDateTo. These dates drive the check, the prompt and the view.
                    Dim accountStatement As BusinessObjects.GE.ProCredit.AccountStatement = BusinessObjects.GE.ProCredit.AccountStatement.Parse(doc)
                    If (Main.BOS.Cache.AccountInBanks().GetAccountInBankBySettlementAccount(accountStatement.Account, accountStatement.Currency) Is Nothing) Then
                        Throw New ASException(String.Format(BusinessObjects.Resources.Resources.SettlAccWithCurNotExist, accountStatement.Account, accountStatement.Currency))
                    End If
                    ' Duplicate-period check using StartDate and EndDate.
                    If (BusinessObjects.BankTransactions.BankTransaction.Exists(Main.BOS, accountStatement.Account, accountStatement.Currency, accountStatement.StartDate, accountStatement.EndDate, False)) Then
                        System.Windows.Input.Mouse.OverrideCursor = Nothing
                        If (QuataVik.Core.UI.MessageBox.Show(String.Format(BusinessObjects.Resources.Resources.BTExistsTransaction, accountStatement.Account, accountStatement.Currency, accountStatement.StartDate.FormatDDMMYY(), accountStatement.EndDate.FormatDDMMYY()), QuataVik.Core.Resources.IBImportTransactions, System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question, System.Windows.MessageBoxResult.Yes, QuataVik.Core.UI.Settings.HostingEnvironment()) = System.Windows.MessageBoxResult.No) Then
                            Exit Sub
                        End If
                    End If
                    System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait
                    ' Same count rule: a positive result opens the view, otherwise an
                    ' informational ASException is raised.
                    If (BusinessObjects.GE.ProCredit.AccountStatement.Import(Main.BOS, accountStatement) > 0) Then
                        Dim curd As BankTransactionsDataView = New BankTransactionsDataView(False) With {
                            .Account = accountStatement.Account,
                            .Curr = accountStatement.Currency,
                            .DateBegin = accountStatement.StartDate,
                            .DateEnd = accountStatement.EndDate
                        }
                        curd.Show(False, True)
                    Else
                        Throw New ASException(QuataVik.Core.Resources.IBTransactionsToImportNotFound, System.Windows.MessageBoxImage.Information)
                    End If
                ElseIf (format = 4) Then
                    ' Format 4 uses the same member names as format 3 (Account, StartDate,
                    ' EndDate), so its steps match that branch.
                    Dim accountStatement As BusinessObjects.GE.CartuBank.AccountStatement = BusinessObjects.GE.CartuBank.AccountStatement.Parse(doc)
                    If (Main.BOS.Cache.AccountInBanks().GetAccountInBankBySettlementAccount(accountStatement.Account, accountStatement.Currency) Is Nothing) Then
                        Throw New ASException(String.Format(BusinessObjects.Resources.Resources.SettlAccWithCurNotExist, accountStatement.Account, accountStatement.Currency))
                    End If
                    ' Duplicate-period check for format 4, using StartDate and EndDate.
                    If (BusinessObjects.BankTransactions.BankTransaction.Exists(Main.BOS, accountStatement.Account, accountStatement.Currency, accountStatement.StartDate, accountStatement.EndDate, False)) Then
                        System.Windows.Input.Mouse.OverrideCursor = Nothing
                        If (QuataVik.Core.UI.MessageBox.Show(String.Format(BusinessObjects.Resources.Resources.BTExistsTransaction, accountStatement.Account, accountStatement.Currency, accountStatement.StartDate.FormatDDMMYY(), accountStatement.EndDate.FormatDDMMYY()), QuataVik.Core.Resources.IBImportTransactions, System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question, System.Windows.MessageBoxResult.Yes, QuataVik.Core.UI.Settings.HostingEnvironment()) = System.Windows.MessageBoxResult.No) Then
                            Exit Sub
                        End If
                    End If
                    System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait
                    ' Same count rule: a positive result opens the view, otherwise an
                    ' informational ASException is raised.
                    If (BusinessObjects.GE.CartuBank.AccountStatement.Import(Main.BOS, accountStatement) > 0) Then
                        Dim curd As BankTransactionsDataView = New BankTransactionsDataView(False) With {
                            .Account = accountStatement.Account,
                            .Curr = accountStatement.Currency,
                            .DateBegin = accountStatement.StartDate,
                            .DateEnd = accountStatement.EndDate
                        }
                        curd.Show(False, True)
                    Else
                        Throw New ASException(QuataVik.Core.Resources.IBTransactionsToImportNotFound, System.Windows.MessageBoxImage.Information)
                    End If
                Else
                    ' Code 0, returned for any root name DefineXMLBankFormat does not recognise,
                    ' is reported as an error.
                    Throw New ASException(BusinessObjects.Resources.Resources.UnknownXMLStatement, System.Windows.MessageBoxImage.Error)
                End If
                ' Reached only after a branch finishes normally. A thrown exception or the Exit
                ' Sub on a No answer skips this line.
                System.Windows.Input.Mouse.OverrideCursor = Nothing
            End If
        End Sub

        ''' <summary>
        '''  if format  =  1 - Bank of TBC
        '''  if format =  2 - Bank of Georgia
        '''  if format =  3 - ProCredit Bank of Georgia
        '''  if format =  4 - Cartu Bank
        ''' </summary>
        Private Function DefineXMLBankFormat(ByVal doc As System.Xml.XmlDocument) As Integer
            ' XmlDocument.ChildNodes includes the XML declaration and any top-level comments, not
            ' only the root element. A document with fewer than two such nodes, for example a bare
            ' root with no declaration, is treated as unknown.
            If (doc.ChildNodes.Count < 2) Then
                Return 0 '"unknown xml file"
            End If
            ' Index 1 is the root when a single declaration comes first. For example, with "<?xml
            ' version=...?><entries>", node 0 is the declaration and node 1 is "entries", which
            ' gives 2. Name includes any namespace prefix, so this match requires the exact prefix
            ' "gemini".
            If (doc.ChildNodes(1).Name = "gemini:AccountStatement") Then
                Return 1
            ElseIf (doc.ChildNodes(1).Name = "entries") Then
                Return 2
            ElseIf (doc.ChildNodes(1).Name = "PMTTRN") Then
                Return 3
            ElseIf (doc.ChildNodes(1).Name = "AccountStatement") Then
                Return 4
            Else
                ' Any other node name at index 1, including a comment or whitespace node placed
                ' before the root, gives 0.
                Return 0 '"unknown xml file"
            End If
        End Function

    End Module
End Namespace
