' Repair and conversion routines on DBManager that run SQL directly on mBOS.Connection and reshape
' stored data. Two routines add fixed system fee/hold rows through the asp_addWFeesHold stored
' procedure. The others select document IDs from DOCUMENTS into a list and close the reader first,
' because an open SqlDataReader blocks other commands on the same connection unless multiple
' active result sets are enabled. They then either update rows by ID or reload each document
' through mBOS.CS.LoadDocument and store it again. Transactions go through mBOS.BeginTrans,
' CommitTrans and RollBackTrans, and caught exceptions are swallowed so a conversion keeps going.
Imports System.Data.SqlClient
Imports QuataVik.Accountant.BusinessObjects.FixedAssets
Imports QuataVik.Core
Imports QuataVik.Core.BusinessObjects
Imports QuataVik.Core.DBManagement

Namespace DBManagement
    Partial Public Class DBManager
        Inherits DBManagerBase

        ''' <summary>
        ''' Adds two system fee/hold rows, codes 900 and 903, both of type "9". The parameters are
        ''' declared once and every value is assigned again before each execute. The two rows differ
        ''' only in code, caption and CALCDUE, which is True for 900 and False for 903.
        ''' </summary>
        Friend Sub InsertNewSysFeeHolds()
            Using lCmd As New SqlCommand
                lCmd.Connection = mBOS.Connection
                lCmd.CommandType = CommandType.StoredProcedure
                lCmd.CommandText = "asp_addWFeesHold"
                ' With CommandType.StoredProcedure, SqlClient binds parameters by name, so the
                ' order of these Add calls does not have to match the procedure's parameter list.
                lCmd.Parameters.Add("@CODE", SqlDbType.NChar, 3)
                lCmd.Parameters.Add("@CAPTION", SqlDbType.NVarChar, 50)
                lCmd.Parameters.Add("@TYPE", SqlDbType.Char, 1)
                lCmd.Parameters.Add("@TABCODE", SqlDbType.NChar, 2)
                lCmd.Parameters.Add("@COEFF", SqlDbType.SmallMoney)
                lCmd.Parameters.Add("@VARRS", SqlDbType.Bit)
                lCmd.Parameters.Add("@INCOMETAX", SqlDbType.Bit)
                lCmd.Parameters.Add("@CALCDUE", SqlDbType.Bit)
                lCmd.Parameters.Add("@TRADEUNIONDUES", SqlDbType.Bit)
                lCmd.Parameters.Add("@INCOMETYPE", SqlDbType.Char, 1)
                lCmd.Parameters.Add("@REDUCEDINCOME", SqlDbType.Bit)
                lCmd.Parameters.Add("@MANDATORYPENSION", SqlDbType.Bit)
                lCmd.Parameters.Add("@EMPLOYERPENSION", SqlDbType.Bit)
                lCmd.Parameters.Add("@AVERAGEWAGES", SqlDbType.Char, 1)
                lCmd.Parameters.Add("@EMPLOYEESOCIAL", SqlDbType.Bit)
                lCmd.Parameters.Add("@EMPLOYERSOCIAL", SqlDbType.Bit)
                lCmd.Parameters.Add("@ACCCODE", SqlDbType.NVarChar, 12)
                lCmd.Parameters.Add("@ISINACTUALHOURSCALC", SqlDbType.Bit)
                lCmd.Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output

                ' First row, code 900, uses the employer pension caption and is the only row in
                ' this routine with CALCDUE set to True.
                lCmd.Parameters("@CODE").Value = "900"
                lCmd.Parameters("@CAPTION").Value = Resources.Resources.FHEmployerPension
                lCmd.Parameters("@TYPE").Value = "9"
                lCmd.Parameters("@TABCODE").Value = ""
                lCmd.Parameters("@COEFF").Value = 0
                lCmd.Parameters("@VARRS").Value = False
                lCmd.Parameters("@INCOMETAX").Value = False
                lCmd.Parameters("@CALCDUE").Value = True
                lCmd.Parameters("@TRADEUNIONDUES").Value = False
                lCmd.Parameters("@INCOMETYPE").Value = ""
                lCmd.Parameters("@REDUCEDINCOME").Value = False
                lCmd.Parameters("@MANDATORYPENSION").Value = False
                lCmd.Parameters("@EMPLOYERPENSION").Value = False
                lCmd.Parameters("@AVERAGEWAGES").Value = "0"
                lCmd.Parameters("@EMPLOYEESOCIAL").Value = False
                lCmd.Parameters("@EMPLOYERSOCIAL").Value = False
                lCmd.Parameters("@ACCCODE").Value = ""
                ' Passing 0 to a Bit parameter sends false, the same as the False values used for
                ' the other flags.
                lCmd.Parameters("@ISINACTUALHOURSCALC").Value = 0
                lCmd.ExecuteNonQuery()

                ' The same command is executed a second time, so each parameter is set again for
                ' code 903; its values match the first row except code, caption and CALCDUE.
                lCmd.Parameters("@CODE").Value = "903"
                lCmd.Parameters("@CAPTION").Value = Resources.Resources.FHMandatoryPension
                lCmd.Parameters("@TYPE").Value = "9"
                lCmd.Parameters("@TABCODE").Value = ""
                lCmd.Parameters("@COEFF").Value = 0
                lCmd.Parameters("@VARRS").Value = False
                lCmd.Parameters("@INCOMETAX").Value = False
                lCmd.Parameters("@CALCDUE").Value = False
                lCmd.Parameters("@TRADEUNIONDUES").Value = False
                lCmd.Parameters("@INCOMETYPE").Value = ""
                lCmd.Parameters("@REDUCEDINCOME").Value = False
                lCmd.Parameters("@MANDATORYPENSION").Value = False
                lCmd.Parameters("@EMPLOYERPENSION").Value = False
                lCmd.Parameters("@AVERAGEWAGES").Value = "0"
                lCmd.Parameters("@EMPLOYEESOCIAL").Value = False
                lCmd.Parameters("@EMPLOYERSOCIAL").Value = False
                lCmd.Parameters("@ACCCODE").Value = ""
                lCmd.Parameters("@ISINACTUALHOURSCALC").Value = 0
                lCmd.ExecuteNonQuery()
            End Using
        End Sub

        Private Sub InsertSocialTaxFeeSysFeeHolds()
            Using lCmd As New SqlCommand
                lCmd.Connection = mBOS.Connection
                lCmd.CommandType = CommandType.StoredProcedure
                lCmd.CommandText = "asp_addWFeesHold"
                lCmd.Parameters.Add("@CODE", SqlDbType.NChar, 3)
                lCmd.Parameters.Add("@CAPTION", SqlDbType.NVarChar, 50)
                lCmd.Parameters.Add("@TYPE", SqlDbType.Char, 1).Value = "9"
                lCmd.Parameters.Add("@TABCODE", SqlDbType.NChar, 2).Value = ""
                lCmd.Parameters.Add("@COEFF", SqlDbType.SmallMoney).Value = 0
                lCmd.Parameters.Add("@VARRS", SqlDbType.Bit).Value = False
                lCmd.Parameters.Add("@INCOMETAX", SqlDbType.Bit).Value = False
                lCmd.Parameters.Add("@CALCDUE", SqlDbType.Bit).Value = False
                lCmd.Parameters.Add("@TRADEUNIONDUES", SqlDbType.Bit).Value = False
                lCmd.Parameters.Add("@INCOMETYPE", SqlDbType.Char, 1).Value = ""
                lCmd.Parameters.Add("@REDUCEDINCOME", SqlDbType.Bit).Value = False
                lCmd.Parameters.Add("@MANDATORYPENSION", SqlDbType.Bit).Value = False
                lCmd.Parameters.Add("@EMPLOYERPENSION", SqlDbType.Bit).Value = False
                lCmd.Parameters.Add("@EMPLOYEESOCIAL", SqlDbType.Bit).Value = False
                lCmd.Parameters.Add("@EMPLOYERSOCIAL", SqlDbType.Bit).Value = False
                ' AVERAGEWAGES is added after the social flags here, in a different order from
                ' InsertNewSysFeeHolds; this has no effect because stored-procedure parameters are
                ' matched by name.
                lCmd.Parameters.Add("@AVERAGEWAGES", SqlDbType.Char, 1).Value = "0"
                lCmd.Parameters.Add("@ACCCODE", SqlDbType.NVarChar, 12).Value = ""
                lCmd.Parameters.Add("@ISINACTUALHOURSCALC", SqlDbType.Bit).Value = 0
                lCmd.Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output

                ' Code and caption are the only values reassigned; every other parameter keeps the
                ' value set when it was added, for both calls.
                lCmd.Parameters("@CODE").Value = "907"
                lCmd.Parameters("@CAPTION").Value = Resources.Resources.EmployeeSocialTax
                lCmd.ExecuteNonQuery()

                lCmd.Parameters("@CODE").Value = "987"
                lCmd.Parameters("@CAPTION").Value = Resources.Resources.EmployerSocialTax
                lCmd.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' Finds MT and QW income documents with zero SUMVAT, income type '1' and an empty VATTYPE,
        ''' rewrites that income type to '4' inside fBODY, then trims trailing spaces from fACC in
        ''' MTINCOMELIST for the same documents. All three stages run in one transaction, so any
        ''' exception rolls back every change and is swallowed.
        ''' </summary>
        Private Sub RestoreMTQWIncomeDocuments()
            Dim indISN As Integer
            Dim lMTDocs As New List(Of Guid)
            Dim lQWDocs As New List(Of Guid)
            Using lCmd As New SqlCommand
                Try
                    mBOS.BeginTrans()
                    lCmd.Connection = mBOS.Connection
                    ' The document type is concatenated into the SQL as its numeric value. The
                    ' other conditions test named values read out of fBODY by the database
                    ' function asf_GetRekvValue.
                    lCmd.CommandText = " SELECT fISN " &
                                        " FROM DOCUMENTS " &
                                        " WHERE fDOCTYPE = " & DocumentType.MTIncomeDoc &
                                        "    AND dbo.asf_GetRekvValue(fBODY, 'SUMVAT') = 0 " &
                                        "   AND dbo.asf_GetRekvValue(fBODY, 'MTINCOMETYPE') = '1'" &
                                        "   AND dbo.asf_GetRekvValue(fBODY, 'VATTYPE') = '' "
                    ' IDs are buffered and the reader is closed before the UPDATEs run on the same
                    ' connection.
                    Using lRdr As SqlDataReader = lCmd.ExecuteReader
                        indISN = lRdr.GetOrdinal("fISN")
                        Do While lRdr.Read
                            lMTDocs.Add(lRdr.GetGuid(indISN))
                        Loop
                    End Using

                    ' replace works on the whole body text, so each occurrence of 'MTINCOMETYPE:1'
                    ' in a selected document's fBODY becomes 'MTINCOMETYPE:4'. Documents whose
                    ' body does not contain that exact text are left unchanged.
                    lCmd.CommandText = " UPDATE DOCUMENTS " &
                                        " SET fBODY = replace(fBODY,   'MTINCOMETYPE:1',   'MTINCOMETYPE:4') " &
                                        " WHERE fISN = @ISN "
                    lCmd.Parameters.Add("@ISN", SqlDbType.UniqueIdentifier)
                    For Each lID As Guid In lMTDocs
                        lCmd.Parameters("@ISN").Value = lID
                        lCmd.ExecuteNonQuery()
                    Next
                    ' Clearing the collection lets the QW stage add @ISN again without a second
                    ' parameter of the same name. It also leaves the following SELECT with no
                    ' parameters.
                    lCmd.Parameters.Clear()

                    lCmd.CommandText = " SELECT fISN " &
                                        " FROM DOCUMENTS " &
                                        " WHERE fDOCTYPE = " & DocumentType.QWIncomeDoc &
                                        "    AND dbo.asf_GetRekvValue(fBODY, 'SUMVAT') = 0 " &
                                        "   AND dbo.asf_GetRekvValue(fBODY, 'QWINCOMETYPE') = '1'" &
                                        "   AND dbo.asf_GetRekvValue(fBODY, 'VATTYPE') = '' "
                    ' QW IDs go into a separate list because both lists are used again for the
                    ' MTINCOMELIST update below.
                    Using lRdr As SqlDataReader = lCmd.ExecuteReader
                        indISN = lRdr.GetOrdinal("fISN")
                        Do While lRdr.Read
                            lQWDocs.Add(lRdr.GetGuid(indISN))
                        Loop
                    End Using

                    lCmd.CommandText = " UPDATE DOCUMENTS " &
                                        " SET fBODY = replace(fBODY,   'QWINCOMETYPE:1',   'QWINCOMETYPE:4') " &
                                        " WHERE fISN = @ISN "
                    ' This @ISN parameter stays in the collection and is reused by the
                    ' MTINCOMELIST update that follows.
                    lCmd.Parameters.Add("@ISN", SqlDbType.UniqueIdentifier)
                    For Each lID As Guid In lQWDocs
                        lCmd.Parameters("@ISN").Value = lID
                        lCmd.ExecuteNonQuery()
                    Next

                    ' MTINCOMELIST rows are matched by document ISN, and both the MT and the QW
                    ' document IDs are run against this one table. RTRIM only removes trailing
                    ' spaces, for example 'ABC  ' becomes 'ABC'.
                    lCmd.CommandText = " UPDATE MTINCOMELIST " &
                                        "   SET fACC = RTRIM(fACC) " &
                                        " WHERE fISN = @ISN "
                    For Each lID As Guid In lMTDocs
                        lCmd.Parameters("@ISN").Value = lID
                        lCmd.ExecuteNonQuery()
                    Next
                    For Each lID As Guid In lQWDocs
                        lCmd.Parameters("@ISN").Value = lID
                        lCmd.ExecuteNonQuery()
                    Next
                    ' The commit is reached only after all MT and QW updates have succeeded.
                    mBOS.CommitTrans()
                Catch ex As Exception
                    mBOS.RollBackTrans()
                End Try
            End Using
        End Sub

        ''' <summary>
        ''' Copies each vacation compensation document's AVGCOEFF body value into fGENDAYS of the
        ''' WENTRIES rows whose fOPISN equals the document ISN. It returns 6011, the version number
        ''' these changes bring the data to. It opens no transaction, so updates already executed
        ''' stay if a later one fails.
        ''' </summary>
        Private Function Convert6010To6011_SQL(xDBCreater As DBCreater) As Integer
            ' The table name is concatenated into the UPDATE text, not passed as a parameter.
            Dim lTableName As String = "WENTRIES"
            Dim indISN, indAvgCoeff As Integer
            Dim lDoc As VacCompDoc
            Dim lDocs As New List(Of VacCompDoc)
            Dim lAvgCoeff As String
            Using lCmd As New SqlCommand
                lCmd.Connection = mBOS.Connection
                lCmd.CommandText = " SELECT fISN " &
                                    "      , dbo.asf_GetRekvValue(fBODY, 'AVGCOEFF') AS AvgCoeff " &
                                    " FROM DOCUMENTS " &
                                    " WHERE fDOCTYPE = @DocType "
                ' The document type is passed as a TinyInt parameter.
                lCmd.Parameters.Add("@DocType", SqlDbType.TinyInt).Value = DocumentType.WG_VacCompensationDoc
                Using lRdr As SqlDataReader = lCmd.ExecuteReader
                    indISN = lRdr.GetOrdinal("fISN")
                    indAvgCoeff = lRdr.GetOrdinal("AvgCoeff")
                    Do While lRdr.Read
                        lDoc = New VacCompDoc
                        lDoc.ISN = lRdr.GetGuid(indISN)
                        ' GetString needs AvgCoeff to be non-NULL; a NULL value raises an
                        ' exception and ends the conversion.
                        lAvgCoeff = lRdr.GetString(indAvgCoeff)
                        ' A blank or whitespace coefficient is stored as 0. Otherwise CDec parses
                        ' the text with the current culture, so "12.5" gives 12.5 where '.' is the
                        ' decimal separator, and non-numeric text throws.
                        If Not String.IsNullOrWhiteSpace(lAvgCoeff) Then
                            lDoc.AvgCoeff = CDec(lAvgCoeff)
                        Else
                            lDoc.AvgCoeff = 0D
                        End If
                        lDocs.Add(lDoc)
                    Loop
                End Using

                ' The same command is reused. The @DocType parameter is still in the collection
                ' but does not appear in the UPDATE text.
                lCmd.CommandText = " UPDATE " & lTableName &
                                    "  SET fGENDAYS = @GenDays WHERE fOPISN = @ISN "
                ' fGENDAYS is written as Money, so the decimal coefficient is sent unchanged, for
                ' example 12.5 stays 12.5.
                lCmd.Parameters.Add("@GenDays", SqlDbType.Money)
                lCmd.Parameters.Add("@ISN", SqlDbType.UniqueIdentifier)
                ' One UPDATE runs per document, so every WENTRIES row with that fOPISN gets the
                ' same value. A document with no matching rows changes nothing.
                For Each lItem As VacCompDoc In lDocs
                    lCmd.Parameters("@GenDays").Value = lItem.AvgCoeff
                    lCmd.Parameters("@ISN").Value = lItem.ISN
                    lCmd.ExecuteNonQuery()
                Next
            End Using
            Return 6011
        End Function

        ''' <summary>
        ''' Collects the type and ID of every document of the thirteen listed types, then loads and
        ''' stores each one again through the document layer. Each store has its own transaction, so
        ''' a failure rolls back only that document and the loop goes on to the next.
        ''' </summary>
        Private Sub ReStorePayOrdCashInCashOutDocumentsAndMovefCURToDocuments()
            Dim lDocInfo As New Dictionary(Of Guid, DocumentType)
            Using lCmd As New SqlCommand
                lCmd.Connection = mBOS.Connection
                ' StringExtension.CreateListCondition builds the fDOCTYPE condition from a "+
                ' "-prefixed, space-separated list of type numbers. Ordering by fDATE, then
                ' fORDERNUM, makes the documents load in date order, with same-date documents
                ' ordered by their order number.
                lCmd.CommandText = $" SELECT fDOCTYPE, fISN " &
                                    $" FROM DOCUMENTS WHERE {StringExtension.CreateListCondition("+ " & DocumentType.MTInvoiceDoc & " " &
                                                                                                DocumentType.MTExpenseDoc & " " &
                                                                                                DocumentType.MTReturnFromCustomerDoc & " " &
                                                                                                DocumentType.MTOverheadExpDoc & " " &
                                                                                                DocumentType.MTIncomeDoc & " " &
                                                                                                DocumentType.QWIncomeDoc & " " &
                                                                                                DocumentType.PayOrdDoc & " " &
                                                                                                DocumentType.CashInDoc & " " &
                                                                                                DocumentType.CashOutDoc & " " &
                                                                                                DocumentType.MTComplectationDoc & " " &
                                                                                                DocumentType.MTMoveDoc & " " &
                                                                                                DocumentType.MTInvoiceRetailDoc & " " &
                                                                                                DocumentType.QWOffDoc, "fDOCTYPE", " ", False)}" &
                                    $"  ORDER BY fDATE, fORDERNUM "
                Using lRdr As SqlDataReader = lCmd.ExecuteReader
                    Dim indDOCTYPE As Integer = lRdr.GetOrdinal("fDOCTYPE")
                    Dim indISN As Integer = lRdr.GetOrdinal("fISN")
                    Do While lRdr.Read
                        ' Dictionary.Add throws on a repeated key, so each fISN must appear only
                        ' once in the result set.
                        lDocInfo.Add(lRdr.GetGuid(indISN), CType(lRdr.GetByte(indDOCTYPE), DocumentType))
                    Loop
                End Using
            End Using

            For Each lKP As KeyValuePair(Of Guid, DocumentType) In lDocInfo
                ' The type read with each ID selects which document class LoadDocument builds.
                ' When LoadDocument returns Nothing, that ID is skipped.
                Dim lDoc As Document = mBOS.CS.LoadDocument(lKP.Value, lKP.Key, False)
                If lDoc IsNot Nothing Then
                    Try
                        mBOS.BeginTrans()
                        ' MakeDraft is set from the document's current IsDraft, so storing it
                        ' again does not change its draft state.
                        lDoc.Store(New StoreRequest With {.MakeDraft = lDoc.IsDraft})
                        mBOS.CommitTrans()
                    Catch ex As Exception
                        mBOS.RollBackTrans()
                    End Try
                End If
            Next

        End Sub
        ''' <summary>
        ''' Recomputes Summ for each document whose fDOCTYPE equals LastDataBaseVersionForConverted.
        ''' The same value is used as the DocumentType for loading, and the result is cast to
        ''' SyntAccPartGroupRevaluation. A document is stored again only when its recomputed total
        ''' differs from the saved Summ.
        ''' </summary>
        Private Sub ReCalculateSummForGroupRevaluationDocuments()
            Dim lDocs As New List(Of Guid)
            Using lCmd As New SqlCommand
                lCmd.Connection = mBOS.Connection
                ' LastDataBaseVersionForConverted is turned into text with CStr and passed as the
                ' list for the fDOCTYPE condition.
                lCmd.CommandText = $" SELECT fISN " &
                                    $" FROM DOCUMENTS WHERE {StringExtension.CreateListCondition(CStr(LastDataBaseVersionForConverted), "fDOCTYPE", " ", False)}" &
                                    $"  ORDER BY fDATE, fORDERNUM "
                Using lRdr As SqlDataReader = lCmd.ExecuteReader
                    Dim indISN As Integer = lRdr.GetOrdinal("fISN")
                    Do While lRdr.Read
                        lDocs.Add(lRdr.GetGuid(indISN))
                    Loop
                End Using
            End Using

            For Each lID As Guid In lDocs
                ' CType on the loaded document requires it to be a SyntAccPartGroupRevaluation.
                ' Otherwise an exception is raised here, outside any Try.
                Dim lDoc = CType(mBOS.CS.LoadDocument(CType(LastDataBaseVersionForConverted, DocumentType), lID, False), SyntAccPartGroupRevaluation)
                If lDoc IsNot Nothing Then
                    With lDoc
                        ' For drafts the sum stays 0, so a draft with a saved Summ of 50 has it
                        ' reset to 0 and is stored again.
                        Dim lSum As Decimal = 0
                        If Not .IsDraft Then
                            ' Manually edited and processed system entries are totalled from the stored entry rows
                            ' (SummNCC). Otherwise the revaluation rows are used. For example,
                            ' rows of 100 and -30 give 70.
                            If .EntryState = EntryStates.ManualEdited OrElse .EntryState = EntryStates.SystemGenerated_Processed Then
                                For Each lRow As EntriesEngine.EntriesRow In .GetStoredEntriesList
                                    lSum += lRow.SummNCC
                                Next
                            Else
                                For Each lRow As SyntAccPartGroupRevaluation.RevaluationSpecificationRow In .RevaluationList
                                    lSum += lRow.Summa
                                Next
                            End If
                        End If
                        ' When the totals already match, nothing is written. For example, a saved
                        ' Summ of 70 with rows summing to 70 is left untouched.
                        If .Summ <> lSum Then
                            Try
                                mBOS.BeginTrans()
                                ' Summ is assigned inside the transaction. If Store fails, the
                                ' database change is rolled back and the in-memory document is
                                ' discarded with the loop variable.
                                .Summ = lSum
                                .Store(New StoreRequest With {.MakeDraft = lDoc.IsDraft})
                                mBOS.CommitTrans()
                            Catch ex As Exception
                                mBOS.RollBackTrans()
                            End Try
                        End If
                    End With
                End If
            Next

        End Sub
        ''' <summary>
        ''' Loads every document of the twelve listed fixed asset types in date order and stores it
        ''' again with a log comment. Movement, putting into operation, return, temporary
        ''' demounting, write-off, amortisation and start date documents are stored only when their
        ''' list has exactly one row. The other five types are always stored.
        ''' </summary>
        Private Sub RestorefCRPARTIDColumnForFADocuments()
            Dim lDocInfo As New Dictionary(Of Guid, DocumentType)
            Using lCmd As New SqlCommand
                lCmd.Connection = mBOS.Connection
                lCmd.CommandText = $" SELECT fDOCTYPE, fISN " &
                                    $" FROM DOCUMENTS WHERE {StringExtension.CreateListCondition("+ " & DocumentType.FAPIO_PuttingIntoOperationDoc & " " &
                                                                                                DocumentType.FARIO_ReturnInOperationDoc & " " &
                                                                                                DocumentType.FAMOV_MovementDoc & " " &
                                                                                                DocumentType.FARVL_RevaluationDoc & " " &
                                                                                                DocumentType.FAAMT_AmortisationDoc & " " &
                                                                                                DocumentType.FAOFF_WriteOffDoc & " " &
                                                                                                DocumentType.FATMP_TemporaryDemountingDoc & " " &
                                                                                                DocumentType.FAREC_ReconstructionDoc & " " &
                                                                                                DocumentType.FAPRT_PartialLiquidationDoc & " " &
                                                                                                DocumentType.FASTR_StartDateDoc & " " &
                                                                                                DocumentType.FAPPP_PurchasePuttingDoc & " " &
                                                                                                DocumentType.FAPUR_PurchaseDoc, "fDOCTYPE", " ", False)}" &
                                    $"  ORDER BY fDATE, fORDERNUM "
                Using lRdr As SqlDataReader = lCmd.ExecuteReader
                    Dim indDOCTYPE As Integer = lRdr.GetOrdinal("fDOCTYPE")
                    Dim indISN As Integer = lRdr.GetOrdinal("fISN")
                    Do While lRdr.Read
                        lDocInfo.Add(lRdr.GetGuid(indISN), CType(lRdr.GetByte(indDOCTYPE), DocumentType))
                    Loop
                End Using
            End Using

            ' Each document is handled in its own Try, so a failed cast, count or store affects
            ' only that document.
            For Each lKP As KeyValuePair(Of Guid, DocumentType) In lDocInfo
                Dim lDoc As Document = mBOS.CS.LoadDocument(lKP.Value, lKP.Key, False)
                If lDoc IsNot Nothing Then
                    Try
                        ' Defaults to False, so a listed type whose row list does not have exactly
                        ' one entry is skipped. For example, an amortisation document with three
                        ' rows in FAAmortList is not stored, while one with a single row is.
                        Dim lCanSave As Boolean = False
                        Select Case lDoc.DocType
                            Case DocumentType.FAAMT_AmortisationDoc
                                If CType(lDoc, FAAMT_Amortisation).FAAmortList.Count = 1 Then
                                    lCanSave = True
                                End If
                            Case DocumentType.FAMOV_MovementDoc
                                If CType(lDoc, FAMOV_Movement).FAMoveList.Count = 1 Then
                                    lCanSave = True
                                End If
                            Case DocumentType.FAPIO_PuttingIntoOperationDoc
                                If CType(lDoc, FAPIO_PuttingIntoOperation).FAMoveList.Count = 1 Then
                                    lCanSave = True
                                End If
                            Case DocumentType.FARIO_ReturnInOperationDoc
                                If CType(lDoc, FARIO_ReturnInOperation).FAMoveList.Count = 1 Then
                                    lCanSave = True
                                End If
                            Case DocumentType.FATMP_TemporaryDemountingDoc
                                If CType(lDoc, FATMP_TemporaryDemounting).FAMoveList.Count = 1 Then
                                    lCanSave = True
                                End If
                            Case DocumentType.FAOFF_WriteOffDoc
                                If CType(lDoc, FAOFF_WriteOff).FAMoveList.Count = 1 Then
                                    lCanSave = True
                                End If
                            Case DocumentType.FASTR_StartDateDoc
                                If CType(lDoc, FASTR_StartDate).FASTRList.Count = 1 Then
                                    lCanSave = True
                                End If
                            ' Revaluation, reconstruction, partial liquidation, purchase-putting
                            ' and purchase documents have no row-count check.
                            Case Else
                                lCanSave = True
                        End Select
                        ' A transaction is opened only for documents that pass the check, so
                        ' skipped documents write nothing.
                        If lCanSave Then
                            mBOS.BeginTrans()
                            ' Keeps the draft state as it is and passes a resource text as
                            ' DocLogComment with the store request.
                            lDoc.Store(New StoreRequest With {.MakeDraft = lDoc.IsDraft, .DocLogComment = Resources.Resources.ForShowFADocumentsINVNUMColumn})
                            mBOS.CommitTrans()
                        End If
                    Catch ex As Exception
                        mBOS.RollBackTrans()
                    End Try
                End If
            Next

        End Sub
    End Class
End Namespace
