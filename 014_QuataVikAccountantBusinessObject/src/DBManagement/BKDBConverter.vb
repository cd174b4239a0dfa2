' Builds a new destination database and fills it from a source database on the same server.
' Convert first creates the schema through the inherited Create. It then copies table by table,
' using INSERT ... SELECT statements that reach the source through [name]..TABLE names on the
' inherited connection. After that it sets new parameter defaults, imports reference tables from
' XML files, creates procedures and views, and re-stores invoice documents through the
' business-object server. Finally it registers the database and its users in the master database
' and stamps the version. mCurrentDestinationDataVersion must be set before any copy step, because
' every version-dependent column list is built from it. Messages and exceptions from the server go
' to a log file whose path is reported at the end only when something was written to it.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports QuataVik.Core

Namespace DBManagement
#Region "Classes/FromBUHv140_V7DBConverter"
	''' <summary>
	''' State BookKeeper Database Converter Class for Converting from v1.40 version of DB to v7 version
	''' </summary>
	Friend Class BKDBConverter
		Inherits DBCreater
	
#Region "implementation lists"
		''' <summary>
		''' Raised with a readable message and a tag. The tag is empty for general steps, the table
		''' name for counted table progress, or "MakeInvoicesToDraft" for the document loop. At the
		''' end of Convert the message carries the log file path when anything was logged.
		''' </summary>
		Public Event ConvertProgress(ByVal msg As String, ByVal Tag As String)

		''' <summary>
		''' Declared WithEvents so that MessageListener and ExceptionListener receive the server's
		''' message and exception events. The same server also supplies parameters, document
		''' services and transactions for the conversion.
		''' </summary>
		Private WithEvents mConvertBOS As BusinessObjectsServer

		Const strOLD As String = "OLD"
		Const strOLDdot As String = "OLD."
		''' <summary>
		''' Percentage of the document total between progress events in MakeInvoicesToDraft. With 2,
		''' a run of 500 documents gives CInt(500 * 2 / 100) = 10, so an event is raised every 10th
		''' document.
		''' </summary>
		Const PercentRaiseEventProcessed As Integer = 2

		''' <summary>
		''' Events in conversion are raised only for a portion of 
		''' messages, to reduce the number of events in a move operation
		''' </summary>
		''' <remarks></remarks>
		Private ProcessedDivider As Integer = 1

#End Region

#Region "LogFile"
		''' <summary>
		''' Built in the constructor from the working directory plus month, day, hour and minute,
		''' with no year. Because the writer opens in append mode, two runs started in the same
		''' minute write into the same file.
		''' </summary>
		Friend FileName As String
		''' <summary>
		''' Opened in the constructor and released at the end of Convert. Every log line goes
		''' through it.
		''' </summary>
		Friend SW As StreamWriter
        ''' <summary>
        ''' Incremented by both listeners for every entry they write. Convert reports the log path
        ''' only when it is above zero.
        ''' </summary>
        Private ErrorMessageCount As Integer
#End Region

		''' <summary>
		''' Set by Convert and compared with the three thresholds below. It decides which source
		''' columns are read and which are replaced by constants.
		''' </summary>
		Private mCurrentDestinationDataVersion As Integer

		''' <summary>
		''' At or above this value the copy reads fSPEC, fIBANCODE, fUNITID, the quantity and price
		''' columns of RECEIVEDSERVICELIST and the BANKTRANSACTIONS table. Below it they are filled
		''' with constants, or the table is skipped.
		''' </summary>
		Const BookKeeperVersionWhereExistSPEC As Integer = 602
		''' <summary>
		''' At or above this value fVATTYPE, fPRICEVAT and fVAT are copied from the source. Below it
		''' fVATTYPE is inserted empty, and Convert later fills it from fBODY.
		''' </summary>
		Const BookKeeperVersionWhereExistVATType As Integer = 604
		''' <summary>
		''' At or above this value fPATH and fPARENT of PARTTYPE and MATERGRP and fSWIFTCODE of
		''' BANKAM are copied. Below it fPATH takes the row's own fCODE and fPARENT or fSWIFTCODE
		''' becomes an empty string.
		''' </summary>
		Const BookKeeperVersionWhereExistSWIFTCODE As Integer = 607
		'=====================
        Friend Sub New(ByVal mBOS As BusinessObjectsServer)
            ' The base class receives the server's connection. All table-copy commands below run
            ' on that inherited connection.
            MyBase.New(mBOS.Connection())

            Me.mConvertBOS = mBOS
			' The name has minute precision and no year, so the same name can recur and the
			' existing file is appended to.
			FileName = Directory.GetCurrentDirectory & "\DBConverterLog_" & Format(Date.Now, "MMdd_HHmm") & ".txt"
			' Append mode with UTF-8, so localized captions and messages are written without loss.
			SW = New StreamWriter(FileName, True, Encoding.UTF8)

            ErrorMessageCount = 0
        End Sub


        ''' <param name="SourceDBName"></param>
        ''' <param name="DestinationDBName"></param>
        ''' <param name="Caption"></param>
        ''' <param name="CurrentDestinationDataVersion"></param>
        ''' <remarks></remarks>
        Public Sub Convert(ByVal SourceDBName As String, _
					   ByVal DestinationDBName As String, _
					   ByVal Caption As String, _
					   ByVal CurrentDestinationDataVersion As Integer)

			' Must be assigned before any Convert* step, because those steps read it while
			' assembling their SELECT lists.
			mCurrentDestinationDataVersion = CurrentDestinationDataVersion

            'create new parameter database
            Create()

			' Reported after the empty destination schema has been created by the inherited Create
			' call.
			RaiseEvent ConvertProgress(String.Format(QuataVik.Core.Resources.DatabaseCreated, DestinationDBName), "")

            ' Closing brackets are doubled so the name can sit inside [ ] in the three-part names.
            ' A name A]B becomes [A]]B]. ConvertMasterDBPart gets the raw name because it passes
            ' the name as a parameter.
            Dim quotedSourceDBName As String = Replace(SourceDBName, "]", "]]")
            ' PARAMS is copied here, before ImportNewParameters. As a result, the defaults
            ' assigned there overwrite any copied values for the same parameters.
            ConvertGeneralTables(quotedSourceDBName)

            'Insert default storage code 001
            InsertDefaultStorageCode()
            ' Runs before ConvertNewListsTables because that step reads MTSaleExpenseAcc, which is
            ' set here, into fACCEXPENSE of every invoice row.
            ImportNewParameters(DestinationDBName)

            ' Accountant tables go first. ACCCORRS and CURREXCHG filter against the CHARTOFACC and
            ' CURR rows copied just before them, and RECEIVEDSERVICELIST later joins to the
            ' SERVICES rows copied here.
            ConvertAccountantTables(quotedSourceDBName)
            ConvertMaterialsTables(quotedSourceDBName)
            ConvertNewListsTables(quotedSourceDBName)

            ' DBManager works through the same business-object server, so its updates land in the
            ' destination database.
            Dim dbMGR As New DBManager(mConvertBOS)
			' For older sources fVATTYPE was inserted as an empty string. It is filled from the
			' document bodies here, before MakeInvoicesToDraft reads VATType to compute Summa1.
			If mCurrentDestinationDataVersion < BookKeeperVersionWhereExistVATType Then
				UpdateVATTypeFromBODYToColumn()
				dbMGR.UpdateMemOrdersSumm()
			End If

            ' Reference data that the source does not provide is loaded from XML files shipped
            ' with the application.
            ImportSalaryAndFATables(DestinationDBName)

            dbMGR.AddAdditional07FormulaCodes()

            RaiseEvent ConvertProgress(QuataVik.Core.Resources.CreatingSPs, "")
            ' UpdateVATTypeFromBODYToColumn has already called dbo.asf_GetRekvValue at this point,
            ' so that function must exist before this step.
            CreateStoredProcedures()
            CreateViews()

            ' Invoices are re-stored through the document layer rather than by SQL. This step
            ' therefore follows schema completion and all data copies.
            MakeInvoicesToDraft()

            ' Uses a separate master-database connection, and receives the unescaped source name
            ' because the name is sent as a parameter.
            ConvertMasterDBPart(SourceDBName, DestinationDBName, Caption)

            ImportTemplates(DestinationDBName)

            ' Runs last, so a run that throws in any earlier step leaves the version unstamped.
            UpdateDBVersion(DestinationDBName)

			' A nonzero count means the log holds messages, so its path is reported. Both branches
			' release the writer.
			If ErrorMessageCount > 0 Then
				RaiseEvent ConvertProgress(FileName, "")
				SW.Close()
			Else
				SW.Dispose()
			End If
        End Sub

		''' <summary>
		''' Without counts it raises only "table converting". With counts it appends "Processed/
		''' Total", tags the event with the table name, and when the two are equal also forwards the
		''' same text to the server's ListenMessage. Every call in this file passes only the table
		''' name, so the first branch is the one taken here.
		''' </summary>
		Private Sub RaiseEventTableConvertion(ByVal table As String, _
					Optional ByVal TotalCount As Integer = -1, _
					Optional ByVal Processed As Integer = -1)


			' -1 is the default for both optional counts and means no count was given.
			If TotalCount = -1 Then
				RaiseEvent ConvertProgress( _
					String.Format(Resources.Resources.TableConvertion, table), "")
			Else
				RaiseEvent ConvertProgress( _
					String.Format(Resources.Resources.TableConvertion, table) & _
					" " & Processed & "/ " & TotalCount, table)

				' Example: Processed 40 and TotalCount 40 send "... 40/ 40" both as an event and
				' to ListenMessage. Processed 39 raises only the event.
				If TotalCount = Processed Then
					'For providing information of operation finished (if is called in nextoperation and in same BOS)
					mConvertBOS.ListenMessage( _
						String.Format(Resources.Resources.TableConvertion, table) & _
						" " & Processed & "/ " & TotalCount, table)

				End If
			End If
		End Sub


        ''' <param name="SourceDBName"></param>
        ''' <param name="DestinationDBName"></param>
        ''' <param name="Caption"></param>
        ''' <remarks>
        ''' Converts master db part of database without connection to  it
        ''' </remarks>
        ''' 
        Private Sub ConvertMasterDBPart(ByVal SourceDBName As String, _
                ByVal DestinationDBName As String, _
                ByVal Caption As String)
            ' Opens its own master-database connection, independent of the inherited one, and
            ' disposes it when the block ends.
            Using con As SqlConnection = mConvertBOS.ConnectionManager().CreateSQLMasterDBConnection()
                Using cmd As SqlCommand = con.CreateCommand()
                    With cmd
                        ' Clears any existing registration of the destination name first. A rerun
                        ' for the same name then does not leave duplicate DATABASES or USERDB
                        ' rows.
                        .CommandText =
                        <String><![CDATA[DELETE FROM DATABASES WHERE fDBNAME = @DestinationDBName; 
DELETE FROM USERDB WHERE fDBNAME = @DestinationDBName; ]]></String>.Value
                        ' The same command object is reused for all four statements. Parameters
                        ' added here stay bound for the later statements that also use
                        ' @DestinationDBName.
                        .Parameters.Add("@DestinationDBName", SqlDbType.NVarChar, 20).Value = DestinationDBName
                        .ExecuteNonQuery()

                        ' Copies each user's subsystem grants from the source database name to the
                        ' destination name.
                        .CommandText =
                       <String><![CDATA[INSERT INTO USERDB(fUSERID,fDBNAME,fSUBSYSTEM) 
                                 SELECT fUSERID,@DestinationDBName,fSUBSYSTEM 
                                 FROM USERDB 
                                 WHERE fDBNAME=@SourceDBName]]></String>.Value
                        ' Added only now because the first statement did not reference it. From
                        ' here on the command carries both name parameters.
                        .Parameters.Add("@SourceDBName", SqlDbType.NVarChar, 20).Value = SourceDBName
                        .ExecuteNonQuery()

                        'For new version, sub-systems starting with IDroInvoice and MTRetail added for users of edrms
                        .CommandText =
                        <String><![CDATA[INSERT INTO USERDB(fUSERID,fDBNAME,fSUBSYSTEM) 
                                 SELECT fUSERID, fDBNAME, ]]></String>.Value _
                                             & CInt(Common.SubSystemTypes.MaterialsSS) _
                                             & <String><![CDATA[ 
                                 FROM USERDB 
                                 WHERE fDBNAME = @DestinationDBName
                                   AND fSUBSYSTEM = ]]></String>.Value _
                                               & CInt(Common.SubSystemTypes.AccountantSS) _
                                               &
