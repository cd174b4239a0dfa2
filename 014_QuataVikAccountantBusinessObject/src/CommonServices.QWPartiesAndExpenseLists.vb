' Reads party rows for materials through the shared myBOS connection from two sets of tables: the
' QW set (QWHI, QWPARTIES) and the MT set (MTHI, PARTIES), each joined to DOCUMENTS by party base.
' GetQWParties nets the QW history into the parties that still hold a positive quantity for one
' department, employee and material, derives a unit cost, and orders them by the chosen expense
' method. The Restore methods rebuild the credit lines of a saved document from its history rows.
' Where no document date is found, a second query against the party table supplies it.
' GetPartyDocDescription builds the Comment text used by these lists.
Imports System.Data.SqlClient
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.Engines

Partial Public Class CommonServices
	Inherits QuataVik.Core.CommonServicesBase

	''' <summary>
	''' Returns an empty list when the material code does not resolve; otherwise one PartyRow per
	''' party with a positive net quantity up to the cutoff date, sorted by ExpMethod.
	''' </summary>
	Public Function GetQWParties(ByVal FADep As String, ByVal EmplCode As String, ByVal MTCode As String, _
															Optional ByVal ExpMethod As String = "1", Optional ByVal DocDate As Date = Nothing) As List(Of MTEngine.PartyRow)
		GetQWParties = New List(Of MTEngine.PartyRow)

		Dim MTID As Integer
		Dim Party As MTEngine.PartyRow
		Dim MTMaterial As Material = Nothing

		' GetMaterialIDFromMaterialCode fills MTMaterial by reference, and a Nothing material is
		' the only signal of an unknown code here.
		MTID = GetMaterialIDFromMaterialCode(myBOS, MTCode, MTMaterial)
		If MTMaterial Is Nothing Then Exit Function

		Using MyCommand As New SqlCommand
			With MyCommand
				.Connection = myBOS.Connection
				.CommandTimeout = myBOS.ReportQueryTimeout
				' Rows with fDBCR = 0 count negative and all others positive, so QTY and SUMM are
				' the party's remaining balance rather than its receipts.
				.CommandText = " SELECT P.fDATE AS INCOMEDATE, P.fCOSTVAT, IsNull(D.fORDERNUM, 0) AS fORDERNUM " _
								 + ", HI.fPARTYBASE, HI.fPARTYROW " _
								 + ", SUM(HI.fQTY         * (CASE HI.fDBCR WHEN 0 then -1 ELSE 1 END)) AS QTY " _
								 + ", SUM(HI.fCOSTSUMM    * (CASE HI.fDBCR WHEN 0 then -1 ELSE 1 END)) AS SUMM "
				.CommandText += ", IsNull(D.fDOCNUM, '') AS fDOCNUM, IsNull(D.fDOCTYPE, 0) AS fDOCTYPE " _
								+ " FROM QWHI AS HI WITH(#Lock#) "
				' Grouping by party base and row gives one result per party, and the HAVING clause
				' drops parties whose balance is zero or negative, so Qty is never zero when the
				' cost is divided below.
				.CommandText += "        INNER JOIN QWPARTIES AS P WITH(#Lock#) " _
								+ "                ON (HI.fPARTYBASE = P.fPARTYBASE AND HI.fPARTYROW = P.fPARTYROW) " _
								+ "   LEFT OUTER JOIN DOCUMENTS AS D WITH(#Lock#) " _
								+ "                ON (D.fISN = P.fPARTYBASE) " _
								+ " WHERE HI.fFADEPARTMENT = @FADep AND HI.fEMPLID = @EmplID " _
								+ "   AND HI.fMTID = @MTID AND HI.fDATE <= @Date " _
								+ " GROUP BY P.fDATE, P.fCOSTVAT, HI.fPARTYBASE, HI.fPARTYROW, D.fORDERNUM " _
								+ "        , D.fDOCNUM, D.fDOCTYPE " _
								+ " HAVING SUM(HI.fQTY * (CASE HI.fDBCR WHEN 0 then -1 ELSE 1 END)) > 0 "

				' READUNCOMMITTED lets the query read without waiting on other transactions'
				' locks, at the price of possibly seeing rows that are later rolled back.
				.CommandText = Replace(.CommandText, "#Lock#", "READUNCOMMITTED")

				.Parameters.Add("@FADep", SqlDbType.NChar, 3).Value = FADep
				' The employee code is turned into its integer ID here because QWHI stores
				' fEMPLID, not the code.
				.Parameters.Add("@EmplID", SqlDbType.Int).Value = GetEmployeeIDFromEmployeeCode(myBOS, EmplCode, Nothing)
				.Parameters.Add("@MTID", SqlDbType.Int).Value = MTID
				' An omitted DocDate, Nothing, is the year 1, which SmallDateTime cannot hold,
				' since that type only covers 1900 to 2079, so it takes today's lots. Dates are
				' also rounded to the minute.
				.Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = If(DocDate = Nothing, Today, DocDate)

				Using MyReader As SqlDataReader = .ExecuteReader
					With MyReader
						Dim iBase As Integer = .GetOrdinal("fPARTYBASE")
						Dim iRow As Integer = .GetOrdinal("fPARTYROW")
						Dim iQty As Integer = .GetOrdinal("QTY")
						Dim iSumm As Integer = .GetOrdinal("SUMM")
          Dim iCostVAT As Integer = .GetOrdinal("fCOSTVAT")
          Dim iOrderNum As Integer = .GetOrdinal("fORDERNUM")
						Dim iDocDate As Integer = .GetOrdinal("INCOMEDATE")
          Dim iDocNum As Integer = .GetOrdinal("fDOCNUM")
          Dim iDocType As Integer = .GetOrdinal("fDOCTYPE")

          Do While .Read()
            Party = New MTEngine.PartyRow()

            Party.IncomeDate = .GetDateTime(iDocDate)
            Party.Base = .GetGuid(iBase)
            Party.Row = .GetInt32(iRow)
            Party.Qty = .GetDecimal(iQty)
            Party.Summa = .GetDecimal(iSumm)
            ' Unit cost is the balance sum over the balance quantity, e.g. debits of 10 units for
            ' 50 and a credit of 4 units for 20 give Qty 6, Summa 30, Cost 5.0000.
            Party.Cost = (Party.Summa / Party.Qty).RoundAs(4)
            Party.OrderNum = .GetInt32(iOrderNum)
            ' When no document matches, the IsNull defaults give type 0 and an empty number.
            Party.Comment = GetPartyDocDescription(CType(.GetByte(iDocType), DocumentType), .GetString(iDocNum))

            GetQWParties.Add(Party)
          Loop
					End With
				End Using
			End With
		End Using


    ' A single row or an empty list is returned unsorted, as order cannot matter.
    If GetQWParties.Count > 1 Then
      Dim List As New List(Of MTEngine.PartyRow)
      ' Methods "2" and "4" take the newest income date first, with OrderNum and then Row breaking
      ' ties between parties received on the same date.
      If ExpMethod = "2" OrElse ExpMethod = "4" Then
        List.AddRange(From ListRow In GetQWParties
                     Order By ListRow.IncomeDate Descending, ListRow.OrderNum, ListRow.Row)
      ElseIf ExpMethod = "5" Then
        ' Method "5" orders by SyntAcc and then OrderNum, leaving the income date out of the
        ' ordering.
        List.AddRange(From ListRow In GetQWParties
                     Order By ListRow.SyntAcc, ListRow.OrderNum)
      Else
        ' Any other method value, including the default "1", takes the oldest income date first.
        List.AddRange(From ListRow In GetQWParties
                     Order By ListRow.IncomeDate, ListRow.OrderNum, ListRow.Row)
      End If
      ' The sorted copy replaces the function's return value.
      GetQWParties = List
    End If
  End Function

  ''' <summary>
  ''' Reads the stored cost, VAT-inclusive cost and VAT flag of one party from PARTIES into the
  ''' ByRef arguments, returning False and zeroing them when no row matches.
  ''' </summary>
  Public Function GetMTCostFromParties(ByVal PartyBase As Guid, ByVal PartyRow As Integer, _
                                        ByRef Cost As Decimal, ByRef CostVAT As Decimal, ByRef VAT As Boolean) As Boolean
    Using MyCommand As New SqlCommand()
      MyCommand.Connection = myBOS.Connection
      MyCommand.CommandTimeout = myBOS.ReportQueryTimeout
      MyCommand.CommandText = " SELECT fCOST, fCOSTVAT, fVAT " _
                             + " FROM PARTIES " _
                             + " WHERE fPARTYBASE = @PartyBase AND fPARTYROW = @PartyRow "
      With MyCommand
        .Parameters.Add("@PartyBase", SqlDbType.UniqueIdentifier).Value = PartyBase
        .Parameters.Add("@PartyRow", SqlDbType.Int).Value = PartyRow
        Using reader As SqlDataReader = .ExecuteReader()
          With reader
            ' Only the first matching row is read, so the result rests on fPARTYBASE plus
            ' fPARTYROW identifying a single row.
            If .Read() Then
              Cost = .GetDecimal(.GetOrdinal("fCOST"))
              CostVAT = .GetDecimal(.GetOrdinal("fCOSTVAT"))
              VAT = .GetBoolean(.GetOrdinal("fVAT"))
              Return True
            Else
              ' The outputs are reset on a miss so callers never keep values from an earlier call.
              Cost = 0D
              CostVAT = 0D
              VAT = False
              Return False
            End If
          End With
        End Using
      End With
    End Using
  End Function

	Public Function GetPartyDocDescription(ByVal DocType As DocumentType, ByVal DocNum As String) As String
		' DecodeDocType is called twice with the same arguments; an "Unknown" result yields an
		' empty description, otherwise e.g. a number " 12 " becomes the decoded type, two spaces,
		' "N 12".
		If Not DecodeDocType(DocType, False) = "Unknown" Then
			Return DecodeDocType(DocType, False) & "  N " & DocNum.Trim
		Else
			Return ""
		End If
	End Function

	''' <summary>
	''' Rebuilds the credit (fDBCR = 0) lines of the MT document ISN as PartyRows carrying expense
	''' quantity, sum, unit cost, grid row, account and the source document's date.
	''' </summary>
	Public Function RestoreMTExpDocSpecList(ByVal ISN As Guid) As List(Of MTEngine.PartyRow)
		RestoreMTExpDocSpecList = New List(Of MTEngine.PartyRow)

		Dim Party As MTEngine.PartyRow

		Dim iGridRow As Integer
		Dim iBase As Integer, iRow As Integer
		Dim iQty As Integer, iSumm As Integer, iAcc As Integer
		Dim iDocDate As Integer
		Dim iDocNum As Integer, iDocType As Integer

		Dim PartyList As New List(Of MTEngine.PartyRow)
    Dim strPartyBaseList As String = ""

		Using MyCommand As New SqlCommand
			With MyCommand
				.Connection = myBOS.Connection
				.CommandTimeout = myBOS.ReportQueryTimeout
				' The LEFT JOIN keeps history rows whose party base has no DOCUMENTS entry; for
				' those fDATE comes back NULL and is filled later from PARTIES.
				.CommandText = " SELECT   H.fPARTYBASE, H.fPARTYROW, H.fQTY, H.fCOSTSUMM, H.fACC, H.fROWID " _
											 + ", D.fDATE, IsNull(D.fDOCNUM, '') AS fDOCNUM, IsNull(D.fDOCTYPE, 0) AS fDOCTYPE " _
											 + " FROM MTHI AS H " _
											 + "   LEFT OUTER JOIN DOCUMENTS AS D " _
											 + "                ON (H.fPARTYBASE = D.fISN) " _
											 + " WHERE H.fBASE = @ISN AND H.fDBCR = 0 "
				.Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN

				Using MyReader As SqlDataReader = .ExecuteReader
					With MyReader
						iGridRow = .GetOrdinal("fROWID")
						iBase = .GetOrdinal("fPARTYBASE")
						iRow = .GetOrdinal("fPARTYROW")
						iQty = .GetOrdinal("fQTY")
						iSumm = .GetOrdinal("fCOSTSUMM")
						iAcc = .GetOrdinal("fACC")
						iDocDate = .GetOrdinal("fDATE")
						iDocNum = .GetOrdinal("fDOCNUM")
						iDocType = .GetOrdinal("fDOCTYPE")

						Do While .Read
							Party = New MTEngine.PartyRow()

							Party.Base = .GetGuid(iBase)
							Party.Row = .GetInt32(iRow)
            Party.ExpQty = .GetDecimal(iQty)
            Party.ExpSumma = .GetDecimal(iSumm)
            ' Unit cost is the line's sum over its quantity rounded to four places, so a line with
            ' zero quantity would make the decimal division throw.
            Party.Cost = (Party.ExpSumma / Party.ExpQty).RoundAs(4)
							Party.GridRow = .GetInt32(iGridRow)
							Party.Comment = GetPartyDocDescription(CType(.GetByte(iDocType), DocumentType), .GetString(iDocNum))
							Party.SyntAcc = .GetString(iAcc)
							If Not .IsDBNull(iDocDate) Then
								Party.IncomeDate = .GetDateTime(iDocDate)
							Else
								' Each undated party base is appended with a trailing comma,
								' building a comma-separated list for the follow-up query; a base
								' can appear more than once if several lines share it.
								strPartyBaseList = strPartyBaseList & Party.Base.ToString & ","
							End If

							RestoreMTExpDocSpecList.Add(Party)
						Loop
					End With
				End Using
			End With
		End Using

		' The second query runs only when at least one line lacked a document date.
		If Not String.IsNullOrWhiteSpace(strPartyBaseList) Then
			Using MyCommand As New SqlCommand
				With MyCommand
					.Connection = myBOS.Connection
					.CommandTimeout = myBOS.ReportQueryTimeout
					' Substring strips the final comma before the list is passed to
					' CreateListCondition as the filter on fPARTYBASE.
					.CommandText = " SELECT fPARTYBASE, fDATE FROM PARTIES WHERE " _
												 + StringExtension.CreateListCondition("+ " & strPartyBaseList.Substring(0, strPartyBaseList.Length - 1), "fPARTYBASE", ",", False)

					Using MyReader As SqlDataReader = .ExecuteReader
						With MyReader
							iBase = .GetOrdinal("fPARTYBASE")
							iDocDate = .GetOrdinal("fDATE")

							Do While .Read
								Party = New MTEngine.PartyRow()

								Party.Base = .GetGuid(iBase)
								Party.IncomeDate = .GetDateTime(iDocDate)
								PartyList.Add(Party)
							Loop

							' Every line is checked, dated or not, and Find returns the first
							' entry the predicate built from the line's Base accepts, so a line
							' whose base is absent from PARTIES keeps its existing IncomeDate.
							For Each Row As MTEngine.PartyRow In RestoreMTExpDocSpecList
								Dim Finder As New MTRowFindPredicate(Row.Base)
								Party = PartyList.Find(AddressOf Finder.FindPartyBase)
								If Not Party Is Nothing Then
									Row.IncomeDate = Party.IncomeDate
								End If
							Next
						End With
					End Using
				End With
			End Using
		End If
	End Function

  ''' <summary>
  ''' Returns the credit lines of document ISN for a single material as MTExpDocSpecListRow values,
  ''' carrying VAT-inclusive cost and a part ID but no computed unit cost.
  ''' </summary>
  Public Function RestoreMTExpDocSpecListForOneMT(ByVal ISN As Guid, ByVal MTID As Integer) As List(Of MTExpDocSpecListRow)
    Dim Row As MTExpDocSpecListRow
    RestoreMTExpDocSpecListForOneMT = New List(Of MTExpDocSpecListRow)

    Dim iPartyBase As Integer
    Dim iPartyRow As Integer
    Dim iQty As Integer
    Dim iCostSumm As Integer
    Dim iCostVATSumm As Integer
    Dim iAcc As Integer
    Dim iPartID As Integer

    Using MyCommand As New SqlCommand()
      With MyCommand
        .Connection = myBOS.Connection
        .CommandTimeout = myBOS.ReportQueryTimeout
        ' IsNull maps a missing DOCUMENTS match to a part ID of -1 so GetInt32 can read the column
        ' without a NULL check.
        .CommandText = " SELECT H.fPARTYBASE, H.fPARTYROW, IsNull(D.fPARTID, -1) AS fPARTID " _
                     + ", H.fQTY, H.fCOSTSUMM, H.fCOSTVATSUMM, H.fACC " _
                     + " FROM MTHI AS H " _
                     + " LEFT OUTER JOIN DOCUMENTS AS D " _
                     + "         ON (H.fPARTYBASE = D.fISN) " _
                     + " WHERE H.fMTID = @MTID AND H.fBASE = @ISN AND H.fDBCR = 0 "
        With .Parameters
          .Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
          .Add("@MTID", SqlDbType.Int).Value = MTID
        End With

        Using reader As SqlDataReader = .ExecuteReader
          With reader

            iPartyBase = .GetOrdinal("fPARTYBASE")
            iPartyRow = .GetOrdinal("fPARTYROW")
            iQty = .GetOrdinal("fQTY")
            iCostSumm = .GetOrdinal("fCOSTSUMM")
            iCostVATSumm = .GetOrdinal("fCOSTVATSUMM")
            iAcc = .GetOrdinal("fACC")
            iPartID = .GetOrdinal("fPARTID")

            Do While .Read()
              Row = New MTExpDocSpecListRow()

              Row.PartyBase = .GetGuid(iPartyBase)
              Row.PartyRow = .GetInt32(iPartyRow)
              Row.Qty = .GetDecimal(iQty)
              Row.CostSumm = .GetDecimal(iCostSumm)
              Row.CostVATSumm = .GetDecimal(iCostVATSumm)
              Row.SyntAcc = .GetString(iAcc)
              Row.PartID = .GetInt32(iPartID)

              RestoreMTExpDocSpecListForOneMT.Add(Row)
            Loop
          End With
        End Using
      End With
    End Using
  End Function

  ''' <summary>
  ''' QW counterpart of RestoreMTExpDocSpecList: reads the credit lines of document ISN from QWHI
  ''' and fills missing income dates from QWPARTIES, without an account column.
  ''' </summary>
  Public Function RestoreQWExpDocSpecList(ByVal ISN As Guid) As List(Of MTEngine.PartyRow)
    RestoreQWExpDocSpecList = New List(Of MTEngine.PartyRow)

    Dim Party As MTEngine.PartyRow

    Dim iGridRow As Integer
    Dim iBase As Integer, iRow As Integer
    Dim iQty As Integer, iSumm As Integer
    Dim iDocDate As Integer
    Dim iDocNum As Integer, iDocType As Integer

    Dim PartyList As New List(Of MTEngine.PartyRow)
    Dim strPartyBaseList As String = ""

    Using MyCommand As New SqlCommand
      With MyCommand
        .Connection = myBOS.Connection
        .CommandTimeout = myBOS.ReportQueryTimeout
        .CommandText = " SELECT   H.fPARTYBASE, H.fPARTYROW, H.fQTY, H.fCOSTSUMM, H.fROWID " _
                     + ", D.fDATE, IsNull(D.fDOCNUM, '') AS fDOCNUM, IsNull(D.fDOCTYPE, 0) AS fDOCTYPE " _
                     + " FROM QWHI AS H " _
                     + "   LEFT OUTER JOIN DOCUMENTS AS D " _
                     + "                ON (H.fPARTYBASE = D.fISN) " _
                     + " WHERE H.fBASE = @ISN AND H.fDBCR = 0 "
        .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN

        Using MyReader As SqlDataReader = .ExecuteReader
          With MyReader
            iGridRow = .GetOrdinal("fROWID")
            iBase = .GetOrdinal("fPARTYBASE")
            iRow = .GetOrdinal("fPARTYROW")
            iQty = .GetOrdinal("fQTY")
            iSumm = .GetOrdinal("fCOSTSUMM")
            iDocDate = .GetOrdinal("fDATE")
            iDocNum = .GetOrdinal("fDOCNUM")
            iDocType = .GetOrdinal("fDOCTYPE")

            Do While .Read
              Party = New MTEngine.PartyRow()

              Party.Base = .GetGuid(iBase)
              Party.Row = .GetInt32(iRow)
              Party.ExpQty = .GetDecimal(iQty)
              Party.ExpSumma = .GetDecimal(iSumm)
              ' As in the MT version, cost is ExpSumma divided by ExpQty rounded to four places,
              ' which requires a non-zero quantity.
              Party.Cost = (Party.ExpSumma / Party.ExpQty).RoundAs(4)
              Party.GridRow = .GetInt32(iGridRow)
              Party.Comment = GetPartyDocDescription(CType(.GetByte(iDocType), DocumentType), .GetString(iDocNum))
              ' Lines without a matching document keep the default IncomeDate and queue their base
              ' for the QWPARTIES lookup.
              If Not .IsDBNull(iDocDate) Then
                Party.IncomeDate = .GetDateTime(iDocDate)
              Else
                strPartyBaseList = strPartyBaseList & Party.Base.ToString & ","
              End If

              RestoreQWExpDocSpecList.Add(Party)
            Loop
          End With
        End Using
      End With
    End Using

    If Not String.IsNullOrWhiteSpace(strPartyBaseList) Then
      Using MyCommand As New SqlCommand
        With MyCommand
          .Connection = myBOS.Connection
          .CommandTimeout = myBOS.ReportQueryTimeout
          ' The date source is QWPARTIES here, not PARTIES, matching the QW history table read
          ' above.
          .CommandText = " SELECT fPARTYBASE, fDATE " _
                       + " FROM QWPARTIES " _
                       + " WHERE " _
                       + StringExtension.CreateListCondition("+ " & strPartyBaseList.Substring(0, strPartyBaseList.Length - 1), "fPARTYBASE", ",", False)

          Using MyReader As SqlDataReader = .ExecuteReader
            With MyReader
              iBase = .GetOrdinal("fPARTYBASE")
              iDocDate = .GetOrdinal("fDATE")

              Do While .Read
                Party = New MTEngine.PartyRow()

                Party.Base = .GetGuid(iBase)
                Party.IncomeDate = .GetDateTime(iDocDate)
                PartyList.Add(Party)
              Loop

              ' The first QWPARTIES entry the predicate accepts supplies the date, and lines whose
              ' base was not returned are left unchanged.
              For Each Row As MTEngine.PartyRow In RestoreQWExpDocSpecList
                Dim Finder As New MTRowFindPredicate(Row.Base)
                Party = PartyList.Find(AddressOf Finder.FindPartyBase)
                If Not Party Is Nothing Then
                  Row.IncomeDate = Party.IncomeDate
                End If
              Next
            End With
          End Using
        End With
      End Using
    End If
  End Function

End Class
