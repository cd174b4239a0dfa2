' Splits the current accounting database at a closing date into two new databases that start as
' full copies of it. The first copy keeps everything up to and including the date; the second
' keeps what follows it, with opening balances and remainder documents. StartArchivationProcess
' drives the whole run: it checks the source, registers and copies both databases, then opens a
' session on each. It then calls the private helpers in a fixed order, since many of them rely on
' rows that a later step deletes. The shared fields mArchivationDate, CalcDate, BOSFirstDB and
' BOSSecondDB hold the state those helpers read, and progress text goes out through the
' ArchivationProcess event.
Imports System.Data.SqlClient
Imports QuataVik.Core
Imports DevExpress.XtraEditors.DXErrorProvider

Public Class DatabaseArchivationProcessor

	''' <summary>
	''' A log entry for display in DevExpress controls; through IDXDataErrorInfo, an entry flagged
	''' as an error shows its message as a critical error for the whole row.
	''' </summary>
	Public Class LogRow
		Implements IDXDataErrorInfo

		Public Property [Date] As Date
		Public Property Message As String
		Public Property [Error] As Boolean

		''' <summary>
		''' Sets the row-level error only when [Error] is True, with the message as its text;
		''' otherwise info is left untouched and the row shows no error.
		''' </summary>
		Public Sub GetError(ByVal info As ErrorInfo) Implements IDXDataErrorInfo.GetError
			If [Error] Then
				info.ErrorType = ErrorType.Critical
				info.ErrorText = Message
			End If
		End Sub

		''' <summary>
		''' Left empty, so no single property of a log row ever reports its own error.
		''' </summary>
		Public Sub GetPropertyError(ByVal propertyName As String, ByVal info As ErrorInfo) Implements IDXDataErrorInfo.GetPropertyError
		End Sub
	End Class

	''' <summary>
	''' One ACCREST balance key (account, currency, part, two analytics) carrying two sets of
	''' opening and closing values. Members ending in 1 are written to the first database and those
	''' ending in 2 to the second; UpdateRemains chooses between them by its bFirstDB flag.
	''' </summary>
	Private Class AccRestRow
		Public Property AccCode As String = ""
		Public Property CurrCode As String = ""
		Public Property PartID As Integer = -1
		Public Property Analytic1 As String = ""
		Public Property Analytic2 As String = ""

		''' <summary>
		''' Opening and closing values written to ACCREST of the first database; GetAccRemains
		''' copies the opening pair from the source row and fills the closing pair with the balance
		''' as of the archivation date.
		''' </summary>
		Public Property InitRemNCC1 As Decimal = 0
		Public Property InitRemCurr1 As Decimal = 0

		Public Property RemNCC1 As Decimal = 0
		Public Property RemCurr1 As Decimal = 0

		''' <summary>
		''' Opening and closing values for the second database; the opening pair is the same balance
		''' as of the archivation date, so the second database opens where the first one closes.
		''' </summary>
		Public Property InitRemNCC2 As Decimal = 0
		Public Property InitRemCurr2 As Decimal = 0

		Public Property RemNCC2 As Decimal = 0
		Public Property RemCurr2 As Decimal = 0
	End Class

	Private Class MemOrderDoc

		Public Property ISN As Guid

		Public Property [Date] As Date
		Public Property Summ As Decimal = Decimal.Zero

	End Class

	''' <summary>
	''' The closing date. Entries, stock history, parties and documents dated on or before it stay
	''' in the first database; those after it stay in the second.
	''' </summary>
	Private mArchivationDate As Date
	Private mFirstDBName As String
	Private mFirstDBComment As String
	Private mSecondDBName As String
	Private mSecondDBComment As String
	''' <summary>
	''' Session on the source database; it is only read, for the pre-checks, the balances, user
	''' rights and parameters.
	''' </summary>
	Private mBOS As BusinessObjectsServer

	''' <summary>
	''' Sessions on the two new databases, opened in StartArchivationProcess; each helper's bFirstDB
	''' flag picks which one it works on, so they must be set before those helpers run.
	''' </summary>
	Private BOSFirstDB As BusinessObjectsServer
	Private BOSSecondDB As BusinessObjectsServer

	''' <summary>
	''' First day of the month that holds the day after the archivation date; wage entries and
	''' salary documents are split at this boundary rather than at the archivation date itself.
	''' </summary>
	Private CalcDate As Date

	''' <summary>
	''' Raised before each stage with a formatted progress text, so a caller can show how far the
	''' archivation has got.
	''' </summary>
	Public Event ArchivationProcess(ByVal msg As String)

	''' <summary>
	''' Only stores the arguments and derives CalcDate; no database is touched until
	''' StartArchivationProcess is called.
	''' </summary>
	Public Sub New(ByVal BOS As BusinessObjectsServer, ByVal ArchivationDate As Date, _
		ByVal FirstDBName As String, ByVal FirstDBComment As String, _
		ByVal SecondDBName As String, ByVal SecondDBComment As String)

		mBOS = BOS
		mArchivationDate = ArchivationDate

		mFirstDBName = FirstDBName
		mFirstDBComment = FirstDBComment

		mSecondDBName = SecondDBName
		mSecondDBComment = SecondDBComment

		' Example: a closing date on the last day of a month gives the next day in the following
		' month, and CalcDate becomes the 1st of that month; a closing date on the 15th gives the
		' 16th, so CalcDate falls back to the 1st of the same month.
		Dim di As Date = DateAdd(DateInterval.Day, 1, mArchivationDate)
		CalcDate = DateSerial(di.Year, di.Month, 1)
	End Sub

	''' <summary>
	''' Runs the whole archivation and throws ASException as soon as a pre-check fails. The checks
	''' come before anything is created, so a rejected run leaves no new database behind. After
	''' that, each step on the new databases runs in order, and a failure stops the sequence at that
	''' point. Both new sessions are logged out in the Finally block whatever happens.
	''' </summary>
	Public Sub StartArchivationProcess()
		Dim ISN As Guid

		' ExistsDocBasedBeforeClosingDate fills ISN through ByRef with the offending document,
		' which is then described in the error text by type, date and number.
		If ExistsDocBasedBeforeClosingDate(ISN) Then
			Throw New ASException(String.Format(Resources.Resources.ExistsDocBasedBeforeClosingDate, mArchivationDate.FormatDDMMYY(), mBOS.CS().GetDocumentDescription(ISN, DocumentDescriptionMode.TypeDateNum)))
		End If

		' The row is filled through ByRef with the first material, storage, account and quantity
		' whose stock is negative on the closing date. The material is looked up in the cache only
		' to show its code, and a missing cache entry gives a different error.
		Dim MTAvailabilityRow As New Reports.MTAvailabilityDataProvider.DataRow(Nothing)
		If ExistsNegativeMTRemainOnClosingDate(MTAvailabilityRow) Then
			With MTAvailabilityRow
				Dim MTRow As Directories.MaterialsCacheRow = mBOS.Cache.Materials().GetMaterialByID(.MTID, True)
				If MTRow Is Nothing Then
					Throw New ASException(String.Format(Resources.Resources.MaterialNotExist, .MTID))
				Else
					Throw New ASException(String.Format(Resources.Resources.MTEgineInavidNegativeQTYByAcc, .Quantity, .Storage, MTRow.MTCode, mArchivationDate.FormatDDMMYY(), .MTAccCode))
				End If
			End With
		End If

		' Same check for short-life items, from QWHI; the error names the department and employee
		' code together with the item code.
		Dim QWAvailabilityRow As New Reports.QWAvailabilityRow()
		If ExistsNegativeQWRemainOnClosingDate(QWAvailabilityRow) Then
			With QWAvailabilityRow
				Dim QWRow As Directories.MaterialsCacheRow = mBOS.Cache.Materials().GetMaterialByID(.QWID, True)
				If QWRow Is Nothing Then
					Throw New ASException(String.Format(Resources.Resources.MaterialNotExist, .QWID))
				Else
					Throw New ASException(String.Format(Resources.Resources.QWEngineInvalidNegativeQTY, .Quantity, String.Format("{0},  {1}", .Department, .EmployeeCode), QWRow.MTCode, mArchivationDate.FormatDDMMYY))
				End If
			End With
		End If

		Dim DML As New DBManagement.DBManager(mBOS)

		' One backup directory on the current SQL server serves both copy operations below.
		Dim BackupDir As String = mBOS.CS().GetBackupDirectory(mBOS.SqlServer)

		' Reads from the master catalog which server hosts the current database. A NULL
		' fSERVERNAME falls back to the default master server through IsNull. No row at all leaves
		' MasterSQLServer at its initial value.
		Using dbConnection As SqlConnection = mBOS.ConnectionManager().CreateSQLMasterDBConnection()

			Dim MasterSQLServer As String = mBOS.MasterSQLServer

			Using Command As SqlCommand = dbConnection.CreateCommand()
				Command.CommandText = " SELECT IsNull(fSERVERNAME, @DefaultServerName) AS fSERVERNAME " & _
					" FROM DATABASES " & _
					" WHERE fDBNAME = @Name "
				With Command
					.Parameters.Add("@DefaultServerName", SqlDbType.NVarChar, 32).Value = mBOS.MasterSQLServer
					.Parameters.Add("@Name", SqlDbType.NVarChar, 20).Value = mBOS.DatabaseName
					Dim Res As Object = .ExecuteScalar()
					If Res IsNot Nothing Then
						MasterSQLServer = Res.ToString()
					End If
				End With
			End Using

			Dim DB As New Directories.DatabasesDataProvider(mBOS, mBOS.SqlServer)

			' The comparison ignores case and surrounding spaces. When the host is the default
			' master server, both new names are registered without a server name; otherwise they
			' are registered against that host.
			If MasterSQLServer.Trim().ToUpper() = mBOS.MasterSQLServer.Trim().ToUpper() Then
				DB.Add(mFirstDBName, mFirstDBComment, dbConnection)
				DB.Add(mSecondDBName, mSecondDBComment, dbConnection)
			Else
				DB.Add(mFirstDBName, mFirstDBComment, MasterSQLServer, dbConnection)
				DB.Add(mSecondDBName, mSecondDBComment, MasterSQLServer, dbConnection)
			End If

		End Using

		' Each new database is created empty, then filled by copying the current database through
		' the backup directory. Stored procedures and views are then created in it, so both new
		' databases start as identical copies of the source.
		RaiseEvent ArchivationProcess(String.Format(Resources.Resources.ArchivationDBCreation, mFirstDBName))
		DML.CreateEmptyDB(mFirstDBName, mBOS.SqlServer)
		Dim BackupRestoreProcess As New BackupRestoreProcess(mBOS, mBOS.SqlServer, mFirstDBName, BackupDir)
		BackupRestoreProcess.CopyDatabase(mBOS.DatabaseName)
		DML.CreateStoredProcedures(mFirstDBName, mBOS.SqlServer)
		DML.CreateViews(mFirstDBName, mBOS.SqlServer)

		RaiseEvent ArchivationProcess(String.Format(Resources.Resources.ArchivationDBCreation, mSecondDBName))
		DML.CreateEmptyDB(mSecondDBName, mBOS.SqlServer)
		BackupRestoreProcess = New BackupRestoreProcess(mBOS, mBOS.SqlServer, mSecondDBName, BackupDir)
		BackupRestoreProcess.CopyDatabase(mBOS.DatabaseName)
		DML.CreateStoredProcedures(mSecondDBName, mBOS.SqlServer)
		DML.CreateViews(mSecondDBName, mBOS.SqlServer)

		' Gives every user of the current database the same subsystems in both new databases by
		' duplicating its USERDB rows under each new name; the same command runs twice with only
		' @NewDBName changed.
		Using dbConnection As SqlConnection = mBOS.ConnectionManager().CreateSQLMasterDBConnection()

			Using Command As SqlCommand = dbConnection.CreateCommand()
				Command.CommandText = "INSERT INTO USERDB(fUSERID, fDBNAME, fSUBSYSTEM) " & _
				"SELECT fUSERID, @NewDBName, fSUBSYSTEM " & _
				"FROM USERDB " & _
				"WHERE fDBNAME = @DBName "
				With Command
					.Parameters.Add("@DBName", SqlDbType.NVarChar, 20).Value = mBOS.DatabaseName
					.Parameters.Add("@NewDBName", SqlDbType.NVarChar).Value = mFirstDBName
					.ExecuteNonQuery()
					.CommandText = "INSERT INTO USERDB(fUSERID, fDBNAME, fSUBSYSTEM) " & _
					"SELECT fUSERID, @NewDBName, fSUBSYSTEM " & _
					"FROM USERDB " & _
					"WHERE fDBNAME = @DBName "
					.Parameters("@NewDBName").Value = mSecondDBName
					.ExecuteNonQuery()
				End With
			End Using

		End Using

		' Cleared before anything can fail, so the Finally block logs out the second session only
		' if it was opened during this run.
		BOSSecondDB = Nothing
		BOSFirstDB = New BusinessObjectsServer(mBOS.SqlServer)
		' Both new sessions use the current user's name and entered password, so that user must
		' have been granted access by the USERDB copy above.
		BOSFirstDB.Authenticate(mBOS.SqlServer, mBOS.ConnectionManager().UserName, mFirstDBName, mBOS.ConnectionManager().UserEnteredPassword, False)
		Try
			' Balances are taken once from the source database, which these steps never change.
			' The same list then serves both ArchiveAccounts calls.
			Dim ListOfRemainsForArchivation As List(Of AccRestRow) = GetAccRemains(mBOS)
			ArchiveAccounts(ListOfRemainsForArchivation)

			' The first database loses everything dated after the closing date. Salary documents
			' are deleted before WENTRIES because DeleteSalaryDocuments finds cash documents
			' through their wage entries. Documents go after all history tables so their list rows
			' can still be joined.
			DeleteFromMTHIAndSales()

			DeletePartiesForFirstDB()

			DeleteFromQWHI()

			DeleteFromQWPartiesForFirstDB()

			DeleteSalaryDocuments()

			DeleteFromWEntries()

			DeleteDocuments()

			' Runs last in this part so that documents whose entries were just deleted get their
			' entry state reset.
			ResetDocumentsEntryState()

			' The second session is opened only after the first database is finished.
			' ArchivationMode is set on it before any of its helpers run.
			BOSSecondDB = New BusinessObjectsServer(mBOS.SqlServer)
			BOSSecondDB.Authenticate(mBOS.SqlServer, mBOS.ConnectionManager().UserName, mSecondDBName, mBOS.ConnectionManager().UserEnteredPassword, False)
			BOSSecondDB.ArchivationMode = True

			ArchiveAccounts(ListOfRemainsForArchivation, False)

			' Stock remainders are read from the second database while its MTHI still holds the
			' rows up to the closing date; DeleteFromMTHIAndSales(False) removes exactly those
			' rows next.
			Dim ListOfMTAvailabilityRows As List(Of Reports.MTAvailabilityDataProvider.DataRow) = GetMTAvailability()

			DeleteFromMTHIAndSales(False)

			' Same order for short-life items: read the remainders, then delete the QWHI rows they
			' were summed from.
			Dim ListOfQWAvailabilityRows As List(Of Reports.QWAvailabilityRow) = GetQWAvailability()

			DeleteFromQWHI(False)

			' Has to run before DeleteDocuments(False), because its query joins each return
			' document to a base document on or before the closing date that is about to be
			' deleted.
			MTRetFromCustomerDocumentsCorrection()

			' Also before DeleteDocuments(False): it clears base links that would otherwise point
			' at documents deleted in the next step.
			EmptyBaseISNForDocsBasedBeforeClosingDate()

			DeleteDocuments(False)

			' The operative start date is read for the current user. If the user has one, that
			' value is lowered to minOPDate. If not, the entry kept under -1 is lowered instead.
			' FirstCase remembers which one was changed so the same one is restored below.
			Dim OperDate As Date? = BOSSecondDB.Params().DateBegin(BOSSecondDB.UserId)
			Dim FirstCase As Boolean = OperDate.HasValue
			If FirstCase Then
				BOSSecondDB.Params().DateBegin(BOSSecondDB.UserId) = CommonConstants.minOPDate
			Else
				OperDate = BOSSecondDB.Params().DateBegin(-1)
				BOSSecondDB.Params().DateBegin(-1) = CommonConstants.minOPDate
			End If

			' Remainder documents are stored while the operative start date is lowered, since they
			' are dated at their party's original income date.
			ClosingOfMaterialsForSecondDB(ListOfMTAvailabilityRows)

			DeleteFromPartiesForSecondDB()

			ClosingOfShortLifeItemsForSecondDB(ListOfQWAvailabilityRows)

			DeleteFromQWPartiesForSecondDB()

			' Puts back the value saved in OperDate for whichever entry was changed above.
			If FirstCase Then
				BOSSecondDB.Params().DateBegin(BOSSecondDB.UserId) = OperDate
			Else
				BOSSecondDB.Params().DateBegin(-1) = OperDate
			End If

			' Resets entry states in the second database after its entries and documents have been
			' cut down.
			ResetDocumentsEntryState(False)

			ReIndexSecondDatabase()

		Finally
			' Runs even when a step fails; BOSSecondDB is Nothing if the run stopped before the
			' second session was opened.
			BOSFirstDB.Logout()
			If BOSSecondDB IsNot Nothing Then
				BOSSecondDB.Logout()
			End If
		End Try
	End Sub


	''' <summary>
	''' Looks in the source database for a document link that would cross the closing date and
	''' returns on the first match, with its ISN passed back through ByRef. Checked in turn are:
	''' overhead expense documents after the date based on one on or before it; import declarations
	''' after the date whose lists refer to income documents on or before it; and invoices on or
	''' before the date based on a document after it. The third check returns the later base
	''' document, not the invoice.
	''' </summary>
	Private Function ExistsDocBasedBeforeClosingDate(ByRef ISN As Guid) As Boolean
		RaiseEvent ArchivationProcess(Resources.Resources.ArchivationExistsDocBasedBeforeClosingDate)

		Using Command As SqlCommand = New SqlCommand()
			With Command
				.Connection = mBOS.Connection()
				.CommandTimeout = 3600

				'' Cümleler
				.CommandText = "SELECT TOP(1) D1.fISN " &
					"FROM DOCUMENTS AS D1 " &
					"INNER JOIN DOCUMENTS AS D2 " &
					"        ON D1.fBASEISN = D2.fISN " &
					"WHERE D1.fDOCTYPE = " & DocumentType.MTOverheadExpDoc & "   " &
					" AND D1.fDATE > @Date AND D2.fDATE <= @Date "
				' The single @Date parameter is shared by all three queries, which only replace
				' CommandText.
				.Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = mArchivationDate
				Using Reader As SqlDataReader = .ExecuteReader()
					If Reader.Read() Then
						ISN = Reader.GetGuid(0)
						Return True
					End If
				End Using

				'' Ներմուծման հայտարարագրի գծանշումը կատարվել է փակումից հետո
				.CommandText = " SELECT TOP(1) D1.fISN " & _
					" FROM DOCUMENTS AS D1 " & _
					" INNER JOIN MTIMPORTDECLARATIONLIST AS L " & _
					"         ON D1.fISN = L.fISN " & _
					" INNER JOIN DOCUMENTS AS D2 " & _
					"         ON D2.fISN = L.fBASEISN " & _
					" WHERE D1.fDOCTYPE = " & DocumentType.MTImportDeclarationDoc & "   " & _
					" AND D2.fDOCTYPE = " & DocumentType.MTIncomeDoc & "   " & _
					" AND D1.fDATE > @Date AND D2.fDATE <= @Date "
				Using Reader As SqlDataReader = .ExecuteReader()
					If Reader.Read() Then
						ISN = Reader.GetGuid(0)
						Return True
					End If
				End Using

				' Unlike the first two queries, this one selects D2.fISN, so the error names the
				' base document dated after the closing date.
				.CommandText = "SELECT TOP(1) D2.fISN " & _
					"FROM DOCUMENTS AS D1 INNER JOIN DOCUMENTS AS D2 " & _
					"  ON D1.fBASEISN = D2.fISN WHERE D1.fDOCTYPE = " & DocumentType.MTInvoiceDoc & "   " & _
					"AND D1.fDATE <= @Date AND D2.fDATE > @Date "
				Using Reader As SqlDataReader = .ExecuteReader()
					If Reader.Read() Then
						ISN = Reader.GetGuid(0)
						Return True
					End If
				End Using

			End With

		End Using

		Return False
	End Function

	''' <summary>
	''' Անհետանում է false, բայց ինչ-որ բան գտնվում է՝ «true»
	''' </summary>
	Private Function ExistsNegativeMTRemainOnClosingDate(ByRef MTAvailabilityRow As Reports.MTAvailabilityDataProvider.DataRow) As Boolean
		' Sums MTHI quantities per party, material, storage and account up to the closing date. A
		' row with fDBCR = 0 subtracts and any other value adds, so an income of 10 and an expense
		' of 12 give −2. TOP(1) returns only the first negative group found, which is enough to
		' abort the run.
		RaiseEvent ArchivationProcess(Resources.Resources.ArchivationExistsNegativeMTRemainOnClosingDate)

		Using Command As SqlCommand = New SqlCommand()

			With Command
				.Connection = mBOS.Connection()
				.CommandTimeout = 3600
				.CommandText = "SELECT TOP(1) fMTID, fSTORAGE, fACC , SUM(fQTY * (CASE fDBCR WHEN 0 then -1 ELSE 1 END)) AS fQTY " & _
					"FROM MTHI " & _
					"WHERE fDATE <= @Date " & _
					"GROUP BY fPARTYBASE, fPARTYROW, fMTID, fSTORAGE, fACC " & _
					"HAVING SUM(fQTY * (CASE fDBCR WHEN 0 then -1 ELSE 1 END)) < 0 "
				.Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = mArchivationDate
				Using Reader As SqlDataReader = .ExecuteReader()
					If Reader.Read() Then
						With MTAvailabilityRow
							.MTID = Reader.GetInt32(Reader.GetOrdinal("fMTID"))
							.Storage = Reader.GetString(Reader.GetOrdinal("fSTORAGE"))
							.MTAccCode = Reader.GetString(Reader.GetOrdinal("fACC"))
							.Quantity = Reader.GetDecimal(Reader.GetOrdinal("fQTY"))
						End With
						Return True
					End If
				End Using
			End With

		End Using

		Return False
	End Function

	''' <summary>
	''' Անհետանում է false, բայց ինչ-որ բան գտնվում է՝ «true»
	''' </summary>
	Private Function ExistsNegativeQWRemainOnClosingDate(ByRef QWAvailabilityRow As Reports.QWAvailabilityRow) As Boolean
		' Same signed sum over QWHI, grouped by party, item, department and employee code. The
		' INNER JOIN to EMPLOYEES means QWHI rows with no matching employee are not checked.
		RaiseEvent ArchivationProcess(Resources.Resources.ArchivationExistsNegativeMTRemainOnClosingDate)

		Using Command As SqlCommand = New SqlCommand()

			With Command
				.Connection = mBOS.Connection()
				.CommandText = "SELECT TOP(1) H.fMTID, H.fFADEPARTMENT, IsNull(E.fEMPLCODE, '') AS fEMPLCODE , SUM(H.fQTY * (CASE H.fDBCR WHEN 0 then -1 ELSE 1 END)) AS fQTY " & _
					"FROM QWHI AS H " & _
					"INNER JOIN EMPLOYEES AS E " & _
					"  ON H.fEMPLID = E.fEMPLID " & _
					"WHERE fDATE <= @Date " & _
					"GROUP BY H.fPARTYBASE, H.fPARTYROW, H.fMTID, H.fFADEPARTMENT, E.fEMPLCODE " & _
					"HAVING SUM(H.fQTY * (CASE H.fDBCR WHEN 0 then -1 ELSE 1 END)) < 0 "
				.Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = mArchivationDate
				Using Reader As SqlDataReader = .ExecuteReader()
					If Reader.Read() Then
						With QWAvailabilityRow
							.QWID = Reader.GetInt32(Reader.GetOrdinal("fMTID"))
							.Department = Reader.GetString(Reader.GetOrdinal("fFADEPARTMENT"))
							.EmployeeCode = Reader.GetString(Reader.GetOrdinal("fEMPLCODE"))
							.Quantity = Reader.GetDecimal(Reader.GetOrdinal("fQTY"))

						End With
						Return True
					End If
				End Using
			End With

		End Using

		Return False
	End Function

	''' <summary>
	''' Writes the balance set for one database into its ACCREST, then deletes the accounting
	''' entries on the far side of the closing date. The first database drops rows after the date
	''' and the second drops rows on or before it.
	''' </summary>
	Private Sub ArchiveAccounts(ByVal ListOfRemainsForArchivation As List(Of AccRestRow), Optional ByVal bFirstDB As Boolean = True)
		Dim BOS As BusinessObjectsServer

		If bFirstDB Then
			RaiseEvent ArchivationProcess(String.Format(Resources.Resources.ArchivationClosingAccountsFirstPart, mFirstDBName))
			BOS = BOSFirstDB
		Else
			RaiseEvent ArchivationProcess(String.Format(Resources.Resources.ArchivationFormingInitRemsSecondPart, mSecondDBName))
			BOS = BOSSecondDB
		End If

		' ACCREST is rewritten before entries are deleted; both steps use the same session picked
		' from bFirstDB.
		UpdateRemains(BOS, ListOfRemainsForArchivation, bFirstDB)

		Using Command As SqlCommand = New SqlCommand()

			With Command
				.Connection = BOS.Connection()
				.CommandTimeout = 3600

				' Entries are split by their own date; draft entries, in the next command, are
				' split by the date of the document they belong to.
				.CommandText = "DELETE FROM ENTRIES WHERE fDATE " & If(bFirstDB, ">", "<=") & " @Date "
				.Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = mArchivationDate
				.ExecuteNonQuery()

				.CommandText = "DELETE E FROM DRAFTENTRIES AS E " & _
					"INNER JOIN DOCUMENTS AS D " & _
					"  ON E.fBASE = D.fISN " & _
					"WHERE D.fDATE " & If(bFirstDB, ">", "<=") & " @Date "
				.ExecuteNonQuery()

			End With

		End Using

	End Sub

	''' <summary>
	''' Reads every ACCREST row of the given database, then asks GetRemByPartAndAnalytics for the
	''' balance of that key as of the archivation date. Each input row becomes one output row that
	''' combines the stored values with the computed ones. An empty ACCREST gives an empty list, and
	''' UpdateRemains then only clears ACCREST in each new database.
	''' </summary>
	Private Function GetAccRemains(ByVal BOS As BusinessObjectsServer) As List(Of AccRestRow)
		Dim lst As New List(Of AccRestRow)

		Using command As New SqlCommand()
			With command
				.Connection = BOS.Connection()
				.CommandTimeout = 3600

				.CommandText = "SELECT fACC, fPARTID, fANALYTIC1, fANALYTIC2, fCUR , fINITREM, fINITCURREM, " & _
					"fREM, fCURREM " & _
					"FROM ACCREST "

				Using Reader As SqlDataReader = .ExecuteReader()
					Dim AccOrdinal As Integer = Reader.GetOrdinal("fACC"), _
						PartOrdinal As Integer = Reader.GetOrdinal("fPARTID"), _
						Analytic1Ordinal As Integer = Reader.GetOrdinal("fANALYTIC1"), _
						Analytic2Ordinal As Integer = Reader.GetOrdinal("fANALYTIC2"), _
						CurrOrdinal As Integer = Reader.GetOrdinal("fCUR"), _
						InitRemOrdinal As Integer = Reader.GetOrdinal("fINITREM"), _
						InitCurRemOrdinal As Integer = Reader.GetOrdinal("fINITCURREM"), _
						RemOrdinal As Integer = Reader.GetOrdinal("fREM"), _
						CurRemOrdinal As Integer = Reader.GetOrdinal("fCURREM")

					Dim r As AccRestRow

					While Reader.Read()
						r = New AccRestRow()

						r.AccCode = Reader.GetString(AccOrdinal)

						r.PartID = Reader.GetInt32(PartOrdinal)
						r.Analytic1 = Reader.GetString(Analytic1Ordinal)
						r.Analytic2 = Reader.GetString(Analytic2Ordinal)

						r.CurrCode = Reader.GetString(CurrOrdinal)

						r.InitRemNCC1 = Reader.GetDecimal(InitRemOrdinal)
						r.InitRemCurr1 = Reader.GetDecimal(InitCurRemOrdinal)

						r.RemNCC2 = Reader.GetDecimal(RemOrdinal)
						r.RemCurr2 = Reader.GetDecimal(CurRemOrdinal)

						lst.Add(r)
					End While
				End Using
			End With
		End Using


		Dim RetList As New List(Of AccRestRow)
		Dim d As AccRestRow

		Dim InitRemNC As Decimal, RemNC As Decimal

		' InitRemNC and RemNC are overwritten by each GetRemByPartAndAnalytics call, so every
		' output row carries the values computed for its own key.
		For Each r As AccRestRow In lst
			d = New AccRestRow()

			BOS.CS().GetRemByPartAndAnalytics(r.AccCode, r.PartID, r.Analytic1, _
			r.Analytic2, r.CurrCode, mArchivationDate, InitRemNC, RemNC)

			d.AccCode = r.AccCode
			d.CurrCode = r.CurrCode
			d.PartID = r.PartID
			d.Analytic1 = r.Analytic1
			d.Analytic2 = r.Analytic2

			' The first database keeps the stored opening values and gets the computed pair as its
			' closing values.
			d.InitRemNCC1 = r.InitRemNCC1
			d.InitRemCurr1 = r.InitRemCurr1
			d.RemNCC1 = RemNC
			d.RemCurr1 = InitRemNC

			' The second database gets that same computed pair as its opening values and keeps the
			' stored closing values. The balance at the closing date is therefore the seam between
			' the two databases.
			d.InitRemNCC2 = RemNC
			d.InitRemCurr2 = InitRemNC
			d.RemNCC2 = r.RemNCC2
			d.RemCurr2 = r.RemCurr2

			RetList.Add(d)
		Next

		Return RetList

	End Function

	''' <summary>
	''' Empties ACCREST of the given database, then adds one row per list item through the
	''' asp_addAccRestRow procedure. bFirstDB decides whether the *1 or *2 values are passed.
	''' </summary>
	Private Sub UpdateRemains(ByVal BOS As BusinessObjectsServer, ByVal ListOfAccRestRows As List(Of AccRestRow),
		Optional ByVal bFirstDB As Boolean = True)
		Using command As New SqlCommand()

			With command
				.Connection = BOS.Connection()
				.CommandTimeout = 3600

				' Runs as plain text before CommandType is switched; after the switch the same
				' command runs the stored procedure.
				.CommandText = "DELETE FROM ACCREST "
				.ExecuteNonQuery()

				' Parameters are declared once and only their values change per row, so the
				' procedure is called once for each list item.
				.CommandType = CommandType.StoredProcedure
				.CommandText = "asp_addAccRestRow"

				.Parameters.Add("@Acc", SqlDbType.NVarChar, 12)
				.Parameters.Add("@PartID", SqlDbType.Int)
				.Parameters.Add("@Analytic1", SqlDbType.NVarChar, 12)
				.Parameters.Add("@Analytic2", SqlDbType.NVarChar, 12)
				.Parameters.Add("@CurrCode", SqlDbType.NChar, 3)
				.Parameters.Add("@InitRemNC", SqlDbType.Money)
				.Parameters.Add("@InitRemCur", SqlDbType.Money)
				.Parameters.Add("@RemNC", SqlDbType.Money)
				.Parameters.Add("@RemCur", SqlDbType.Money)
				.Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output

				For Each [Rem] As AccRestRow In ListOfAccRestRows

					.Parameters("@Acc").Value = [Rem].AccCode

					.Parameters("@PartID").Value = [Rem].PartID
					.Parameters("@Analytic1").Value = [Rem].Analytic1
					.Parameters("@Analytic2").Value = [Rem].Analytic2

					.Parameters("@CurrCode").Value = [Rem].CurrCode
					If bFirstDB Then
						.Parameters("@InitRemNC").Value = [Rem].InitRemNCC1
						.Parameters("@InitRemCur").Value = [Rem].InitRemCurr1
						.Parameters("@RemNC").Value = [Rem].RemNCC1
						.Parameters("@RemCur").Value = [Rem].RemCurr1
					Else
						.Parameters("@InitRemNC").Value = [Rem].InitRemNCC2
						.Parameters("@InitRemCur").Value = [Rem].InitRemCurr2
						.Parameters("@RemNC").Value = [Rem].RemNCC2
						.Parameters("@RemCur").Value = [Rem].RemCurr2
					End If

					.ExecuteNonQuery()
				Next

			End With
		End Using
	End Sub

	Private Sub DeleteFromMTHIAndSales(Optional ByVal bFirstDB As Boolean = True)
		Using Command As New SqlCommand()
			With Command
				If bFirstDB Then
					RaiseEvent ArchivationProcess(String.Format(Resources.Resources.ArchivationDeleteFromMTHIAndSalesFirstPart, mFirstDBName, mArchivationDate.FormatDDMMYY()))
					.Connection = BOSFirstDB.Connection()
				Else
					RaiseEvent ArchivationProcess(String.Format(Resources.Resources.ArchivationDeleteFromMTHIAndSalesSecondPart, mSecondDBName, mArchivationDate.FormatDDMMYY()))
					.Connection = BOSSecondDB.Connection()
				End If
				.CommandTimeout = 3600

				.CommandText = "DELETE FROM MTHI WHERE fDATE " & _
					If(bFirstDB, ">", "<=") & " @Date "
				.Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = mArchivationDate
				.ExecuteNonQuery()

				.CommandText = "DELETE FROM SALES WHERE fDATE " &
					If(bFirstDB, ">", "<=") & " @Date "
				.ExecuteNonQuery()
			End With
		End Using
	End Sub

	''' <summary>
	''' Deletes parties created after the closing date from the first database. It then sets
	''' fEXPIREDDATE to maxOPDate on every party that still has stock. It runs after
	''' DeleteFromMTHIAndSales, so the stock sum covers only movements up to the closing date.
	''' </summary>
	Private Sub DeletePartiesForFirstDB()
		RaiseEvent ArchivationProcess(String.Format(Resources.Resources.ArchivationDeletePartiesFirstPart, mFirstDBName, mArchivationDate.FormatDDMMYY))
		Using Command As SqlCommand = New SqlCommand()
			With Command
				.Connection = BOSFirstDB.Connection()
				.CommandTimeout = 3600

				.CommandText = "DELETE FROM PARTIES WHERE fDATE > @Date "
				.Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = mArchivationDate
				.ExecuteNonQuery()

				'' Կոդերը վերականգնում ենք բացվածը փակելու պայմանով
				.CommandText = " WITH AVAILPARTIES AS ( " & _
					"  " & vbTab & "SELECT fPARTYBASE, fPARTYROW " & _
					"    FROM MTHI " & _
					"    GROUP BY fPARTYBASE, fPARTYROW " & _
					"    HAVING ISNULL(SUM(fQTY * (CASE fDBCR WHEN 0 then -1 ELSE 1 END)),0) > 0 " & _
					" ) " & _
					" UPDATE PARTIES " & _
					"    SET fEXPIREDDATE = @ExpDate " & _
					" FROM PARTIES AS P " & _
					" INNER JOIN AVAILPARTIES AS AV " & _
					"    ON (AV.fPARTYBASE = P.fPARTYBASE AND AV.fPARTYROW = P.fPARTYROW) "
				' A party counts as available only when its signed quantity over the remaining
				' MTHI rows is above zero; ISNULL turns an empty sum into 0, which does not
				' qualify.
				.Parameters.Add("@ExpDate", SqlDbType.SmallDateTime).Value = CommonConstants.maxOPDate
				.ExecuteNonQuery()
			End With
		End Using
	End Sub

	''' <summary>
	''' Deletes the documents on the far side of the closing date, after first removing their rows
	''' in each document-specific list table. The child deletes come first because they find their
	''' rows by joining to DOCUMENTS on fISN; once the DOCUMENTS row is gone they could no longer be
	''' matched. Condition holds the date test for the chosen database.
	''' </summary>
	Private Sub DeleteDocuments(Optional ByVal bFirstDB As Boolean = True)
		Using Command As New SqlCommand()
			With Command
				Dim Condition As String
				If bFirstDB Then
					RaiseEvent ArchivationProcess(String.Format(Resources.Resources.ArchivationDeleteDocumentsFistPart, mFirstDBName, mArchivationDate.FormatDDMMYY()))
					.Connection = BOSFirstDB.Connection()
					Condition = " WHERE D.fDATE > @Date "
				Else
					RaiseEvent ArchivationProcess(String.Format(Resources.Resources.ArchivationDeleteDocumentsSecondPart, mSecondDBName, mArchivationDate.FormatDDMMYY()))
					.Connection = BOSSecondDB.Connection()
					Condition = " WHERE D.fDATE <= @Date "
				End If
				.CommandTimeout = 3600

				.CommandText = "DELETE LIST FROM MTINCOMELIST AS LIST " & _
					"INNER JOIN DOCUMENTS AS D " & _
					"  ON (LIST.fISN = D.fISN) " & Condition
				.Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = mArchivationDate
				.ExecuteNonQuery()

				.CommandText = "DELETE LIST FROM MTINCOMEREMLIST AS LIST " & _
					"INNER JOIN DOCUMENTS AS D " & _
					"  ON (LIST.fISN = D.fISN) " & Condition
				.ExecuteNonQuery()

				.CommandText = "DELETE LIST FROM QWINCOMEREMLIST AS LIST " & _
					"INNER JOIN DOCUMENTS AS D " & _
					"  ON (LIST.fISN = D.fISN) " & Condition
				.ExecuteNonQuery()

				.CommandText = "DELETE LIST FROM MTEXPENSELIST AS LIST " & _
					"INNER JOIN DOCUMENTS AS D " & _
					"  ON (LIST.fISN = D.fISN) " & Condition
				.ExecuteNonQuery()

				.CommandText = "DELETE LIST FROM MTMOVELIST AS LIST " & _
					"INNER JOIN DOCUMENTS AS D " & _
					"  ON (LIST.fISN = D.fISN) " & Condition
				.ExecuteNonQuery()

				.CommandText = "DELETE LIST FROM MTINVOICELIST AS LIST " & _
					"INNER JOIN DOCUMENTS AS D " & _
					"  ON (LIST.fISN = D.fISN) " & Condition
				.ExecuteNonQuery()

				.CommandText = "DELETE LIST FROM MTRETFROMCUSTLIST AS LIST " & _
					"INNER JOIN DOCUMENTS AS D " & _
					"  ON (LIST.fISN = D.fISN) " & Condition
				.ExecuteNonQuery()

				.CommandText = "DELETE LIST FROM MTCOMPLECTATIONLIST AS LIST " & _
					"INNER JOIN DOCUMENTS AS D " & _
					"  ON (LIST.fISN = D.fISN) " & Condition
				.ExecuteNonQuery()

				.CommandText = "DELETE LIST FROM MTDECOMPLECTATIONLIST AS LIST " & _
					"INNER JOIN DOCUMENTS AS D " & _
					"  ON (LIST.fISN = D.fISN) " & Condition
				.ExecuteNonQuery()

				.CommandText = "DELETE LIST FROM MTSTOCKTAKINGLIST AS LIST " & _
					"INNER JOIN DOCUMENTS AS D " & _
					"  ON (LIST.fISN = D.fISN) " & Condition
				.ExecuteNonQuery()

				.CommandText = "DELETE LIST FROM MTOVERHEADEXPLIST AS LIST " & _
					"INNER JOIN DOCUMENTS AS D " & _
					"  ON (LIST.fISN = D.fISN) " & Condition
				.ExecuteNonQuery()

				.CommandText = "DELETE LIST FROM MTIMPORTDECLARATIONLIST AS LIST " & _
					"INNER JOIN DOCUMENTS AS D " & _
					"  ON (LIST.fISN = D.fISN) " & Condition
				.ExecuteNonQuery()

				.CommandText = "DELETE LIST FROM MTIMPORTDECLARATIONSUMMSLIST AS LIST " & _
					"INNER JOIN DOCUMENTS AS D " & _
					"  ON (LIST.fISN = D.fISN) " & Condition
				.ExecuteNonQuery()

				.CommandText = "DELETE LIST FROM MTEXPDRAFTLIST AS LIST " & _
					"INNER JOIN DOCUMENTS AS D " & _
					"  ON (LIST.fISN = D.fISN) " & Condition
				.ExecuteNonQuery()

				.CommandText = "DELETE LIST FROM QWEXPDRAFTLIST AS LIST " & _
					"INNER JOIN DOCUMENTS AS D " & _
					"  ON (LIST.fISN = D.fISN) " & Condition
				.ExecuteNonQuery()

				.CommandText = "DELETE LIST FROM RECEIVEDSERVICELIST AS LIST " & _
					"INNER JOIN DOCUMENTS AS D " & _
					"  ON (LIST.fISN = D.fISN) " & Condition
				.ExecuteNonQuery()

				.CommandText = "DELETE LIST FROM GROUPREVALUATIONLIST AS LIST " & _
					"INNER JOIN DOCUMENTS AS D " & _
					"  ON (LIST.fISN = D.fISN) " & Condition
				.ExecuteNonQuery()

				.CommandText = "DELETE LIST FROM RECEIVEDTAXINVOICELIST AS LIST " & _
					"INNER JOIN DOCUMENTS AS D " & _
					"  ON (LIST.fISN = D.fISN) " & Condition
				.ExecuteNonQuery()

				.CommandText = "DELETE LIST FROM MTREVALUATIONLIST AS LIST " & _
					"INNER JOIN DOCUMENTS AS D " & _
					"  ON (LIST.fISN = D.fISN) " & Condition
				.ExecuteNonQuery()

				.CommandText = "DELETE LIST FROM MTVATCORRECTIONLIST AS LIST " & _
					"INNER JOIN DOCUMENTS AS D " & _
					"  ON (LIST.fISN = D.fISN) " & Condition
				.ExecuteNonQuery()

				.CommandText = "DELETE LIST FROM BASEDOCSLIST AS LIST " & _
					"INNER JOIN DOCUMENTS AS D " & _
					"  ON (LIST.fISN = D.fISN) " & Condition
				.ExecuteNonQuery()

				.CommandText = "DELETE LIST FROM WAYBILLINVOICEIDS AS LIST " & _
					"INNER JOIN DOCUMENTS AS D " & _
					"  ON (LIST.fISN = D.fISN) " & Condition
				.ExecuteNonQuery()

				Dim doctypes As String = "- " & DocumentType.WG_SyntEntriesDoc & " " & DocumentType.WG_SyntEntriesDoc & " " & _
				DocumentType.WG_SyntEntriesDoc & " " & DocumentType.WG_SyntEntriesDoc & " " & _
				DocumentType.WG_SyntEntriesDoc & " " & DocumentType.WG_SyntEntriesDoc & " " & _
				DocumentType.WG_SyntEntriesDoc & " " & DocumentType.WG_SyntEntriesDoc & " " & _
				DocumentType.WG_SyntEntriesDoc & " " & DocumentType.WG_SyntEntriesDoc & " " & _
				DocumentType.WG_SyntEntriesDoc & " " & _
				DocumentType.WG_SyntEntriesDoc & " " & _
				DocumentType.WG_SyntEntriesDoc & " " & _
				DocumentType.WG_ConstFeeHoldDoc & " " & DocumentType.WG_AutoFeeHoldDoc & " " & _
				DocumentType.WG_VacationCalcDoc & " " & DocumentType.CashInDoc & " " & _
				DocumentType.CashOutDoc & " " & DocumentType.WG_SocBenefitCalcDoc & " " & _
				DocumentType.WG_SyntEntriesDoc & " " & DocumentType.WG_PaymentDoc & " " & _
				DocumentType.WG_PaymentsFromAccDoc & " " & DocumentType.WG_AbsencesDoc & " " & _
				DocumentType.WG_VacCompensationDoc & " " & DocumentType.WG_AffirmWages & " " & _
				DocumentType.WG_AbsencesDoc
				' The final DOCUMENTS delete adds to the date test a condition on fDOCTYPE, built
				' by StringExtension.CreateListCondition from the space-separated type list above.
				.CommandText = "DELETE FROM DOCUMENTS " & _
					"WHERE fDATE " & _
					If(bFirstDB, ">", "<=") & " @Date " & _
					StringExtension.CreateListCondition(doctypes, "fDOCTYPE", " ", True)
				.ExecuteNonQuery()

			End With
		End Using
	End Sub

	''' <summary>
	''' Sets fENTRYSTATE back to None on documents that no longer have any entries, in the chosen
	''' database. Saved documents are tested against ENTRIES and unsaved ones against DRAFTENTRIES.
	''' Documents already at None are skipped.
	''' </summary>
	Private Sub ResetDocumentsEntryState(Optional ByVal bFirstDB As Boolean = True)
		Using Command As New SqlCommand()
			With Command
				If bFirstDB Then
					RaiseEvent ArchivationProcess(String.Format(Resources.Resources.ArchivationResetingDocsEntryStates, mFirstDBName))
					.Connection = BOSFirstDB.Connection()
				Else
					RaiseEvent ArchivationProcess(String.Format(Resources.Resources.ArchivationResetingDocsEntryStates, mSecondDBName))
					.Connection = BOSSecondDB.Connection()
				End If
				.CommandTimeout = 3600

				' The LEFT OUTER JOIN with E.fBASE IS NULL keeps only documents with no matching
				' entry row at all.
				.CommandText = "UPDATE D SET D.fENTRYSTATE = " & EntryStates.None & " FROM DOCUMENTS AS D " & _
					"LEFT OUTER JOIN ENTRIES AS E " & _
					"  ON D.fISN = E.fBASE WHERE D.fDOCSTATE = " & DocumentState.Saved & "  " & _
					" AND D.fENTRYSTATE <> " & EntryStates.None & _
					" AND E.fBASE IS NULL "
				.ExecuteNonQuery()

				.CommandText = "UPDATE D SET D.fENTRYSTATE = " & EntryStates.None & " FROM DOCUMENTS AS D " & _
					"LEFT OUTER JOIN DRAFTENTRIES AS E " & _
					"  ON D.fISN = E.fBASE WHERE D.fDOCSTATE <> " & DocumentState.Saved & "  " & _
					" AND D.fENTRYSTATE <> " & EntryStates.None & _
					" AND E.fBASE IS NULL "
				.ExecuteNonQuery()
			End With
		End Using
	End Sub

	''' <summary>
	''' Splits QWHI short-life item history at the closing date in the same way as MTHI: after it
	''' for the first database, on or before it for the second.
	''' </summary>
	Private Sub DeleteFromQWHI(Optional ByVal bFirstDB As Boolean = True)
		Using Command As New SqlCommand()
			With Command
				If bFirstDB Then
					RaiseEvent ArchivationProcess(String.Format(Resources.Resources.ArchivationDeleteFromQWHFirstPart, mFirstDBName, mArchivationDate.FormatDDMMYY()))
					.Connection = BOSFirstDB.Connection()
				Else
					RaiseEvent ArchivationProcess(String.Format(Resources.Resources.ArchivationDeleteFromQWHSecondPart, mSecondDBName, mArchivationDate.FormatDDMMYY()))
					.Connection = BOSSecondDB.Connection()
				End If
				.CommandTimeout = 3600

				.CommandText = "DELETE FROM QWHI WHERE fDATE " &
					If(bFirstDB, ">", "<=") & " @Date "

				.Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = mArchivationDate
				.ExecuteNonQuery()

			End With
		End Using
	End Sub

	''' <summary>
	''' Deletes short-life item parties created after the closing date from the first database;
	''' unlike material parties, the remaining ones get no expiry update.
	''' </summary>
	Private Sub DeleteFromQWPartiesForFirstDB()
		RaiseEvent ArchivationProcess(String.Format(Resources.Resources.ArchivationDeleteQWPartiesFirstPart, mFirstDBName, mArchivationDate.FormatDDMMYY))
		Using Command As SqlCommand = New SqlCommand()
			With Command

				.Connection = BOSFirstDB.Connection()
				.CommandTimeout = 3600

				.CommandText = "DELETE FROM QWPARTIES WHERE fDATE > @Date "
				.Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = mArchivationDate
				.ExecuteNonQuery()

			End With
		End Using
	End Sub

	''' <summary>
	''' Rebuilds the lists of saved customer-return documents (type 72) in the second database. It
	''' covers only returns dated after the closing date whose base document is on or before it,
	''' since those base documents are deleted later. All steps run as one batch of SQL on the
	''' second session, with temporary tables dropped at the start and end. A log entry is written
	''' for each matched return, saved or not.
	''' </summary>
	Private Sub MTRetFromCustomerDocumentsCorrection()
		RaiseEvent ArchivationProcess(String.Format(Resources.Resources.MTRetFromCustomerDocumentsCorrection, mSecondDBName))

		Using Command As New SqlCommand()
			With Command
				.Connection = BOSSecondDB.Connection()
				.CommandTimeout = 3600

				' In #TEMP_DOCUMENTS, exchange rate and rate base come from fBODY through
				' asf_GetRekvValue. New list rows are built from SALES with quantity and sums
				' negated, numbered per document in fTRANS order. That number also becomes fROWID,
				' and SALES then MTHI are re-linked to it. Example of fSUMMA for VAT type 2:
				' fCURSUMM −100, fVATSUMM −20, rate 400, base 1 gives 100 + ROUND(20 / 400 × 1, 2)
				' = 100.05.
				.CommandText = " IF OBJECT_ID('tempdb..#TEMP_DOCUMENTS') IS NOT NULL " & _
					"   DROP TABLE #TEMP_DOCUMENTS; " & vbCrLf & _
					" IF OBJECT_ID('tempdb..#TEMP_MTRETFROMCUSTLIST') IS NOT NULL " & _
					"   DROP TABLE #TEMP_MTRETFROMCUSTLIST; " & vbCrLf & _
					" SELECT D1.fISN, D1.fDOCSTATE, D1.fVATTYPE" & _
					" , CONVERT(money, dbo.asf_GetRekvValue(D1.fBODY, 'CUREXCHNG')) AS fCURRRATE" & _
					" , CONVERT(money, dbo.asf_GetRekvValue(D1.fBODY, 'COURSECOUNT')) AS fCURRBASE" & _
					" , D2.fDOCTYPE AS fBASEDOCTYPE, D2.fDATE AS fBASEDOCDATE, D2.fDOCNUM AS fBASEDOCNUM " & _
					" INTO #TEMP_DOCUMENTS " & _
					" FROM DOCUMENTS AS D1 " & _
					" INNER JOIN DOCUMENTS AS D2 " & _
					"         ON D1.fBASEISN = D2.fISN " & _
					" WHERE D1.fDOCTYPE = 72   " & _
					" AND D1.fDATE > @Date AND D2.fDATE <= @Date; " & vbCrLf & _
					" SELECT L.fISN, CONVERT(smallint, ROW_NUMBER() OVER (PARTITION BY S.fBASE ORDER BY S.fTRANS)) AS fROWNUM" & _
					" , L.fITEMTYPE, L.fITEMID, L.fITEMNAME, L.fUNITBRIEF, L.fSTORAGE" & _
					" , -S.fQTY AS fQUANTITY, L.fINITPRICE, L.fDISCOUNT, L.fPRICE, L.fVAT" & _
					" , (-S.fCURSUMM + (CASE WHEN (D.fVATTYPE = '2' AND  D.fCURRRATE > 0)" & _
					"                     THEN ROUND((-S.fVATSUMM / D.fCURRRATE) * D.fCURRBASE, " & 2 & ")" & _
					"                     ELSE 0" & _
					"                   END)) AS fSUMMA" & _
					" , ROUND((S.fCOSTSUMM * D.fCURRBASE / D.fCURRRATE) / S.fQTY, " & 2 & ") AS fCOSTPRICE" & _
					" , ROUND(-S.fCOSTSUMM * D.fCURRBASE / D.fCURRRATE, " & 2 & ") AS fCOSTSUMMA" & _
					" , ROUND(-S.fCOSTVATSUMM * D.fCURRBASE / D.fCURRRATE, " & 2 & ") AS fVATSUMMA" & _
					" , IsNull(H.fACC, '') AS fACCCOST, L.fACCEXPENSE, L.fACCINCOME, S.fPARTYBASE, S.fPARTYROW " & _
					" INTO #TEMP_MTRETFROMCUSTLIST " & _
					" FROM #TEMP_DOCUMENTS AS D " & _
					" INNER JOIN MTRETFROMCUSTLIST AS L " & _
					"         ON L.fISN = D.fISN " & _
					" INNER JOIN SALES AS S " & _
					"         ON (L.fISN = S.fBASE AND L.fROWID = S.fROWID) " & _
					" LEFT OUTER JOIN MTHI AS H " & _
					"         ON (S.fBASE = H.fBASE AND S.fROWID = H.fROWID AND S.fPARTYBASE = H.fPARTYBASE AND S.fPARTYROW = H.fPARTYROW) " & _
					" WHERE D.fDOCSTATE = " & DocumentState.Saved & "; " & vbCrLf & _
					" DELETE L " & _
					" FROM MTRETFROMCUSTLIST AS L " & _
					" INNER JOIN #TEMP_DOCUMENTS AS D " & _
					"         ON L.fISN = D.fISN " & _
					" WHERE D.fDOCSTATE = " & DocumentState.Saved & "; " & vbCrLf & _
					" INSERT INTO MTRETFROMCUSTLIST(fISN, fROWNUM, fITEMTYPE, fITEMID, fITEMNAME, fUNITBRIEF, fSTORAGE" & _
					" , fQUANTITY, fINITPRICE, fDISCOUNT, fPRICE, fSUMMA, fVAT, fCOSTPRICE, fCOSTSUMMA, fVATSUMMA" & _
					" , fACCCOST, fACCEXPENSE, fACCINCOME, fROWID, fPARTYBASE, fPARTYROW) " & _
					" SELECT fISN, fROWNUM, fITEMTYPE, fITEMID, fITEMNAME, fUNITBRIEF, fSTORAGE" & _
					" , fQUANTITY, fINITPRICE, fDISCOUNT, fPRICE, fSUMMA, fVAT, fCOSTPRICE, fCOSTSUMMA, fVATSUMMA" & _
					" , fACCCOST, fACCEXPENSE, fACCINCOME, fROWNUM, fPARTYBASE, fPARTYROW " & _
					" FROM #TEMP_MTRETFROMCUSTLIST; " & vbCrLf & _
					" UPDATE S " & _
					" SET S.fROWID = L.fROWID " & _
					" FROM #TEMP_DOCUMENTS AS D " & _
					" INNER JOIN SALES AS S " & _
					"         ON D.fISN = S.fBASE " & _
					" INNER JOIN MTRETFROMCUSTLIST AS L " & _
					"         ON (S.fBASE = L.fISN AND S.fITEMID = L.fITEMID AND S.fPARTYBASE = L.fPARTYBASE AND S.fPARTYROW = L.fPARTYROW) " & _
					" WHERE D.fDOCSTATE = " & DocumentState.Saved & "; " & vbCrLf & _
					" UPDATE H " & _
					" SET H.fROWID = S.fROWID " & _
					" FROM #TEMP_DOCUMENTS AS D " & _
					" INNER JOIN MTHI AS H " & _
					"         ON D.fISN = H.fBASE " & _
					" INNER JOIN SALES AS S " & _
					"         ON (H.fBASE = S.fBASE AND H.fTRANS = S.fTRANS - 1) " & _
					" WHERE D.fDOCSTATE = " & DocumentState.Saved & "; " & vbCrLf & _
					" INSERT INTO DOCUMENTSLOG(fISN, fUSERID, fSTATE, fOP, fCOMMENT, fCOMPNAME) " & _
					" SELECT fISN, @UserId, fDOCSTATE, @Op" & _
					" , @Comment + (CASE WHEN fBASEDOCTYPE = " & DocumentType.MTInvoiceDoc & " THEN @MTInvoice ELSE @MTInvoiceRetail END)" & _
					"            + ' N ' + LTRIM(RTRIM(fBASEDOCNUM)) + ', ' + @DateShort + CONVERT(varchar(8), fBASEDOCDATE, 3), @CompName " & _
					" FROM #TEMP_DOCUMENTS; " & vbCrLf & _
					" IF OBJECT_ID('tempdb..#TEMP_DOCUMENTS') IS NOT NULL " & _
					"   DROP TABLE #TEMP_DOCUMENTS " & vbCrLf & _
					" IF OBJECT_ID('tempdb..#TEMP_MTRETFROMCUSTLIST') IS NOT NULL " & _
					"   DROP TABLE #TEMP_MTRETFROMCUSTLIST "
				' @Date bounds the selection of return documents; @UserId and @Op go into every
				' DOCUMENTSLOG row written at the end of the batch.
				.Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = mArchivationDate
				.Parameters.Add("@UserId", SqlDbType.SmallInt).Value = BOSSecondDB.UserId
				.Parameters.Add("@Op", SqlDbType.TinyInt).Value = DocumentLogOp.Edited
				.Parameters.Add("@Comment", SqlDbType.NVarChar, 255).Value = Resources.Resources.ReturnArchivationLogComment & " "
				.Parameters.Add("@MTInvoice", SqlDbType.NVarChar, 20).Value = QuataVik.Core.Resources.DocInvoiceShort
				.Parameters.Add("@MTInvoiceRetail", SqlDbType.NVarChar, 20).Value = QuataVik.Core.Resources.DocInvoiceRetailShort & " "
				.Parameters.Add("@DateShort", SqlDbType.NVarChar, 5).Value = QuataVik.Core.Resources.DateShort
				' The log comment is @Comment, then the invoice or retail-invoice label by base
				' type, then the base number, then @DateShort and the base date in style 3
				' (dd/mm/yy). If the machine name cannot be read, an empty computer name is logged
				' instead of failing the batch.
				Dim prm As SqlParameter = .Parameters.Add("@CompName", SqlDbType.NVarChar, 32)
				Try
					prm.Value = Environment.MachineName
				Catch ex As Exception
					prm.Value = ""
				End Try
				.ExecuteNonQuery()
			End With
		End Using
	End Sub

	''' <summary>
	''' Clears fBASEISN on documents after the closing date whose base lies on or before it, so no
	''' link points at a document deleted later. Overhead expense documents are left out;
	''' ExistsDocBasedBeforeClosingDate has already refused to run when such a link exists.
	''' </summary>
	Private Sub EmptyBaseISNForDocsBasedBeforeClosingDate()
		RaiseEvent ArchivationProcess(String.Format(Resources.Resources.ArchivationEmptyBaseISNForDocsBasedBeforeClosingDate, mSecondDBName))

		Using Command As SqlCommand = New SqlCommand()
			With Command
				.Connection = BOSSecondDB.Connection()
				.CommandTimeout = 3600

				.CommandText = "UPDATE D1 " & _
					"SET D1.fBASEISN = NULL " & _
					"FROM DOCUMENTS AS D1 " & _
					"INNER JOIN DOCUMENTS AS D2 " & _
					"  ON D1.fBASEISN = D2.fISN " & _
					"WHERE D1.fDOCTYPE <> " & DocumentType.MTOverheadExpDoc & "   " & _
					"AND D1.fDATE > @Date AND D2.fDATE <= @Date "
				.Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = mArchivationDate
				.ExecuteNonQuery()

			End With

		End Using
	End Sub

	''' <summary>
	''' Collects the stock remaining at the closing date in the second database, read from its MTHI
	''' before those rows are deleted. Only groups with a positive signed quantity are kept,
	''' together with cost, VAT and the party's income date and partner code.
	''' </summary>
	Private Function GetMTAvailability() As List(Of Reports.MTAvailabilityDataProvider.DataRow)
		RaiseEvent ArchivationProcess(String.Format(Resources.Resources.ArchivationFormingMTRemsSecondPart, mSecondDBName))

		Dim lst As New List(Of Reports.MTAvailabilityDataProvider.DataRow)
		Dim row As Reports.MTAvailabilityDataProvider.DataRow

		Using Command As New SqlCommand
			With Command
				.Connection = BOSSecondDB.Connection()
				.CommandTimeout = 3600

				' Rows are ordered by party base and row, so all rows of one party base are
				' adjacent; ClosingOfMaterialsForSecondDB depends on this to build one document
				' per party base. The INNER JOIN to PARTIES drops movements whose party row is
				' missing.
				.CommandText = "SELECT M.fMTCODE, H.fSTORAGE, H.fACC, H.fPARTYBASE, H.fPARTYROW " & _
				", SUM(H.fQTY         * (CASE H.fDBCR WHEN 0 then -1 ELSE 1 END)) AS fQTY " & _
				", SUM(H.fCOSTSUMM    * (CASE H.fDBCR WHEN 0 then -1 ELSE 1 END)) AS fCOSTSUMM " & _
				", SUM(H.fCOSTVATSUMM * (CASE H.fDBCR WHEN 0 then -1 ELSE 1 END)) AS fCOSTVATSUMM " & _
				", P.fDATE AS fINCOMEDATE, IsNull(PPART.fPARTCODE, '') AS fPARTCODE " & _
				"FROM MTHI AS H " & _
				"INNER JOIN MATERIALS AS M " & _
				"  ON H.fMTID = M.fMTID " & _
				"INNER JOIN PARTIES AS P " & _
				"  ON (H.fPARTYBASE = P.fPARTYBASE AND H.fPARTYROW = P.fPARTYROW) " & _
				"LEFT OUTER JOIN PARTNERS AS PPART " & _
				"  ON PPART.fPARTID = P.fPARTID " & _
				"WHERE H.fDATE <= @Date " & _
				"GROUP BY M.fMTCODE, H.fSTORAGE, H.fACC, H.fPARTYBASE, H.fPARTYROW, P.fDATE, PPART.fPARTCODE " & _
				"HAVING SUM(H.fQTY      * (CASE H.fDBCR WHEN 0 then -1 ELSE 1 END)) > 0 " & _
				"ORDER BY H.fPARTYBASE, H.fPARTYROW "
				.Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = mArchivationDate
				Using Reader As SqlDataReader = .ExecuteReader()
					Dim PartyBaseOrdinal As Integer = Reader.GetOrdinal("fPARTYBASE"), _
						PartyRowOrdinal As Integer = Reader.GetOrdinal("fPARTYROW"), _
						MTCodeOrdinal As Integer = Reader.GetOrdinal("fMTCODE"), _
						StorageOrdinal As Integer = Reader.GetOrdinal("fSTORAGE"), _
						AccOrdinal As Integer = Reader.GetOrdinal("fACC"), _
						QTYOrdinal As Integer = Reader.GetOrdinal("fQTY"), _
						CostSummaOrdinal As Integer = Reader.GetOrdinal("fCOSTSUMM"), _
						CostVATSummOrdinal As Integer = Reader.GetOrdinal("fCOSTVATSUMM"), _
						IncomeDateOrdinal As Integer = Reader.GetOrdinal("fINCOMEDATE"), _
						PartyPartCodeOrdinal As Integer = Reader.GetOrdinal("fPARTCODE")

					While Reader.Read()

						row = New Reports.MTAvailabilityDataProvider.DataRow(Nothing)
						With row
							.PartyBase = Reader.GetGuid(PartyBaseOrdinal)
							.PartyRow = Reader.GetInt32(PartyRowOrdinal)
							.MTCode = Reader.GetString(MTCodeOrdinal)
							.Storage = Reader.GetString(StorageOrdinal)
							.MTAccCode = Reader.GetString(AccOrdinal)
							.Quantity = Reader.GetDecimal(QTYOrdinal)
							.CostSumma = Reader.GetDecimal(CostSummaOrdinal)
							.CostVATSumm = Reader.GetDecimal(CostVATSummOrdinal)
							.IncomeDate = Reader.GetDateTime(IncomeDateOrdinal)
							.PartyPartCode = Reader.GetString(PartyPartCodeOrdinal)
						End With

						lst.Add(row)
					End While
				End Using

				Return lst
			End With
		End Using
	End Function

	''' <summary>
	''' Turns the collected stock remainders into stored MTIncomeRem documents in the second
	''' database, one per run of consecutive rows with the same party base. Each document is dated
	''' at the party's income date and given that party base as its ISN. Each one is stored in its
	''' own transaction, so documents stored before a failure stay in place.
	''' </summary>
	Private Sub ClosingOfMaterialsForSecondDB(ByVal ListOfMTAvailabilityRows As List(Of Reports.MTAvailabilityDataProvider.DataRow))
		RaiseEvent ArchivationProcess(String.Format(Resources.Resources.ArchivationClosingMTSecondPart, mSecondDBName))

		Dim doc As MTIncomeRem
		Dim doctbl As MTIncomeRem.MTIncomeRemSpecificationRow

		' Numbering starts at the remainder prefix plus "00001" and advances with NextDocNum after
		' each stored document.
		Dim DocNum As String = Resources.Resources.RemShort & "00001"

		Dim DocIndex As Integer = 0

		While DocIndex < ListOfMTAvailabilityRows.Count

			doc = New MTIncomeRem(BOSSecondDB)
			With doc
				' The header is taken from the first row of the group; rows that follow in the
				' same party base share its date and partner.
				.DocDate = ListOfMTAvailabilityRows(DocIndex).IncomeDate.Value
				.DocNum = DocNum
				.PartnerID = ListOfMTAvailabilityRows(DocIndex).PartyPartID
				.Comment = String.Format(QuataVik.Core.Resources.CreatedOnClosingOfYear, mArchivationDate.FormatDDMMYY())
				.OverWriteISN_OnlyForConvert = ListOfMTAvailabilityRows(DocIndex).PartyBase
				.CreateType = "2"  ''fromArch
				Do
					doctbl = New MTIncomeRem.MTIncomeRemSpecificationRow(doc)
					With doctbl
						.Storage = ListOfMTAvailabilityRows(DocIndex).Storage
						.MTCode = ListOfMTAvailabilityRows(DocIndex).MTCode
						.Quantity = ListOfMTAvailabilityRows(DocIndex).Quantity
						' Unit cost is cost sum over quantity rounded to 4 places, e.g. 1000 / 3 =
						' 333.3333. The query's HAVING clause keeps only positive quantities, so
						' the division never sees zero.
						.Cost = (ListOfMTAvailabilityRows(DocIndex).CostSumma / ListOfMTAvailabilityRows(DocIndex).Quantity).RoundAs(4)
						.Summa = ListOfMTAvailabilityRows(DocIndex).CostSumma
						.VATSumma = ListOfMTAvailabilityRows(DocIndex).CostVATSumm
						.SyntAcc = ListOfMTAvailabilityRows(DocIndex).MTAccCode

						' The specification row keeps the party row number as RowID, so each party
						' row keeps its number in the new document.
						.RowID = ListOfMTAvailabilityRows(DocIndex).PartyRow

					End With

					.MTList.Add(doctbl)

					DocIndex += 1

					' Stops adding rows when the list ends or the next row's PartyBase differs
					' from doc.ISN; that next row then opens a new document.
					If DocIndex >= ListOfMTAvailabilityRows.Count OrElse Not doc.ISN = ListOfMTAvailabilityRows(DocIndex).PartyBase Then Exit Do

				Loop

				' The document's storage is taken from its first row; MaxRowId is set one above
				' the highest RowID used in the document.
				.Storage = .MTList(0).Storage
				.MaxRowId = .MTList.Max(Function(r) r.RowID) + 1
				' A failed store rolls back this document only and rethrows as ASException
				' carrying the original message, which stops the rest of the archivation.
				Try
					BOSSecondDB.BeginTrans()
					.Store(New StoreRequest())
					BOSSecondDB.CommitTrans()
				Catch e As Exception
					BOSSecondDB.RollBackTrans()
					Throw New ASException(e.Message)
				End Try

				DocNum = .DocNum.NextDocNum(13)

			End With
		End While

	End Sub

	''' <summary>
	''' Runs after the remainder documents are stored, and removes from the second database every
	''' party whose base has no MTHI row left. It then re-points global party links whose base
	''' document no longer exists back at the party itself, skipping global rows -1 and -2.
	''' </summary>
	Private Sub DeleteFromPartiesForSecondDB()
		RaiseEvent ArchivationProcess(String.Format(Resources.Resources.ArchivationDeletingPartiesSecondPart, mSecondDBName, mArchivationDate.FormatDDMMYY))

		Using Command As SqlCommand = New SqlCommand()

			With Command
				.Connection = BOSSecondDB.Connection()
				.CommandTimeout = 3600

				' The match is on fPARTYBASE alone, so a party survives if any MTHI row carries
				' the same base, whatever its row number.
				.CommandText = "DELETE P FROM PARTIES AS P " & _
				"LEFT OUTER JOIN MTHI AS H " & _
				"  ON P.fPARTYBASE = H.fPARTYBASE " & _
				"WHERE H.fPARTYBASE IS NULL "
				.ExecuteNonQuery()

				'' Տեղաշարժի գծանշումների բազային կողմ՝
				.CommandText = "UPDATE P " & _
					"SET P.fGLOBALPARTYBASE = P.fPARTYBASE, P.fGLOBALPARTYROW = P.fPARTYROW " & _
					"FROM PARTIES AS P " & _
					"LEFT OUTER JOIN DOCUMENTS AS D " & _
					"             ON P.fGLOBALPARTYBASE = D.fISN " & _
					"WHERE P.fGLOBALPARTYROW NOT IN (-1, -2) AND D.fISN IS NULL "
				.ExecuteNonQuery()

			End With

		End Using

	End Sub

	''' <summary>
	''' The short-life item version of GetMTAvailability: positive QWHI remainders on or before the
	''' closing date, read from the second database before its QWHI is cut. Rows are ordered by
	''' party base and row for the grouping in ClosingOfShortLifeItemsForSecondDB.
	''' </summary>
	Private Function GetQWAvailability() As List(Of Reports.QWAvailabilityRow)
		RaiseEvent ArchivationProcess(String.Format(Resources.Resources.ArchivationFormingQWRemsSecondPart, mSecondDBName))
		Dim lst As New List(Of Reports.QWAvailabilityRow)
		Dim row As Reports.QWAvailabilityRow
		Using Command As New SqlCommand()
			With Command
				.Connection = BOSSecondDB.Connection()
				.CommandTimeout = 3600
				' Employees are LEFT OUTER JOINed here, so rows without a matching employee are
				' kept with an empty code. QWPARTIES is an INNER JOIN, so rows without a party are
				' dropped.
				.CommandText = "SELECT M.fMTCODE, H.fFADEPARTMENT, H.fPARTYBASE, H.fPARTYROW " & _
					", SUM(H.fQTY      * (CASE H.fDBCR WHEN 0 then -1 ELSE 1 END)) AS fQTY " & _
					", SUM(H.fCOSTSUMM * (CASE H.fDBCR WHEN 0 then -1 ELSE 1 END)) AS fCOSTSUMM " & _
					", P.fDATE AS fINCOMEDATE, IsNull(PPART.fPARTCODE, '') AS fPARTCODE " & _
					", IsNull(EMPL.fEMPLCODE,'') AS fEMPLCODE " & _
					"FROM QWHI AS H " & _
					"INNER JOIN MATERIALS AS M " & _
					"  ON H.fMTID = M.fMTID " & _
					"INNER JOIN QWPARTIES AS P " & _
					"  ON (H.fPARTYBASE = P.fPARTYBASE AND H.fPARTYROW = P.fPARTYROW) " & _
					"LEFT OUTER JOIN PARTNERS AS PPART " & _
					"  ON PPART.fPARTID = P.fPARTID " & _
					"LEFT OUTER JOIN EMPLOYEES AS EMPL " & _
					"  ON H.fEMPLID = EMPL.fEMPLID " & _
					"WHERE H.fDATE <= @Date " & _
					"GROUP BY M.fMTCODE, H.fFADEPARTMENT, H.fPARTYBASE, H.fPARTYROW, P.fDATE, PPART.fPARTCODE, EMPL.fEMPLCODE " & _
					"HAVING SUM(H.fQTY      * (CASE H.fDBCR WHEN 0 then -1 ELSE 1 END)) > 0 " & _
					"ORDER BY H.fPARTYBASE, H.fPARTYROW "
				.Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = mArchivationDate
				Using Reader As SqlDataReader = .ExecuteReader()
					Dim PartyBaseOrdinal As Integer = Reader.GetOrdinal("fPARTYBASE") _
						, PartyRowOrdinal As Integer = Reader.GetOrdinal("fPARTYROW") _
						, QWCodeOrdinal As Integer = Reader.GetOrdinal("fMTCODE") _
						, DepartmentOrdinal As Integer = Reader.GetOrdinal("fFADEPARTMENT") _
						, EmployeeCodeOrdinal As Integer = Reader.GetOrdinal("fEMPLCODE") _
						, QTYOrdinal As Integer = Reader.GetOrdinal("fQTY") _
						, CostSummaOrdinal As Integer = Reader.GetOrdinal("fCOSTSUMM") _
						, IncomeDateOrdinal As Integer = Reader.GetOrdinal("fINCOMEDATE") _
						, PartyPartCodeOrdinal As Integer = Reader.GetOrdinal("fPARTCODE")
					While Reader.Read()
						row = New Reports.QWAvailabilityRow()
						With row
							.PartyBase = Reader.GetGuid(PartyBaseOrdinal)
							.PartyRow = Reader.GetInt32(PartyRowOrdinal)
							.QWCode = Reader.GetString(QWCodeOrdinal)
							.Department = Reader.GetString(DepartmentOrdinal)
							.EmployeeCode = Reader.GetString(EmployeeCodeOrdinal)
							.Quantity = Reader.GetDecimal(QTYOrdinal)
							.CostSumma = Reader.GetDecimal(CostSummaOrdinal)
							.IncomeDate = Reader.GetDateTime(IncomeDateOrdinal)
							.PartyPartCode = Reader.GetString(PartyPartCodeOrdinal)
						End With
						lst.Add(row)
					End While
				End Using
				Return lst
			End With
		End Using
	End Function

	''' <summary>
	''' Builds and stores one QWIncomeRem document per party base from the short-life item
	''' remainders, in the same way as ClosingOfMaterialsForSecondDB. Rows carry department and
	''' employee instead of storage and account, and there is no VAT sum.
	''' </summary>
	Private Sub ClosingOfShortLifeItemsForSecondDB(ByVal ListOfQWAvailabilityRows As List(Of Reports.QWAvailabilityRow))
		RaiseEvent ArchivationProcess(String.Format(Resources.Resources.ArchivationClosingQWSecondPart, mSecondDBName))

		Dim doc As QWIncomeRem
		Dim doctbl As QWIncomeRem.QWIncomeRemSpecificationRow

		Dim DocNum As String = Resources.Resources.RemShort & "00001"

		Dim DocIndex As Integer = 0

		While DocIndex < ListOfQWAvailabilityRows.Count

			doc = New QWIncomeRem(BOSSecondDB)
			With doc
				.DocDate = ListOfQWAvailabilityRows(DocIndex).IncomeDate.Value
				.DocNum = DocNum
				.PartnerID = ListOfQWAvailabilityRows(DocIndex).PartyPartID
				.Comment = String.Format(QuataVik.Core.Resources.CreatedOnClosingOfYear, mArchivationDate.FormatDDMMYY())
				.OverWriteISN_OnlyForConvert = ListOfQWAvailabilityRows(DocIndex).PartyBase
				.CreateType = "2"  ''fromArch
				Do
					doctbl = New QWIncomeRem.QWIncomeRemSpecificationRow(doc)
					With doctbl

						.Department = ListOfQWAvailabilityRows(DocIndex).Department
						.EmployeeCode = ListOfQWAvailabilityRows(DocIndex).EmployeeCode
						.MTCode = ListOfQWAvailabilityRows(DocIndex).QWCode
						.Quantity = ListOfQWAvailabilityRows(DocIndex).Quantity
						.Cost = (ListOfQWAvailabilityRows(DocIndex).CostSumma / ListOfQWAvailabilityRows(DocIndex).Quantity).RoundAs(4)
						.Summa = ListOfQWAvailabilityRows(DocIndex).CostSumma
						.RowID = ListOfQWAvailabilityRows(DocIndex).PartyRow
					End With
					.MTList.Add(doctbl)
					DocIndex += 1
					' Same grouping rule as for materials: the document closes when the list ends
					' or the next row's PartyBase differs from doc.ISN.
					If DocIndex >= ListOfQWAvailabilityRows.Count OrElse Not doc.ISN = ListOfQWAvailabilityRows(DocIndex).PartyBase Then
						Exit Do
					End If
				Loop
				.MaxRowId = .MTList.Max(Function(r) r.RowID) + 1
				' The document takes its department and responsible person from its first row,
				' even if later rows of the same party base carry other values.
				.Department = .MTList(0).Department
				.ResponsePersonCode = .MTList(0).EmployeeCode
				Try
					BOSSecondDB.BeginTrans()
					.Store(New StoreRequest())
					BOSSecondDB.CommitTrans()
				Catch e As Exception
					BOSSecondDB.RollBackTrans()
					Throw New ASException(e.Message)
				End Try
				DocNum = .DocNum.NextDocNum(13)
			End With
		End While
	End Sub

	''' <summary>
	''' Deletes from the second database every short-life item party whose base has no QWHI row
	''' left, after the remainder documents have been stored.
	''' </summary>
	Private Sub DeleteFromQWPartiesForSecondDB()
		RaiseEvent ArchivationProcess(String.Format(Resources.Resources.ArchivationDeletingQWPartiesSecondPart, mSecondDBName, mArchivationDate.FormatDDMMYY()))
		Using Command As SqlCommand = New SqlCommand()
			With Command
				.Connection = BOSSecondDB.Connection()
				.CommandTimeout = 3600
				.CommandText = "DELETE P FROM QWPARTIES AS P " & _
				"LEFT OUTER JOIN QWHI AS H " & _
				"  ON P.fPARTYBASE = H.fPARTYBASE " & _
				"WHERE H.fPARTYBASE IS NULL "
				.ExecuteNonQuery()
			End With
		End Using
	End Sub


	Private Sub CreateMemOrders()
		RaiseEvent ArchivationProcess(String.Format(Resources.Resources.ArchivationCreatingMemOrders, mSecondDBName))

		'' Հաշվի հետ կապված փաստաթղթերը
		Dim ISNOrdinal As Integer, DateOrdinal As Integer, SummOrdinal As Integer
		Dim DocList As New List(Of MemOrderDoc), Doc As MemOrderDoc
		Using Command As New SqlCommand()
			With Command
				.Connection = BOSSecondDB.Connection()
				.CommandTimeout = 3600

				.CommandText = "SELECT DISTINCT D.fISN, D.fDATE, D.fSUMM " & _
					"FROM DOCUMENTS AS D " & _
					"INNER JOIN WENTRIES AS E " & _
					"  ON D.fISN = E.fBASE " & _
					"WHERE D.fDOCTYPE = " & DocumentType.WG_SyntEntriesDoc & "   " & _
					"AND D.fDATE >= @Date AND E.fDATE < @Date   " & _
					"AND D.fDOCSTATE = " & DocumentState.Saved & _
					"   AND NOT D.fENTRYSTATE = " & EntryStates.None & _
					" UNION " & _
					"SELECT DISTINCT D.fISN, D.fDATE, D.fSUMM " & _
					"FROM DOCUMENTS AS D " & _
					"INNER JOIN WENTRIES AS E " & _
					"  ON D.fISN = E.fOPISN " & _
					"WHERE " & _
					StringExtension.CreateListCondition("+ " & DocumentType.CashInDoc & " " & DocumentType.CashOutDoc, "D.fDOCTYPE", " ", False) & _
					"  AND D.fDATE >= @Date AND E.fDATE < @Date   " & _
					"AND D.fDOCSTATE = " & DocumentState.Saved & _
					"   AND NOT D.fENTRYSTATE = " & EntryStates.None & _
				" "
				.Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = CalcDate
				Using Reader As SqlDataReader = .ExecuteReader()
					ISNOrdinal = Reader.GetOrdinal("fISN")
					DateOrdinal = Reader.GetOrdinal("fDATE")
					SummOrdinal = Reader.GetOrdinal("fSUMM")
					While Reader.Read()
						Doc = New MemOrderDoc()
						Doc.ISN = Reader.GetGuid(ISNOrdinal)
						Doc.Date = Reader.GetDateTime(DateOrdinal)
						Doc.Summ = Reader.GetDecimal(SummOrdinal)
						DocList.Add(Doc)
					End While
				End Using

				.CommandText = "DELETE D " & _
					"FROM DOCUMENTS AS D " & _
					"INNER JOIN WENTRIES AS E " & _
					"  ON D.fISN = E.fBASE " & _
					"WHERE D.fDOCTYPE = " & DocumentType.WG_SyntEntriesDoc & "   " & _
					"AND D.fDATE >= @Date AND E.fDATE < @Date "
				.ExecuteNonQuery()
				.CommandText = "DELETE D " & _
					"FROM DOCUMENTS AS D " & _
					"INNER JOIN WENTRIES AS E " & _
					"  ON D.fISN = E.fOPISN " & _
					"WHERE " & StringExtension.CreateListCondition("+ " & DocumentType.CashInDoc & " " & DocumentType.CashOutDoc, "D.fDOCTYPE", " ", False) & _
					"  AND D.fDATE >= @Date AND E.fDATE < @Date "
				.ExecuteNonQuery()
			End With
		End Using

		For Each Doc In DocList
			Dim mdoc As New MemOrder(BOSSecondDB)
			With mdoc
				.DocDate = Doc.Date
				.Comment = String.Format(QuataVik.Core.Resources.CreatedOnClosingOfYear, mArchivationDate.FormatDDMMYY())
				.Summ = Doc.Summ
				.EntryState = EntryStates.ManualEdited
				.OverWriteISN_OnlyForConvert = Doc.ISN

				Try
					BOSSecondDB.BeginTrans()
					.Store(New StoreRequest())
					BOSSecondDB.CommitTrans()
				Catch e As Exception
					BOSSecondDB.RollBackTrans()
					Throw New ASException(e.Message)
				End Try
			End With
		Next
	End Sub

	''' <summary>
	''' Splits WENTRIES wage entries at CalcDate rather than at the archivation date. The first
	''' database drops entries from CalcDate on, and the second drops those before it. Only the
	''' first-database form is called by StartArchivationProcess, after the salary documents have
	''' been deleted.
	''' </summary>
	Private Sub DeleteFromWEntries(Optional ByVal bFirstDB As Boolean = True)
		Using Command As New SqlCommand()
			With Command
				If bFirstDB Then
					RaiseEvent ArchivationProcess(String.Format(Resources.Resources.ArchivationDeleteFromWEntriesFirstPart, mFirstDBName, CalcDate.FormatDDMMYY()))
					.Connection = BOSFirstDB.Connection()
				Else
					RaiseEvent ArchivationProcess(String.Format(Resources.Resources.ArchivationDeleteFromWEntriesSecondPart, mSecondDBName, CalcDate.FormatDDMMYY()))
					.Connection = BOSSecondDB.Connection()
				End If
				.CommandTimeout = 3600

				.CommandText = "DELETE FROM WENTRIES WHERE fDATE " & If(bFirstDB, ">=", "<") & " @Date "
				.Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = CalcDate
				.ExecuteNonQuery()

			End With
		End Using
	End Sub

	''' <summary>
	''' Deletes salary documents on the far side of CalcDate, then cash documents found through
	''' their wage entries. It then removes rows of the wage tables whose document no longer exists.
	''' For the first database the list of salary types is longer.
	''' </summary>
	Private Sub DeleteSalaryDocuments(Optional ByVal bFirstDB As Boolean = True)
		Using Command As New SqlCommand()
			With Command
				If bFirstDB Then
					RaiseEvent ArchivationProcess(String.Format(Resources.Resources.ArchivationDeletingSalaryDocsFirstPart, mFirstDBName, mArchivationDate.FormatDDMMYY()))
					.Connection = BOSFirstDB.Connection()
				Else
					RaiseEvent ArchivationProcess(String.Format(Resources.Resources.ArchivationDeletingSalaryDocsSecondPart, mSecondDBName, mArchivationDate.FormatDDMMYY()))
					.Connection = BOSSecondDB.Connection()
				End If

				' Salary types deleted in both cases; the If below adds further types only for the
				' first database.
				Dim doctypes As String = "+ " & DocumentType.WG_ConstFeeHoldDoc & " " & _
					DocumentType.WG_AutoFeeHoldDoc & " " & DocumentType.WG_VacationCalcDoc & " " & _
					DocumentType.WG_SocBenefitCalcDoc & " " & DocumentType.WG_SyntEntriesDoc & " " & _
					DocumentType.WG_PaymentDoc & " " & DocumentType.WG_PaymentsFromAccDoc

				If bFirstDB Then
					doctypes &= " " & DocumentType.WG_AbsencesDoc & " " & _
						DocumentType.WG_VacCompensationDoc & " " & _
						DocumentType.WG_AffirmWages & " " & _
						DocumentType.WG_AbsencesDoc
				End If
				.CommandTimeout = 3600

				.CommandText = "DELETE FROM DOCUMENTS " & _
					"WHERE fDATE " & If(bFirstDB, ">=", "<") & " @Date " & _
					StringExtension.CreateListCondition(doctypes, "fDOCTYPE", " ", True)
				.Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = CalcDate
				.ExecuteNonQuery()
				' Cash-in and cash-out documents are chosen by the date of the wage entry they are
				' linked to through fOPISN, not by their own date. WENTRIES must still hold those
				' rows at this point.
				doctypes = "+ " & DocumentType.CashInDoc & " " & DocumentType.CashOutDoc
				.CommandText = "DELETE D " & _
					"FROM DOCUMENTS AS D " & _
					"INNER JOIN WENTRIES AS E " & _
					"        ON D.fISN = E.fOPISN " & _
					"WHERE E.fDATE " & If(bFirstDB, ">=", "<") & " @Date " & _
					StringExtension.CreateListCondition(doctypes, "D.fDOCTYPE", " ", True)
				.ExecuteNonQuery()

				' These orphan cleanups delete every row whose document is missing, including rows
				' orphaned by earlier steps as well as by the deletes just above.
				.CommandText = "DELETE L " & _
					"FROM WGAVERAGELIST AS L " & _
					"LEFT OUTER JOIN DOCUMENTS AS D " & _
					"  ON L.fISN = D.fISN " & _
					"WHERE D.fISN IS NULL "
				.ExecuteNonQuery()

				.CommandText = "DELETE L " & _
					"FROM WGDOCSLIST AS L " & _
					"LEFT OUTER JOIN DOCUMENTS AS D " & _
					"  ON L.fISN = D.fISN " & _
					"WHERE D.fISN IS NULL "
				.ExecuteNonQuery()

				.CommandText = "DELETE L " & _
					"FROM WGFACTPERIOD AS L " & _
					"LEFT OUTER JOIN DOCUMENTS AS D " & _
					"  ON L.fISN = D.fISN " & _
					"WHERE D.fISN IS NULL "
				.ExecuteNonQuery()

				.CommandText = "DELETE L " & _
					"FROM WGINITAVG AS L " & _
					"LEFT OUTER JOIN DOCUMENTS AS D " & _
					"  ON L.fISN = D.fISN " & _
					"WHERE D.fISN IS NULL "
				.ExecuteNonQuery()

				' The HR tables are cleaned only when the source database's parameters enable the
				' HR system.
				If mBOS.Params().WgUseHRSystem Then
					.CommandText = "DELETE L " & _
						"FROM WEMPLPOSITIONHI AS L " & _
						"LEFT OUTER JOIN DOCUMENTS AS D " & _
						"  ON L.fISN = D.fISN " & _
						"WHERE D.fISN IS NULL "
					.ExecuteNonQuery()

					.CommandText = "DELETE L " & _
						"FROM WEMPLDEPHI AS L " & _
						"LEFT OUTER JOIN DOCUMENTS AS D " & _
						"  ON L.fISN = D.fISN " & _
						"WHERE D.fISN IS NULL "
					.ExecuteNonQuery()

					.CommandText = "DELETE L " & _
						"FROM WORDERS AS L " & _
						"LEFT OUTER JOIN DOCUMENTS AS D " & _
						"  ON L.fISN = D.fISN " & _
						"WHERE D.fISN IS NULL "
					.ExecuteNonQuery()
				End If

			End With

		End Using
	End Sub

	''' <summary>
	''' Rebuilds all indexes on every user table of the second database after the mass deletes.
	''' Table names are read into a list first, because the open reader has to be closed before the
	''' same command runs ALTER INDEX.
	''' </summary>
	Private Sub ReIndexSecondDatabase()
		RaiseEvent ArchivationProcess(String.Format(Resources.Resources.ArchivationIndexingSecondPart, mSecondDBName))

		Dim Tables As New List(Of String)()

		Using Command As New SqlCommand()
			With Command
				.Connection = BOSSecondDB.Connection()
				.CommandTimeout = 3600

				' The database name is put in brackets with any closing bracket doubled, and type
				' 'U' limits the list to user tables.
				.CommandText = "SELECT NAME FROM [" & mSecondDBName.Replace("]", "]]") & "].sys.objects where type='U'"
				Using Reader As SqlDataReader = .ExecuteReader()
					While Reader.Read()
						Tables.Add(Reader.GetString(0))
					End While
				End Using

				' Each table name is bracketed the same way; the table names are used without a
				' schema prefix.
				For Each TableName As String In Tables
					.CommandText = "ALTER INDEX ALL ON [" & TableName.Replace("]", "]]") & "] REBUILD"
					.ExecuteNonQuery()
				Next

			End With
		End Using
	End Sub

End Class
