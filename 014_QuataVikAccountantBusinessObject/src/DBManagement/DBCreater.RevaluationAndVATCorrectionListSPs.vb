' Creates the SQL Server stored procedures for two document line tables, the material revaluation
' list and the material VAT correction list. Each method builds three procedures in turn on one
' reused SqlCommand: an add procedure that inserts one row, a delete procedure that removes all
' rows of a document, and a load procedure that returns those rows joined with material, unit,
' party and document data. Every procedure is dropped through DeleteSP before its CREATE statement
' runs, so calling a method again replaces the existing definitions. Both methods depend on the
' inherited connection being open.
Imports System.Data.SqlClient

Imports QuataVik.Core.DBManagement
Imports QuataVik.Core.CoreServerTools
Imports QuataVik.Core.CoreServerTools.Enums

Namespace DBManagement
Partial Friend Class DBCreater
	Inherits DBCreaterBase

#Region " MTRevaluationList "
	''' <summary>
	''' Creates asp_addMTRevaluationList, asp_deleteMTRevaluationList and asp_LoadMTRevaluationList,
	''' which all key on the document identifier fISN.
	''' </summary>
	Protected Sub CreateSPsMTRevaluationList()
		Using command As New SqlCommand()
			With command
                ' The drop must come before each CREATE PROCEDURE, because SQL Server rejects
                ' creating a procedure whose name already exists.
                DeleteSP("asp_addMTRevaluationList", Nothing)
				' The connection is set once here, and the two later CREATE statements run through
				' the same command object.
				.Connection = connection
                ' The numbers are concatenated into the SQL text, so the parameters become
                ' nchar(3) and nvarchar(12). The VALUES list maps parameters to columns by
                ' position, so a new column must be added at the same place in both lists.
                .CommandText = "CREATE PROCEDURE asp_addMTRevaluationList " & _
                  "  @ISN uniqueidentifier " & _
                  ", @RowNum smallint " & _
                  ", @Storage nchar(" & 3 & ") " & _
                  ", @MTID int " & _
                  ", @Quantity money " & _
                  ", @Cost money " & _
                  ", @NewCost money " & _
                  ", @Acc nvarchar(" & 12 & ") " & _
                  ", @ExpMethod  char(1) " & _
                  ", @RowID int " & _
				  ", @PartyBase uniqueidentifier " & _
				  ", @PartyRow int " & _
                  "  AS " & _
                  "      BEGIN " & _
                  "        INSERT INTO MTREVALUATIONLIST(fISN, fROWNUM, fSTORAGE, fMTID " & _
                  "                                    , fQUANTITY, fCOST, fNEWCOST, fACC, fEXPMETHOD " & _
                  "                                    , fROWID, fPARTYBASE, fPARTYROW) " & _
				  "                               VALUES(@ISN, @RowNum, @Storage, @MTID " & _
                  "                                    , @Quantity, @Cost, @NewCost, @Acc, @ExpMethod " & _
                  "                                    , @RowID, @PartyBase, @PartyRow) " & _
                  "      END "
				' Running this only defines the procedure on the server. No row is inserted until
				' asp_addMTRevaluationList is called.
				.ExecuteNonQuery()

                ' The delete procedure filters on fISN alone, so it clears every row of one
                ' document's list at once, whatever its fROWNUM.
                DeleteSP("asp_deleteMTRevaluationList", Nothing)
                .CommandText = "CREATE PROCEDURE asp_deleteMTRevaluationList " &
                  "  @ISN uniqueidentifier " &
                  "  AS " &
                  "    DELETE FROM MTREVALUATIONLIST " &
                  "    WHERE fISN = @ISN "
				.ExecuteNonQuery()

                DeleteSP("asp_LoadMTRevaluationList", Nothing)
				' The LEFT joins to PARTIES and DOCUMENTS keep rows that have no matching party or
				' document. The INNER joins to MATERIALS and QNTUNIT drop any row whose material
				' or unit code has no match. When no document matches, IsNull returns fINCOMEDOC
				' 0, fINCOMEDOCNUM '' and fPARTID -1.
				.CommandText = _
				  "CREATE PROCEDURE asp_LoadMTRevaluationList " & _
				  "  @ISN uniqueidentifier " & _
				  "  AS " & _
				  "    SELECT     LIST.fROWNUM, LIST.fSTORAGE, LIST.fMTID " & _
				  "  , LIST.fQUANTITY, LIST.fCOST, LIST.fNEWCOST, LIST.fACC " & _
				  "  , LIST.fEXPMETHOD, LIST.fROWID, LIST.fPARTYBASE, LIST.fPARTYROW " & _
				  "  , MT.fMTCODE, MT.fCAPTION AS fMTNAME, MT.fFULLCAPTION " & _
				  "  , MT.fEXPMETHOD AS MTEXPMETHOD " & _
				  "  , QNTUNIT.fFRACTION AS fUNITFRACTION, QNTUNIT.fBRIEF AS fUNITBRIEF " & _
				  "  , IsNull(P.fDATE,'') AS fINCOMEDATE, IsNull(D.fDOCTYPE, 0) AS fINCOMEDOC " & _
				  "  , IsNull(D.fDOCNUM, '') AS fINCOMEDOCNUM, IsNull(D.fPARTID, -1) AS fPARTID " & _
				  "    FROM MTREVALUATIONLIST AS LIST  " & _
				  "          LEFT OUTER JOIN PARTIES AS P  " & _
				  "                  ON (P.fPARTYBASE = LIST.fPARTYBASE AND P.fPARTYROW=LIST.fPARTYROW)  " & _
				  "         INNER JOIN MATERIALS AS MT  " & _
				  "                  ON (LIST.fMTID = MT.fMTID)  " & _
				  "          INNER JOIN QNTUNIT  " & _
				  "                  ON (QNTUNIT.fCODE = MT.fUNIT) " & _
				  "      LEFT OUTER JOIN DOCUMENTS AS D  " & _
				  "                  ON (LIST.fPARTYBASE = D.fISN) " & _
				  "    WHERE LIST.fISN = @ISN " & _
				  "    ORDER BY fROWNUM "
				' Runs the CREATE statement for the load procedure, the last of the three
				' procedures this method defines.
				.ExecuteNonQuery()
			End With
		End Using

	End Sub
