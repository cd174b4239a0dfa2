' Builds a turnover sheet for one analytic group dimension: the provider composes a grouped SQL
' query over ACCREST joined to CHARTOFACC and the matching analytic group table, and buffers one
' AnalyticsTurnOverRow per account, analytic code and (optionally) currency. After reading, it
' asks BOS.CS for the opening balance, turnovers and closing balance of each buffered row, and
' splits the balances into debit and credit. Only then does it publish the row. The analytic
' number given at construction picks the first or second analytic columns and tables throughout.
' BeforeFillRows must run before ProcessDataReaderRow, since it creates the buffer and resolves
' the column ordinals. FACardFoldersRow is a separate data row keyed by its inventory number ID.
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.Directories

Namespace Reports
	''' <summary>
	''' Поставщик оборотной ведомости по аналитическим группам
	''' </summary>
	Public Class AnalyticsTurnOverDataProvider
		Inherits DataProviderBase(Of AnalyticsTurnOverRow, BusinessObjectsServer)
		Public Property DateBegin As Date
		Public Property DateEnd As Date
		Public Property AnalyticCode As String
		Public Property SyntAcc As String = ""
		Public Property CurrCode As String = ""
		Public Property ReportCurrTypes As String = "" 'D – по договорной
		'N - по национальной
		'1 – по всем видам валют
		Public Property SyntAccBalanceTypes As String = "" '' "1" – По балансовым счетам; "2" - по внебалансовым
		Public Property ShowNullRows As Boolean
		Public Property ShowNames As Boolean

		Private fAccOrdinal As Integer
		Private fAccCaptionOrdinal As Integer
		Private fAccTypeOrdinal As Integer

		Private fIdentOrdinal As Integer
		Private fAnalytic1Ordinal As Integer
		Private fAnalytic2Ordinal As Integer
		Private fAnalyticCodeOrdinal As Integer
		Private fAnalyticCaptionOrdinal As Integer
		Private fCurrCodeOrdinal As Integer

		Private fOffBalanceOrdinal As Integer

		Private fCurrRemOrdinal As Integer
		Private fNCCRemOrdinal As Integer

		Private mAnalyticNumber As Short
		''' <summary>
		''' AnalyticNumber 1 selects fANALYTIC1 and ANALYTICGROUPS1. Any other value selects the
		''' second dimension, so only 1 is treated specially.
		''' </summary>
		Friend Sub New(BOS As BusinessObjectsServer, AnalyticNumber As Short)
			MyBase.New(BOS)
			LockMode = LockReplacmentMode.ReadUnCommitted
			mAnalyticNumber = AnalyticNumber
		End Sub
		Protected Overrides Function MakeSQLCommand() As SqlClient.SqlCommand
			Return InnerMakeUpdatedSQLCommand()
		End Function
		''' <summary>
		''' Assembles the SELECT, FROM, WHERE and GROUP BY parts separately and joins them at the
		''' end. Each branch for caption or currency must stay consistent with the column reads in
		''' BeforeFillRows and ProcessDataReaderRow.
		''' </summary>
		Private Function InnerMakeUpdatedSQLCommand(Optional Key As Object = Nothing) As SqlClient.SqlCommand
			Dim SelectClause As String = ""
			Dim FromClause As String = ""
			Dim WhereClause As String = ""
			Dim GroupByClause As String = ""
			Dim MakeSQLCommand As SqlClient.SqlCommand = New SqlClient.SqlCommand()
			With MakeSQLCommand
				.Connection = BOS.Connection
				.CommandTimeout = BOS.ReportQueryTimeout
				' With "1" the currency column is left out, so amounts in all currencies for one
				' account and analytic code collapse into a single row, and the row's CurrCode
				' stays "".
				If ReportCurrTypes = "1" Then
					SelectClause = " SELECT ACCREST.fACC, "
				Else
					SelectClause = " SELECT ACCREST.fACC, fCUR, "
				End If
				SelectClause &= "  SUM(fCURREM) AS CURREM, SUM(fREM) AS REM , CHARTOFACC.fTYPE, CHARTOFACC.fOFFBALANCE "
				If mAnalyticNumber = 1 Then
					' isnull turns a missing analytic code into '', so the GetString read later
					' never meets DBNull.
					SelectClause &= ", isnull(ACCREST.fANALYTIC1,'') AS fANALYTICCODE "
					If ShowNames Then
						SelectClause &= ", isnull(ANALYTIC1.fCAPTION,'') AS fANALYTICCAPTION "
					End If
				Else
					SelectClause &= ", isnull(ACCREST.fANALYTIC2,'') AS fANALYTICCODE "
					If ShowNames Then
						SelectClause &= ", isnull(ANALYTIC2.fCAPTION,'') AS fANALYTICCAPTION "
					End If
				End If
				FromClause = " FROM ACCREST WITH(#Lock#) INNER JOIN CHARTOFACC WITH(#Lock#) " &
										"           ON (ACCREST.fACC = CHARTOFACC.fACC) "
				If mAnalyticNumber = 1 Then
					FromClause &= " LEFT JOIN ANALYTICGROUPS1 AS ANALYTIC1 WITH(#Lock#) " &
										 "           ON (ANALYTIC1.fCODE = ACCREST.fANALYTIC1) "
				Else
					FromClause &= " LEFT JOIN ANALYTICGROUPS2 AS ANALYTIC2 WITH(#Lock#) " &
										 "           ON (ANALYTIC2.fCODE = ACCREST.fANALYTIC2) "
				End If
				If Not String.IsNullOrWhiteSpace(AnalyticCode) Then
					If mAnalyticNumber = 1 Then
						Dim analytic As AnalyticGroup1CacheRow = BOS.Cache.AnalyticGroup1().GetAnalyticGroup1ByCode(AnalyticCode.Trim(), True)
						If analytic IsNot Nothing Then
							' The code matches either directly or through the group path. For an
							' accumulative group the parameter becomes the path plus "!%", so path
							' P matches every path starting with "P!", i.e. its nested groups.
							' Otherwise LIKE compares the whole path.
							WhereClause = " WHERE (ACCREST.fANALYTIC1 = @Analytic OR ANALYTIC1.fPATH LIKE @Analytic) "
							.Parameters.Add("@Analytic", SqlDbType.NVarChar, 106).Value = analytic.Path.Trim() & If(analytic.Accumulative, "!%", "")
						Else
							' A code not found in the cache falls back to a plain equality test on
							' the stored code.
							WhereClause = " WHERE ACCREST.fANALYTIC1 = @Analytic "
							.Parameters.Add("@Analytic", SqlDbType.NVarChar, 106).Value = AnalyticCode.Trim()
						End If
					Else
						Dim analytic As AnalyticGroup2CacheRow = BOS.Cache.AnalyticGroup2().GetAnalyticGroup2ByCode(AnalyticCode.Trim(), True)
						If analytic IsNot Nothing Then
							WhereClause = " WHERE (ACCREST.fANALYTIC2 = @Analytic OR ANALYTIC2.fPATH LIKE @Analytic) "
							.Parameters.Add("@Analytic", SqlDbType.NVarChar, 106).Value = analytic.Path.Trim() & If(analytic.Accumulative, "!%", "")
						Else
							WhereClause = " WHERE ACCREST.fANALYTIC2 = @Analytic "
							.Parameters.Add("@Analytic", SqlDbType.NVarChar, 106).Value = AnalyticCode.Trim()
						End If
					End If
				Else
					If mAnalyticNumber = 1 Then
						' Without a code, every row that has this analytic filled in is included,
						' and rows with an empty code are excluded.
						WhereClause = " WHERE ACCREST.fANALYTIC1 <> '' "
					Else
						WhereClause = " WHERE ACCREST.fANALYTIC2 <> '' "
					End If
				End If
				If Not String.IsNullOrWhiteSpace(SyntAcc) Then
					' Unlike the analytic filter, an account that is not found in the cache adds
					' no condition at all, so the report then covers every account.
					Dim account As AccountsCacheRow = BOS.Cache.Accounts().GetAccountByCode(SyntAcc.Trim(), True)
					If account IsNot Nothing Then
						WhereClause &= " AND (ACCREST.fACC = @Acc OR CHARTOFACC.fPATH LIKE @Acc) "
						' A non-leaf account gets "!%" appended so its sub-accounts under its path
						' are included. A leaf account matches by its code or exact path.
						.Parameters.Add("@Acc", SqlDbType.NVarChar, 106).Value = account.Path.Trim() & If(account.Leaf, "", "!%")
					End If
				End If

				If Not String.IsNullOrWhiteSpace(CurrCode) Then
					WhereClause &= " AND ACCREST.fCUR = @Cur "
					' The currency code is passed untrimmed into a three-character NChar
					' parameter.
					.Parameters.Add("@Cur", SqlDbType.NChar, 3).Value = CurrCode
				End If
				' Any value other than "1" or "2", including "", leaves balance and off-balance
				' accounts both in.
				Select Case SyntAccBalanceTypes
					Case "1"
						WhereClause &= " AND CHARTOFACC.fOFFBALANCE = 0 "
					Case "2"
						WhereClause &= " AND CHARTOFACC.fOFFBALANCE = 1 "
				End Select

				' The caption column must appear in GROUP BY whenever it is selected, otherwise
				' SQL Server rejects the non-aggregated column.
				If ShowNames Then
					If mAnalyticNumber = 1 Then
						GroupByClause = " GROUP BY ACCREST.fANALYTIC1, ANALYTIC1.fCAPTION "
					Else
						GroupByClause = " GROUP BY ACCREST.fANALYTIC2, ANALYTIC2.fCAPTION "
					End If
				Else
					If mAnalyticNumber = 1 Then
						GroupByClause = " GROUP BY ACCREST.fANALYTIC1 "
					Else
						GroupByClause = " GROUP BY ACCREST.fANALYTIC2 "
					End If
				End If

				' The grouping keys mirror the non-aggregated select list. fCUR is grouped only
				' when it was selected, under the same "1" test.
				GroupByClause &= " , ACCREST.fACC "
				If ReportCurrTypes <> "1" Then
					GroupByClause &= " , ACCREST.fCUR "
				End If

				GroupByClause &= ", CHARTOFACC.fOFFBALANCE, CHARTOFACC.fTYPE"
				.CommandText = SelectClause & FromClause & WhereClause & GroupByClause
				' fANALYTICCODE is a select alias, which ORDER BY may use.
				.CommandText &= " ORDER BY ACCREST.fACC, fANALYTICCODE "
			End With
			Return MakeSQLCommand
		End Function
		''' <summary>
		''' Holds rows read from the query until AfterFillRows computes their amounts and moves them
		''' to Rows.
		''' </summary>
		Private AccRest_Rows As List(Of AnalyticsTurnOverRow)
		''' <summary>
		''' Ordinals are resolved once per reader. The caption and currency ordinals are looked up
		''' only under the same conditions that added those columns to the query.
		''' </summary>
		Protected Overrides Sub BeforeFillRows(reader As SqlClient.SqlDataReader)
			With reader
				fAnalyticCodeOrdinal = .GetOrdinal("fANALYTICCODE")
				If ShowNames Then
					fAnalyticCaptionOrdinal = .GetOrdinal("fANALYTICCAPTION")
				End If
				fAccOrdinal = .GetOrdinal("fACC")
				fAccTypeOrdinal = .GetOrdinal("fTYPE")
				If ReportCurrTypes <> "1" Then
					fCurrCodeOrdinal = .GetOrdinal("fCUR")
				End If

				fCurrRemOrdinal = .GetOrdinal("CURREM")
				fNCCRemOrdinal = .GetOrdinal("REM")

				fOffBalanceOrdinal = .GetOrdinal("fOFFBALANCE")
			End With
			AccRest_Rows = New List(Of AnalyticsTurnOverRow)
		End Sub

		Protected Overrides Sub ProcessDataReaderRow(reader As SqlClient.SqlDataReader)
			Dim r As New AnalyticsTurnOverRow
			With r
				.SyntAcc = reader.GetString(fAccOrdinal)
				.AccType = reader.GetString(fAccTypeOrdinal)
				' GetBoolean requires fOFFBALANCE to come back as a bit column.
				.OffBalance = reader.GetBoolean(fOffBalanceOrdinal)
				.AnalyticCode = reader.GetString(fAnalyticCodeOrdinal)
				If ShowNames Then
					.AnalyticCaption = reader.GetString(fAnalyticCaptionOrdinal)
				End If

				If ReportCurrTypes <> "1" Then
					.CurrCode = reader.GetString(fCurrCodeOrdinal)
				End If
			End With
			AccRest_Rows.Add(r)
		End Sub

		''' <summary>
		''' For each buffered row, GetTurnFullByPartnerAndAnalytics receives the account, partner -1
		''' and the analytic code in the first or second analytic slot. It fills eight ByRef totals:
		''' opening balance, debit turnover, credit turnover and closing balance, each in two
		''' variants (Curr and NCC). These totals are declared once and reused for every row.
		''' </summary>
		Protected Overrides Sub AfterFillRows(callback As RowProcessedCallback)
			Dim nStartRemDbCurr As Decimal = 0
			Dim nTurnOverDbCurr As Decimal = 0
			Dim nTurnOverCrCurr As Decimal = 0
			Dim nEndRemDbCurr As Decimal = 0
			Dim nStartRemDbNCC As Decimal = 0
			Dim nTurnOverDbNCC As Decimal = 0
			Dim nTurnOverCrNCC As Decimal = 0
			Dim nEndRemDbNCC As Decimal = 0
			For Each row As AnalyticsTurnOverRow In AccRest_Rows
				With row
					If mAnalyticNumber = 1 Then
						BOS.CS.GetTurnFullByPartnerAndAnalytics(row.SyntAcc, -1, row.AnalyticCode, "", DateBegin, DateEnd, row.CurrCode, nStartRemDbCurr, nTurnOverDbCurr, nTurnOverCrCurr, nEndRemDbCurr, nStartRemDbNCC, nTurnOverDbNCC, nTurnOverCrNCC, nEndRemDbNCC)
					Else
						BOS.CS.GetTurnFullByPartnerAndAnalytics(row.SyntAcc, -1, "", row.AnalyticCode, DateBegin, DateEnd, row.CurrCode, nStartRemDbCurr, nTurnOverDbCurr, nTurnOverCrCurr, nEndRemDbCurr, nStartRemDbNCC, nTurnOverDbNCC, nTurnOverCrNCC, nEndRemDbNCC)
					End If

					Dim RemDb As Decimal
					Dim RemCr As Decimal
					' SplitRem, given the account type, turns each single balance into separate
					' debit and credit figures. RemDb and RemCr are reused for all four balances,
					' so each pair must be copied before the next call.
					BOS.CS.SplitRem(nStartRemDbCurr, RemDb, RemCr, .AccType)
					.StartRemDbCurr = RemDb
					.StartRemCrCurr = RemCr

					BOS.CS.SplitRem(nStartRemDbNCC, RemDb, RemCr, .AccType)
					.StartRemDbNCC = RemDb
					.StartRemCrNCC = RemCr

					.TurnOverDbCurr = nTurnOverDbCurr
					.TurnOverCrCurr = nTurnOverCrCurr
					.TurnOverDbNCC = nTurnOverDbNCC
					.TurnOverCrNCC = nTurnOverCrNCC

					BOS.CS.SplitRem(nEndRemDbCurr, RemDb, RemCr, .AccType)
					.EndRemDbCurr = RemDb
					.EndRemCrCurr = RemCr

					BOS.CS.SplitRem(nEndRemDbNCC, RemDb, RemCr, .AccType)
					.EndRemDbNCC = RemDb
					.EndRemCrNCC = RemCr
					' Without ShowNullRows, the test looks only at the NCC figures. A row whose
					' only nonzero amounts are in the Curr variant is dropped.
					If ShowNullRows Then
						Rows.Add(row)
					Else
						If nStartRemDbNCC <> 0 OrElse nEndRemDbNCC <> 0 OrElse nTurnOverDbNCC <> 0 OrElse nTurnOverCrNCC <> 0 Then
							Rows.Add(row)
						End If
					End If
				End With
			Next
		End Sub
	End Class

	''' <summary>
	''' One output line of the sheet. Curr and NCC amounts come from the two variants returned by
	''' the turnover call, with balances already split into debit and credit.
	''' </summary>
	Public Class AnalyticsTurnOverRow
		Public Property AnalyticCode As String = ""
		Public Property AnalyticCaption As String = ""
		Public Property SyntAcc As String = ""
		Public Property AccCaption As String = ""
		Public Property CurrCode As String = ""

		Public Property StartRemDbCurr As Decimal
		Public Property StartRemCrCurr As Decimal
		Public Property StartRemDbNCC As Decimal
		Public Property StartRemCrNCC As Decimal

		Public Property TurnOverDbCurr As Decimal
		Public Property TurnOverCrCurr As Decimal
		Public Property TurnOverDbNCC As Decimal
		Public Property TurnOverCrNCC As Decimal

		Public Property EndRemDbCurr As Decimal
		Public Property EndRemCrCurr As Decimal
		Public Property EndRemDbNCC As Decimal
		Public Property EndRemCrNCC As Decimal
		Public Property OffBalance As Boolean
		Public Property AccType As String = ""
	End Class

	Public Class FACardFoldersRow
		Implements IMatchedUpdateKey
		Public Property InvNumID As Integer
		Public Property InvNumCode As String = String.Empty
		Public Property Card As String = String.Empty
		Public Property Caption As String = String.Empty
		Public Property Type As String = String.Empty
		Public Property Department As String = String.Empty
		Public Property EmplID As Integer
		Public Property EmplCode As String = String.Empty
		Public Property AMTLastDate As Date
		Public Property BalAcc As String = String.Empty
		Public Property DepAcc As String = String.Empty
		Public Property ExpAcc As String = String.Empty
		Public Property DefIncBalAcc As String = String.Empty
		Public Property DefIncDepAcc As String = String.Empty
		Public Property DefIncExpAcc As String = String.Empty
		Public Property FinIsDepreciate As Boolean
		Public Property TaxIsDepreciate As Boolean
		Public Property DefIncIsDepreciate As Boolean
		Public Property State As String = String.Empty
		Public Property StateCaption As String = String.Empty
		Public Property Base As Guid
		Public Property [Group] As String
		Public Property DateIn As Date
		Public Property Passport As String = String.Empty
		Public Property Descr As String = String.Empty

		''' <summary>
		''' The key is unboxed with DirectCast, so a key that is not a boxed Integer throws
		''' InvalidCastException instead of returning False.
		''' </summary>
		Public Function Matched(key As Object) As Boolean Implements IMatchedUpdateKey.Matched
			Return DirectCast(key, Integer) = InvNumID
		End Function
	End Class
End Namespace