<String><![CDATA[ 
                                 UNION ALL 
                                 SELECT fUSERID, fDBNAME, ]]></String>.Value _
                                             & CInt(Common.SubSystemTypes.ShortLifeItemsSS) _
                                             & <String><![CDATA[ 
                                 FROM USERDB 
                                 WHERE fDBNAME = @DestinationDBName
                                   AND fSUBSYSTEM = ]]></String>.Value _
                                               & CInt(Common.SubSystemTypes.AccountantSS) _
                                               &
<String><![CDATA[ 
                                 UNION ALL 
                                 SELECT fUSERID, fDBNAME, ]]></String>.Value _
                                             & CInt(Common.SubSystemTypes.FixedAssetsSS) _
                                             & <String><![CDATA[ 
                                 FROM USERDB 
                                 WHERE fDBNAME = @DestinationDBName
                                   AND fSUBSYSTEM = ]]></String>.Value _
                                               & CInt(Common.SubSystemTypes.AccountantSS) _
                                               &
<String><![CDATA[ 
                                 UNION ALL 
                                 SELECT fUSERID, fDBNAME, ]]></String>.Value _
                                             & CInt(Common.SubSystemTypes.BankSS) _
                                             & <String><![CDATA[ 
                                 FROM USERDB 
                                 WHERE fDBNAME = @DestinationDBName
                                   AND fSUBSYSTEM = ]]></String>.Value _
                                               & CInt(Common.SubSystemTypes.AccountantSS) _
                                               & <String><![CDATA[ 
                                 ]]></String>.Value
                        ' Every user holding the accountant subsystem on the destination gets four
                        ' more rows: materials, short-life items, fixed assets and bank, with
                        ' subsystem numbers inlined from the enum. A user with three grants
                        ' including accountant ends with seven rows.
                        .ExecuteNonQuery()


                        .CommandText =
                        <String><![CDATA[INSERT INTO DATABASES(fDBNAME, fCAPTION) 
                               VALUES(@DestinationDBName, @Caption) ]]></String>.Value
                        ' The caption parameter is added alongside the two name parameters, which
                        ' are still bound, and this statement inserts the database entry.
                        .Parameters.Add("@Caption", SqlDbType.NVarChar, 50).Value = Caption
                        .ExecuteNonQuery()
                    End With
                End Using
            End Using
        End Sub

#Region "Convert Part of DB MasterDBPart"
        ''' <param name="SourceDBName"></param>
        ''' <remarks></remarks>

		Protected Sub ConvertGeneralTables(ByVal SourceDBName As String)
			' PARAMS is copied first so that the two parameter adjustments in ConvertTablePARAMS
			' act on the copied values.
			ConvertTablePARAMS(SourceDBName)
			ConvertTableUserParams(SourceDBName)
			ConvertTableUserAccess(SourceDBName)
		End Sub
		''' <summary>
		''' Copies every parameter row except fPARID 600. It then applies two parameter adjustments
		''' through the server's Params object, which need the copied rows to be present.
		''' </summary>
		Protected Sub ConvertTablePARAMS(ByVal SourceDBName As String)
			RaiseEventTableConvertion("PARAMS")

			Using CMD As New SqlCommand
				CMD.Connection = connection
				CMD.CommandText =
					<String><![CDATA[INSERT INTO PARAMS (fPARID, fVALUE)
                          SELECT fPARID, fVALUE 
                          FROM ]]></String>.Value _
										 & "[" & SourceDBName & "]..PARAMS " _
										 &
					<String><![CDATA[ WHERE NOT fPARID in (600) ]]></String>.Value
				' Must run before the two Params calls below, which change parameters that this
				' insert has just created.
				CMD.ExecuteNonQuery()

				'appropriate settings are required after creating and transfer of param
				mConvertBOS.Params().ViceVersaAccConstFilterOffEAccPartParameter()
				mConvertBOS.Params().SwitchONAccConstRemByDayOnRedParameter()

			End Using
		End Sub
		''' <summary>
		''' Straight copy of per-user parameter rows with unchanged user and parameter IDs.
		''' </summary>
		Protected Sub ConvertTableUserParams(ByVal SourceDBName As String)
			RaiseEventTableConvertion("USERPARAMS")

            Using CMD As New SqlCommand
                CMD.Connection = connection
                CMD.CommandText =
                    <String><![CDATA[INSERT INTO USERPARAMS (fUSERID, fPARAMID, fVALUE)
                                SELECT  fUSERID, fPARAMID, fVALUE 
                                FROM ]]></String>.Value _
                        & "[" & SourceDBName & "]..USERPARAMS"

                CMD.ExecuteNonQuery()
            End Using
        End Sub
		''' <summary>
		''' Straight copy of per-user, per-subsystem access rights.
		''' </summary>
		Protected Sub ConvertTableUserAccess(ByVal SourceDBName As String)
			RaiseEventTableConvertion("USERACCESS")

            Using CMD As New SqlCommand
                CMD.Connection = connection
                CMD.CommandText = _
				<String><![CDATA[
                 INSERT INTO USERACCESS (fUSERID, fSUBSYSTEM, fACCESSID, fALLOWOPERATION, fALLOWVIEW)
                                   SELECT fUSERID, fSUBSYSTEM, fACCESSID, fALLOWOPERATION, fALLOWVIEW 
                                 FROM ]]></String>.Value _
                   & "[" & SourceDBName & "]..USERACCESS "

                CMD.ExecuteNonQuery()
            End Using
        End Sub

		''' <summary>
		''' Order matters: ACCCORRS and CURREXCHG check CHARTOFACC and CURR, which are filled first.
		''' Tables keyed by partner, service or document IDs follow the tables that define those
		''' IDs.
		''' </summary>
		Protected Sub ConvertAccountantTables(ByVal SourceDBName As String)

			ConvertTableChartOfAcc(SourceDBName)
			ConvertTableAccCorrs(SourceDBName)
			ConvertTableCurr(SourceDBName)
			ConvertTableCurrExchg(SourceDBName)
			ConvertTableAccountsInBank(SourceDBName)
			ConvertTableCashes(SourceDBName)
			ConvertTablePatterns(SourceDBName)
			ConvertTableStdComm(SourceDBName)
			ConvertTablePartners(SourceDBName)
			ConvertTablePartType(SourceDBName)
			ConvertTablePartnerAccountsInBank(SourceDBName)
            ConvertTablePartnerBusinessAddress(SourceDBName)
            ConvertTableDocuments(SourceDBName)
            ConvertTableDocumentsLog(SourceDBName)
            ConvertTableDOCSORDERNUMBERS(SourceDBName)
            ' The tax invoice number table is copied only under the Armenian localization.
            If QuataVik.Core.SettingsHelper.Localization = QuataVik.Core.Localizations.Armenia Then
                ConvertTableTaxInvoiceNumbers(SourceDBName)
            End If
            ConvertTableEntries(SourceDBName)
            ConvertTableDraftEntries(SourceDBName)
            ConvertTableAccRest(SourceDBName)
            ConvertTableBankAm(SourceDBName)
            ConvertTableFormulas(SourceDBName)
            ConvertTableQntUnit(SourceDBName)
            ConvertTableServices(SourceDBName)
            ConvertTableServPriceList(SourceDBName)
            ConvertTableIBTransactions(SourceDBName)
            ' BANKTRANSACTIONS is read only when the version is at or above the SPEC threshold.
            ' Otherwise the destination table stays empty.
            If mCurrentDestinationDataVersion >= BookKeeperVersionWhereExistSPEC Then
                ConvertTableBankTransactions(SourceDBName)
            End If

            ConvertTableDirsLog(SourceDBName)
        End Sub

        ''' <summary>
        ''' Copies the chart of accounts, setting both analytic flags to 0 for every account.
        ''' </summary>
        Protected Sub ConvertTableChartOfAcc(ByVal SourceDBName As String)
            RaiseEventTableConvertion("CHARTOFACC")

            Using CMD As New SqlCommand
                CMD.Connection = connection
                CMD.CommandText = _
					<String><![CDATA[INSERT INTO CHARTOFACC (fACC, fCAPTION, fPATH, fPARENT, fLEAF, fTYPE, fIDENT 
                      , fANALYTIC1, fANALYTIC2, fOFFBALANCE, fCURRENCIES) 
                 SELECT fACC, fCAPTION, fPATH, fPARENT, fLEAF, fTYPE, fIDENT 
                      ,          0,          0, fOFFBALANCE, fCURRENCIES  
                 FROM ]]></String>.Value & "[" & SourceDBName & "]..CHARTOFACC "

                CMD.ExecuteNonQuery()
            End Using
        End Sub

		''' <summary>
		''' Copies account correspondences, dropping any row whose account or correspondent account
		''' is missing from the new CHARTOFACC.
		''' </summary>
		Protected Sub ConvertTableAccCorrs(ByVal SourceDBName As String)
            RaiseEventTableConvertion("ACCCORRS")

            Using CMD As New SqlCommand
                CMD.Connection = connection
                ' For ACC CORRS FORM
                CMD.CommandText = _
					<String><![CDATA[INSERT INTO ACCCORRS (fACC, fACCCORR, fDESCR) 
               SELECT fACC, fACCCORR, fDESCR 
                 FROM ]]></String>.Value & "[" & SourceDBName & "]..ACCCORRS AS OLD" & _
