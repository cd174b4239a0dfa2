' Looks up database data behind received-service journals, material cost and sale sums, and wage
' entries (WENTRIES), and checks whether employees already have wage entries before new ones are
' created. Every method builds its own SqlCommand on the business-object session's connection and
' binds values as typed parameters. The exceptions are the optional OP fragments in the two
' wage-entry loaders, which are concatenated into the SQL text. Wage checks default their date to
' WGCalcDate, the first day of the configured calculation month. The employee-code overloads
' resolve the code to an ID first and then delegate to the ID-based version.
Imports System.Data.SqlClient
Imports System.Text
Imports QuataVik.Core
Imports QuataVik.Core.ServerTypes
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Accountant.BusinessObjects.Common.CommonConst
Imports QuataVik.Accountant.BusinessObjects.Engines.DiagramEngine
Imports QuataVik.Accountant.BusinessObjects.Engines.WGEngine
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Enums
Imports QuataVik.Core.DocumentStates

Partial Public Class CommonServices
    Inherits QuataVik.Core.CommonServicesBase


    ''' <summary>
    ''' Runs the stored procedure asp_getMTCostSaleSumByStoragePartner and reads only its first row
    ''' into the ByRef result. NCCSumm takes COSTSUMM alone; NCCVATSumm adds COSTVATSUMM to it. For
    ''' example, a COSTSUMM of 100 and a COSTVATSUMM of 20 give 120. If the procedure returns no
    ''' row, or SummaType is any other value, the caller's variable keeps whatever it held before
    ''' the call.
    ''' </summary>
    Private Sub GetMTCostSaleSumByStoragePartnerInner(ByVal SummaType As SummaTypes, ByVal MTID As Integer, ByVal StartDate As Date, ByVal EndDate As Date, ByVal Storage As String, ByVal PartID As Integer, Optional ByRef MTTurnSaleSumByPartner As Decimal = 0)
        Using cmr = New SqlCommand
            cmr.Connection = myBOS.Connection
            cmr.CommandTimeout = myBOS.ReportQueryTimeout
            cmr.CommandType = CommandType.StoredProcedure
            cmr.CommandText = "asp_getMTCostSaleSumByStoragePartner"
            With cmr
                .Parameters.Add("@MTID", SqlDbType.Int).Value = MTID
                .Parameters.Add("@StartDate", SqlDbType.SmallDateTime).Value = StartDate
                .Parameters.Add("@EndDate", SqlDbType.SmallDateTime).Value = EndDate
                ' Storage is bound as a fixed three-character NChar, so longer codes are cut by
                ' the parameter size and shorter ones are padded.
                .Parameters.Add("@Storage", SqlDbType.NChar, 3).Value = Storage
                .Parameters.Add("@PartID", SqlDbType.Int).Value = PartID
            End With
            Using dr = cmr.ExecuteReader()
                With dr
                    If .Read Then
                        Select Case SummaType
                            Case SummaTypes.NCCSumm
                                MTTurnSaleSumByPartner = .GetDecimal(.GetOrdinal("COSTSUMM"))
                            Case SummaTypes.NCCVATSumm
                                MTTurnSaleSumByPartner = .GetDecimal(.GetOrdinal("COSTVATSUMM")) + .GetDecimal(.GetOrdinal("COSTSUMM"))
                        End Select
                    End If
                End With
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Builds, but does not execute, a command that lists the lines of received-service documents,
    ''' or of material-income documents when isMTIncome is True, together with document and partner
    ''' columns. The caller owns the returned command and must execute and dispose of it. Each
    ''' optional filter appends an AND clause to the WHERE text and adds its own parameter. Because
    ''' of that, the filters can be applied in any combination.
    ''' </summary>
    Friend Function CreateRSForReceivedServicesJournal(ByVal dateBegin As Date, ByVal dateEnd As Date,
    ByVal partnerID As Integer, ByVal serviceID As Integer, ByVal key As Object, ByVal docState As String, Optional ByVal isMTIncome As Boolean = False) As SqlCommand

        Dim cmServices = New SqlCommand

        With cmServices
            .Connection = BOS.Connection
            .CommandTimeout = BOS.ReportQueryTimeout
            ' Both branches alias their columns to the same names (fITEMCODE, fITEMCAPTION,
            ' fPRICEVAT, EXTBODY), so readers of the result do not need to know which list table
            ' was queried. Partners are left-joined and null-coalesced to empty strings, so
            ' documents without a partner still appear.
            .CommandText = "SELECT " & _
                           "D.fISN, " & _
                           "D.fDATE, " & _
                           "D.fDOCNUM, " & _
                           "D.fCUR, " & _
                           "D.fCOMMENT, " & _
                           "D.fDOCSTATE, " & _
                           "D.fVATTYPE " & _
                           ", IsNull(P.fPARTCODE, '') AS fPARTCODE, " & _
                           "IsNull(P.fCAPTION, '') AS fPARTCAPTION " & _
                           ", IsNull(P.fTAXCODE, '') AS fTAXCODE " & _
                           If(isMTIncome, _
                               ", M.fMTCODE AS fITEMCODE, M.fCAPTION AS fITEMCAPTION, M.fUNIT, M.fBODY AS EXTBODY ", _
                               ", S.fSERVCODE AS fITEMCODE, L.fSERVNAME AS fITEMCAPTION, S.fUNIT, S.fBODY AS EXTBODY " _
                               ) & _
                           ", L.fQUANTITY, " & _
                           If(isMTIncome, _
                               "L.fCOSTVAT AS fPRICEVAT", _
                               "L.fPRICEVAT" _
                               ) & _
                           ", L.fSUMMA, " & _
                           "L.fVAT, " & _
                           "L.fACC " & _
                           "FROM DOCUMENTS AS D INNER JOIN " & _
                           If(isMTIncome, _
                            "MTINCOMELIST", _
                            "RECEIVEDSERVICELIST" _
                            ) & _
                            " AS L   ON (D.fISN = L.fISN) " & _
                            If(isMTIncome, _
                                " INNER JOIN MATERIALS AS M   ON (L.fMTID = M.fMTID) ", _
                                "INNER JOIN SERVICES AS S   ON (L.fSERVID = S.fSERVID) " _
                           ) & _
                           "LEFT OUTER JOIN " & _
                           "PARTNERS AS P   ON (P.fPARTID = D.fPARTID) " & _
                           "WHERE D.fDATE BETWEEN @DateBegin AND @DateEnd "
            .Parameters.Add("@DateBegin", SqlDbType.SmallDateTime).Value = dateBegin
            .Parameters.Add("@DateEnd", SqlDbType.SmallDateTime).Value = dateEnd

            ' A non-Nothing key narrows the result to one document and must hold a Guid; any other
            ' type makes the CType conversion throw.
            If key IsNot Nothing Then

                .CommandText &= " AND D.fISN = @ISN "
                .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = CType(key, Guid)

            End If

            ' A value of -1 for partnerID or serviceID means no filter on that column.
            If partnerID <> -1 Then

                .CommandText &= " AND D.fPARTID = @PartID "
                .Parameters.Add("@PartID", SqlDbType.Int).Value = partnerID

            End If

            If serviceID <> -1 Then
                ' In material mode, the serviceID argument is compared against the material ID
                ' instead of the service ID.
                If isMTIncome Then
                    .CommandText &= " AND M.fMTID = @ServID "
                Else
                    .CommandText &= " AND L.fSERVID = @ServID "
                End If
                .Parameters.Add("@ServID", SqlDbType.Int).Value = serviceID
            End If

            ' The selector value "3" is not used as a state directly: it is translated to the
            ' stored state 99.
            If docState = "3" Then

                .CommandText &= " AND D.fDOCSTATE = @DocState "
                .Parameters.Add("@DocState", SqlDbType.TinyInt).Value = CByte(99)

            ElseIf Not String.IsNullOrWhiteSpace(docState) Then
                ' The combined draft-or-processed selector expands into a literal IN (1,2) list
                ' and adds no parameter. Any other non-blank text is converted with CByte, so it
                ' must be a number from 0 to 255 or the conversion throws.
                If docState = CStr(DocumentStates.DraftOrProcessedState) Then
                    .CommandText &= " AND D.fDOCSTATE IN (" & _
                    "1" & "," & _
                    "2" & ")"
                Else
                    .CommandText &= " AND D.fDOCSTATE = @DocState "
                    .Parameters.Add("@DocState", SqlDbType.TinyInt).Value = CByte(docState)
                End If
            End If

            ' Ordering by date and then document number is added only when listing many documents.
            ' A single-document query built with a key has no ORDER BY. The preceding fragments
            ' end in a space, so this text can follow them directly.
            If key Is Nothing Then

                .CommandText &= "ORDER BY D.fDATE, D.fDOCNUM"

            End If

        End With

        Return cmServices

    End Function

    ''' <summary>
    ''' Sums the line amounts of received-service documents dated within the range, for the service
    ''' with the given code. ISNULL turns an empty match into 0, so CDec never receives DBNull, and
    ''' an unknown code simply returns 0.
    ''' </summary>
    Public Function GetReceivedServSumByCode(ByVal servCode As String, ByVal dateFirst As Date, ByVal dateLast As Date) As Decimal

        Dim SQLCommand As New SqlClient.SqlCommand

        With SQLCommand
            .Connection = BOS.Connection
            .CommandTimeout = BOS.ReportQueryTimeout
            .CommandText = " SELECT ISNULL(SUM(L.fSUMMA), 0) " & vbNewLine & _
                           " FROM SERVICES AS S " & vbNewLine & _
                           " INNER JOIN RECEIVEDSERVICELIST AS L " & vbNewLine & _
                           " " & vbTab & "ON (L.fSERVID = S.fSERVID) " & vbNewLine & _
                           " INNER JOIN DOCUMENTS AS D " & vbNewLine & _
                           " " & vbTab & "ON (D.fISN = L.fISN) " & vbNewLine & _
                           " " & vbTab & "WHERE S.fSERVCODE = @ServCode " & vbNewLine & _
                           "       AND D.fDATE BETWEEN @DateStart AND @DateEnd "

            .Parameters.Add("@ServCode", SqlDbType.NVarChar).Value = servCode
            .Parameters.Add("@DateStart", SqlDbType.DateTime).Value = dateFirst
            .Parameters.Add("@DateEnd", SqlDbType.DateTime).Value = dateLast

            Return CDec(.ExecuteScalar)
        End With

    End Function

    ''' <summary>
    ''' Returns the material account code from the session parameters only when the account cache
    ''' knows it as a leaf account without the Ident flag set. In every other case it returns an
    ''' empty string. For example, a configured code that names a group account with children comes
    ''' back as "". A blank setting is returned unchanged without a cache lookup.
    ''' </summary>
    Public Function GetMTAccountFromOptions() As String
        Dim sMTAccount As String = myBOS.Params.MTAccount
        If Not String.IsNullOrWhiteSpace(sMTAccount) Then
            Dim AccountsRow As AccountsCacheRow = myBOS.Cache.Accounts.GetAccountByCode(sMTAccount, True)
            If AccountsRow Is Nothing OrElse
                    Not AccountsRow.Leaf OrElse
                    AccountsRow.Ident Then
                sMTAccount = ""
            End If
        End If
        Return sMTAccount
    End Function

    ''' <summary>
    ''' Snaps the configured wage calculation date to the first day of its month, so a setting on
    ''' the 17th yields the 1st of the same month. Reading .Value throws if the parameter has no
    ''' value. The date-less CheckEntriesSingle and CheckEntriesMultiple overloads rely on this
    ''' property.
    ''' </summary>
    Protected Friend ReadOnly Property WGCalcDate() As Date
        Get
            Dim initDate As Date = myBOS.Params.WgCalcDate.Value
            Return DateSerial(Year(initDate), Month(initDate), 1)
        End Get
    End Property

    ''' <summary>
    ''' Reports whether at least one wage entry exists on or before InitDate, and stops after the
    ''' first row. Rows with fee/hold code 951 are excluded only when their fBASE matches a
    ''' document. The join is a left join, so a 951 row whose base document is missing still counts.
    ''' </summary>
    Public Function ExistsWEntriesRowsByDate(ByVal InitDate As Date) As Boolean
        Using WECommand As New SqlCommand
            WECommand.Connection = myBOS.Connection()
            WECommand.CommandTimeout = myBOS.ReportQueryTimeout
            WECommand.CommandText = " SELECT TOP(1) * " & _
                                    " FROM WENTRIES AS W " & _
                                    "   LEFT OUTER JOIN DOCUMENTS AS D " & _
                                    "                ON (W.fBASE = D.fISN) " & _
                                    " WHERE W.fDATE <= @InitDate " & _
                                    "   AND NOT (W.fFEEHOLD = @FeeHold AND D.fISN IS NOT NULL) "
            With WECommand
                .Parameters.Add("@InitDate", SqlDbType.SmallDateTime).Value = InitDate
                .Parameters.Add("@FeeHold", SqlDbType.NChar, 3).Value = "951"
            End With
            Using DR As SqlDataReader = WECommand.ExecuteReader()
                Return DR.HasRows
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Loads every column of an employee's wage entries dated within the range into WGEntriesRow
    ''' objects, in whatever order the server returns them. OP is appended verbatim after the date
    ''' condition, so it must be SQL that can continue the WHERE clause, typically starting with
    ''' AND. An empty OP adds nothing. Apart from fVACDATE, every column is read without a DBNull
    ''' check, so a NULL in any of them makes the matching Get call throw.
    ''' </summary>
    Protected Friend Function LoadWEntriesRows(ByVal EmplID As Integer, ByVal DateB As Date, ByVal DateE As Date, Optional ByVal OP As String = "") As List(Of WGEntriesRow)
		Dim retList As New List(Of WGEntriesRow)
		Dim newRow As WGEntriesRow
		Using cmrWEntry As New SqlCommand
			cmrWEntry.Connection = myBOS.Connection()
			cmrWEntry.CommandTimeout = myBOS.ReportQueryTimeout
			cmrWEntry.CommandText = " SELECT * " & _
										" FROM WENTRIES " & _
									   " WHERE fEMPLID = @EmplID " & _
										 " AND fDATE BETWEEN @sDate AND @eDate " & _
										   OP

			With cmrWEntry
				.Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID
				.Parameters.Add("@sDate", SqlDbType.SmallDateTime).Value = DateB
				.Parameters.Add("@eDate", SqlDbType.SmallDateTime).Value = DateE
			End With
			Using DR As SqlDataReader = cmrWEntry.ExecuteReader()
				' Column ordinals are resolved once, before the loop, instead of by name for every
				' row. A missing column fails here, before any row is read.
				With DR
					'wgEntries row loading...
					Dim ordDATE As Integer = .GetOrdinal("fDATE"),
						ordFACTDATE As Integer = .GetOrdinal("fFACTDATE"),
						ordVACDATE As Integer = .GetOrdinal("fVACDATE"),
						ordEMPLID As Integer = .GetOrdinal("fEMPLID"),
						ordDEPARTMENT As Integer = .GetOrdinal("fDEPARTMENT"),
						ordFEEHOLD As Integer = .GetOrdinal("fFEEHOLD"),
						ordFHTYPE As Integer = .GetOrdinal("fFHTYPE"),
						ordFHVARRS As Integer = .GetOrdinal("fFHVARRS"),
						ordFHINCOMETAX As Integer = .GetOrdinal("fFHINCOMETAX"),
						ordFHCALCDUE As Integer = .GetOrdinal("fFHCALCDUE"),
						ordFHTRADEUNIONDUES As Integer = .GetOrdinal("fFHTRADEUNIONDUES"),
						ordFHINCOMETYPE As Integer = .GetOrdinal("fFHINCOMETYPE"),
						ordFHREDUCEDINCOME As Integer = .GetOrdinal("fFHREDUCEDINCOME"),
						ordFHAVERAGEWAGES As Integer = .GetOrdinal("fFHAVERAGEWAGES"),
						ordFHMANDPENS As Integer = .GetOrdinal("fFHMANDPENS"),
						ordFHEMPLPENS As Integer = .GetOrdinal("fFHEMPLPENS"),
						ordFHEMPLOYEESOCIAL As Integer = .GetOrdinal("fFHEMPLOYEESOCIAL"),
						ordFHEMPLOYERSOCIAL As Integer = .GetOrdinal("fFHEMPLOYERSOCIAL"),
						ordEMPLREZIDENT As Integer = .GetOrdinal("fEMPLREZIDENT"),
						ordEMPLINCOMETAX As Integer = .GetOrdinal("fEMPLINCOMETAX"),
						ordEMPLTRADEUNIONPERC As Integer = .GetOrdinal("fEMPLTRADEUNIONPERC"),
						ordEMPLPARTICIPATION As Integer = .GetOrdinal("fEMPLPARTICIPATION"),
						ordEMPLEMPLOYERPERC As Integer = .GetOrdinal("fEMPLEMPLOYERPERC"),
						ordEMPLEMPLOYERSUMM As Integer = .GetOrdinal("fEMPLEMPLOYERSUMM"),
						ordEMPLEMPLOYEESOCIAL As Integer = .GetOrdinal("fEMPLEMPLOYEESOCIAL"),
						ordEMPLEMPLOYERSOCIAL As Integer = .GetOrdinal("fEMPLEMPLOYERSOCIAL"),
						ordGENDAYS As Integer = .GetOrdinal("fGENDAYS"),
						ordGENHOURS As Integer = .GetOrdinal("fGENHOURS"),
						ordDAYS As Integer = .GetOrdinal("fDAYS"),
						ordHOURS As Integer = .GetOrdinal("fHOURS"),
						ordTABCODE As Integer = .GetOrdinal("fTABCODE"),
						ordCOEFF As Integer = .GetOrdinal("fCOEFF"),
						ordSUMM As Integer = .GetOrdinal("fSUMM"),
						ordSUMMR As Integer = .GetOrdinal("fSUMMR"),
						ordINCTAXSUMM As Integer = .GetOrdinal("fINCTAXSUMM"),
						ordSUMMMANDPENS As Integer = .GetOrdinal("fSUMMMANDPENS"),
						ordSUMMSTAMPFEE As Integer = .GetOrdinal("fSUMMSTAMPFEE"),
						ordACC As Integer = .GetOrdinal("fACC"),
						ordACCCORR As Integer = .GetOrdinal("fACCCORR"),
						ordANALYTIC1 As Integer = .GetOrdinal("fANALYTIC1"),
						ordANALYTIC2 As Integer = .GetOrdinal("fANALYTIC2"),
						ordPARTID As Integer = .GetOrdinal("fPARTID"),
						ordPARTIDCOR As Integer = .GetOrdinal("fPARTIDCOR"),
						ordROWID As Integer = .GetOrdinal("fROWID"),
						ordBASE As Integer = .GetOrdinal("fBASE"),
						ordOPISN As Integer = .GetOrdinal("fOPISN"),
						ordSPLITVACENTRIES As Integer = .GetOrdinal("fSPLITVACENTRIES")
					While .Read()
						newRow = New WGEntriesRow
						'wgEntries row loading...
						newRow.dDate = .GetDateTime(ordDATE)
						newRow.FactDATE = .GetDateTime(ordFACTDATE)
						' fVACDATE is the one column whose NULL is tolerated; it maps to Nothing
						' on the row object.
						If .IsDBNull(ordVACDATE) Then
							newRow.VacDate = Nothing
						Else
							newRow.VacDate = .GetDateTime(ordVACDATE)
						End If
						newRow.EmplID = .GetInt32(ordEMPLID)
						newRow.Department = .GetString(ordDEPARTMENT)
						newRow.FeeHold = .GetString(ordFEEHOLD)
						newRow.FHType = .GetString(ordFHTYPE)
						newRow.FHVarrs = .GetBoolean(ordFHVARRS)
						newRow.FHIncomeTax = .GetBoolean(ordFHINCOMETAX)
						newRow.FHCalcDue = .GetBoolean(ordFHCALCDUE)
						newRow.FHTradeUnionDues = .GetBoolean(ordFHTRADEUNIONDUES)
						newRow.FHIncomeType = .GetString(ordFHINCOMETYPE)
						newRow.FHReducedIncome = .GetBoolean(ordFHREDUCEDINCOME)
						newRow.FHAverageWages = .GetString(ordFHAVERAGEWAGES)
						newRow.FHMandPens = .GetBoolean(ordFHMANDPENS)
						newRow.FHEmplPens = .GetBoolean(ordFHEMPLPENS)
						newRow.FHEmployeeSocial = .GetBoolean(ordFHEMPLOYEESOCIAL)
						newRow.FHEmployerSocial = .GetBoolean(ordFHEMPLOYERSOCIAL)
						newRow.EmplRezidence = .GetBoolean(ordEMPLREZIDENT)
						newRow.EmplIncomeTax = .GetBoolean(ordEMPLINCOMETAX)
						newRow.EmplTradeUnionPerc = .GetDecimal(ordEMPLTRADEUNIONPERC)
						newRow.EmplParticipation = .GetString(ordEMPLPARTICIPATION)
						newRow.EmplEmplPerc = .GetDecimal(ordEMPLEMPLOYERPERC)
						newRow.EmplEmplSumm = .GetDecimal(ordEMPLEMPLOYERSUMM)
						newRow.EmplEmployeeSocial = .GetBoolean(ordEMPLEMPLOYEESOCIAL)
						newRow.EmplEmployerSocial = .GetBoolean(ordEMPLEMPLOYERSOCIAL)
						newRow.GenDays = .GetDecimal(ordGENDAYS)
						newRow.GenHours = .GetDecimal(ordGENHOURS)
						newRow.Days = .GetDecimal(ordDAYS)
						newRow.Hours = .GetDecimal(ordHOURS)
						newRow.TabCode = .GetString(ordTABCODE)
						newRow.Coeff = .GetDecimal(ordCOEFF)
						newRow.Summa = .GetDecimal(ordSUMM)
						newRow.SummaR = .GetDecimal(ordSUMMR)
						newRow.SummaIncTax = .GetDecimal(ordINCTAXSUMM)
						newRow.SummMandPens = .GetDecimal(ordSUMMMANDPENS)
						newRow.SummStampFee = .GetDecimal(ordSUMMSTAMPFEE)
						newRow.Acc = .GetString(ordACC)
						newRow.AccCorr = .GetString(ordACCCORR)
						newRow.AnalyticGroup1 = .GetString(ordANALYTIC1)
						newRow.AnalyticGroup2 = .GetString(ordANALYTIC2)
						newRow.PartID = .GetInt32(ordPARTID)
						newRow.PartIDCor = .GetInt32(ordPARTIDCOR)
						newRow.SplitVacEntries = .GetBoolean(ordSPLITVACENTRIES)
						newRow.RowID = .GetInt32(ordROWID)
						newRow.Base = .GetGuid(ordBASE)
						newRow.OPISN = .GetGuid(ordOPISN)
						retList.Add(newRow)
					End While
				End With
			End Using
		End Using
		Return retList
	End Function

	''' <summary>
	''' Loads a reduced set of wage-entry columns for one employee. The rows are sorted by fee/hold
	''' code and then by the date and order number of the document referenced by fOPISN. OP is
	''' spliced in before the ORDER BY, so it must also be a WHERE continuation. Because the
	''' document join is a left join, entries without a matching document keep their place, and SQL
	''' Server sorts their NULL date and order number first within each code. Fields that are not
	''' selected stay at their defaults on the returned rows, and EmplID is copied from the
	''' argument.
	''' </summary>
	Protected Friend Function LoadWEntriesRowsByDocOrderNum(ByVal EmplID As Integer, ByVal DateB As Date, ByVal DateE As Date, Optional ByVal OP As String = "") As List(Of WGEntriesRow)
		Dim retList As New List(Of WGEntriesRow)
		Dim newRow As WGEntriesRow
		Using cmrWEntry As New SqlCommand
			cmrWEntry.Connection = myBOS.Connection
			cmrWEntry.CommandText = " SELECT W.fDATE, W.fFACTDATE, W.fFEEHOLD, W.fSUMM  " & _
										"     , W.fSUMMR, W.fINCTAXSUMM, W.fSUMMMANDPENS, W.fSUMMSTAMPFEE, W.fOPISN " & _
									   " FROM WENTRIES AS W" & _
									   " LEFT JOIN DOCUMENTS AS D" & _
									   " ON W.fOPISN = D.fISN " & _
									   " WHERE W.fEMPLID = @EmplID " & _
									   " AND (W.fDATE BETWEEN @sDate AND @eDate) " & _
									   OP & " ORDER by W.fFEEHOLD, D.fDATE, D.fORDERNUM"

			With cmrWEntry
				.Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID
				.Parameters.Add("@sDate", SqlDbType.SmallDateTime).Value = DateB
				.Parameters.Add("@eDate", SqlDbType.SmallDateTime).Value = DateE
			End With
			Using DR As SqlDataReader = cmrWEntry.ExecuteReader()
				With DR
					'wgEntries row loading...
					Dim ordDATE As Integer = .GetOrdinal("fDATE"),
					ordFACTDATE As Integer = .GetOrdinal("fFACTDATE"),
					ordFEEHOLD As Integer = .GetOrdinal("fFEEHOLD"),
					ordSUMM As Integer = .GetOrdinal("fSUMM"),
					ordSUMMR As Integer = .GetOrdinal("fSUMMR"),
					ordINCTAXSUMM As Integer = .GetOrdinal("fINCTAXSUMM"),
					ordSUMMMANDPENS As Integer = .GetOrdinal("fSUMMMANDPENS"),
					ordSUMMSTAMPFEE As Integer = .GetOrdinal("fSUMMSTAMPFEE"),
					ordOPISN As Integer = .GetOrdinal("fOPISN")
					While .Read()
						newRow = New WGEntriesRow
						newRow.dDate = .GetDateTime(ordDATE)
						newRow.FactDATE = .GetDateTime(ordFACTDATE)
						newRow.EmplID = EmplID
						newRow.FeeHold = .GetString(ordFEEHOLD)
						newRow.Summa = .GetDecimal(ordSUMM)
						newRow.SummaR = .GetDecimal(ordSUMMR)
						newRow.SummaIncTax = .GetDecimal(ordINCTAXSUMM)
						newRow.SummMandPens = .GetDecimal(ordSUMMMANDPENS)
						newRow.SummStampFee = .GetDecimal(ordSUMMSTAMPFEE)
						newRow.OPISN = .GetGuid(ordOPISN)
						retList.Add(newRow)
					End While
				End With
			End Using
		End Using
		Return retList
	End Function
    ''' <summary>
    ''' Returns True only when a wage entry matches all four values exactly: date, employee,
    ''' three-character fee/hold code and SummaR, compared as Money. The query always yields 1 or 0,
    ''' so the scalar is never null.
    ''' </summary>
    Public Function CheckWEntryRowExistance(ByVal EntryDate As Date, ByVal EmplID As Integer, ByVal FeeHoldCode As String, ByVal SummaR As Decimal) As Boolean
		Using cmWE As New SqlClient.SqlCommand
			cmWE.Connection = myBOS.Connection
			cmWE.CommandText = " IF EXISTS(SELECT * FROM WENTRIES " & _
											"           WHERE fDATE = @Date " & _
											"             AND fEMPLID = @EmplID AND fFEEHOLD = @FeeHold AND fSUMMR = @SummaR) " & _
											" SELECT 1 ELSE SELECT 0 "
			With cmWE
				.Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = EntryDate
				.Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID
				.Parameters.Add("@FeeHold", SqlDbType.NChar, 3).Value = FeeHoldCode
				.Parameters.Add("@SummaR", SqlDbType.Money).Value = SummaR
			End With
			Return CShort(cmWE.ExecuteScalar) > 0
		End Using
	End Function

    ''' <summary>
    ''' Throws unless the employee can be given new wage entries for EntryDate. An unknown employee
    ''' ID raises EmployeeIDNotExist straight away. The query then looks for a wage entry on that
    ''' date, with a fee/hold code other than 971 or 951, whose fBASE also appears in ENTRIES. If
    ''' such a row is found, the error names the employee and describes the base document. If no row
    ''' is found and Entries is True, NoWgEntries is raised instead.
    ''' </summary>
    Public Sub CheckEntriesSingle(ByVal EntryDate As Date, ByVal EmplID As Integer, Optional ByVal Entries As Boolean = False, Optional ByVal ISN As Guid = Nothing)
        Dim EmployeesRow As EmployeesCacheRow = myBOS.Cache.Employees.GetEmployeeByID(EmplID, True)
        If EmployeesRow Is Nothing Then Throw New ASException(String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.EmployeeIDNotExist, EmplID))
        Dim EmplCode As String = EmployeesRow.EmployeeCode
        Dim WEISNUnion As Guid = Nothing
        Using WECommand As New SqlCommand
            With WECommand
                .Connection = myBOS.Connection()
                .CommandText = " SELECT TOP(1) WE.fBASE " & vbNewLine & _
                               " FROM WENTRIES WE " & vbNewLine & _
                               "   INNER JOIN ENTRIES E " & vbNewLine & _
                               "           ON (WE.fBASE = E.fBASE) " & vbNewLine & _
                               " WHERE WE.fEMPLID = @EmplID AND WE.fDATE = @Date" & _
                                       " AND WE.fFEEHOLD NOT IN(@FH971, @FH951) "
                ' ISN defaults to Guid.Empty, so the exclusion is added only for a real document
                ' ID. This keeps the entries of the document passed in from being reported against
                ' itself.
                If ISN <> Nothing Then
                    .CommandText &= " AND WE.fBASE <> @ISN "
                    .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
                End If
                .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = EntryDate
                .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID
                .Parameters.Add("@FH971", SqlDbType.NChar, 3).Value = "971"
                .Parameters.Add("@FH951", SqlDbType.NChar, 3).Value = "951"
            End With
            Using DR As SqlDataReader = WECommand.ExecuteReader
                If DR.Read Then
                    WEISNUnion = DR.GetGuid(0)
                Else
                    If Entries Then
                        Throw New ASException(String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.NoWgEntries, EmplCode))
                    End If
                End If
            End Using
        End Using
        ' The row lookup runs first and its reader is closed before this check. As a result, the
        ' description query for the conflicting document runs after the reader has already been
        ' disposed.
        If WEISNUnion <> Nothing Then

            Throw New ASException(String.Format("{0}" & vbCrLf & "({1})",
             String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.SelectedRowHaveWgEntries, EmplCode),
             myBOS.CS.GetDocumentDescription(WEISNUnion, DocumentDescriptionMode.TypeDateNum)
            ))
        End If
    End Sub
    ''' <summary>
    ''' Resolves the employee code to an ID through modDocs and delegates. No ISN can be passed
    ''' through this overload, so no document is excluded.
    ''' </summary>
    Public Sub CheckEntriesSingle(ByVal EntryDate As Date, ByVal EmplCode As String, Optional ByVal Entries As Boolean = False)
        CheckEntriesSingle(EntryDate, modDocs.GetEmployeeIDFromEmployeeCode(myBOS, EmplCode, Nothing), Entries)
    End Sub
    ''' <summary>
    ''' Uses WGCalcDate, the first of the calculation month, as the entry date.
    ''' </summary>
    Public Sub CheckEntriesSingle(ByVal EmplID As Integer, Optional ByVal Entries As Boolean = False, Optional ByVal ISN As Guid = Nothing)
        CheckEntriesSingle(WGCalcDate, EmplID, Entries, ISN)
    End Sub
    Public Sub CheckEntriesSingle(ByVal EmplCode As String, Optional ByVal Entries As Boolean = False)
        CheckEntriesSingle(WGCalcDate, modDocs.GetEmployeeIDFromEmployeeCode(myBOS, EmplCode, Nothing), Entries)
    End Sub

    Public Function CheckEntriesMultiple(ByVal EntryDate As Date, ByVal EmplList As List(Of WG_ConstFeeHold.WGConstFeeHoldSpecificationRow), Optional ByVal bRaiseErrorForOneEmployee As Boolean = True) As List(Of WG_ConstFeeHold.WGConstFeeHoldSpecificationRow)
        Dim retList As New List(Of WG_ConstFeeHold.WGConstFeeHoldSpecificationRow)
        Using cmWEAll As SqlCommand = GetCheckEntriesMultipleSQLCommand(EntryDate)
            With cmWEAll
                For Each emplRow As WG_ConstFeeHold.WGConstFeeHoldSpecificationRow In EmplList
                    .Parameters.Item("@EmplID").Value = emplRow.EmplID
                    Using dr As SqlDataReader = .ExecuteReader()
                        With dr
                            ' A reader that returns no row, or any RESULT other than "NOEntry",
                            ' leaves the employee out.
                            If .Read AndAlso .GetString(.GetOrdinal("RESULT")) = "NOEntry" Then
                                retList.Add(emplRow)
                            End If
                        End With
                    End Using
                Next
            End With
        End Using
        If retList.Count = 0 Then
            If bRaiseErrorForOneEmployee Then
                Throw New ASException(Resources.Resources.SelectedRowsHasWgEntries)
            End If
        End If

        Return retList
    End Function

    ''' <summary>
    ''' Applies the same filter at WGCalcDate and passes the error flag through.
    ''' </summary>
    Public Function CheckEntriesMultiple(ByVal EmplList As List(Of WG_ConstFeeHold.WGConstFeeHoldSpecificationRow), Optional ByVal bRaiseErrorForOneEmployee As Boolean = True) As List(Of WG_ConstFeeHold.WGConstFeeHoldSpecificationRow)
        Return CheckEntriesMultiple(WGCalcDate, EmplList, bRaiseErrorForOneEmployee)
    End Function


    ''' <summary>
    ''' The same per-employee filter for synthetic-entry specification rows. This version has no
    ''' flag, so an empty result, including one from an empty input list, always throws
    ''' SelectedRowsHasWgEntries.
    ''' </summary>
    Public Function CheckEntriesMultiple(ByVal EntryDate As Date, ByVal EmplList As List(Of WG_SyntEntries.SyntEntriesSpecificationRow)) As List(Of WG_SyntEntries.SyntEntriesSpecificationRow)
        Dim retList As New List(Of WG_SyntEntries.SyntEntriesSpecificationRow)
        Using cmWEAll As SqlCommand = GetCheckEntriesMultipleSQLCommand(EntryDate)
            With cmWEAll
                For Each emplRow As WG_SyntEntries.SyntEntriesSpecificationRow In EmplList
                    .Parameters.Item("@EmplID").Value = emplRow.EmplID
                    Using dr As SqlDataReader = .ExecuteReader()
                        With dr
                            If .Read AndAlso .GetString(.GetOrdinal("RESULT")) = "NOEntry" Then
                                retList.Add(emplRow)
                            End If
                        End With
                    End Using
                Next
            End With
        End Using
        If retList.Count = 0 Then
            Throw New ASException(Resources.Resources.SelectedRowsHasWgEntries)
        End If
        Return retList
    End Function

    ''' <summary>
    ''' Runs the synthetic-entry filter at WGCalcDate, the first day of the calculation month.
    ''' </summary>
    Public Function CheckEntriesMultiple(ByVal EmplList As List(Of WG_SyntEntries.SyntEntriesSpecificationRow)) As List(Of WG_SyntEntries.SyntEntriesSpecificationRow)
        Return CheckEntriesMultiple(WGCalcDate, EmplList)
    End Function

End Class
