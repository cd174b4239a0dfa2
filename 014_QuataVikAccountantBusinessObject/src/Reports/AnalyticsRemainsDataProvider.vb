' Builds a report of account balances broken down by one analytic dimension: one row per account
' and analytic code, and also per currency unless ReportCurrTypes is "1". MakeSQLCommand groups
' ACCREST joined to CHARTOFACC to find the distinct combinations. BeforeFillRows resolves column
' ordinals, and ProcessDataReaderRow buffers one row object per record. AfterFillRows then filters
' the buffer against the optional selection, fetches each balance as of AsOfDate through BOS.CS,
' splits it into debit and credit, and passes it to AddRow. ShowNames and ReportCurrTypes must not
' change between building the command and reading it, because both the SQL columns and the reads
' depend on them.
Imports QuataVik.Accountant.BusinessObjects.Reports
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core

Namespace Reports
	Public Class AnalyticsRemainsDataProvider
		Inherits DataProviderBase(Of AnalyticsRemainsRow, BusinessObjectsServer)

		''' <summary>
		''' Column positions are resolved once per fill in BeforeFillRows and then reused for every
		''' record.
		''' </summary>
		Private fAccOrdinal As Int32
		Private fAccCaptionOrdinal As Int32
		Private fAccTypeOrdinal As Int32
		Private fIdentOrdinal As Int32
		Private fAnalytic1Ordinal As Int32
		Private fAnalytic2Ordinal As Int32
		Private fAnalyticCodeOrdinal As Int32
		Private fAnalyticCaptionOrdinal As Int32
		Private fCurrCodeOrdinal As Int32
		Private fOffBalanceOrdinal As Int32
		Private fCurrRemOrdinal As Int32
		Private fNCCRemOrdinal As Int32
		Public Property AsOfDate As Date
		Public Property AnalyticCode As String
		Public Property SyntAcc As String = ""
		Public Property CurrCode As String = ""
		Public Property ReportCurrTypes As String = ""
		Public Property SyntAccBalanceTypes As String = ""
		Public Property ShowNullRows As Boolean
		Public Property ShowNames As Boolean


		Private mAnalyticNumber As Int16
		Private mRemRepCurr As Boolean
		Private mSelectedRows As List(Of ListOfSelectedSyntheticAccAndAnalyticAndCurrCode)
		Private bSelectedRows As Boolean
		''' <summary>
		''' Rows read from the query are held here until AfterFillRows has worked out their
		''' balances.
		''' </summary>
		Private AccRest_Rows As List(Of AnalyticsRemainsRow)

		''' <summary>
		''' AnalyticNumber 1 selects the first analytic, and any other value selects the second. A
		''' Nothing selection turns filtering off, but a non-Nothing empty list skips every row in
		''' AfterFillRows.
		''' </summary>
		Friend Sub New(BOS As BusinessObjectsServer, AnalyticNumber As Int16, Optional RemRepCurr As Boolean = False, Optional SelectedRows As List(Of ListOfSelectedSyntheticAccAndAnalyticAndCurrCode) = Nothing)
			MyBase.new(BOS)
			mAnalyticNumber = AnalyticNumber
			mRemRepCurr = RemRepCurr
			mSelectedRows = SelectedRows
			bSelectedRows = (mSelectedRows IsNot Nothing)
			LockMode = LockReplacmentMode.ReadUnCommitted
		End Sub

		Protected Overrides Function MakeSQLCommand() As SqlClient.SqlCommand
			Return InnerMakeUpdatedSQLCommand()
		End Function

		Private Function InnerMakeUpdatedSQLCommand(Optional Key As Object = Nothing) As SqlClient.SqlCommand
			Dim SelectPart As String = ""
			Dim FromPart As String = ""
			Dim WherePart As String = ""
			Dim GroupPart As String = ""

			Dim cmd As New SqlClient.SqlCommand
			With cmd
				.Connection = BOS.Connection()
				.CommandTimeout = BOS.ReportQueryTimeout

				' With ReportCurrTypes "1", fCUR is neither selected nor grouped, so currencies
				' fold into one row per account and analytic and the row's CurrCode stays "".
				If ReportCurrTypes = "1" Then
					SelectPart = " SELECT ACCREST.fACC, "
				Else
					SelectPart = " SELECT ACCREST.fACC, fCUR, "
				End If

				SelectPart &= "  SUM(fCURREM) AS CURREM, SUM(fREM) AS REM , CHARTOFACC.fTYPE, CHARTOFACC.fOFFBALANCE "

				' Only the chosen analytic's code and caption are selected, both aliased to the
				' same names so the reader code is shared.
				If mAnalyticNumber = 1 Then
					SelectPart &= ", isnull(ACCREST.fANALYTIC1,'') AS fANALYTICCODE "
					If ShowNames Then
						SelectPart &= ", isnull(ANALYTIC1.fCAPTION,'') AS fANALYTICCAPTION "
					End If
				Else
					SelectPart &= ", isnull(ACCREST.fANALYTIC2,'') AS fANALYTICCODE "
					If ShowNames Then
						SelectPart &= ", isnull(ANALYTIC2.fCAPTION,'') AS fANALYTICCAPTION "
					End If
				End If


				FromPart = " FROM ACCREST WITH(#Lock#) INNER JOIN CHARTOFACC WITH(#Lock#) " & _
						   "           ON (ACCREST.fACC = CHARTOFACC.fACC) "

				If mAnalyticNumber = 1 Then
					FromPart &= " LEFT JOIN ANALYTICGROUPS1 AS ANALYTIC1 WITH(#Lock#) " & _
						   "           ON (ANALYTIC1.fCODE = ACCREST.fANALYTIC1) "
				Else
					FromPart &= " LEFT JOIN ANALYTICGROUPS2 AS ANALYTIC2 WITH(#Lock#) " & _
						   "           ON (ANALYTIC2.fCODE = ACCREST.fANALYTIC2) "
				End If

				' A code found in the cache matches itself or, through its path, its descendants.
				' For an accumulative group with path "A!B", the parameter becomes "A!B!%".
				If Not String.IsNullOrWhiteSpace(AnalyticCode) Then
					If mAnalyticNumber = 1 Then
						Dim Analytic As AnalyticGroup1CacheRow = BOS.Cache.AnalyticGroup1.GetAnalyticGroup1ByCode(AnalyticCode.Trim(), True)
						If Analytic IsNot Nothing Then
							WherePart = " WHERE (ACCREST.fANALYTIC1 = @Analytic OR ANALYTIC1.fPATH LIKE @Analytic) "
							.Parameters.Add("@Analytic", SqlDbType.NVarChar, 106).Value = Analytic.Path.Trim & If(Analytic.Accumulative, "!%", "")
						Else
							WherePart = " WHERE ACCREST.fANALYTIC1 = @Analytic "
							.Parameters.Add("@Analytic", SqlDbType.NVarChar, 106).Value = AnalyticCode.Trim()
						End If
					Else
						Dim Analytic As AnalyticGroup2CacheRow = BOS.Cache.AnalyticGroup2.GetAnalyticGroup2ByCode(AnalyticCode.Trim(), True)
						If Analytic IsNot Nothing Then
							WherePart = " WHERE (ACCREST.fANALYTIC2 = @Analytic OR ANALYTIC2.fPATH LIKE @Analytic) "
							.Parameters.Add("@Analytic", SqlDbType.NVarChar, 106).Value = Analytic.Path.Trim & If(Analytic.Accumulative, "!%", "")
						Else
							WherePart = " WHERE ACCREST.fANALYTIC2 = @Analytic "
							.Parameters.Add("@Analytic", SqlDbType.NVarChar, 106).Value = AnalyticCode.Trim()
						End If
					End If
				Else
					' Without a code, rows whose chosen analytic is empty are left out.
					If mAnalyticNumber = 1 Then
						WherePart = " WHERE ACCREST.fANALYTIC1 <> '' "
					Else
						WherePart = " WHERE ACCREST.fANALYTIC2 <> '' "
					End If
				End If

				' An account missing from the cache adds no filter at all. A non-leaf account gets
				' "!%" appended, so its child accounts are matched by path.
				If Not String.IsNullOrWhiteSpace(SyntAcc) Then
					Dim Account As AccountsCacheRow = BOS.Cache.Accounts.GetAccountByCode(SyntAcc.Trim(), True)
					If Account IsNot Nothing Then
						WherePart &= " AND (ACCREST.fACC = @Acc OR CHARTOFACC.fPATH LIKE @Acc) "
						.Parameters.Add("@Acc", SqlDbType.NVarChar, 106).Value = Account.Path.Trim & If(Account.Leaf, "", "!%")
					End If
				End If

				If Not String.IsNullOrWhiteSpace(CurrCode) Then
					WherePart &= " AND ACCREST.fCUR = @Cur "
					' CurrCode is sent untrimmed as a three-character NChar.
					.Parameters.Add("@Cur", SqlDbType.NChar, 3).Value = CurrCode
				End If

				' "1" keeps only on-balance accounts, "2" keeps only off-balance accounts, and any
				' other value keeps both.
				Select Case SyntAccBalanceTypes
					Case "1"
						WherePart &= " AND CHARTOFACC.fOFFBALANCE = 0 "
					Case "2"
						WherePart &= " AND CHARTOFACC.fOFFBALANCE = 1 "
				End Select

				' The grouping must list every non-aggregate column in SelectPart, so the caption
				' is added only when ShowNames selected it.
				If ShowNames Then
					If mAnalyticNumber = 1 Then
						GroupPart = " GROUP BY ACCREST.fANALYTIC1, ANALYTIC1.fCAPTION "
					Else
						GroupPart = " GROUP BY ACCREST.fANALYTIC2, ANALYTIC2.fCAPTION "
					End If
				Else
					If mAnalyticNumber = 1 Then
						GroupPart = " GROUP BY ACCREST.fANALYTIC1 "
					Else
						GroupPart = " GROUP BY ACCREST.fANALYTIC2 "
					End If
				End If

				GroupPart &= " , ACCREST.fACC "

				If ReportCurrTypes <> "1" Then
					GroupPart &= " , ACCREST.fCUR "
				End If

				GroupPart &= ", CHARTOFACC.fOFFBALANCE, CHARTOFACC.fTYPE"

				.CommandText = SelectPart & FromPart & WherePart & GroupPart

				' SQL Server accepts the select alias fANALYTICCODE in ORDER BY.
				.CommandText &= " ORDER BY ACCREST.fACC, fANALYTICCODE "
			End With

			Return cmd
		End Function

		Protected Overrides Sub BeforeFillRows(ByVal reader As SqlClient.SqlDataReader)

			With reader
				fAnalyticCodeOrdinal = .GetOrdinal("fANALYTICCODE")
				' The caption and currency ordinals are looked up only when those columns exist.
				' The same conditions guard their reads in ProcessDataReaderRow.
				If ShowNames Then fAnalyticCaptionOrdinal = .GetOrdinal("fANALYTICCAPTION")
				fAccOrdinal = .GetOrdinal("fACC")
				fAccTypeOrdinal = .GetOrdinal("fTYPE")
				If ReportCurrTypes <> "1" Then
					fCurrCodeOrdinal = .GetOrdinal("fCUR")
				End If
				fCurrRemOrdinal = .GetOrdinal("CURREM")
				fNCCRemOrdinal = .GetOrdinal("REM")
				fOffBalanceOrdinal = .GetOrdinal("fOFFBALANCE")
			End With
			' The buffer is recreated for each fill, so rows from an earlier run are discarded.
			AccRest_Rows = New List(Of AnalyticsRemainsRow)
		End Sub

		Protected Overrides Sub ProcessDataReaderRow(ByVal reader As SqlClient.SqlDataReader)
			Dim DataRow As AnalyticsRemainsRow
			DataRow = New AnalyticsRemainsRow

			With DataRow
				.SyntAcc = reader.GetString(fAccOrdinal)
				.AccType = reader.GetString(fAccTypeOrdinal)
				.OffBalance = reader.GetBoolean(fOffBalanceOrdinal)

				.AnalyticCode = reader.GetString(fAnalyticCodeOrdinal)
				If ShowNames Then .AnalyticCaption = reader.GetString(fAnalyticCaptionOrdinal)

				If ReportCurrTypes <> "1" Then
					.CurrCode = reader.GetString(fCurrCodeOrdinal)
				End If
			End With
			AccRest_Rows.Add(DataRow)
		End Sub

		''' <summary>
		''' Amounts come from GetRemByPartAndAnalytics, not from the SQL sums, and only rows that
		''' pass both filters reach AddRow.
		''' </summary>
		Protected Overrides Sub AfterFillRows(ByVal callback As QuataVik.Core.RowProcessedCallback)
			Dim Skip As Boolean
			Dim CurRem, NccRem As Decimal
			NccRem = 0
			CurRem = 0
			For Each AccRestRow As AnalyticsRemainsRow In AccRest_Rows
				Skip = False

				' A row is kept when any selected entry matches it. If the row has a currency and
				' RemRepCurr is set, both account and currency must match after trimming.
				' Otherwise the account alone is compared.
				If bSelectedRows Then
					Skip = True
					For Each SelectedRow As ListOfSelectedSyntheticAccAndAnalyticAndCurrCode In mSelectedRows
						If Not String.IsNullOrWhiteSpace(AccRestRow.CurrCode) AndAlso mRemRepCurr Then
							If SelectedRow.AccCode.Trim <> AccRestRow.SyntAcc.Trim OrElse SelectedRow.CurrCode.Trim <> AccRestRow.CurrCode.Trim Then Continue For
							Skip = False
							Exit For
						Else
							If SelectedRow.AccCode.Trim = AccRestRow.SyntAcc.Trim Then
								Skip = False
								Exit For
							End If
						End If
					Next
				End If

				If Not Skip Then
					' The analytic code goes in the slot for the chosen dimension and the other
					' slot gets "". The results arrive in CurRem and NccRem.
					If mAnalyticNumber = 1 Then
						BOS.CS.GetRemByPartAndAnalytics(AccRestRow.SyntAcc, -1, AccRestRow.AnalyticCode, "", AccRestRow.CurrCode, AsOfDate, CurRem, NccRem)
					Else
						BOS.CS.GetRemByPartAndAnalytics(AccRestRow.SyntAcc, -1, "", AccRestRow.AnalyticCode, AccRestRow.CurrCode, AsOfDate, CurRem, NccRem)
					End If

					' When ShowNullRows is False, a row with both the currency and the
					' national-currency balance at zero is dropped.
					Skip = (Not ShowNullRows) AndAlso CurRem = 0 AndAlso NccRem = 0
					If Not Skip Then
						Dim RemDb As Decimal
						Dim RemCr As Decimal
						' SplitRem turns each signed balance into debit and credit parts according
						' to AccType. RemDb and RemCr are reused, so each pair is copied to the
						' row before the next split.
						BOS.CS.SplitRem(CurRem, RemDb, RemCr, AccRestRow.AccType)
						AccRestRow.RemDbCurr = RemDb
						AccRestRow.RemCrCurr = RemCr
						BOS.CS.SplitRem(NccRem, RemDb, RemCr, AccRestRow.AccType)
						AccRestRow.RemDbNCC = RemDb
						AccRestRow.RemCrNCC = RemCr
						AddRow(AccRestRow)
					End If
				End If
			Next
		End Sub
	End Class

	''' <summary>
	''' Rows carry the account, the analytic and currency keys, and the balances split into debit
	''' and credit, in currency and in national currency.
	''' </summary>
	Public Class AnalyticsRemainsRow
		Public Property AnalyticCode As String = ""
		Public Property AnalyticCaption As String = ""
		Public Property SyntAcc As String = ""
		Public Property AccCaption As String = ""
		Public Property CurrCode As String = ""
		Public Property Ident As Boolean
		Public Property Analytic1 As Boolean
		Public Property Analytic2 As Boolean
		Public Property AccType As String = ""
		Public Property OffBalance As Boolean
		Public Property RemDbCurr As Decimal
		Public Property RemCrCurr As Decimal
		Public Property RemCrNCC As Decimal
		Public Property RemDbNCC As Decimal
	End Class
End Namespace