<String><![CDATA[ WHERE 
     EXISTS (SELECT * FROM CHARTOFACC WHERE CHARTOFACC.fACC = OLD.fACC) 
 And EXISTS (SELECT * FROM CHARTOFACC WHERE CHARTOFACC.fACC = OLD.fACCCORR) ]]></String>.Value
                ' Example: a source row 5210 → 9999 is skipped when 9999 was not in the copied
                ' chart, while 5210 → 2211 is kept when both exist.
                CMD.ExecuteNonQuery()
            End Using
        End Sub

		''' <summary>
		''' Straight copy of currencies; CURREXCHG below depends on these rows.
		''' </summary>
		Protected Sub ConvertTableCurr(ByVal SourceDBName As String)
            RaiseEventTableConvertion("CURR")

            Using CMD As New SqlCommand
                CMD.Connection = connection
                CMD.CommandText = _
				<String><![CDATA[INSERT INTO CURR(fCUR, fCAPTION, fUNITNAME, fCENTNAME) 
          SELECT fCUR, fCAPTION, fUNITNAME, fCENTNAME 
            FROM ]]></String>.Value & "[" & SourceDBName & "]..CURR "
                CMD.ExecuteNonQuery()
            End Using
        End Sub

		''' <summary>
		''' Copies exchange rates, dropping rates for currencies that did not reach the new CURR
		''' table.
		''' </summary>
		Protected Sub ConvertTableCurrExchg(ByVal SourceDBName As String)
            RaiseEventTableConvertion("CURREXCHG")

            Using CMD As New SqlCommand
                CMD.Connection = connection
                CMD.CommandText = _
					<String><![CDATA[INSERT INTO CURREXCHG(fDATE, fCUR, fRATE, fBASE)
               SELECT fDATE, fCUR, fRATE, fBASE 
                 FROM ]]></String>.Value & "[" & SourceDBName & "]..CURREXCHG AS OLD" & _
<String><![CDATA[ WHERE EXISTS (SELECT * FROM CURR WHERE CURR.fCUR = OLD.fCUR)]]></String>.Value
                CMD.ExecuteNonQuery()
            End Using
        End Sub


		''' <summary>
		''' Straight copy of bank accounts, including the next-number counters.
		''' </summary>
		Protected Sub ConvertTableAccountsInBank(ByVal SourceDBName As String)
            RaiseEventTableConvertion("ACCOUNTSINBANK")

            Using CMD As New SqlCommand
                CMD.Connection = connection
                CMD.CommandText = _
					<String><![CDATA[INSERT INTO ACCOUNTSINBANK(fACCOUNT, fCAPTION, fACC, fDEFAULT, fNEXTNUM, fCURR, fBANKINGMODE)
                    SELECT fACCOUNT, fCAPTION, fACC, fDEFAULT, fNEXTNUM, fCURR, fBANKINGMODE 
                 FROM ]]></String>.Value & "[" & SourceDBName & "]..ACCOUNTSINBANK"
                CMD.ExecuteNonQuery()
            End Using
        End Sub

		''' <summary>
		''' Copies cash desks, and sets all seven cash-register columns the source lacks to empty
		''' strings.
		''' </summary>
		Protected Sub ConvertTableCashes(ByVal SourceDBName As String)
            RaiseEventTableConvertion("CASHES")

            Using CMD As New SqlCommand
                CMD.Connection = connection
                CMD.CommandText = _
					<String><![CDATA[INSERT INTO CASHES(fCODE, fCAPTION, fACC, fDEFAULT, fNEXTNUMIN, fNEXTNUMOUT, fCURR 
                  , fECRCRN, fECRIP, fECRPORT, fECRPASSWORD, fECRDEPWITHVAT, fECRDEPWITHOUTVAT, fECRPRINTMODE) 
             SELECT fCODE, fCAPTION, fACC, fDEFAULT, fNEXTNUMIN, fNEXTNUMOUT, fCURR 
                  , '', '', '', '', '', '', ''  
            FROM ]]></String>.Value & "[" & SourceDBName & "]..CASHES "

                CMD.ExecuteNonQuery()
            End Using
		End Sub

		''' <summary>
		''' Straight copy of entry patterns with their body text.
		''' </summary>
		Protected Sub ConvertTablePatterns(ByVal SourceDBName As String)
            RaiseEventTableConvertion("PATTERNS")

            Using CMD As New SqlCommand
                CMD.Connection = connection
                CMD.CommandText = _
					<String><![CDATA[INSERT INTO PATTERNS(fCODE, fCAPTION, fBODY) 
              SELECT fCODE, fCAPTION, fBODY 
              FROM ]]></String>.Value & "[" & SourceDBName & "]..PATTERNS"
                CMD.ExecuteNonQuery()
            End Using
        End Sub

		''' <summary>
		''' Straight copy of standard comments.
		''' </summary>
		Protected Sub ConvertTableStdComm(ByVal SourceDBName As String)
            RaiseEventTableConvertion("STDCOMM")

            Using CMD As New SqlCommand
                CMD.Connection = connection
                CMD.CommandText = _
					<String><![CDATA[INSERT INTO STDCOMM(fCODE, fCAPTION) 
             SELECT fCODE, fCAPTION 
             FROM ]]></String>.Value & "[" & SourceDBName & "]..STDCOMM"
                CMD.ExecuteNonQuery()
            End Using
        End Sub

		''' <summary>
		''' Copies partners with IDENTITY_INSERT so that fPARTID keeps its source values. Partner
		''' bank accounts, addresses, documents, entries and remainders copied later refer to those
		''' IDs.
		''' </summary>
		Protected Sub ConvertTablePartners(ByVal SourceDBName As String)
            RaiseEventTableConvertion("PARTNERS")

            Using CMD As New SqlCommand
                CMD.Connection = connection
                CMD.CommandText = "SET IDENTITY_INSERT PARTNERS ON"
                With CMD
                    .ExecuteNonQuery()
                    ' Columns missing from the source are filled as follows. fVATPAYER, fFOREIGN,
                    ' fACTORID, the discount and the B2B counters get 0. Text fields get empty
                    ' strings. fPARTISN gets NEWID(), so each partner receives a new unique GUID.
                    .CommandText =
                        <String><![CDATA[INSERT INTO PARTNERS(fPARTID, fPARTCODE, fCAPTION, fFULLCAPTION, fTYPE, fSETTLACC, fTAXCODE 
                   , fVATPAYER, fADDRESS, fBUSINESSADDRESS, fMANAGERPOST, fMANAGERFIO 
                   , fCHIEFACCPOST, fCHIEFACCFIO, fPARTSTATEREGISTER, fPASSPORT, fMAINAIM, fPHONE 
                   , fEMAIL, fFOREIGN, fCONTRACT, fACTORID, fPARTISN 
                   , fSALEDISCOUNTPERCENT, fBUYERADDITIONALDATA, fBUYERSHIPPINGMETHOD, fBYWHOMFIO  
                    , fAUTHORIZATIONNUMBER, fB2BSTATE, fB2BUSERCOUNT, fB2BPRODUCTCOUNT ) 
              Select fPARTID, fPARTCODE, fCAPTION, fFULLCAPTION, fTYPE, fSETTLACC, fTAXCODE 
                   ,         0, fADDRESS, fBUSINESSADDRESS, fMANAGERPOST, fMANAGERFIO 
                   , fCHIEFACCPOST, fCHIEFACCFIO, fPARTSTATEREGISTER, fPASSPORT, fMAINAIM, fPHONE 
                   , '', 0, '', 0, NEWID()
                   , 0 , '', '', '', ''  
                   , 0, 0, 0  
             FROM ]]></String>.Value & "[" & SourceDBName & "]..PARTNERS"
                    .ExecuteNonQuery()

                    ' SQL Server allows IDENTITY_INSERT on only one table per session. It is
                    ' switched off before any later table turns it on.
                    .CommandText = "SET IDENTITY_INSERT PARTNERS OFF"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

		''' <summary>
		''' Copies partner types. The tree columns depend on the version: with an older source,
		''' fPATH takes the type's own fCODE and fPARENT is an empty string.
		''' </summary>
		Protected Sub ConvertTablePartType(ByVal SourceDBName As String)
            RaiseEventTableConvertion("PARTTYPE")

            Using CMD As New SqlCommand
                With CMD
                    .Connection = connection
                    .CommandText = <String><![CDATA[INSERT INTO PARTTYPE(fCODE, fCAPTION, fPATH, fPARENT) 
              SELECT fCODE, fCAPTION ]]></String>.Value

                    ' Example: version 607 copies fPATH and fPARENT; version 606 writes fCODE into
                    ' fPATH and '' into fPARENT.
                    If mCurrentDestinationDataVersion >= BookKeeperVersionWhereExistSWIFTCODE Then
                        .CommandText &= ", fPATH, fPARENT "
                    Else
                        .CommandText &= ", fCODE, '' "
                    End If

                    .CommandText &= <String><![CDATA[ FROM ]]></String>.Value & "[" & SourceDBName & "]..PARTTYPE"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

		''' <summary>
		''' Straight copy of partner bank accounts, keyed by the partner IDs preserved in
		''' ConvertTablePartners.
		''' </summary>
		Protected Sub ConvertTablePartnerAccountsInBank(ByVal SourceDBName As String)
            RaiseEventTableConvertion("PARTACCOUNTSINBANK")

            Using CMD As New SqlCommand
                CMD.Connection = connection
                CMD.CommandText =
                    <String><![CDATA[INSERT INTO PARTACCOUNTSINBANK(fPARTID, fCAPTION, fACCOUNT, fDEFAULT)
                        SELECT fPARTID, fCAPTION, fACCOUNT, fDEFAULT 
                        FROM ]]></String>.Value & "[" & SourceDBName & "]..PARTACCOUNTSINBANK"

                CMD.ExecuteNonQuery()
            End Using
        End Sub

		''' <summary>
		''' Keeps source fROWID values through IDENTITY_INSERT and turns it off before the next
		''' table.
		''' </summary>
		Protected Sub ConvertTablePartnerBusinessAddress(ByVal SourceDBName As String)
            RaiseEventTableConvertion("PARTBUSINESSADDRESS")

            Using CMD As New SqlCommand
                CMD.Connection = connection
                CMD.CommandText = "SET IDENTITY_INSERT PARTBUSINESSADDRESS ON"
                With CMD
                    .ExecuteNonQuery()

                    .CommandText =
                        <String><![CDATA[INSERT INTO PARTBUSINESSADDRESS(fROWID, fPARTID, fCAPTION, fDEFAULT) 
                         SELECT fROWID, fPARTID, fCAPTION, fDEFAULT 
                         FROM ]]></String>.Value & "[" & SourceDBName & "]..PARTBUSINESSADDRESS"

                    .ExecuteNonQuery()

                    .CommandText = "SET IDENTITY_INSERT PARTBUSINESSADDRESS OFF"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Copies document headers. A one-hour command timeout allows for large document tables.
        ''' </summary>
        Protected Sub ConvertTableDocuments(ByVal SourceDBName As String)
            RaiseEventTableConvertion("DOCUMENTS")

            Using CMD As New SqlCommand
                With CMD
                    .Connection = connection
                    .CommandTimeout = 3600

                    ' fMTID, fEMPLIDRESPIN and fEMPLIDRESPOUT are set to -1 for every document;
                    ' fVATTYPE, fSPEC and fETLSTATE are appended below.
                    .CommandText =
                        <String><![CDATA[INSERT INTO DOCUMENTS(fISN, fDOCTYPE, fDOCSTATE, fDATE, fORDERNUM, fDOCNUM, fCUR, fSUMM
                     , fEXPTYPE, fINVN, fINVDATE
                     , fENTRYSTATE 
                     , fCOMMENT, fBODY, fPARTNAME, fBASEISN, fUSERID, fPARTID, fCRPARTID
                     , fMTID, fEMPLIDRESPIN, fEMPLIDRESPOUT, fVATTYPE, fSPEC, fETLSTATE)
                SELECT fISN, fDOCTYPE, fDOCSTATE, fDATE, fORDERNUM, fDOCNUM, fCUR, fSUMM
                     , fEXPTYPE, fINVN, fINVDATE
                     , fENTRYSTATE
                     , fCOMMENT, fBODY, fPARTNAME, fBASEISN, fUSERID, fPARTID, fCRPARTID
                     , -1, -1, -1 ]]></String>.Value

                    ' Version 603 gives fVATTYPE '' and the source fSPEC; 605 copies both; 601
                    ' gives '' for both. The empty fVATTYPE cases are filled later by
                    ' UpdateVATTypeFromBODYToColumn.
                    If mCurrentDestinationDataVersion >= BookKeeperVersionWhereExistSPEC Then
                        If mCurrentDestinationDataVersion < BookKeeperVersionWhereExistVATType Then
                            .CommandText &= ", '', fSPEC "
                        Else
                            .CommandText &= ", fVATTYPE, fSPEC "
                        End If
                    Else
                        .CommandText &= ", '', '' "
                    End If

                    ' fETLSTATE is '0' for every copied document.
                    .CommandText &= ", '0' "

                    .CommandText &= _
                        <String><![CDATA[ FROM ]]></String>.Value & "[" & SourceDBName & "]..DOCUMENTS"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub
		''' <summary>
		''' Straight copy of the document history log.
		''' </summary>
		Private Sub ConvertTableDocumentsLog(ByVal SourceDBName As String)
            RaiseEventTableConvertion("DOCUMENTSLOG")

            Using CMD As New SqlCommand
                CMD.Connection = connection
                CMD.CommandText =
                    <String><![CDATA[INSERT INTO DOCUMENTSLOG (fISN, fDATE, fUSERID, fSTATE, fOP, fCOMMENT, fCOMPNAME)
                   SELECT fISN, fDATE, fUSERID, fSTATE, fOP, fCOMMENT, fCOMPNAME 
                   FROM ]]></String>.Value & "[" & SourceDBName & "]..DOCUMENTSLOG"
                CMD.ExecuteNonQuery()
            End Using
        End Sub
		''' <summary>
		''' Straight copy of the per-date order number counters.
		''' </summary>
		Private Sub ConvertTableDOCSORDERNUMBERS(ByVal SourceDBName As String)
            RaiseEventTableConvertion("DOCSORDERNUMBERS")

            Using CMD As New SqlCommand
                CMD.Connection = connection
                CMD.CommandText =
                    <String><![CDATA[INSERT INTO DOCSORDERNUMBERS (fDATE, fORDERNUM) 
                       SELECT fDATE, fORDERNUM 
                       FROM ]]></String>.Value & "[" & SourceDBName & "]..DOCSORDERNUMBERS"
                CMD.ExecuteNonQuery()
            End Using
        End Sub

		''' <summary>
		''' Keeps source fID values under IDENTITY_INSERT; this table is reached only for the
		''' Armenian localization.
		''' </summary>
		Protected Sub ConvertTableTaxInvoiceNumbers(ByVal SourceDBName As String)
            RaiseEventTableConvertion("TAXINVOICENUMBERS")

            Using CMD As New SqlCommand
                CMD.Connection = connection
                CMD.CommandText = "SET IDENTITY_INSERT TAXINVOICENUMBERS ON"
                With CMD
                    .ExecuteNonQuery()

                    .CommandText =
                        <String><![CDATA[INSERT INTO TAXINVOICENUMBERS  
                               (fID, fRECEIPTDATE, fSERIAL, fNUMBER, fTYPE, fSPECIAL, fANNULED, fISN) 
                                   SELECT fID, fRECEIPTDATE, fSERIAL, fNUMBER, fTYPE, fSPECIAL, fANNULED, fISN 
                                    FROM ]]></String>.Value & "[" & SourceDBName & "]..TAXINVOICENUMBERS"
                    .ExecuteNonQuery()

                    .CommandText = "SET IDENTITY_INSERT TAXINVOICENUMBERS OFF"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

		''' <summary>
		''' Copies posted entries with a one-hour timeout. All four analytic columns, absent from
		''' the source, become empty strings.
		''' </summary>
		Protected Sub ConvertTableEntries(ByVal SourceDBName As String)
            RaiseEventTableConvertion("ENTRIES")

            Using CMD As New SqlCommand
                CMD.Connection = connection
                CMD.CommandTimeout = 3600

                CMD.CommandText = _
				<String><![CDATA[INSERT INTO ENTRIES (fDATE, fACC, fACCCOR, fPARTID, fPARTIDCOR, fCUR, fCURCOR 
                                              , fDBCR, fSUMM, fCURSUMM, fBASE 
                                             , fANALYTIC1, fANALYTIC1COR, fANALYTIC2, fANALYTIC2COR 
                                             , fDOCNUM, fCOMMENT, fTRANS, fUSERID, fOP, fSYSTEMGENERATE) 
                          SELECT  ]]></String>.Value & " fDATE, fACC, fACCCOR, fPARTID, fPARTIDCOR, fCUR, fCURCOR " _
                          & ", fDBCR, fSUMM, fCURSUMM, fBASE " _
                          &