#End Region

#Region " MTVATCorrectionList "
	''' <summary>
	''' Builds the same add, delete and load set for MTVATCORRECTIONLIST. The row holds cost, VAT
	''' and new VAT sums in place of unit costs, and it has no expense method column.
	''' </summary>
	Protected Sub CreateSPsMTVATCorrectionList()
		Using command As New SqlCommand()
			With command
                ' The old procedure is dropped first for the same reason as in the revaluation
                ' method.
                DeleteSP("asp_addMTVATCorrectionList", Nothing)
				.Connection = connection
                ' The parameters again map to the insert columns by position, with @CostSumma,
                ' @VATSumma and @NewVATSumma taking the three money columns.
                .CommandText = "CREATE PROCEDURE asp_addMTVATCorrectionList " & _
                  "  @ISN uniqueidentifier " & _
                  ", @RowNum smallint " & _
                  ", @Storage nchar(" & 3 & ") " & _
                  ", @MTID int " & _
                  ", @Quantity money " & _
                  ", @CostSumma money " & _
                  ", @VATSumma money " & _
                  ", @NewVATSumma money " & _
                  ", @Acc nvarchar(" & 12 & ") " & _
                  ", @RowID int " & _
				  ", @PartyBase uniqueidentifier " & _
				  ", @PartyRow int " & _
                  "  AS " & _
                  "      BEGIN " & _
                  "        INSERT INTO MTVATCORRECTIONLIST(fISN, fROWNUM, fSTORAGE, fMTID " & _
                  "                                      , fQUANTITY, fCOSTSUMMA, fVATSUMMA, fNEWVATSUMMA " & _
                  "                                      , fACC, fROWID, fPARTYBASE, fPARTYROW) " & _
                  "                                 VALUES(@ISN, @RowNum, @Storage, @MTID " & _
                  "                                      , @Quantity, @CostSumma, @VATSumma, @NewVATSumma " & _
                  "                                      , @Acc, @RowID, @PartyBase, @PartyRow) " & _
                  "      END "
				.ExecuteNonQuery()

                ' This removes every correction row that shares the given fISN.
                DeleteSP("asp_deleteMTVATCorrectionList", Nothing)
                .CommandText = "CREATE PROCEDURE asp_deleteMTVATCorrectionList " &
                  "  @ISN uniqueidentifier " &
                  "  AS " &
                  "    DELETE FROM MTVATCORRECTIONLIST " &
                  "    WHERE fISN = @ISN "
				.ExecuteNonQuery()

                DeleteSP("asp_LoadMTVATCorrectionList", Nothing)
				' The expense method comes only from MATERIALS here, as fMTEXPMETHOD. fINCOMEDATE
				' is not wrapped in IsNull, so it is NULL when no PARTIES row matches, while the
				' revaluation load returns '' in that case.
				.CommandText = _
				  "CREATE PROCEDURE asp_LoadMTVATCorrectionList " & _
				  "  @ISN uniqueidentifier " & _
				  "  AS " & _
				  "    SELECT     LIST.fROWNUM, LIST.fSTORAGE, LIST.fMTID " & _
				  "  , LIST.fQUANTITY, LIST.fCOSTSUMMA, LIST.fVATSUMMA, LIST.fNEWVATSUMMA " & _
				  "  , LIST.fACC, LIST.fROWID, LIST.fPARTYBASE, LIST.fPARTYROW " & _
				  "  , MT.fMTCODE, MT.fCAPTION AS fMTNAME, MT.fEXPMETHOD AS fMTEXPMETHOD " & _
				  "  , QNTUNIT.fFRACTION AS fUNITFRACTION, QNTUNIT.fBRIEF AS fUNITBRIEF " & _
				  "  , P.fDATE AS fINCOMEDATE, IsNull(D.fDOCTYPE, 0) AS fINCOMEDOC " & _
				  "  , IsNull(D.fDOCNUM, '') AS fINCOMEDOCNUM, IsNull(D.fPARTID, -1) AS fPARTID " & _
				  "    FROM MTVATCORRECTIONLIST AS LIST " & _
				  "    LEFT OUTER JOIN PARTIES AS P " & _
				  "                 ON (P.fPARTYBASE = LIST.fPARTYBASE AND P.fPARTYROW = LIST.fPARTYROW) " & _
				  "         INNER JOIN MATERIALS AS MT " & _
				  "                 ON (LIST.fMTID = MT.fMTID) " & _
				  "         INNER JOIN QNTUNIT " & _
				  "                 ON (QNTUNIT.fCODE = MT.fUNIT) " & _
				  "    LEFT OUTER JOIN DOCUMENTS AS D " & _
				  "                 ON (LIST.fPARTYBASE = D.fISN) " & _
				  "    WHERE LIST.fISN = @ISN " & _
				  "    ORDER BY fROWNUM "
				' Defines the last of the three correction procedures. The using block then
				' disposes the command.
				.ExecuteNonQuery()
			End With
		End Using
	End Sub
#End Region

End Class
End Namespace
