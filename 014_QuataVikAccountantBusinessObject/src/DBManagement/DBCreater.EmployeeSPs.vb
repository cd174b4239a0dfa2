' Builds the SQL Server stored procedures for service price lists, employees and departments, and
' runs the creation of the wider salary procedure set. Each method reuses one SqlCommand on the
' shared connection. For each procedure it calls DeleteSP with the procedure's name, loads a
' CREATE PROCEDURE script into CommandText and runs it with ExecuteNonQuery, so the procedures are
' only defined here, never executed. The generated procedures share conventions. An insert or key
' change sets @Status to 2 when the key is already taken and to 1 otherwise. Most updates and
' deletes also match on fTS, so @RowCount 0 means no row had that key and stamp.
Imports System.Data.SqlClient

Namespace DBManagement
	Partial Friend Class DBCreater
		Inherits QuataVik.Core.DBManagement.DBCreaterBase

		''' <summary>
		''' Defines the add, edit, delete and lookup procedures for SERVPRICELIST, whose rows are
		''' keyed by date, service, price type and currency together.
		''' </summary>
		Protected Sub CreateSPsServPriceList()
			' One command object serves all four scripts, so the connection assigned once below
			' stays in effect for every later ExecuteNonQuery in this block.
			Using cmd As New SqlCommand
				With cmd
					' CREATE PROCEDURE fails when a procedure of that name already exists, so each
					' script is preceded by a DeleteSP call for the same name.
					DeleteSP("asp_addServPriceList", Nothing)
					' Assigned after the first DeleteSP call and before the first ExecuteNonQuery;
					' DeleteSP gets Nothing and not this command, so the order does not affect it.
					.Connection = connection
					' Numeric sizes are concatenated into the text, so "nchar(" & 3 & ")" becomes
					' nchar(3) in the script. The procedure reports 2 when the full four-part key
					' already exists and inserts nothing; otherwise it inserts and reports 1.
					.CommandText = _
						"CREATE PROCEDURE asp_addServPriceList " & vbNewLine & _
						"  @Date smalldatetime, @ServID int, @Type char(1), @Cur nchar(" & 3 & "), @Price money, @Status int OUTPUT" & vbNewLine & _
						"  AS " & vbNewLine & _
						"    IF EXISTS( SELECT * FROM SERVPRICELIST " & vbNewLine & _
						"        WHERE fDATE = @Date AND fSERVID = @ServID " & vbNewLine & _
						"                                             AND fTYPE = @Type AND fCUR = @Cur )" & vbNewLine & _
						"      SET @Status = 2" & vbNewLine & _
						"    ELSE" & vbNewLine & _
						"      BEGIN" & vbNewLine & _
						"        INSERT INTO SERVPRICELIST(fDATE, fSERVID, fTYPE, fCUR, fPRICE)" & vbNewLine & _
						"                          VALUES(@Date, @ServID, @Type, @Cur, @Price)" & vbNewLine & _
						"        SET @Status = 1" & vbNewLine & _
						"      END "
					' Runs the DDL only; the procedure body is stored, not executed.
					.ExecuteNonQuery()

					DeleteSP("asp_editServPriceList", Nothing)
					' The duplicate test applies only when date, type or currency actually change.
					' Editing just the price of an existing row makes the OR clause false, so the
					' test is skipped and the row updates. Moving the row onto a key another row
					' already holds gives @Status 2. @RowCount is assigned only on the update
					' branch. There a mismatched @TS, or old key values that no longer exist,
					' leave @RowCount at 0 while @Status is still 1.
					.CommandText = _
						"CREATE PROCEDURE asp_editServPriceList" & vbNewLine & _
						"  @ServID int, @DateNew smalldatetime, @TypeNew char(1), @CurNew nchar(" & 3 & ")" & _
						", @DateOld smalldatetime, @TypeOld char(1), @CurOld nchar(" & 3 & ")" & _
						", @Price money, @TS varbinary(" & 8 & "), @Status int OUTPUT, @RowCount int OUTPUT" & vbNewLine & _
						"  AS " & vbNewLine & _
						"    IF EXISTS( SELECT * FROM SERVPRICELIST " & vbNewLine & _
						"        WHERE fDATE = @DateNew AND fSERVID = @ServID " & vbNewLine & _
						"                                             AND fTYPE = @TypeNew AND fCUR = @CurNew" & vbNewLine & _
						"             And (@DateNew <> @DateOld Or @TypeNew <> @TypeOld Or @CurNew <> @CurOld))" & vbNewLine & _
						"      SET @Status = 2" & vbNewLine & _
						"    ELSE" & vbNewLine & _
						"      BEGIN" & vbNewLine & _
						"        UPDATE SERVPRICELIST " & vbNewLine & _
						"          SET fDATE  = @DateNew" & vbNewLine & _
						"            , fTYPE  = @TypeNew" & vbNewLine & _
						"            , fCUR   = @CurNew" & vbNewLine & _
						"            , fPRICE = @Price" & vbNewLine & _
						"        WHERE fDATE = @DateOld AND fSERVID = @ServID" & vbNewLine & _
						"          AND fTYPE = @TypeOld AND fCUR = @CurOld " & vbNewLine & _
						"          AND fTS = @TS" & vbNewLine & _
						"        SET @RowCount = @@ROWCOUNT" & vbNewLine & _
						"        SET @Status = 1" & vbNewLine & _
						"      END "
					.ExecuteNonQuery()

					' Deletion needs the caller's fTS as well as the full key; a row changed since
					' it was read is left alone and @RowCount comes back 0.
					DeleteSP("asp_deleteServPriceList", Nothing)
					.CommandText = _
						"CREATE PROCEDURE asp_deleteServPriceList" & vbNewLine & _
						"  @Date smalldatetime, @ServID int, @Type char(1)" & vbNewLine & _
						", @Cur nchar(" & 3 & "), @TS varbinary(" & 8 & "), @RowCount int OUTPUT" & vbNewLine & _
						"  AS " & vbNewLine & _
						"    DELETE FROM SERVPRICELIST " & vbNewLine & _
						"    WHERE fDATE = @Date AND fSERVID = @ServID " & vbNewLine & _
						"      AND fTYPE = @Type AND fCUR = @Cur AND fTS = @TS" & vbNewLine & _
						"    SET @RowCount = @@ROWCOUNT "
					.ExecuteNonQuery()


					DeleteSP("asp_getServPriceByDate", Nothing)
					' Returns every price for the service, type and currency dated on or before
					' @Date, newest first, so the first row is the price in effect on that date.
					' With prices dated day 10 and day 40, a query for day 25 returns only the day
					' 10 row, and a query for day 5 returns no rows.
					.CommandText = _
						"CREATE PROCEDURE asp_getServPriceByDate" & vbNewLine & _
						"  @Date smalldatetime, @ServID int, @PriceType char(1), @Cur nchar(" & 3 & ")" & vbNewLine & _
						"  AS " & vbNewLine & _
						"   SELECT fPRICE " & vbNewLine & _
						"     FROM SERVPRICELIST " & vbNewLine & _
						"     WHERE fTYPE = @PriceType AND fCUR = @Cur " & vbNewLine & _
						"       AND fDATE <= @Date AND fSERVID = @ServID " & vbNewLine & _
						"     ORDER BY fDATE DESC "
					.ExecuteNonQuery()

				End With
			End Using
		End Sub

		''' <summary>
		''' Calls the creation routines one after another in this order; an exception from any of
		''' them stops the rest from running.
		''' </summary>
		Protected Sub CreateSalarySPs()
			CreateSPsEmployees()
			CreateSPsDepartments()
			CreateSPsPositions()
			CreateSPsProfessions()
			CreateSPsIncomeTax()

			' Second group of creation calls, following the employee reference data above.
			CreateSPsWTables()
			CreateSPsWFeesHolds()
			CreateSPsWOrders()
			CreateSPsWEmplDepHI()
			CreateSPsWEmplPositionHI()
			CreateSPsWEntries()

			' Third group; the comment below heads the last group.
			CreateSPsLOCATIONS()
			CreateSPsCountries()
			'---------------ՅԴԱԿԱՐԳԱՅԻՆ ԱԿԱՆՋԱԼԻՔՆԵՐ
			CreateSPsWGDocSList()
			CreateSPsWGAverageList()
			CreateSPsWGInitAverage()
			CreateSPsWGFactPeriod()
		End Sub

		''' <summary>
		''' Defines the employee procedures: full add and edit, single-field edits, a code rename
		''' and a delete.
		''' </summary>
		Protected Sub CreateSPsEmployees()
			' Shared parameter declarations for asp_addEmployee and asp_editEmployee. The text
			' starts with a comma so it can follow each procedure's first parameter. Adding or
			' removing a field means changing this list and also both the INSERT column/VALUES
			' lists and the UPDATE SET list below, or the CREATE scripts will not match.
			Dim paramList As String = ", @CAPTION nvarchar(" & 50 & ") " & _
				", @BIRTHDAY smalldatetime " & _
				", @WGCONTRACT char(1) " & _
				", @DATEON smalldatetime " & _
				", @INORDERNUM nvarchar(" & 16 & ") " & _
				", @DATEOFF smalldatetime " & _
				", @OFFORDERNUM nvarchar(" & 16 & ") " & _
				", @DEPARTMENT nchar(" & 3 & ") " & _
				", @POSITION nchar(" & 3 & ") " & _
				", @POSITIONSTART smalldatetime " & _
				", @PROFESSION nchar(" & 4 & ") " & _
				", @SEX char(1) " & _
				", @SOCCARDNUM nvarchar(" & 11 & ") " & _
				", @PHONE nvarchar(" & 50 & ") " & _
				", @MOBILEPHONE nvarchar(" & 50 & ") " & _
				", @EMAIL nvarchar(" & 129 & ") " & _
				", @IDDOCTYPE char(1) " & _
				", @PASSPORT nvarchar(" & 25 & ") " & _
				", @GIVEDATE smalldatetime " & _
				", @GIVEBY nchar(" & 3 & ") " & _
				", @NATIONALITY nvarchar(" & 50 & ") " & _
				", @OTHERDOCNUM nvarchar(" & 25 & ") " & _
				", @DEPOSITACC nvarchar(" & 22 & ") " & _
				", @RESIDENT bit " & _
				", @INCOMETAX bit " & _
				", @REDUCEPENSION bit " & _
				", @STAMPFEE char(1) " & _
				", @SALARYACC nvarchar(" & 12 & ") " & _
				", @PARTID int " & _
				", @TRADEUNIONPERC smallmoney " & _
				", @PARTICIPATION char(1) " & _
				", @EMPLOYERPERC smallmoney " & _
				", @EMPLOYEESOCIAL bit " & _
				", @EMPLOYERSOCIAL bit " & _
				", @EMPLOYERSUMM money " & _
				", @REGPLACE bit " & _
				", @REGION1 nvarchar(" & 7 & ") " & _
				", @COMMUNE1 nvarchar(" & 7 & ") " & _
				", @CITY1 nvarchar(" & 50 & ") " & _
				", @STREET1 nvarchar(" & 50 & ") " & _
				", @HOUSE1 nvarchar(" & 6 & ") " & _
				", @APT1 nchar(" & 3 & ") " & _
				", @REGSAMESTAY bit " & _
				", @STAYPLACE bit " & _
				", @COUNTRY2 nchar(" & 3 & ") " & _
				", @REGION2 nvarchar(" & 7 & ") " & _
				", @COMMUNE2 nvarchar(" & 7 & ") " & _
				", @CITY2 nvarchar(" & 50 & ") " & _
				", @LOCALITY nvarchar(" & 7 & ") " & _
				", @STREET2 nvarchar(" & 50 & ") " & _
				", @HOUSE2 nvarchar(" & 6 & ") " & _
				", @APT2 nchar(" & 3 & ") " & _
				", @ADDRESSLINE1 nvarchar(" & 50 & ") " & _
				", @ADDRESSLINE2 nvarchar(" & 50 & ") " & _
				", @ADDRESSLINE3 nvarchar(" & 50 & ") " & _
				", @POSTALNUMBER nvarchar(" & 15 & ") " & _
				", @EMPLOYEELANGUAGES nvarchar(" & 200 & ") " & _
				", @EDUCATION nvarchar(" & 200 & ") " & _
				", @INSTITUTE nvarchar(" & 200 & ") " & _
				", @EDUBEGINDATE smalldatetime " & _
				", @EDUENDDATE smalldatetime " & _
				", @EDUCERTIFICATENUMBER nvarchar(" & 200 & ") " & _
				", @MILITARYSERVICE nvarchar(" & 200 & ") " & _
				", @MILITARYSERVICEBEGINDATE smalldatetime " & _
				", @MILITARYSERVICEENDDATE smalldatetime " & _
				", @FAMILYMEMBER1 char(1) " & _
				", @FAMILYMEMBERFULLNAME1 nvarchar(" & 50 & ") " & _
				", @FAMILYMEMBER2 char(1) " & _
				", @FAMILYMEMBERFULLNAME2 nvarchar(" & 50 & ") " & _
				", @FAMILYMEMBER3 char(1) " & _
				", @FAMILYMEMBERFULLNAME3 nvarchar(" & 50 & ") " & _
				", @FAMILYMEMBER4 char(1) " & _
				", @FAMILYMEMBERFULLNAME4 nvarchar(" & 50 & ") " & _
				", @MARITALSTATUS nvarchar(" & 200 & ")" & _
				", @BODY nvarchar(" & 3000 & ") "

			Using cmd As New SqlCommand
				With cmd
					' Employee code is the uniqueness key: an existing fEMPLCODE gives @Status 2
					' and no insert.
					DeleteSP("asp_addEmployee", Nothing)
					.Connection = connection
					' The new row's fTS is captured through OUTPUT ... INTO the table variable @T,
					' then copied into @TS, so the caller receives the stamp it needs for later
					' edits and deletes without re-reading the row. @EmplID takes @@IDENTITY after
					' the insert, and @EmplISN is stored as supplied by the caller.
					.CommandText = _
					"CREATE PROCEDURE asp_addEmployee  " & vbNewLine & _
					"  @EmplCode nvarchar(" & 12 & ") " & paramList & vbNewLine & _
					", @EmplISN uniqueidentifier " & vbNewLine & _
					", @TS varbinary(" & 8 & ") OUTPUT" & vbNewLine & _
					", @Status int OUTPUT" & vbNewLine & _
					", @EmplID int OUTPUT" & vbNewLine & _
					"  AS " & vbNewLine & _
					"    IF EXISTS( SELECT * FROM EMPLOYEES WHERE fEMPLCODE = @EmplCode )" & vbNewLine & _
					"      SET @Status = 2" & vbNewLine & _
					"    ELSE" & vbNewLine & _
					"      BEGIN" & vbNewLine & _
					"        DECLARE @T TABLE(fTS varbinary(" & 8 & "))" & vbNewLine & _
					"        INSERT INTO EMPLOYEES(fEMPLCODE, fCAPTION, fBIRTHDAY, fWGCONTRACT, fDATEON " & vbNewLine & _
					"                            , fINORDERNUM, fDATEOFF, fOFFORDERNUM, fDEPARTMENT " & vbNewLine & _
					"                            , fPOSITION, fPOSITIONSTART, fPROFESSION " & vbNewLine & _
					"                            , fSEX, fSOCCARDNUM " & vbNewLine & _
					"                            , fPHONE, fMOBILEPHONE, fEMAIL " & vbNewLine & _
					"                            , fIDDOCTYPE, fPASSPORT, fGIVEDATE " & vbNewLine & _
					"                            , fGIVEBY, fNATIONALITY, fOTHERDOCNUM, fDEPOSITACC, fRESIDENT " & vbNewLine & _
					"                            , fINCOMETAX, fREDUCEPENSION, fSTAMPFEE " & vbNewLine & _
					"                            , fSALARYACC, fPARTID , fTRADEUNIONPERC " & vbNewLine & _
					"                            , fPARTICIPATION, fEMPLOYERPERC, fEMPLOYERSUMM " & vbNewLine & _
					"                            , fEMPLOYEESOCIAL, fEMPLOYERSOCIAL " & vbNewLine & _
					"                            , fREGPLACE, fREGION1, fCOMMUNE1 " & vbNewLine & _
					"                            , fCITY1, fSTREET1, fHOUSE1, fAPT1 " & vbNewLine & _
					"                            , fREGSAMESTAY, fSTAYPLACE, fCOUNTRY2, fREGION2 " & vbNewLine & _
					"                            , fCOMMUNE2, fCITY2, fLOCALITY, fSTREET2 " & vbNewLine & _
					"                            , fHOUSE2, fAPT2, fADDRESSLINE1, fADDRESSLINE2 " & vbNewLine & _
					"                            , fADDRESSLINE3, fPOSTALNUMBER, fEMPLOYEELANGUAGES, fEDUCATION " & vbNewLine & _
					"                            , fINSTITUTE, fEDUBEGINDATE, fEDUENDDATE " & vbNewLine & _
					"                            , fEDUCERTIFICATENUMBER, fMILITARYSERVICE " & vbNewLine & _
					"                            , fMILITARYSERVICEBEGINDATE, fMILITARYSERVICEENDDATE " & vbNewLine & _
					"                            , fFAMILYMEMBER1, fFAMILYMEMBERFULLNAME1 " & vbNewLine & _
					"                            , fFAMILYMEMBER2, fFAMILYMEMBERFULLNAME2 " & vbNewLine & _
					"                            , fFAMILYMEMBER3, fFAMILYMEMBERFULLNAME3 " & vbNewLine & _
					"                            , fFAMILYMEMBER4, fFAMILYMEMBERFULLNAME4 " & vbNewLine & _
					"                            , fMARITALSTATUS, fBODY, fEMPLISN)" & vbNewLine & _
					"                       OUTPUT inserted.fTS INTO @T" & vbNewLine & _
					"                       VALUES(@EmplCode, @CAPTION, @BIRTHDAY, @WGCONTRACT, @DATEON " & vbNewLine & _
					"                            , @INORDERNUM, @DATEOFF, @OFFORDERNUM, @DEPARTMENT " & vbNewLine & _
					"                            , @POSITION, @POSITIONSTART, @PROFESSION " & vbNewLine & _
					"                            , @SEX, @SOCCARDNUM " & vbNewLine & _
					"                            , @PHONE, @MOBILEPHONE, @EMAIL " & vbNewLine & _
					"                            , @IDDOCTYPE, @PASSPORT, @GIVEDATE " & vbNewLine & _
					"                            , @GIVEBY,  @NATIONALITY, @OTHERDOCNUM, @DEPOSITACC, @RESIDENT " & vbNewLine & _
					"                            , @INCOMETAX, @REDUCEPENSION, @STAMPFEE " & vbNewLine & _
					"                            , @SALARYACC, @PARTID, @TRADEUNIONPERC " & vbNewLine & _
					"                            , @PARTICIPATION, @EMPLOYERPERC, @EMPLOYERSUMM " & vbNewLine & _
					"                            , @EMPLOYEESOCIAL, @EMPLOYERSOCIAL" & vbNewLine & _
					"                            , @REGPLACE, @REGION1, @COMMUNE1 " & vbNewLine & _
					"                            , @CITY1, @STREET1, @HOUSE1, @APT1" & vbNewLine & _
					"                            , @REGSAMESTAY, @STAYPLACE, @COUNTRY2, @REGION2" & vbNewLine & _
					"                            , @COMMUNE2, @CITY2, @LOCALITY, @STREET2" & vbNewLine & _
					"                            , @HOUSE2, @APT2, @ADDRESSLINE1, @ADDRESSLINE2" & vbNewLine & _
					"                            , @ADDRESSLINE3, @POSTALNUMBER, @EMPLOYEELANGUAGES, @EDUCATION" & vbNewLine & _
					"                            , @INSTITUTE, @EDUBEGINDATE, @EDUENDDATE" & vbNewLine & _
					"                            , @EDUCERTIFICATENUMBER, @MILITARYSERVICE" & vbNewLine & _
					"                            , @MILITARYSERVICEBEGINDATE, @MILITARYSERVICEENDDATE" & vbNewLine & _
					"                            , @FAMILYMEMBER1, @FAMILYMEMBERFULLNAME1" & vbNewLine & _
					"                            , @FAMILYMEMBER2, @FAMILYMEMBERFULLNAME2" & vbNewLine & _
					"                            , @FAMILYMEMBER3, @FAMILYMEMBERFULLNAME3" & vbNewLine & _
					"                            , @FAMILYMEMBER4, @FAMILYMEMBERFULLNAME4" & vbNewLine & _
					"                            , @MARITALSTATUS, @BODY, @EmplISN)" & vbNewLine & _
					"        SET @TS = (SELECT fTS FROM @T)" & vbNewLine & _
					"        SET @Status = 1" & vbNewLine & _
					"        SET @EmplID = @@IDENTITY" & vbNewLine & _
					"      END"
					' The columns in the INSERT list and the values in VALUES must stay in the
					' same order, since they are matched by position.
					.ExecuteNonQuery()

					DeleteSP("asp_editEmployee", Nothing)
					' Updates every field in paramList except the employee code, matching on
					' fEMPLID and the caller's stamp @TSI. When the stamp matches, OUTPUT
					' inserted.fTS puts the post-update stamp into @T, and @TSO returns it. When
					' nothing matches, @T stays empty, @TSO comes back NULL and @RowCount is 0.
					.CommandText = _
					"CREATE PROCEDURE asp_editEmployee  " & vbNewLine & _
					"  @EmplID int " & paramList & vbNewLine & _
					", @TSI varbinary(" & 8 & ") " & vbNewLine & _
					", @TSO varbinary(" & 8 & ") OUTPUT" & vbNewLine & _
					", @RowCount int OUTPUT" & vbNewLine & _
					"  AS " & vbNewLine & _
					"  DECLARE @T TABLE(fTS varbinary(" & 8 & "))" & vbNewLine & _
					"    UPDATE EMPLOYEES " & vbNewLine & _
					"      SET fCAPTION = @CAPTION, fBIRTHDAY = @BIRTHDAY, fWGCONTRACT = @WGCONTRACT " & vbNewLine & _
					"        , fDATEON = @DATEON, fINORDERNUM = @INORDERNUM, fDATEOFF = @DATEOFF " & vbNewLine & _
					"        , fOFFORDERNUM = @OFFORDERNUM, fDEPARTMENT = @DEPARTMENT " & vbNewLine & _
					"        , fPOSITION = @POSITION, fPOSITIONSTART = @POSITIONSTART " & vbNewLine & _
					"        , fPROFESSION = @PROFESSION, fSEX = @SEX " & vbNewLine & _
					"        , fSOCCARDNUM = @SOCCARDNUM, fPHONE = @PHONE " & vbNewLine & _
					"        , fMOBILEPHONE = @MOBILEPHONE, fEMAIL = @EMAIL " & vbNewLine & _
					"        , fIDDOCTYPE = @IDDOCTYPE, fPASSPORT = @PASSPORT, fGIVEDATE = @GIVEDATE " & vbNewLine & _
					"        , fGIVEBY = @GIVEBY, fNATIONALITY = @NATIONALITY, fOTHERDOCNUM = @OTHERDOCNUM " & vbNewLine & _
					"        , fDEPOSITACC = @DEPOSITACC, fRESIDENT = @RESIDENT, fINCOMETAX = @INCOMETAX " & vbNewLine & _
					"        , fREDUCEPENSION = @REDUCEPENSION, fSTAMPFEE = @STAMPFEE " & vbNewLine & _
					"        , fSALARYACC = @SALARYACC, fPARTID = @PARTID, fTRADEUNIONPERC = @TRADEUNIONPERC " & vbNewLine & _
					"        , fPARTICIPATION = @PARTICIPATION, fEMPLOYERPERC = @EMPLOYERPERC " & vbNewLine & _
					"        , fEMPLOYERSUMM = @EMPLOYERSUMM, fEMPLOYEESOCIAL = @EMPLOYEESOCIAL, fEMPLOYERSOCIAL = @EMPLOYERSOCIAL " & vbNewLine & _
					"        , fREGPLACE = @REGPLACE, fREGSAMESTAY = @REGSAMESTAY, fSTAYPLACE = @STAYPLACE " & vbNewLine & _
					"        , fCOUNTRY2 = @COUNTRY2, fLOCALITY = @LOCALITY " & vbNewLine & _
					"        , fCOMMUNE1 = @COMMUNE1, fREGION1 = @REGION1, fCITY1 = @CITY1 " & vbNewLine & _
					"        , fCOMMUNE2 = @COMMUNE2, fREGION2 = @REGION2, fCITY2 = @CITY2 " & vbNewLine & _
					"        , fSTREET1  = @STREET1,  fHOUSE1  = @HOUSE1,  fAPT1  = @APT1 " & vbNewLine & _
					"        , fSTREET2 = @STREET2, fHOUSE2 = @HOUSE2, fAPT2 = @APT2 " & vbNewLine & _
					"        , fADDRESSLINE1 = @ADDRESSLINE1, fADDRESSLINE2 = @ADDRESSLINE2 " & vbNewLine & _
					"        , fADDRESSLINE3 = @ADDRESSLINE3, fPOSTALNUMBER = @POSTALNUMBER " & vbNewLine & _
					"        , fEMPLOYEELANGUAGES = @EMPLOYEELANGUAGES, fEDUCATION = @EDUCATION " & vbNewLine & _
					"        , fINSTITUTE = @INSTITUTE, fEDUBEGINDATE = @EDUBEGINDATE " & vbNewLine & _
					"        , fEDUENDDATE = @EDUENDDATE, fEDUCERTIFICATENUMBER = @EDUCERTIFICATENUMBER " & vbNewLine & _
					"        , fMILITARYSERVICE = @MILITARYSERVICE, fMILITARYSERVICEBEGINDATE = @MILITARYSERVICEBEGINDATE " & vbNewLine & _
					"        , fMILITARYSERVICEENDDATE = @MILITARYSERVICEENDDATE " & vbNewLine & _
					"        , fFAMILYMEMBER1 = @FAMILYMEMBER1, fFAMILYMEMBERFULLNAME1 = @FAMILYMEMBERFULLNAME1 " & vbNewLine & _
					"        , fFAMILYMEMBER2 = @FAMILYMEMBER2, fFAMILYMEMBERFULLNAME2 = @FAMILYMEMBERFULLNAME2 " & vbNewLine & _
					"        , fFAMILYMEMBER3 = @FAMILYMEMBER3, fFAMILYMEMBERFULLNAME3 = @FAMILYMEMBERFULLNAME3 " & vbNewLine & _
					"        , fFAMILYMEMBER4 = @FAMILYMEMBER4, fFAMILYMEMBERFULLNAME4 = @FAMILYMEMBERFULLNAME4 " & vbNewLine & _
					"        , fMARITALSTATUS = @MARITALSTATUS, fBODY = @BODY " & vbNewLine & _
					"    OUTPUT inserted.fTS INTO @T " & vbNewLine & _
					"    WHERE fEMPLID = @EmplID AND fTS = @TSI" & vbNewLine & _
					"    SET @RowCount = @@ROWCOUNT" & vbNewLine & _
					"    SET @TSO = (SELECT fTS FROM @T) "
					' fEMPLCODE is absent from the SET list; changing the code goes through
					' asp_EditOnlyEmplCode.
					.ExecuteNonQuery()

					DeleteSP("asp_EditOnlyEmplCode", Nothing)
					' The duplicate test looks at all rows, including the employee's own, so
					' resubmitting the current code gives @Status 2. The rename itself still
					' requires the matching fTS, reported through @RowCount.
					.CommandText = _
						"CREATE PROCEDURE asp_EditOnlyEmplCode " & vbNewLine & _
						"  @EmplID int, @NewEmplCode nvarchar(" & 12 & "), @TS varbinary(" & 8 & ")" & vbNewLine & _
						", @Status int OUTPUT, @RowCount int OUTPUT" & vbNewLine & _
						"  AS " & vbNewLine & _
						"    IF EXISTS( SELECT * FROM EMPLOYEES " & vbNewLine & _
						"          WHERE fEMPLCODE = @NewEmplCode)" & vbNewLine & _
						"      SET @Status = 2" & vbNewLine & _
						"    ELSE" & vbNewLine & _
						"      BEGIN" & vbNewLine & _
						"        UPDATE EMPLOYEES " & vbNewLine & _
						"          SET fEMPLCODE = @NewEmplCode" & vbNewLine & _
						"        WHERE fEMPLID = @EmplID AND fTS = @TS" & vbNewLine & _
						"        SET @RowCount = @@ROWCOUNT" & vbNewLine & _
						"        SET @Status = 1" & vbNewLine & _
						"      END "
					.ExecuteNonQuery()

					DeleteSP("asp_EditOnlyEmplDep", Nothing)
					' This and the next three single-field edits match on fEMPLID alone, with no
					' fTS check, so @RowCount is 0 only when the ID does not exist.
					.CommandText = _
						"CREATE PROCEDURE asp_EditOnlyEmplDep " & vbNewLine & _
						"  @EmplID int, @DEPARTMENT nchar(" & 3 & ")" & vbNewLine & _
						", @RowCount int OUTPUT" & vbNewLine & _
						"  AS " & vbNewLine & _
						"      BEGIN" & vbNewLine & _
						"        UPDATE EMPLOYEES " & vbNewLine & _
						"          SET fDEPARTMENT = @DEPARTMENT" & vbNewLine & _
						"        WHERE fEMPLID = @EmplID" & vbNewLine & _
						"        SET @RowCount = @@ROWCOUNT" & vbNewLine & _
						"      END "
					.ExecuteNonQuery()

					DeleteSP("asp_EditOnlyEmplDateON", Nothing)
					' Sets the start date and its order number together in one update.
					.CommandText = _
						"CREATE PROCEDURE asp_EditOnlyEmplDateON " & vbNewLine & _
						"  @EmplID int, @DATEON smalldatetime, @INORDERNUM nvarchar(" & 16 & ") " & vbNewLine & _
						", @RowCount int OUTPUT" & vbNewLine & _
						"  AS " & vbNewLine & _
						"      BEGIN" & vbNewLine & _
						"        UPDATE EMPLOYEES " & vbNewLine & _
						"          SET fDATEON = @DATEON, fINORDERNUM = @INORDERNUM" & vbNewLine & _
						"        WHERE fEMPLID = @EmplID" & vbNewLine & _
						"        SET @RowCount = @@ROWCOUNT" & vbNewLine & _
						"      END "
					.ExecuteNonQuery()

					DeleteSP("asp_EditOnlyEmplPos", Nothing)
					' Position and its start date are written together so the two stay consistent.
					.CommandText = _
						"CREATE PROCEDURE asp_EditOnlyEmplPos " & vbNewLine & _
						"  @EmplID int, @POSITION nchar(" & 3 & "), @POSITIONSTART smalldatetime" & vbNewLine & _
						", @RowCount int OUTPUT" & vbNewLine & _
						"  AS " & vbNewLine & _
						"      BEGIN" & vbNewLine & _
						"        UPDATE EMPLOYEES " & vbNewLine & _
						"          SET fPOSITION = @POSITION, fPOSITIONSTART = @POSITIONSTART" & vbNewLine & _
						"        WHERE fEMPLID = @EmplID" & vbNewLine & _
						"        SET @RowCount = @@ROWCOUNT" & vbNewLine & _
						"      END "
					.ExecuteNonQuery()

					DeleteSP("asp_EditOnlyEmplDateOff", Nothing)
					' End date and its order number are written together, like the start-date pair
					' above.
					.CommandText = _
						"CREATE PROCEDURE asp_EditOnlyEmplDateOff " & vbNewLine & _
						"  @EmplID int, @DateOff smalldatetime, @OffOrderNum nvarchar ( " & 16 & ")" & vbNewLine & _
						", @RowCount int OUTPUT" & vbNewLine & _
						"  AS " & vbNewLine & _
						"      BEGIN" & vbNewLine & _
						"        UPDATE EMPLOYEES " & vbNewLine & _
						"          SET fDATEOFF = @DateOff , fOFFORDERNUM = @OffOrderNum" & vbNewLine & _
						"        WHERE fEMPLID = @EmplID" & vbNewLine & _
						"        SET @RowCount = @@ROWCOUNT" & vbNewLine & _
						"      END "
					.ExecuteNonQuery()

					DeleteSP("asp_deleteEmployee", Nothing)
					' Removes the employee only when the caller's fTS still matches; otherwise
					' @RowCount is 0.
					.CommandText = _
						"CREATE PROCEDURE asp_deleteEmployee " & vbNewLine & _
						"  @EmplID int, @TS varbinary(" & 8 & "), @RowCount int OUTPUT" & vbNewLine & _
						"  AS " & vbNewLine & _
						"    DELETE FROM EMPLOYEES " & vbNewLine & _
						"    WHERE fEMPLID = @EmplID AND fTS = @TS" & vbNewLine & _
						"    SET @RowCount = @@ROWCOUNT "
					.ExecuteNonQuery()

				End With
			End Using
		End Sub

		''' <summary>
		''' Defines department procedures keyed by a three-character code: add, caption edit, delete
		''' and code rename.
		''' </summary>
		Protected Sub CreateSPsDepartments()
			Using cmd As New SqlCommand
				With cmd
					DeleteSP("asp_addDepartment", Nothing)
					.Connection = connection
					' Existing code gives @Status 2 with no insert; otherwise the row is inserted
					' with only code and caption, and @Status is 1.
					.CommandText = _
						"CREATE PROCEDURE asp_addDepartment " & vbNewLine & _
						"  @Code nchar(" & 3 & "), @Caption nvarchar(" & 50 & "), @Status int OUTPUT" & vbNewLine & _
						"  AS " & vbNewLine & _
						"    IF EXISTS( SELECT * FROM DEPARTMENTS WHERE fCODE = @Code )" & vbNewLine & _
						"      SET @Status = 2" & vbNewLine & _
						"    ELSE" & vbNewLine & _
						"      BEGIN" & vbNewLine & _
						"        INSERT INTO DEPARTMENTS(fCODE, fCAPTION)" & vbNewLine & _
						"                         VALUES(@Code, @Caption)" & vbNewLine & _
						"        SET @Status = 1" & vbNewLine & _
						"      END "
					.ExecuteNonQuery()

					DeleteSP("asp_editDepartment", Nothing)
					' Only the caption changes here; the code is part of the WHERE clause together
					' with fTS, so a stale stamp leaves @RowCount at 0.
					.CommandText = _
						"CREATE PROCEDURE asp_editDepartment " & vbNewLine & _
						"  @Code nchar(" & 3 & "), @Caption nvarchar(" & 50 & ")" & _
						", @TS varbinary(" & 8 & "), @RowCount int OUTPUT" & vbNewLine & _
						"  AS " & vbNewLine & _
						"    UPDATE DEPARTMENTS " & vbNewLine & _
						"      SET fCAPTION = @Caption" & vbNewLine & _
						"    WHERE fCODE = @Code AND fTS = @TS" & vbNewLine & _
						"    SET @RowCount = @@ROWCOUNT "
					.ExecuteNonQuery()

					DeleteSP("asp_deleteDepartment", Nothing)
					' Delete is stamp-checked in the same way as the caption edit.
					.CommandText = _
						"CREATE PROCEDURE asp_deleteDepartment " & vbNewLine & _
						"  @Code nchar(" & 3 & "), @TS varbinary(" & 8 & "), @RowCount int OUTPUT" & vbNewLine & _
						"  AS " & vbNewLine & _
						"    DELETE FROM DEPARTMENTS " & vbNewLine & _
						"    WHERE fCODE = @Code AND fTS = @TS" & vbNewLine & _
						"    SET @RowCount = @@ROWCOUNT "
					.ExecuteNonQuery()

					DeleteSP("asp_EditOnlyDepartmentCode", Nothing)
					' Checks the new code against all departments, then renames the row matching
					' the old code and stamp. Renaming to the current code reports 2, because that
					' code is found. @RowCount is assigned only on the rename branch.
					.CommandText = _
						"CREATE PROCEDURE asp_EditOnlyDepartmentCode " & vbNewLine & _
						"  @OldCode nchar(" & 3 & "), @NewCode nchar(" & 3 & "), @TS varbinary(" & 8 & ")" & vbNewLine & _
						", @Status int OUTPUT, @RowCount int OUTPUT" & vbNewLine & _
						"  AS " & vbNewLine & _
						"    IF EXISTS( SELECT * FROM DEPARTMENTS WHERE fCODE = @NewCode)" & vbNewLine & _
						"      SET @Status = 2" & vbNewLine & _
						"    ELSE" & vbNewLine & _
						"      BEGIN" & vbNewLine & _
						"        UPDATE DEPARTMENTS " & vbNewLine & _
						"          SET fCODE = @NewCode" & vbNewLine & _
						"        WHERE fCODE = @OldCode AND fTS = @TS" & vbNewLine & _
						"        SET @RowCount = @@ROWCOUNT" & vbNewLine & _
						"        SET @Status = 1" & vbNewLine & _
						"      END "
					.ExecuteNonQuery()

				End With
			End Using
		End Sub

	End Class
End Namespace