<String><![CDATA[, '', '', '', ''
                                             , fDOCNUM, fCOMMENT, fTRANS, fUSERID, fOP, fSYSTEMGENERATE]]></String>.Value _
                          & " FROM [" & SourceDBName & "]..ENTRIES"
                CMD.ExecuteNonQuery()
            End Using
        End Sub

		''' <summary>
		''' Copies draft entries with the four analytic columns set to empty strings.
		''' </summary>
		Protected Sub ConvertTableDraftEntries(ByVal SourceDBName As String)
            RaiseEventTableConvertion("DRAFTENTRIES")

            Using CMD As New SqlCommand
                CMD.Connection = connection
                CMD.CommandTimeout = 3600
                ' The opening bracket ends the CDATA literal, and the name plus "]..DRAFTENTRIES"
                ' is appended, giving [source]..DRAFTENTRIES.
                CMD.CommandText =
                    <String><![CDATA[INSERT INTO DRAFTENTRIES (fACCDB, fACCCR, fPARTDBID, fPARTCRID, fCURRCODEDB, fCURRCODECR ]]></String>.Value _
                & <String><![CDATA[                          , fANALYTIC1DB, fANALYTIC1CR, fANALYTIC2DB, fANALYTIC2CR ]]></String>.Value _
                & <String><![CDATA[                          , fSUMM, fCURSUMM, fBASE, fCOMMENT, fOP, fTRANS)
                         SELECT  fACCDB, fACCCR, fPARTDBID, fPARTCRID, fCURRCODEDB, fCURRCODECR 
                                          , '', '', '', '' 
                                          , fSUMM, fCURSUMM, fBASE, fCOMMENT, fOP, fTRANS 
                                         FROM []]></String>.Value _
                & "" & SourceDBName & "]..DRAFTENTRIES"
                CMD.ExecuteNonQuery()
            End Using
        End Sub

		''' <summary>
		''' Copies account remainders, setting both analytic columns to empty strings. The bracket
		''' is split across literals the same way as in DRAFTENTRIES.
		''' </summary>
		Protected Sub ConvertTableAccRest(ByVal SourceDBName As String)
            RaiseEventTableConvertion("ACCREST")

            Using CMD As New SqlCommand
                CMD.Connection = connection
                CMD.CommandTimeout = 3600
                CMD.CommandText =
                    <String><![CDATA[INSERT INTO ACCREST(fACC, fPARTID, fCUR, fINITREM, fINITCURREM, fREM, fCURREM, fANALYTIC1, fANALYTIC2)
             SELECT fACC, fPARTID, fCUR, fINITREM, fINITCURREM, fREM, fCURREM, 
        ]]></String>.Value & "'', ''" &
        <String><![CDATA[ 
          FROM []]></String>.Value _
                & "" & SourceDBName & "]..ACCREST"
                CMD.ExecuteNonQuery()
            End Using
        End Sub

		''' <summary>
		''' Copies banks. fIBANCODE and fSWIFTCODE are read or set to '' depending on the version.
		''' </summary>
		Protected Sub ConvertTableBankAm(ByVal SourceDBName As String)
            RaiseEventTableConvertion("BANKAM")

            Using CMD As New SqlCommand
                With CMD
                    .Connection = connection
                    .CommandText = <String><![CDATA[INSERT INTO BANKAM(fCODE, fCAPTION, fIBANCODE, fSWIFTCODE) 
                                     SELECT fCODE, fCAPTION ]]></String>.Value

                    ' Example: version 610 copies both codes; 604 copies fIBANCODE with an empty
                    ' fSWIFTCODE; 600 leaves both empty.
                    If mCurrentDestinationDataVersion >= BookKeeperVersionWhereExistSPEC Then
                        .CommandText &= ", fIBANCODE "

                        If mCurrentDestinationDataVersion >= BookKeeperVersionWhereExistSWIFTCODE Then
                            .CommandText &= ", fSWIFTCODE "
                        Else
                            .CommandText &= ", '' "
                        End If
                    Else
                        .CommandText &= ", '' "
                        .CommandText &= ", '' "
                    End If

                    .CommandText &= <String><![CDATA[ 
                                     FROM ]]></String>.Value & "[" & SourceDBName & "]..BANKAM"

                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

		''' <summary>
		''' Straight copy of formulas and their expressions.
		''' </summary>
		Protected Sub ConvertTableFormulas(ByVal SourceDBName As String)
            RaiseEventTableConvertion("FORMULAS")

            Using CMD As New SqlCommand
                CMD.Connection = connection
                CMD.CommandText =
                    <String><![CDATA[INSERT INTO FORMULAS(fCODE, fCAPTION, fEXPRESSION) 
              SELECT fCODE, fCAPTION, fEXPRESSION 
              FROM ]]></String>.Value & "[" & SourceDBName & "]..FORMULAS"
                CMD.ExecuteNonQuery()
            End Using
        End Sub

		''' <summary>
		''' Copies quantity units. fUNITID is 0 for sources below the SPEC threshold.
		''' </summary>
		Protected Sub ConvertTableQntUnit(ByVal SourceDBName As String)
            RaiseEventTableConvertion("QNTUNIT")

            Using CMD As New SqlCommand
                With CMD
                    .Connection = connection
                    .CommandText =
                        <String><![CDATA[INSERT INTO QNTUNIT(fCODE, fCAPTION, fBRIEF, fFRACTION, fUNITID) 
                 SELECT fCODE, fCAPTION, fBRIEF, fFRACTION ]]></String>.Value

                    If mCurrentDestinationDataVersion >= BookKeeperVersionWhereExistSPEC Then
                        .CommandText &= ", fUNITID "
                    Else
                        .CommandText &= ", 0 "
                    End If

                    .CommandText &= <String><![CDATA[ 
                                 FROM ]]></String>.Value & "[" & SourceDBName & "]..QNTUNIT"

                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

		''' <summary>
		''' Copies services under IDENTITY_INSERT so that price lists and received-service rows keep
		''' matching fSERVID values.
		''' </summary>
		Protected Sub ConvertTableServices(ByVal SourceDBName As String)
            RaiseEventTableConvertion("SERVICES")

            Using CMD As New SqlCommand
                CMD.Connection = connection
                CMD.CommandText = "SET IDENTITY_INSERT SERVICES ON"
                With CMD
                    .ExecuteNonQuery()

                    ' Fills new columns with defaults: fCPACODE and fBARCODE empty, fVAT 1,
                    ' fEXPORTEDB2B 0.
                    .CommandText =
                        <String><![CDATA[INSERT INTO SERVICES(fSERVID, fSERVCODE, fCAPTION, fFULLCAPTION, fUNIT, fCPACODE, fACC, fBARCODE, fVAT, fEXPORTEDB2B) 
                  SELECT fSERVID, fSERVCODE, fCAPTION, fFULLCAPTION, fUNIT,       '', fACC,        '', 1 as fVAT, 0 ]]></String>.Value & " " & _
                        <String><![CDATA[ FROM ]]></String>.Value & "[" & SourceDBName & "]..SERVICES"
                    .ExecuteNonQuery()

                    .CommandText = "SET IDENTITY_INSERT SERVICES OFF"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

		''' <summary>
		''' Straight copy of service prices, relying on the fSERVID values kept above.
		''' </summary>
		Protected Sub ConvertTableServPriceList(ByVal SourceDBName As String)
            RaiseEventTableConvertion("SERVPRICELIST")

            Using CMD As New SqlCommand
                CMD.Connection = connection
                CMD.CommandText =
                    <String><![CDATA[INSERT INTO SERVPRICELIST(fDATE, fSERVID, fTYPE, fCUR, fPRICE)
                            SELECT fDATE, fSERVID, fTYPE, fCUR, fPRICE 
                          FROM ]]></String>.Value & "[" & SourceDBName & "]..SERVPRICELIST"
                CMD.ExecuteNonQuery()
            End Using
        End Sub

		''' <summary>
		''' Copies bank transaction imports with their source fID under IDENTITY_INSERT.
		''' </summary>
		Protected Sub ConvertTableIBTransactions(ByVal SourceDBName As String)
            RaiseEventTableConvertion("IBTRANSACTIONS")

            Using CMD As New SqlCommand
                CMD.Connection = connection
                CMD.CommandText = "SET IDENTITY_INSERT IBTRANSACTIONS ON"
                With CMD
                    .ExecuteNonQuery()
                    .CommandText = <String><![CDATA[INSERT INTO IBTRANSACTIONS(fID, fDATE, fACCOUNT, fDBCR, fSUMM, fCURSUMM, fCOMMENT 
                                 , fCORRACCOUNT, fCORRNAME, fDOCNUM, fBANKDOCID, fDOCID, fMATCHED) 
                            SELECT fID, fDATE, fACCOUNT, fDBCR, fSUMM, fCURSUMM, fCOMMENT 
                                 , fCORRACCOUNT, fCORRNAME, fDOCNUM, fBANKDOCID, fDOCID, fMATCHED 
                         FROM ]]></String>.Value _
                       & "[" & SourceDBName & "]..IBTRANSACTIONS"
                    .ExecuteNonQuery()

                    .CommandText = "SET IDENTITY_INSERT IBTRANSACTIONS OFF"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

		''' <summary>
		''' Reached only for sources at or above the SPEC threshold. Source fID values are kept.
		''' </summary>
		Protected Sub ConvertTableBankTransactions(ByVal SourceDBName As String)
            RaiseEventTableConvertion("BANKTRANSACTIONS")

            Using CMD As New SqlCommand
                CMD.Connection = connection
                CMD.CommandText = "SET IDENTITY_INSERT BANKTRANSACTIONS ON"
                With CMD
                    .ExecuteNonQuery()

                    ' fTRANSACTIONID is an empty string for every copied row; all other columns
                    ' copy one-to-one.
                    .CommandText = <String><![CDATA[INSERT INTO BANKTRANSACTIONS(fID, fDATE, fACCOUNT, fDIRECTION, fAMOUNT, fCUR, fCOMMENT 
                                  , fADDITIONALINFO, fCORRACCOUNT, fCORRNAME, fCORRTAXCODE, fCORRBANK 
                                  , fDOCNUM, fDOCDATE, fOPCODE, fTRANSACTIONID, fMATCHED)  
                           SELECT fID, fDATE, fACCOUNT, fDIRECTION, fAMOUNT, fCUR, fCOMMENT 
                                  , fADDITIONALINFO, fCORRACCOUNT, fCORRNAME, fCORRTAXCODE, fCORRBANK 
                                  , fDOCNUM, fDOCDATE, fOPCODE, '', fMATCHED 
                           FROM ]]></String>.Value _
                           & "[" & SourceDBName & "]..BANKTRANSACTIONS"

                    .ExecuteNonQuery()

                    .CommandText = "SET IDENTITY_INSERT BANKTRANSACTIONS OFF"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

		''' <summary>
		''' Straight copy of the directory change log, including its fID.
		''' </summary>
		Private Sub ConvertTableDirsLog(ByVal SourceDBName As String)
            RaiseEventTableConvertion("DIRSLOG")

            Using CMD As New SqlCommand
                CMD.Connection = connection
                CMD.CommandText =
                    <String><![CDATA[INSERT INTO DIRSLOG(fID, fITEMID, fDATE, fUSERID, fOP, fCOMMENT, fCOMPNAME) 
             SELECT fID, fITEMID, fDATE, fUSERID, fOP, fCOMMENT, fCOMPNAME
             FROM ]]></String>.Value & "[" & SourceDBName & "]..DIRSLOG"
                CMD.ExecuteNonQuery()
            End Using
        End Sub
#End Region

#Region "Convert Part of DB MTManagement"

		''' <summary>
		''' Groups are copied before materials, and materials before their price list.
		''' </summary>
		Protected Sub ConvertMaterialsTables(ByVal SourceDBName As String)
			ConvertTableMaterGrp(SourceDBName)
			ConvertTableMaterials(SourceDBName)
			ConvertTableMTPriceList(SourceDBName)
		End Sub

		''' <summary>
		''' Copies material groups. fPATH and fPARENT are handled the same way as in PARTTYPE.
		''' </summary>
		Protected Sub ConvertTableMaterGrp(ByVal SourceDBName As String)
            RaiseEventTableConvertion("MATERGRP")

            Using CMD As New SqlCommand
                With CMD
                    .Connection = connection
                    .CommandText = <String><![CDATA[INSERT INTO MATERGRP(fCODE, fCAPTION, fPATH, fPARENT) 
              SELECT fCODE, fCAPTION ]]></String>.Value

                    If mCurrentDestinationDataVersion >= BookKeeperVersionWhereExistSWIFTCODE Then
                        .CommandText &= ", fPATH, fPARENT "
                    Else
                        .CommandText &= ", fCODE, '' "
                    End If

                    .CommandText &= <String><![CDATA[ FROM ]]></String>.Value & "[" & SourceDBName & "]..MATERGRP"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

		''' <summary>
		''' Copies materials under IDENTITY_INSERT so that fMTID values survive for price lists and
		''' invoice rows.
		''' </summary>
		Protected Sub ConvertTableMaterials(ByVal SourceDBName As String)
            RaiseEventTableConvertion("MATERIALS")
            Dim exchgUnit As String = "1"
            ' This value goes into fEXPMETHOD of every material: '5' under the Armenian
            ' localization, '1' otherwise.
            If QuataVik.Core.SettingsHelper.Localization = Localizations.Armenia Then exchgUnit = "5"
            Using CMD As New SqlCommand
                With CMD
                    .Connection = connection
                    .CommandText = "SET IDENTITY_INSERT MATERIALS ON"
                    .ExecuteNonQuery()

                    ' Besides fEXPMETHOD, the new columns get fixed values: fCPACODE,
                    ' fEXTERNALCODE and the three account columns empty; fVAT 1; fMINQTY, fMAXQTY,
                    ' fEXPORTEDB2B and fECOFEERATE 0; fCOEFF 1.
                    .CommandText = <String><![CDATA[INSERT INTO MATERIALS(fMTID, fMTCODE, fCAPTION, fFULLCAPTION, fUNIT, fGROUP, fCPACODE, fACC 
                    , fVAT, fMINQTY, fMAXQTY, fEXPMETHOD, fDESCR, fBARCODE, fEXTERNALCODE, fCOEFF, fEXPORTEDB2B 
                    , fECOFEERATE, fINCOMEACC, fRETAILINCOMEACC, fEXPENSEACC) 
               SELECT fMTID, fMTCODE, fCAPTION, fFULLCAPTION, fUNIT, fGROUP, ''
                    , fACC, 1, 0, 0, ']]></String>.Value & exchgUnit & <String><![CDATA[', fDESCR, fBARCODE, '' 
                     , 1, 0, 0, '', '', ''  FROM ]]></String>.Value & "[" & SourceDBName & "]..MATERIALS"
                    .ExecuteNonQuery()

                    .CommandText = "SET IDENTITY_INSERT MATERIALS OFF"
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

		''' <summary>
		''' Straight copy of material prices, keyed by the preserved fMTID values.
		''' </summary>
		Protected Sub ConvertTableMTPriceList(ByVal SourceDBName As String)
            RaiseEventTableConvertion("MTPRICELIST")

            Using CMD As New SqlCommand
                CMD.Connection = connection
                CMD.CommandText =
                    <String><![CDATA[INSERT INTO MTPRICELIST(fDATE, fMTID, fTYPE, fCUR, fPRICE) 
                 SELECT fDATE, fMTID, fTYPE, fCUR, fPRICE 
                 FROM ]]></String>.Value & "[" & SourceDBName & "]..MTPRICELIST"
                CMD.ExecuteNonQuery()
            End Using
		End Sub

#End Region

#Region "Convert Part of DB NewLists"

		''' <summary>
		''' Invoice rows come first, received-service rows join SERVICES, and received tax invoices
		''' are copied only for the Armenian localization.
		''' </summary>
		Protected Sub ConvertNewListsTables(ByVal SourceDBName As String)
            ConvertTableInvoiceList(SourceDBName)
            ConvertTableReceivedServiceList(SourceDBName)
            ConvertTableGroupRevaluationList(SourceDBName)
            If QuataVik.Core.SettingsHelper.Localization = Localizations.Armenia Then
                ConvertTableReceivedTaxInvoiceList(SourceDBName)
            End If
        End Sub

		''' <summary>
		''' Copies invoice rows. Material rows get storage '001' and the localized expense method;
		''' every row gets the default sale expense account and fPARTYMETHOD 0.
		''' </summary>
		Protected Sub ConvertTableInvoiceList(ByVal SourceDBName As String)
            RaiseEventTableConvertion("MTINVOICELIST")
            ' Written into fEXPMETHOD of material rows only, matching the values given to
            ' materials in ConvertTableMaterials.
            Dim parameterBookValue As String = "1"
            If QuataVik.Core.SettingsHelper.Localization = Localizations.Armenia Then parameterBookValue = "5"
            ' Single quotes are doubled because the account is embedded inside a SQL string
            ' literal. The value was set by ImportNewParameters earlier in Convert.
            Dim initalDefaultSaleAccExpense As String = Replace(mConvertBOS.Params().MTSaleExpenseAcc, "'", "''")
            Using CMD As New SqlCommand
                CMD.Connection = connection
                ' Storage '001' is the default storage created by InsertDefaultStorageCode before
                ' this step; rows of other item types get an empty storage.
                CMD.CommandText = _
				<String><![CDATA[INSERT INTO MTINVOICELIST(fISN, fROWNUM, fITEMTYPE, fITEMID, fITEMNAME, fUNITBRIEF 
                    , fSTORAGE 
                    , fEXPMETHOD, fACCEXPENSE 
                    , fPARTYMETHOD, fROWID 
                    , fQUANTITY, fINITPRICE, fDISCOUNT, fPRICE, fSUMMA, fSUMMA1, fENVFEEPERCENT, fENVFEESUMMA, fVAT, fACCINCOME) 
               SELECT fISN, fROWNUM, fITEMTYPE, fITEMID, fITEMNAME, fUNITBRIEF 
                    , CASE WHEN fITEMTYPE = ']]></String>.Value & CInt(InvoiceRowType.Materials) &
                <String><![CDATA['
                           THEN '001'
                           ELSE ''
                      END 
                    , CASE WHEN fITEMTYPE = ']]></String>.Value & CInt(InvoiceRowType.Materials) &
                <String><![CDATA['
                           THEN ']]></String>.Value & parameterBookValue & <String><![CDATA['
                           ELSE ''
                      END 
                    , ']]></String>.Value & initalDefaultSaleAccExpense & "', 0, fROWNUM " _
                & ", fQUANTITY, fINITPRICE, CASE WHEN fINITPRICE = 0 THEN 0 ELSE ROUND((fINITPRICE - fPRICE) * 100 / fINITPRICE, 2) END, fPRICE, fSUMMA, fSUMMA1, 0, 0, fVAT, fACCINCOME " _
                & <String><![CDATA[ FROM ]]></String>.Value & "[" & SourceDBName & "]..MTINVOICELIST"
                ' fDISCOUNT is the percentage taken off fINITPRICE, so 200 and 150 give 25.00. A
                ' row with fINITPRICE 0 gets fDISCOUNT 0.
                ' fROWID takes the value of fROWNUM.
                CMD.ExecuteNonQuery()
            End Using
        End Sub

		''' <summary>
		''' Copies received-service rows. The service name comes from SERVICES, and the inner join
		''' drops any row whose fSERVID was not copied.
		''' </summary>
		Protected Sub ConvertTableReceivedServiceList(ByVal SourceDBName As String)
            RaiseEventTableConvertion("RECEIVEDSERVICELIST")

            Using CMD As New SqlCommand
                With CMD
                    .Connection = connection
                    .CommandText = <String><![CDATA[INSERT INTO RECEIVEDSERVICELIST(fISN, fROWNUM, fSERVID, fSERVNAME 
                              , fSUMMA, fACC, fQUANTITY, fPRICE, fPRICEVAT, fVAT) 
                         SELECT L.fISN, L.fROWNUM, L.fSERVID, S.fCAPTION 
                              , L.fSUMMA, L.fACC ]]></String>.Value

                    ' Example: version 603 copies quantity and price, repeats fPRICE into
                    ' fPRICEVAT and sets fVAT 1. Version 600 uses quantity 1 with fSUMMA as both
                    ' prices.
                    If mCurrentDestinationDataVersion >= BookKeeperVersionWhereExistSPEC Then
                        If mCurrentDestinationDataVersion < BookKeeperVersionWhereExistVATType Then
                            .CommandText &= ", L.fQUANTITY, L.fPRICE, L.fPRICE, 1 "
                        Else
                            .CommandText &= ", L.fQUANTITY, L.fPRICE, L.fPRICEVAT, L.fVAT "
                        End If
                    Else
                        .CommandText &= ", 1, L.fSUMMA, L.fSUMMA, 1 "
                    End If

                    .CommandText &= <String><![CDATA[ FROM ]]></String>.Value & "[" & SourceDBName & "]..RECEIVEDSERVICELIST AS L " & _
                    <String><![CDATA[ INNER JOIN SERVICES AS S 
                   ON S.fSERVID = L.fSERVID ]]></String>.Value
                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

		''' <summary>
		''' Copies group revaluation rows with both analytic columns set to empty strings.
		''' </summary>
		Protected Sub ConvertTableGroupRevaluationList(ByVal SourceDBName As String)
            RaiseEventTableConvertion("GROUPREVALUATIONLIST")

            Using CMD As New SqlCommand
                CMD.Connection = connection
                CMD.CommandText = _
                <String><![CDATA[INSERT INTO GROUPREVALUATIONLIST(fISN, fACC, fPARTID, fCUR, fSUMM, fTRANS, fANALYTIC1, fANALYTIC2) 
             SELECT fISN, fACC, fPARTID, fCUR, fSUMM, fTRANS, ]]></String>.Value & " '', '' " & _
                        <String><![CDATA[ FROM ]]></String>.Value & "[" & SourceDBName & "]..GROUPREVALUATIONLIST"
                CMD.ExecuteNonQuery()
            End Using
        End Sub

		''' <summary>
		''' Copies received tax invoice rows. fITEMID becomes -1, fITEMEXTERNALCODE '', fUNITID 0
		''' and fDISCOUNT 0.
		''' </summary>
		Protected Sub ConvertTableReceivedTaxInvoiceList(ByVal SourceDBName As String)
            RaiseEventTableConvertion("RECEIVEDTAXINVOICELIST")

            Using CMD As New SqlCommand
                CMD.Connection = connection

                CMD.CommandText =
                    <String><![CDATA[INSERT INTO RECEIVEDTAXINVOICELIST(fISN, fROWNUM, fITEMTYPE, fITEMID, fITEMTYPECAPTION, fITEMCODE 
                                 , fITEMNAMEFROMDIRECTORY, fITEMEXTERNALCODE, fITEMNAME, fUNITID, fUNITBRIEF, fVOLUME 
                                 , fQTY, fPRICE, fDISCOUNT, fSUMMA, fTAREPRICE, fEXCISERATE, fEXCISE, fVAT, fSUMMAVAT, fTOTALSUM) 
                             SELECT fISN, fROWNUM, fITEMTYPE, -1, fITEMTYPECAPTION, fITEMCODE 
                                 , fITEMNAMEFROMDIRECTORY, '', fITEMNAME, 0, fUNITBRIEF, fVOLUME 
                                 , fQTY, fPRICE, 0, fSUMMA, fTAREPRICE, fEXCISERATE, fEXCISE, fVAT, fSUMMAVAT, fTOTALSUM 
                         FROM ]]></String>.Value _
                        & "[" & SourceDBName & "]..RECEIVEDTAXINVOICELIST"
                CMD.ExecuteNonQuery()
            End Using
        End Sub

#End Region

#Region "Garbage_Utils"
		''' <summary>
		''' Fills fVATTYPE of the three invoice and revaluation document types from the VATTYPE
		''' value inside fBODY. For Armenia it then renumbers the revaluation values.
		''' </summary>
		Private Sub UpdateVATTypeFromBODYToColumn()

            Using CMD As New SqlCommand
                With CMD

                    .Connection = connection
                    .CommandText =
                        <String><![CDATA[
 UPDATE DOCUMENTS 
 SET fVATTYPE = dbo.asf_GetRekvValue(fBODY, 'VATTYPE') 
 WHERE ]]></String>.Value & StringExtension.CreateListCondition("+ " & DocumentType.MTInvoiceDoc & " " & DocumentType.MTInvoiceRetailDoc & " " & DocumentType.MTRevaluationDoc, "fDOCTYPE", " ", False)
                    .ExecuteNonQuery()

                    ' The two updates run in this order on purpose. '3' becomes '4' first, then
                    ' '2' becomes '3'. In the reverse order a '2' would turn into '3' and then
                    ' into '4'.
                    If QuataVik.Core.SettingsHelper.Localization = Localizations.Armenia Then
                        .CommandText = _
                            <String><![CDATA[
 UPDATE DOCUMENTS 
 SET fVATTYPE = '4' 
 WHERE fVATTYPE = '3' 
   AND fDOCTYPE = ]]></String>.Value & DocumentType.MTRevaluationDoc
                        .ExecuteNonQuery()
                        .CommandText = _
                            <String><![CDATA[
 UPDATE DOCUMENTS 
 SET fVATTYPE = '3' 
 WHERE fVATTYPE = '2' 
   AND fDOCTYPE = ]]></String>.Value & DocumentType.MTRevaluationDoc
                        .ExecuteNonQuery()
                    End If

                End With
            End Using
        End Sub

		''' <summary>
		''' Creates storage 001 as the default storage through asp_addStorage. Invoice rows copied
		''' later are pointed at it.
		''' </summary>
		Private Sub InsertDefaultStorageCode()
            RaiseEventTableConvertion("STORAGE")

            Using CMD As New SqlCommand
                With CMD

                    .Connection = connection
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "asp_addStorage"

                    ' The code must match the '001' written into fSTORAGE by
                    ' ConvertTableInvoiceList.
                    .Parameters.Add("@Code", SqlDbType.NChar, 3).Value = "001"
                    .Parameters.Add("@Caption", SqlDbType.NVarChar, 50).Value = Resources.Resources.DefaultStorageCaption
                    .Parameters.Add("@Respons", SqlDbType.NVarChar, 50).Value = ""
                    .Parameters.Add("@Address", SqlDbType.NVarChar, 255).Value = ""
                    .Parameters.Add("@Default", SqlDbType.Bit).Value = True
                    .Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output

                    .ExecuteNonQuery()
                    ' A returned status of 2 is logged through MessageListener. That raises
                    ' ErrorMessageCount, so Convert reports the log path.
                    If CInt(.Parameters("@Status").Value) = 2 Then
                        MessageListener("Invalid insert Default Storage Code 001", "InsertDefaultStorageCode")
                    End If
                End With
            End Using
        End Sub

		''' <summary>
		''' Re-stores every copied invoice and retail invoice through the document layer. Each
		''' document is committed in its own transaction and marked draft. For non-draft documents
		''' without materials, it is stored again as non-draft, so totals and entries are rebuilt by
		''' the current business logic.
		''' </summary>
		Private Sub MakeInvoicesToDraft()

            ' Keyed by document fISN; the value holds the document type and the original fUSERID.
            Dim dctDoc As New Dictionary(Of Guid, KeyValuePair(Of DocumentType, Int16))

            Using CMD As New SqlCommand()
                CMD.Connection = connection
                CMD.CommandTimeout = 3600

                ' Only the two invoice document types are read, ordered by date and order number.
                CMD.CommandText = _
				<String><![CDATA[
 SELECT fDOCTYPE, fISN, fUSERID 
 FROM DOCUMENTS 
 WHERE ]]></String>.Value _
            & StringExtension.CreateListCondition("+ " & DocumentType.MTInvoiceDoc & " " & DocumentType.MTInvoiceRetailDoc, "fDOCTYPE", " ", False) _
&
<String><![CDATA[
 ORDER BY fDATE, fORDERNUM 
 ]]></String>.Value

                Using dr As SqlDataReader = CMD.ExecuteReader
                    With dr
                        Dim IfDocifno As Integer = .GetOrdinal("fDOCTYPE")
                        Dim Ifisn As Integer = .GetOrdinal("fISN")
                        Dim IfUserID As Integer = .GetOrdinal("fUSERID")

                        Do While .Read()
                            ' fDOCTYPE is read as a byte and fUSERID as Int16. Dictionary.Add
                            ' throws if the same fISN appears twice.
                            dctDoc.Add(.GetGuid(Ifisn), New KeyValuePair(Of DocumentType, Int16)(CType(.GetByte(IfDocifno), DocumentType), CType(.GetInt16(IfUserID), Int16)))
                        Loop
                    End With
                End Using
            End Using

            Dim total As Integer = dctDoc.Count
            Dim Processed As Integer = 0
            ' Example: 25 documents give CInt(0.5) = 0, which is raised to 1 below. 1000 documents
            ' give 20.
            ProcessedDivider = CInt(total * PercentRaiseEventProcessed / 100)
            If ProcessedDivider = 0 Then
                ProcessedDivider = 1
            End If

            ' The current period bounds and the two check flags are saved so they can be restored
            ' after the loop.
            Dim DateBegin As Date = mConvertBOS.Params().DateBegin(-1).Value
            Dim DateEnd As Date = mConvertBOS.Params().DateEnd(-1).Value
            Dim RemByDayOnRed As Boolean = mConvertBOS.Params().RemByDayOnRed
            Dim CheckEntriesCorr As Boolean = mConvertBOS.Params().CheckEntriesCorr

            ' For the loop the period spans minOPDate to maxOPDate, and both remainder and
            ' correspondence checks are off.
            mConvertBOS.Params().DateBegin(-1) = CommonConstants.minOPDate
            mConvertBOS.Params().DateEnd(-1) = CommonConstants.maxOPDate
            mConvertBOS.Params().RemByDayOnRed = False
            mConvertBOS.Params().CheckEntriesCorr = False

            RaiseEvent ConvertProgress( _
                QuataVik.Core.Resources.TransferringDocGridsToSpecTables, "MakeInvoicesToDraft")

            For Each kvp As KeyValuePair(Of Guid, KeyValuePair(Of DocumentType, Int16)) In dctDoc

                ' ConvertMode is False for loading and storing. It is True only while the original
                ' user ID is assigned.
                mConvertBOS.ConvertMode = False
                ' A document that does not load is skipped but still counts toward Processed.
                Dim doc As Document = mConvertBOS.CS.LoadDocument(kvp.Value.Key, kvp.Key, False)
                If doc IsNot Nothing Then

                    ' Both invoice types are read through MTInvoiceRetail's MTList, and the rows
                    ' are changed in place before Store.
                    Dim mtList As List(Of MTInvoiceRetail.MTInvoiceSpecificationRow) = CType(doc, MTInvoiceRetail).MTList

                    With doc
                        Try
                            ' Each document gets its own transaction. On an exception it is rolled
                            ' back and logged, and the loop moves on.
                            mConvertBOS.BeginTrans()

                            ' Captured before any Store call. It decides the branch below and
                            ' keeps RegenerateEntries false for documents that were already
                            ' drafts.
                            Dim wasDraft As Boolean = .IsDraft
                            mConvertBOS.ConvertMode = True
                            .OverWriteUserID_OnlyForConvert = kvp.Value.Value
                            mConvertBOS.ConvertMode = False

                            ' Summa1 is Summa minus VAT only for VAT-flagged rows of invoices with
                            ' VATType "2" (VAT type "2") or retail invoices with VATType "1" (VAT
                            ' type "5"). If the VAT call returns 20 for a Summa of 120, Summa1
                            ' becomes 100.
                            For Each spec As MTInvoiceRetail.MTInvoiceSpecificationRow In mtList
                                'Set field fSumma1 corresponding to value of VAT
                                If ((doc.DocType = DocumentType.MTInvoiceDoc AndAlso
                                        .VATType = "2" AndAlso
                                        spec.VAT) OrElse
                                        (doc.DocType = DocumentType.MTInvoiceRetailDoc AndAlso
                                        .VATType = "1" AndAlso
                                        spec.VAT)
                                    ) Then

                                    If doc.DocType = DocumentType.MTInvoiceRetailDoc Then
                                        spec.Summa1 = spec.Summa - mConvertBOS.CS.CalcVATAmountByType(spec.Summa, "5", 2)
                                    ElseIf doc.DocType = DocumentType.MTInvoiceDoc Then
                                        spec.Summa1 = spec.Summa - mConvertBOS.CS.CalcVATAmountByType(spec.Summa, "2", 2)
                                    End If
                                Else
                                    spec.Summa1 = spec.Summa
                                End If

                                ' When the subtraction leaves 0, for example because Summa itself
                                ' is 0, Summa1 falls back to Summa.
                                If spec.Summa1 = 0 Then
                                    spec.Summa1 = spec.Summa
                                End If
                            Next

                            Dim OldEntries As List(Of EntriesEngine.EntriesRow)
                            ' Documents with system-generated entries (processed or draft) get their entries regenerated by
                            ' Store. For all others the entries already stored are kept.
                            Dim UpdateEntries As Boolean = (.EntryState = EntryStates.SystemGenerated_Processed OrElse
                                    .EntryState = EntryStates.SystemGenerated_Draft)

                            ' Manually entered entries are cloned against the document, the entry
                            ' list is reset and the clones are added back. Store then writes the
                            ' existing entries again instead of dropping them.
                            If Not UpdateEntries AndAlso .GetStoredEntriesList().Count <> 0 Then
                                OldEntries = New List(Of EntriesEngine.EntriesRow)
                                For Each entry As EntriesEngine.EntriesRow In .GetStoredEntriesList()
                                    OldEntries.Add(entry.Clone(doc))
                                Next
                                .SetNewEntryList()
                                For Each entry As EntriesEngine.EntriesRow In OldEntries
                                    .AddNewEntry(entry)
                                Next
                            End If

                            ' Documents with materials, or that were already drafts, are stored
                            ' once as drafts. The other branch stores as draft, re-adds manual
                            ' entries, and stores as non-draft. System-generated entries are then
                            ' regenerated in a final store.
                            If mConvertBOS.CS.IsExistsMaterial(mtList, False) OrElse wasDraft Then
                                .Store(New StoreRequest() With {
                                     .MakeDraft = True,
                                     .RegenerateEntries = (UpdateEntries AndAlso Not wasDraft),
                                    .IsDataChanged = False})
                            Else
                                .Store(New StoreRequest() With {
                                 .MakeDraft = True,
                                 .RegenerateEntries = (UpdateEntries AndAlso Not wasDraft),
                                 .IsDataChanged = False})

                                ' The draft store may have rewritten the entry list, so manual
                                ' entries are captured and re-added again before the non-draft
                                ' store.
                                If Not UpdateEntries AndAlso .GetStoredEntriesList().Count <> 0 Then
                                    OldEntries = New List(Of EntriesEngine.EntriesRow)
                                    For Each entry As EntriesEngine.EntriesRow In .GetStoredEntriesList()
                                        OldEntries.Add(entry.Clone(doc))
                                    Next

                                    .SetNewEntryList()
                                    For Each entry As EntriesEngine.EntriesRow In OldEntries
                                        .AddNewEntry(entry)
                                    Next
                                End If

                                .Store(New StoreRequest() With {
                                 .MakeDraft = False,
                                 .IsDataChanged = False})

                                ' Only documents whose entries were system-generated get the extra
                                ' store that regenerates or deletes system entries.
                                If UpdateEntries Then
                                    .Store(New StoreRequest() With {
                                     .StoreMode = StoreMode.WithRegenerateSystemEntriesOrDeleteEntries,
                                     .MakeDraft = False,
                                     .RegenerateEntries = UpdateEntries,
                                     .IsDataChanged = False})
                                End If
                            End If

                            ' Commits only when every Store call for this document succeeded.
                            mConvertBOS.CommitTrans()

                        Catch ex As Exception
                            ' The exception, the document ISN and its type/date/number description
                            ' go to the log. Each entry raises ErrorMessageCount.
                            ExceptionListener(ex, "MoveDocumentsOfBodyFieldToSpecifiedTables")
                            MessageListener("DocISN Number - " & .ISN.ToString(), "")
                            MessageListener(mConvertBOS.CS.GetDocumentDescription(doc, DocumentDescriptionMode.TypeDateNum), "")
                            mConvertBOS.RollBackTrans()
                        End Try

                    End With
                End If


                ' Events are raised for the first document and for every ProcessedDivider-th one.
                ' With a divider of 10 that is 1, 10, 20 and so on.
                Processed += 1
                'Progress event raising
                If Processed = 1 OrElse Processed Mod ProcessedDivider = 0 Then
                    RaiseEvent ConvertProgress(QuataVik.Core.Resources.TransferringDocGridsToSpecTables & " " & Processed & "/ " & total, "MakeInvoicesToDraft")
                End If
            Next

            ' ConvertMode is left True after the loop, then the saved period and check settings
            ' are put back.
            mConvertBOS.ConvertMode = True

            mConvertBOS.Params().RemByDayOnRed = RemByDayOnRed
            mConvertBOS.Params().CheckEntriesCorr = CheckEntriesCorr
            mConvertBOS.Params().DateBegin(-1) = DateBegin
            mConvertBOS.Params().DateEnd(-1) = DateEnd

            ' A final event with the full count is always raised, whatever the divider. The same
            ' text goes to ListenMessage for any later operation on this server.
            RaiseEvent ConvertProgress(QuataVik.Core.Resources.TransferringDocGridsToSpecTables & " " & Processed & "/ " & total, "MakeInvoicesToDraft")
            'For providing information of operation finished (if is called in nextoperation and in same BOS)
            mConvertBOS.ListenMessage(QuataVik.Core.Resources.TransferringDocGridsToSpecTables & " " & Processed & "/ " & total, "MakeInvoicesToDraft")
        End Sub

		''' <summary>
		''' Seeds the destination parameters. Document number counters start at "001" (or "00001"
		''' and "0001"), salary defaults and default accounts are assigned per localization, and
		''' then ImportElement adds its parameter values.
		''' </summary>
		Private Sub ImportNewParameters(ByVal DestinationDBName As String)

            RaiseEvent ConvertProgress(QuataVik.Core.Resources.ImportNewParameters, "")

            ' The assignments go through the server's Params object, so they are written to the
            ' destination database that the server is connected to.
            With mConvertBOS.Params()
                .MTRevaluationNumber = "001"
                .NextInvNum = "00001"
                .FAPURNumber = "001"
                .FAPPPNumber = "001"
                .FAPIONumber = "001"
                .FAAMTNumber = "001"
                .FAMOVNumber = "001"
                .FATMPNumber = "001"
                .FARIONumber = "001"
                .FARECNumber = "001"
                .FARVLNumber = "001"
                .FAPRTNumber = "001"
                .FASTRNumber = "001"
                .FAOFFNumber = "001"

                .FAStockTakingNumber = "001"

                .FeeHoldNumber = "001"
                .AutoFeeHoldNumber = "001"

                .VacationCalcNumber = "001"
                .SocBenefitCalcNumber = "001"
                .VacCompensationNumber = "001"
                .AbsencesNumber = "001"
                .PaymentNumber = "001"
                .PaymentFromAccountNumber = "001"
                .WGSyntEntriesNumber = "001"

                .WgMandatoryPercent = 5
                .WgBudgetMandatoryPercent = 5
                .WgBudgetMaxPayment = 25000
                .WgEmployerVolPercReduce = 5
                .WgDateOfPensionSystem = New Date(2014, 1, 1)
                .WgInversCalcWithPension = False
                .WgUseHRSystem = False

                ' The Armenian localization gets its own account set and salary settings. Other
                ' localizations get a different account set plus invoice unit number, material
                ' account and income tax percent.
                If QuataVik.Core.SettingsHelper.Localization = QuataVik.Core.Localizations.Armenia Then

                    .WGInitialDataNumber = "001"
                    ' First day of the previous month. In January, month 0 is rolled by DateSerial
                    ' to December of the prior year.
                    .WgInitDate = DateSerial(Date.Now().Year, Date.Now().Month() - 1, 1)

                    .MTSaleExpenseAcc = "7112"

                    .ProfitsAccFromFASale = "6211"
                    .FAPartnerAccPur = "52151"
                    .FARECExpAccount = "8231"
                    .FARVLBalAccount = "3211"
                    .FAOFFPRTExpAcc = "7211"

                    .QWOffBalanceAcc = "947"
                    .OffBalanceCorAcc = "999"

                    .VarianceAcc = ""
                    .RvlAcc = ""

                    .WgVacationMonthQTY = 12
                    .MinimumWage = 59523.81D

                Else

                    .MTSaleExpenseAcc = "7210"
                    .ProfitsAccFromFASale = "6110-04"
                    .FAPartnerAccPur = "3113"
                    .FARECExpAccount = "8290"
                    .FARVLBalAccount = "5420"
                    .FAOFFPRTExpAcc = "7215"

                    .QWOffBalanceAcc = "O-947"
                    .OffBalanceCorAcc = "O-999"

                    .VarianceAcc = "1699"
                    .RvlAcc = "8190"

                    .MTInvoiceUnitNumber = "001"
                    .MTAccount = "1610-01"

                    .WgIncomeTaxPercent = 20
                    .WgVacationMonthQTY = 3

                End If

                ' First day of the current month, set for every localization.
                .WgCalcDate = DateSerial(Date.Now().Year, Date.Now().Month, 1)
                .WgRoundDegree = 0
                .WgCalcSalaryAtOnce = True
                .WgAverageCoeff = 21
                .WgAvgCoeffForWorkersCompensation = 21
                .EditSalaryTax = False
                .NextEmployee = "0001"

                .QWIncomeNumber = "001"
                .QWExploitNumber = "001"
                .QWMoveNumber = "001"
                .QWOffNumber = "001"

                .MTOvExpNumber = "001"
                .MTIncomeNumber = "001"
                .MTExpenseNumber = "001"
                .MTMoveNumber = "001"

                .ComplectNumber = "001"
                .MTInventoryNum = "001"
            End With

            ' Runs after all assignments above, so any parameter it writes is applied on top of
            ' them.
            Dim importer As New ImportElement(mConvertBOS)
            importer.AllNew_Param_Values_StartingWithVersion_6043()
        End Sub

		''' <summary>
		''' Imports nine XML reference tables from the InitAcc folder under the application
		''' directory, announcing each one first.
		''' </summary>
		Private Sub ImportSalaryAndFATables(ByVal DestinationDBName As String)

			Dim importer As New ImportElement(mConvertBOS)
			Dim sp As String = "\InitAcc\"

            RaiseEvent ConvertProgress(String.Format(Resources.Resources.ImportTable, "WTABLES"), "")
            importer.ImportDirectory(My.Application.Info.DirectoryPath & sp & "WTables.xml")
            RaiseEvent ConvertProgress(String.Format(Resources.Resources.ImportTable, "WINCOMETAX"), "")
            importer.ImportDirectory(My.Application.Info.DirectoryPath & sp & "WIncomeTax.xml")

            RaiseEvent ConvertProgress(String.Format(Resources.Resources.ImportTable, "LOCATIONS"), "")
            importer.ImportDirectory(My.Application.Info.DirectoryPath & sp & "LOCATIONS.xml")
            RaiseEvent ConvertProgress(String.Format(Resources.Resources.ImportTable, "COUNTRIES"), "")
            importer.ImportDirectory(My.Application.Info.DirectoryPath & sp & "COUNTRIES.xml")
            RaiseEvent ConvertProgress(String.Format(Resources.Resources.ImportTable, "CPACODES"), "")
            importer.ImportDirectory(My.Application.Info.DirectoryPath & sp & "CPAClassifications.xml")
            RaiseEvent ConvertProgress(String.Format(Resources.Resources.ImportTable, "FEES"), "")
            importer.ImportDirectory(My.Application.Info.DirectoryPath & sp & "Fees.xml")
            RaiseEvent ConvertProgress(String.Format(Resources.Resources.ImportTable, "HOLDS"), "")
            importer.ImportDirectory(My.Application.Info.DirectoryPath & sp & "Holds.xml")
            RaiseEvent ConvertProgress(String.Format(Resources.Resources.ImportTable, "SYSFEESHOLDS"), "")
            importer.ImportDirectory(My.Application.Info.DirectoryPath & sp & "SysFeesHolds.xml")
            RaiseEvent ConvertProgress(String.Format(Resources.Resources.ImportTable, "FATYPES"), "")
            importer.ImportDirectory(My.Application.Info.DirectoryPath & sp & "FATypes.xml")

        End Sub

		''' <summary>
		''' Template import is delegated entirely to ImportElement, after master-database
		''' registration.
		''' </summary>
		Private Sub ImportTemplates(ByVal DestinationDBName As String)
            RaiseEvent ConvertProgress(QuataVik.Core.Resources.ImportTemplates, "")

            Dim importer As New ImportElement(mConvertBOS)
            importer.ImportTemplates()
        End Sub

		Private Sub UpdateDBVersion(ByVal DestinationDBName As String)

            RaiseEvent ConvertProgress(String.Format(QuataVik.Core.Resources.ChangingDBVersion, 7016), "")

            ' Written through CoreParams, so the destination database records 7016 as its
            ' structure version.
            mConvertBOS.CoreParams().DBVersion = 7016
        End Sub

		''' <summary>
		''' Writes info messages in log file.Error messages are counted here
		''' </summary>
		''' <param name="ErrorMessage"></param>
		''' <remarks></remarks>
		Public Sub MessageListener(ByVal ErrorMessage As String, ByVal tag As String) Handles mConvertBOS.MessageListenerEvent
			' Handles the server's message event and direct calls from this class. A non-blank tag
			' writes a header line first. Every call counts toward ErrorMessageCount, even
			' informational ones.
			With SW
				If Not String.IsNullOrWhiteSpace(tag) Then
					.WriteLine(StrDup(5, "-") & " " & tag & " " & StrDup(5, "-"))
					.WriteLine()
				End If

				' Date from the FormatDDMMYY extension plus the time in invariant HH:mm:ss,
				' followed by the message.
				.WriteLine(Now.FormatDDMMYY & " " & Now.ToString("HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & " " & ErrorMessage)
				.WriteLine()
				' Flushed on each write, so the file holds every message even if the conversion
				' stops before Convert releases the writer.
				.Flush()
			End With
			ErrorMessageCount += 1
		End Sub

		''' <summary>
		''' Handles the server's exception event and the catch block in MakeInvoicesToDraft. Each
		''' exception is written as a bracketed block and counted.
		''' </summary>
		Private Sub ExceptionListener(ByVal ex As Exception, ByVal tag As String) Handles mConvertBOS.ExceptionListenerEvent
			With SW
				If Not String.IsNullOrWhiteSpace(tag) Then
					.WriteLine(StrDup(5, "-") & " " & tag & " " & StrDup(5, "-"))
					.WriteLine()
				End If

				' The block lists message, help link, source, stack trace and target site between
				' fixed begin and end markers, so entries can be found in a long log.
				.WriteLine(" --- Begin Inner Error --- ")
				.WriteLine(" Message    --- " & ex.Message)
				.WriteLine(" HelpLink   --- " & ex.HelpLink)
				.WriteLine(" Source     --- " & ex.Source)
				.WriteLine(" StackTrace --- " & ex.StackTrace)
				.WriteLine(" TargetSite --- " & ex.TargetSite.ToString)
				.WriteLine(" --- End Inner Error --- ")
				.WriteLine()
				.Flush()
			End With
			ErrorMessageCount += 1
		End Sub

#End Region

	End Class
#End Region

End Namespace
