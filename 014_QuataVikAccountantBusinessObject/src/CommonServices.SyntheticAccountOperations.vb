' Houses account-maintenance and document helper routines on a shared services class, all working
' against the database connection and cached directories held by myBOS. The largest routine turns
' a leaf synthetic account into a parent: it creates a child account and repoints every stored
' reference to the child, all inside one myBOS transaction. The validation routines query ACCREST,
' ENTRIES and DRAFTENTRIES and report a problem by throwing ASException with a formatted resource
' message. The rest finds the next free tax invoice number, changes a document's ETL state,
' resolves storage codes, classifies invoice rows and fills eWayBills.WayBill objects from an
' MTInvoiceGE document.
Option Strict Off
Imports QuataVik.Core
Imports QuataVik.Core.GE

Partial Public Class CommonServices
    Inherits QuataVik.Core.CommonServicesBase

#Region "Syntetic Account Operations"
    ''' <summary>
    ''' Account must be a leaf, because only a leaf can carry turnover. The steps are: create the
    ''' child, demote the parent, move every reference to the child, then clear the parent's
    ''' currencies and commit. After this, the old code is a non-leaf node whose only child is
    ''' NewAccount, and NewAccount holds all the former balances and entries.
    ''' </summary>
    Public Sub MakeAccountParentAndMoveTurnover(ByVal Account As String, ByVal NewAccount As String, ByVal NewAccountName As String)
        Dim oSynthAcc As New SyntheticAccount(myBOS, Account)
        ' This check runs before BeginTrans, so rejecting a non-leaf account opens no transaction.
        If Not oSynthAcc.Leaf Then Throw New ASException(String.Format(Resources.ValidateAccHaveLeafs, Account))
        myBOS.BeginTrans()


        ' The child inherits type, ident and analytic flags, off-balance status and the full
        ' currency list, so it can accept exactly the postings the parent accepted.
        Dim oChildAcc As New SyntheticAccount(myBOS)
        oChildAcc.AccountCode = NewAccount
        oChildAcc.Caption = NewAccountName
        oChildAcc.ParentAcc = oSynthAcc.AccountCode
        oChildAcc.Leaf = True
        oChildAcc.Type = oSynthAcc.Type
        oChildAcc.Ident = oSynthAcc.Ident
        oChildAcc.Analytic1 = oSynthAcc.Analytic1
        oChildAcc.Analytic2 = oSynthAcc.Analytic2
        oChildAcc.OffBalance = oSynthAcc.OffBalance
        For Each curr As String In oSynthAcc.Currencies
            oChildAcc.Currencies.Add(curr)
        Next
        oChildAcc.Store(New StoreRequest())
        oChildAcc = Nothing

        ' The parent is stored as a non-leaf with its ident and analytic flags cleared, but it
        ' keeps its currencies until the references have been moved.
        oSynthAcc.Leaf = False
        oSynthAcc.Ident = False
        oSynthAcc.Analytic1 = False
        oSynthAcc.Analytic2 = False
        oSynthAcc.Store(New StoreRequest())


        ' A single command carries the same @OLDACC/@NEWACC parameters, both NVarChar(12), through
        ' every statement below; only CommandText changes between executions.
        Using oCom As New System.Data.SqlClient.SqlCommand
            With oCom
                .Connection = myBOS.Connection
                .CommandTimeout = myBOS.ReportQueryTimeout
                .Parameters.Add("@OLDACC", SqlDbType.NVarChar, 12).Value = Account
                .Parameters.Add("@NEWACC", SqlDbType.NVarChar, 12).Value = NewAccount
                ' ACCREST rows are renamed rather than copied, so the balances now belong to the
                ' child and the parent has none.
                .CommandText = "UPDATE ACCREST SET fACC = @NEWACC  WHERE fACC = @OLDACC"
                .ExecuteNonQuery()

                ' With no WHERE clause, every ENTRIES row is updated. Each CASE swaps only the
                ' column that matches, so an entry with fACC = old and fACCCOR = X becomes fACC =
                ' new, fACCCOR = X, and one statement covers both sides of the posting.
                .CommandText = "UPDATE ENTRIES SET fACC    = (CASE WHEN fACC    = @OLDACC THEN @NEWACC ELSE fACC END), fACCCOR = (CASE WHEN fACCCOR = @OLDACC THEN @NEWACC ELSE fACCCOR END) "
                .ExecuteNonQuery()

                .CommandText = "UPDATE DRAFTENTRIES SET fACCDB = (CASE WHEN fACCDB = @OLDACC THEN @NEWACC ELSE fACCDB END), fACCCR = (CASE WHEN fACCCR = @OLDACC THEN @NEWACC ELSE fACCCR END)  "
                .ExecuteNonQuery()
                ' Replace all references in other tables
                If ExistMTHIRowsByAcc(Account.Trim) Then
                    .CommandText = "UPDATE MTHI SET fACC = @NEWACC  WHERE fACC = @OLDACC"
                    .ExecuteNonQuery()
                End If

                .CommandText = "UPDATE GROUPREVALUATIONLIST SET fACC = @NEWACC WHERE fACC = @OLDACC"
                .ExecuteNonQuery()
                .CommandText = "UPDATE SERVICES SET fACC = @NEWACC WHERE fACC = @OLDACC"
                .ExecuteNonQuery()
                .CommandText = "UPDATE MATERIALS SET fACC = @NEWACC WHERE fACC = @OLDACC"
                .ExecuteNonQuery()
                .CommandText = "UPDATE ACCOUNTSINBANK SET fACC = @NEWACC WHERE fACC = @OLDACC"
                .ExecuteNonQuery()
                .CommandText = "UPDATE CASHES SET fACC = @NEWACC WHERE fACC = @OLDACC"
                .ExecuteNonQuery()
                .CommandText = "UPDATE EMPLOYEES SET fSALARYACC = @NEWACC WHERE fSALARYACC = @OLDACC"
                .ExecuteNonQuery()
                .CommandText = "UPDATE WFEESHOLDS SET fACCCODE = @NEWACC WHERE fACCCODE = @OLDACC"
                .ExecuteNonQuery()
                .CommandText = "UPDATE FADEPARTMENTS SET fEXPACC   = (CASE WHEN fEXPACC   = @OLDACC THEN @NEWACC ELSE fEXPACC END), fEXPACCQW = (CASE WHEN fEXPACCQW = @OLDACC THEN @NEWACC ELSE fEXPACCQW END)"
                .ExecuteNonQuery()
                .CommandText = "UPDATE FATYPES SET fBALACC = (CASE WHEN fBALACC = @OLDACC THEN @NEWACC ELSE fBALACC END), fDEPACC = (CASE WHEN fDEPACC = @OLDACC THEN @NEWACC ELSE fDEPACC END)"
                .ExecuteNonQuery()
                .CommandText = "UPDATE FAINVNUM SET fPARTACC = @NEWACC WHERE fPARTACC = @OLDACC"
                .ExecuteNonQuery()
                .CommandText = "UPDATE FAMOVELIST SET fBALACC = (CASE WHEN fBALACC = @OLDACC THEN @NEWACC ELSE fBALACC END), fDEPACC = (CASE WHEN fDEPACC = @OLDACC THEN @NEWACC ELSE fDEPACC END), fEXPACC = (CASE WHEN fEXPACC = @OLDACC THEN @NEWACC ELSE fEXPACC END)"
                .ExecuteNonQuery()
                .CommandText = "UPDATE FAAMTLIST SET fEXPACC = @NEWACC WHERE fEXPACC = @OLDACC"
                .ExecuteNonQuery()
                .CommandText = "UPDATE FAREST SET fBALACC = (CASE WHEN fBALACC = @OLDACC THEN @NEWACC ELSE fBALACC END), fDEPACC = (CASE WHEN fDEPACC = @OLDACC THEN @NEWACC ELSE fDEPACC END), fEXPACC = (CASE WHEN fEXPACC = @OLDACC THEN @NEWACC ELSE fEXPACC END)"
                .ExecuteNonQuery()
                .CommandText = "UPDATE FADRAFTMOVELIST SET fBALACC = (CASE WHEN fBALACC = @OLDACC THEN @NEWACC ELSE fBALACC END), fDEPACC = (CASE WHEN fDEPACC = @OLDACC THEN @NEWACC ELSE fDEPACC END), fEXPACC = (CASE WHEN fEXPACC = @OLDACC THEN @NEWACC ELSE fEXPACC END)"
                .ExecuteNonQuery()
                .CommandText = "UPDATE FADRAFTAMTLIST SET fEXPACC = @NEWACC WHERE fEXPACC = @OLDACC"
                .ExecuteNonQuery()
                .CommandText = "UPDATE WENTRIES SET fACC     = (CASE WHEN fACC     = @OLDACC THEN @NEWACC ELSE fACC END), fACCCORR = (CASE WHEN fACCCORR = @OLDACC THEN @NEWACC ELSE fACCCORR END) "
                .ExecuteNonQuery()
                .CommandText = "UPDATE RECEIVEDSERVICELIST SET fACC = @NEWACC WHERE fACC = @OLDACC "
                .ExecuteNonQuery()
                ' Each of these MT list tables has its FK_..._fMTID constraint disabled around its
                ' update and re-enabled right after it. In SQL Server, CHECK CONSTRAINT without
                ' WITH CHECK does not revalidate existing rows, so the renamed rows are not
                ' checked against the constraint again.
                .CommandText = "ALTER TABLE MTINCOMELIST NOCHECK CONSTRAINT FK_MTINCOMELIST_fMTID "
                .ExecuteNonQuery()
                .CommandText = " UPDATE MTINCOMELIST SET fACC = @NEWACC  FROM MTINCOMELIST  WHERE fACC = @OLDACC "
                .ExecuteNonQuery()
                .CommandText = "ALTER TABLE MTINCOMELIST CHECK CONSTRAINT FK_MTINCOMELIST_fMTID "
                .ExecuteNonQuery()
                .CommandText = "ALTER TABLE MTMOVELIST NOCHECK CONSTRAINT FK_MTMOVELIST_fMTID "
                .ExecuteNonQuery()
                .CommandText = " UPDATE MTMOVELIST SET fACCINCEXP = @NEWACC  FROM MTMOVELIST  WHERE fACCINCEXP = @OLDACC "
                .ExecuteNonQuery()
                .CommandText = "ALTER TABLE MTMOVELIST CHECK CONSTRAINT FK_MTMOVELIST_fMTID "
                .ExecuteNonQuery()
                .CommandText = "ALTER TABLE MTINCOMEREMLIST NOCHECK CONSTRAINT FK_MTINCOMEREMLIST_fMTID "
                .ExecuteNonQuery()
                .CommandText = " UPDATE MTINCOMEREMLIST SET fACC = @NEWACC  FROM MTINCOMEREMLIST  WHERE fACC = @OLDACC "
                .ExecuteNonQuery()
                .CommandText = "ALTER TABLE MTINCOMEREMLIST CHECK CONSTRAINT FK_MTINCOMEREMLIST_fMTID "
                .ExecuteNonQuery()
                ' MTCOMPLECTATIONLIST is updated without toggling any constraint.
                .CommandText = " UPDATE MTCOMPLECTATIONLIST SET fACC = @NEWACC  FROM MTCOMPLECTATIONLIST  WHERE fACC = @OLDACC "
                .ExecuteNonQuery()
                .CommandText = "ALTER TABLE MTDECOMPLECTATIONLIST NOCHECK CONSTRAINT FK_MTDECOMPLECTATIONLIST_fMTID "
                .ExecuteNonQuery()
                .CommandText = " UPDATE MTDECOMPLECTATIONLIST SET fACC = @NEWACC  FROM MTDECOMPLECTATIONLIST  WHERE fACC = @OLDACC "
                .ExecuteNonQuery()
                .CommandText = "ALTER TABLE MTDECOMPLECTATIONLIST CHECK CONSTRAINT FK_MTDECOMPLECTATIONLIST_fMTID "
                .ExecuteNonQuery()
                .CommandText = "ALTER TABLE MTOVERHEADEXPLIST NOCHECK CONSTRAINT FK_MTOVERHEADEXPLIST_fMTID "
                .ExecuteNonQuery()
                .CommandText = " UPDATE MTOVERHEADEXPLIST SET fACC = @NEWACC  FROM MTOVERHEADEXPLIST  WHERE fACC = @OLDACC "
                .ExecuteNonQuery()
                .CommandText = "ALTER TABLE MTOVERHEADEXPLIST CHECK CONSTRAINT FK_MTOVERHEADEXPLIST_fMTID "
                .ExecuteNonQuery()
                .CommandText = "ALTER TABLE MTREVALUATIONLIST NOCHECK CONSTRAINT FK_MTREVALUATIONLIST_fMTID "
                .ExecuteNonQuery()
                .CommandText = " UPDATE MTREVALUATIONLIST SET fACC = @NEWACC  FROM MTREVALUATIONLIST  WHERE fACC = @OLDACC "
                .ExecuteNonQuery()
                .CommandText = "ALTER TABLE MTREVALUATIONLIST CHECK CONSTRAINT FK_MTREVALUATIONLIST_fMTID "
                .ExecuteNonQuery()
                .CommandText = "ALTER TABLE MTIMPORTDECLARATIONLIST NOCHECK CONSTRAINT FK_MTIMPORTDECLARATIONLIST_fMTID "
                .ExecuteNonQuery()
                .CommandText = " UPDATE MTIMPORTDECLARATIONLIST SET fACC = @NEWACC  FROM MTIMPORTDECLARATIONLIST  WHERE fACC = @OLDACC "
                .ExecuteNonQuery()
                .CommandText = "ALTER TABLE MTIMPORTDECLARATIONLIST CHECK CONSTRAINT FK_MTIMPORTDECLARATIONLIST_fMTID "
                .ExecuteNonQuery()
                .CommandText = "ALTER TABLE MTVATCORRECTIONLIST NOCHECK CONSTRAINT FK_MTVATCORRECTIONLIST_fMTID "
                .ExecuteNonQuery()
                .CommandText = " UPDATE MTVATCORRECTIONLIST SET fACC = @NEWACC  FROM MTVATCORRECTIONLIST  WHERE fACC = @OLDACC "
                .ExecuteNonQuery()
                .CommandText = "ALTER TABLE MTVATCORRECTIONLIST CHECK CONSTRAINT FK_MTVATCORRECTIONLIST_fMTID "
                .ExecuteNonQuery()
                ' Invoice and customer-return lists carry separate expense and income accounts, so
                ' the CASE form renames whichever of the two matches.
                .CommandText = "UPDATE MTINVOICELIST SET fACCEXPENSE = (CASE WHEN fACCEXPENSE = @OLDACC THEN @NEWACC ELSE fACCEXPENSE END), fACCINCOME  = (CASE WHEN fACCINCOME  = @OLDACC THEN @NEWACC ELSE fACCINCOME END)"
                .ExecuteNonQuery()
                .CommandText = "UPDATE MTRETFROMCUSTLIST SET fACCEXPENSE = (CASE WHEN fACCEXPENSE = @OLDACC THEN @NEWACC ELSE fACCEXPENSE END), fACCINCOME  = (CASE WHEN fACCINCOME  = @OLDACC THEN @NEWACC ELSE fACCINCOME END)"
                .ExecuteNonQuery()
                .CommandText = "UPDATE RECONCILIATIONACCLIST SET fACCOUNT = @NEWACC WHERE fACCOUNT = @OLDACC "
                .ExecuteNonQuery()
                .CommandText = "UPDATE MTEXPDRAFTLIST SET fACC = @NEWACC  WHERE fACC = @OLDACC"
                .ExecuteNonQuery()
                ' Every PARAMS row whose fVALUE equals the old code is redirected, whichever
                ' setting it belongs to.
                .CommandText = "UPDATE PARAMS SET fVALUE = @NEWACC WHERE fVALUE =  @OLDACC "
                .ExecuteNonQuery()
            End With
        End Using
        ' This runs only after ACCREST and ENTRIES point to the child, so the parent is stored
        ' with no currencies and no balances left under its code.
        oSynthAcc.Currencies.Clear()
        oSynthAcc.Store(New StoreRequest())
        myBOS.CommitTrans()
        ' The cached directories whose tables were rewritten above get their timestamps bumped
        ' after the commit, so cached copies holding the old account code are refreshed.
        With myBOS.Cache()
            .Services().UpdateTS() : .Materials().UpdateTS() : .AccountInBanks().UpdateTS()
            .Cashes().UpdateTS() : .Employees().UpdateTS() : .FADepartments().UpdateTS()
            .FATypes().UpdateTS()
        End With
    End Sub

    ''' <summary>
    ''' Checks whether an account's currency list can be reduced to Currencies. It throws if
    ''' ENTRIES, debit-side DRAFTENTRIES or credit-side DRAFTENTRIES use a currency outside the
    ''' list. It then deletes all-zero ACCREST rows in excluded currencies and throws if any
    ''' non-zero ones remain.
    ''' </summary>
    Public Sub CheckAccountCurrencies(ByVal SyntheticAcc As String, ByVal Currencies As List(Of String))
        Dim CurrSB As New System.Text.StringBuilder
        Dim DBCurrSB As New System.Text.StringBuilder
        Dim CRCurrSB As New System.Text.StringBuilder
        Dim CurrValues As New List(Of String)

        ' Three parallel filters share the same parameter names. For {"USD","EUR"}, each becomes "
        ' AND Not <column> in (@CUR0,@CUR1)", with the column set to fCUR, fCURRCODEDB or
        ' fCURRCODECR. With an empty list, the filters stay empty, so any row at all for the
        ' account fails the check.
        Dim First As Boolean = True
        If Currencies.Count > 0 Then
            CurrSB.Append(" AND Not fCUR in (")
            DBCurrSB.Append(" AND Not fCURRCODEDB in (")
            CRCurrSB.Append(" AND Not fCURRCODECR in (")

            For Each s As String In Currencies
                If First Then
                    First = False
                Else
                    CurrSB.Append(","c)
                    DBCurrSB.Append(","c)
                    CRCurrSB.Append(","c)
                End If
                ' Parameter names come from the running count (@CUR0, @CUR1, ...), which is what
                ' lets the loop at the command rebuild them by index. A null entry is stored as an
                ' empty string.
                Dim CurrParamName As String = "@CUR" & CurrValues.Count.ToString()
                CurrValues.Add(If(s, ""))
                CurrSB.Append(CurrParamName)
                DBCurrSB.Append(CurrParamName)
                CRCurrSB.Append(CurrParamName)
            Next
            CurrSB.Append(")"c) : DBCurrSB.Append(")"c) : CRCurrSB.Append(")"c)
        End If

        Using oCom As New SqlClient.SqlCommand
            With oCom
                .Connection = myBOS.Connection
                .CommandTimeout = myBOS.ReportQueryTimeout
                .CommandText = "SELECT TOP(1) fCUR FROM ENTRIES WHERE fACC = @Acc " + CurrSB.ToString
                .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = SyntheticAcc
                For i As Integer = 0 To CurrValues.Count - 1
                    ' The parameters are added once and reused by every query below, since all
                    ' three filters name the same @CURn set.
                    .Parameters.Add("@CUR" & i.ToString(), SqlDbType.NVarChar).Value = CurrValues(i)
                Next
                Using oDR As SqlClient.SqlDataReader = .ExecuteReader()
                    With oDR
                        If .Read Then
                            ' The message shows the first offending currency the query returns,
                            ' not all of them.
                            Throw New ASException(String.Format(Resources.ExistEntriesNotAvailCurr, .GetString(0)))
                        End If
                    End With
                End Using
                .CommandText = "SELECT TOP(1) fCURRCODEDB FROM DRAFTENTRIES WHERE fACCDB = @Acc " + DBCurrSB.ToString
                Using oDR As SqlClient.SqlDataReader = .ExecuteReader()
                    With oDR
                        If .Read Then
                            Throw New ASException(String.Format(Resources.ExistDraftEntriesNotAvailCurr, .GetString(0)))
                        End If
                    End With
                End Using
                .CommandText = "SELECT TOP(1) fCURRCODECR FROM DRAFTENTRIES WHERE fACCCR = @Acc " + CRCurrSB.ToString
                Using oDR As SqlClient.SqlDataReader = .ExecuteReader()
                    With oDR
                        If .Read Then
                            Throw New ASException(String.Format(Resources.ExistDraftEntriesNotAvailCurr, .GetString(0)))
                        End If
                    End With
                End Using

                ' Balance rows whose four remainder columns are all zero carry no value, so they
                ' are deleted instead of blocking the change. This must run before the ACCREST
                ' check below, or those empty rows would raise ExistRemsNotAvailCurr.
                .CommandText = " DELETE FROM ACCREST  WHERE fACC = @Acc AND fINITREM = 0 AND fINITCURREM = 0    AND fREM = 0 AND fCURREM = 0 " + CurrSB.ToString
                .ExecuteNonQuery()

                .CommandText = "SELECT TOP(1) fCUR FROM ACCREST WHERE fACC = @Acc " + CurrSB.ToString

                Using oDR As SqlClient.SqlDataReader = .ExecuteReader()
                    With oDR
                        If .Read Then
                            Throw New ASException(String.Format(Resources.ExistRemsNotAvailCurr, .GetString(0)))
                        End If
                    End With
                End Using
            End With
        End Using
    End Sub

    Public Sub CheckRems(ByVal SyntheticAcc As String, ByVal CurrCode As String, ByVal AccType As String)
        ' 1. Ако е пасивна сметка- всички реми да са отрицателни, ако е активна всички реми да са положителни или 0

        If AccType = "3" Then Exit Sub

        ' Checks the signs of ACCREST remainders for an account, optionally limited to one
        ' currency. AccType "3" returns at once. Type "1" fails on any negative remainder and type
        ' "2" fails on any positive one. Any other type reads the rows but never fails.
        Dim ErrMsg As String = Nothing
        Using oCom As New SqlClient.SqlCommand
            With oCom
                .Connection = myBOS.Connection
                .CommandText = "SELECT fINITREM, fINITCURREM, fREM, fCURREM, fCUR FROM ACCREST WHERE fACC = @Acc "
                ' The currency filter is appended only for a non-blank CurrCode. Otherwise every
                ' currency row of the account is checked.
                If Not String.IsNullOrWhiteSpace(CurrCode) Then .CommandText = .CommandText & " AND fCUR = @CurrCode " : .Parameters.Add("@CurrCode", SqlDbType.NChar, 3).Value = CurrCode
                .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = SyntheticAcc
                Using oDR As SqlClient.SqlDataReader = .ExecuteReader
                    With oDR
                        Dim iINITREM As Integer = .GetOrdinal("fINITREM")
                        Dim iINITCURREM As Integer = .GetOrdinal("fINITCURREM")
                        Dim iREM As Integer = .GetOrdinal("fREM")
                        Dim iCURREM As Integer = .GetOrdinal("fCURREM")
                        Dim iCURR As Integer = .GetOrdinal("fCUR")
                        ' Read is evaluated before ErrMsg, so the row that sets the error is also
                        ' the last one whose fCUR is copied into CurrCode. The message therefore
                        ' names the offending currency.
                        While .Read AndAlso ErrMsg Is Nothing
                            CurrCode = .GetString(iCURR)
                            ' Each row checks four remainders: initial and current, each in base
                            ' currency and in account currency. For type "1", a row with fREM = -5
                            ' fails even if the other three are positive.
                            If AccType = "1" Then
                                If .GetDecimal(iINITREM) < 0 OrElse .GetDecimal(iINITCURREM) < 0 OrElse _
                                   .GetDecimal(iREM) < 0 OrElse .GetDecimal(iCURREM) < 0 Then
                                    ErrMsg = Resources.ExistPasiveRemByDate
                                End If
                            ElseIf AccType = "2" Then
                                If .GetDecimal(iINITREM) > 0 OrElse .GetDecimal(iINITCURREM) > 0 OrElse _
                                   .GetDecimal(iREM) > 0 OrElse .GetDecimal(iCURREM) > 0 Then
                                    ErrMsg = Resources.ExistActiveRemByDate
                                End If
                            End If
                        End While
                    End With
                End Using
            End With
        End Using
        If Not ErrMsg Is Nothing Then
            ' The message receives "account (currency)" and the date from GetLastEntriesDate for
            ' that account and currency, formatted with FormatDDMMYY.
            Throw New ASException(String.Format(ErrMsg, SyntheticAcc.Trim() & " (" & CurrCode.Trim() & ")", GetLastEntriesDate(SyntheticAcc, CurrCode, Nothing, "").FormatDDMMYY))
        End If
    End Sub

#End Region

#Region "TAX INVOICE NUM"
    ''' <summary>
    ''' Finds the earliest free tax invoice number. A free number has no document assigned (fISN
    ''' null) and is not annulled or special, and the type filter applies only when sInvoiceType is
    ''' non-blank. It is the first by receipt date, then serial, then number. On a match, it returns
    ''' True and fills the ByRef arguments. Otherwise it returns False and leaves both untouched.
    ''' </summary>
    Public Function GetFirstUnusedTaxInvNum(ByVal sInvoiceType As String, ByRef sSeriaNumber As String, ByRef TaxInvoiceDate As Nullable(Of DateTime)) As Boolean
        Using oCom As New SqlClient.SqlCommand
            oCom.Connection = myBOS.Connection
            With oCom
                .CommandText = " SELECT fSERIAL, fNUMBER, fRECEIPTDATE " &
                                "FROM TAXINVOICENUMBERS " &
                                " WHERE fISN is null AND fANNULED = 0 AND fSPECIAL = 0 " &
                                    If(String.IsNullOrWhiteSpace(sInvoiceType), "", " AND fTYPE = @InvoiceType ") &
                                " ORDER by fRECEIPTDATE, fSERIAL, fNUMBER "
                If Not String.IsNullOrWhiteSpace(sInvoiceType) Then .Parameters.Add("@InvoiceType", SqlDbType.NVarChar).Value = sInvoiceType
                Using oDR As SqlClient.SqlDataReader = .ExecuteReader()
                    With oDR
                        If .Read Then
                            ' A NULL receipt date leaves TaxInvoiceDate as the caller passed it.
                            If Not .IsDBNull(.GetOrdinal("fRECEIPTDATE")) Then
                                TaxInvoiceDate = .GetDateTime(.GetOrdinal("fRECEIPTDATE"))
                            End If
                            ' The serial is trimmed and the number appended unchanged, so serial
                            ' "AB " with number "0012" gives "AB0012".
                            sSeriaNumber = .GetString(.GetOrdinal("fSERIAL")).Trim & .GetString(.GetOrdinal("fNUMBER"))
                            Return True
                        End If
                    End With
                End Using
            End With
        End Using
        Return False
    End Function
#End Region

#Region "ETL"
    ' Change ETL state des
    Public Sub UpdateDocETLState(ByVal ISN As System.Guid, ByVal OldETLState As String, ByVal NewETLState As String)
        ' Equal states skip the load and store entirely, so no log entry is written for a
        ' non-change.
        If Not (OldETLState = NewETLState) Then
            Dim oDoc As Document = LoadDocument(ISN, False)
            oDoc.ETLState = NewETLState
            ' MakeDraft echoes the loaded document's IsDraft, so the store keeps a draft a draft
            ' and a posted document posted. The log comment records both states as decoded by
            ' DecodeETLState.
            oDoc.Store(New StoreRequest With {.MakeDraft = oDoc.IsDraft, _
                                              .DocLogComment = String.Format(Core.Resources.ETLStateChange, DecodeETLState(OldETLState), DecodeETLState(NewETLState))})
        End If
    End Sub

    ''' <summary>
    ''' Only material income and material move documents return True; every other DocumentType
    ''' returns False.
    ''' </summary>
    Public Function DocTypeParticipateInETL(ByVal DocType As DocumentType) As Boolean
        If QuataVik.Core.SettingsHelper.Inlist(DocType, DocumentType.MTIncomeDoc, DocumentType.MTMoveDoc) Then
            Return True
        End If
        Return False
    End Function
#End Region

#Region "Default Storage"
    Public Function GetDefaultStorageCode() As String
        ' The per-user DefaultStorage parameter wins when it is non-blank. Otherwise, the first
        ' storage in the cached list is used, and "" is returned when the cache has no storages.
        Dim DefStorageKey As String = myBOS.Params.DefaultStorage(myBOS.UserId)
        If Not String.IsNullOrWhiteSpace(DefStorageKey) Then
            Return DefStorageKey
        Else
            Dim Storages As List(Of Directories.StoragesRow) = myBOS.Cache.Storages.GetList()
            If Storages.Count > 0 Then
                Return Storages(0).Code
            Else
                Return ""
            End If
        End If
    End Function

    Public Function GetStorageCodeByAddress(ByVal [Address] As String) As String
        Dim StorageCode As String = ""
        Using Com As New SqlClient.SqlCommand
            Com.Connection = myBOS.Connection
            ' Both sides are trimmed and upper-cased, so " main st " matches a stored "Main St".
            ' If several storages share an address, the first row read is returned. "" means no
            ' match.
            Com.CommandText = "SELECT fCODE FROM STORAGE WHERE UPPER(LTRIM(RTRIM(fADDRESS))) = @Address"
            With Com
                .Parameters.Add("@Address", SqlDbType.NVarChar, 255).Value = [Address].Trim.ToUpper
                Using DR As SqlClient.SqlDataReader = .ExecuteReader()
                    With DR
                        If .Read() Then
                            StorageCode = .GetString(.GetOrdinal("fCODE"))
                        End If
                    End With
                End Using
            End With
        End Using
        Return StorageCode
    End Function
#End Region

#Region "MTInvoice"
    ''' <summary>
    ''' Returns True when any row has ItemType "1" once trimmed. IsExistsServiceOrFA comes back True
    ''' when any row has another type. For row types {"2","1"}, it returns True and sets the flag
    ''' True. An empty list gives False for both.
    ''' </summary>
    Public Function IsExistsMaterial(ByVal MTInvoiceList As List(Of MTInvoiceRetail.MTInvoiceSpecificationRow),
                       Optional ByRef IsExistsServiceOrFA As Boolean = False) As Boolean
        Dim matexist As Boolean = False
        IsExistsServiceOrFA = False
        For Each oMTInvoiceSpecificationRow As MTInvoiceRetail.MTInvoiceSpecificationRow In MTInvoiceList
            If Not matexist AndAlso oMTInvoiceSpecificationRow.ItemType.Trim() = "1" Then
                matexist = True
            ElseIf Not IsExistsServiceOrFA AndAlso oMTInvoiceSpecificationRow.ItemType.Trim() <> "1" Then
                IsExistsServiceOrFA = True
            End If
        Next
        Return matexist
    End Function

    ''' <summary>
    ''' The grouping mirrors IsExistsMaterial: any ItemType other than "2" makes the result True,
    ''' and a "2" row sets ExistsService. Rows {"1","3"} return True with ExistsService False.
    ''' </summary>
    Public Function ExistsMaterialOrFA(ByVal MTInvoiceList As List(Of MTInvoiceRetail.MTInvoiceSpecificationRow),
                       Optional ByRef ExistsService As Boolean = False) As Boolean
        Dim matexist As Boolean = False
        ExistsService = False
        For Each oMTInvoiceSpecificationRow As MTInvoiceRetail.MTInvoiceSpecificationRow In MTInvoiceList
            If Not matexist AndAlso oMTInvoiceSpecificationRow.ItemType.Trim() <> "2" Then
                matexist = True
            ElseIf Not ExistsService AndAlso oMTInvoiceSpecificationRow.ItemType.Trim() = "2" Then
                ExistsService = True
            End If
        Next
        Return matexist
    End Function
#End Region

#Region "Services for WayBills"
    ''' <summary>
    ''' Builds a new waybill: Status is 2 when it should also be closed and 1 otherwise, and Id 0
    ''' marks it as not yet registered. The header is filled from the document, and the goods list
    ''' comes from GetNewGoodsListForWayBill.
    ''' </summary>
    Public Function SerializeOneWayBill(ByVal Doc As MTInvoiceGE, ByVal IsAlsoClose As Boolean, Optional ByVal IncludeServices As Boolean = False) As eWayBills.WayBill
        Dim eWayBill As New eWayBills.WayBill()
        With eWayBill
            .Status = If(IsAlsoClose, 2, 1)
            .Id = 0
            InnerSerializeOneWayBill(eWayBill, Doc)
            .Goods = GetNewGoodsListForWayBill(Doc, IncludeServices)
        End With
        Return eWayBill
    End Function

    ''' <summary>
    ''' Rewrites the header of an existing waybill. Every current good gets Status -1, and a freshly
    ''' built goods list is appended. The appending comes after the marking, so only the old lines
    ''' carry -1 and the new lines keep the status they were built with.
    ''' </summary>
    Public Sub CorrectWayBill(ByVal eWayBill As eWayBills.WayBill, ByVal Doc As MTInvoiceGE, Optional ByVal IncludeServices As Boolean = False)
        InnerSerializeOneWayBill(eWayBill, Doc)
        For Each curGood As eWayBills.Good In eWayBill.Goods
            curGood.Status = -1
        Next
        Dim NewGoods As List(Of eWayBills.Good) = GetNewGoodsListForWayBill(Doc, IncludeServices)
        For Each newGood As eWayBills.Good In NewGoods
            eWayBill.Goods.Add(newGood)
        Next
    End Sub

    ''' <summary>
    ''' Copies the document's shipping, buyer, driver, transport and receiver data onto the waybill
    ''' header. It can also change Doc, by filling its BuyerTaxCode.
    ''' </summary>
    Private Sub InnerSerializeOneWayBill(ByVal eWayBill As eWayBills.WayBill, ByVal Doc As MTInvoiceGE)
        With eWayBill
            If Not String.IsNullOrWhiteSpace(Doc.ShippingType) Then
                ' ShippingType is converted to Short by CType, so it must hold a numeric string.
                ' For type "1" with no buyer tax code, the company's own tax code from Params is
                ' written back into Doc and then used as the buyer TIN.
                .Type = CType(Doc.ShippingType, Short)
                If String.IsNullOrWhiteSpace(Doc.BuyerTaxCode) AndAlso Doc.ShippingType = "1" Then
                    Doc.BuyerTaxCode = myBOS.Params.TaxCode
                End If
            End If
            ' Buyer fields are set only when a tax code exists. The TIN check is turned off for
            ' foreign buyers, and the same rule applies to the driver below.
            If Not String.IsNullOrWhiteSpace(Doc.BuyerTaxCode) Then
                .BuyerTIN = Doc.BuyerTaxCode
                .BuyerName = Doc.BuyerName
                .CheckBuyerTIN = Not Doc.BuyerForeign
            End If
            .StartAddress = Doc.ShippingAddressStart
            ' For shipping type "3", EndAddress is left unset.
            If Doc.ShippingType <> "3" Then
                .EndAddress = Doc.ShippingAddressEnd
            End If
            If Not String.IsNullOrWhiteSpace(Doc.DriverID) Then
                .DriverTIN = Doc.DriverID
                .DriverName = Doc.DriverPerson
                .CheckDriverTIN = Not Doc.DriverForeign
            End If
            .CarNumber = Doc.CarNumber
            If Not String.IsNullOrWhiteSpace(Doc.TransportType) Then
                .TransportType = CType(Doc.TransportType, Short)
                ' Only transport type 4 carries free text, taken from TransportOtherCaption.
                If .TransportType = 4 Then
                    .TransportText = Doc.TransportOtherCaption
                End If
            End If
            .TransportCost = Doc.ShippingCostsSumm
            If Not String.IsNullOrWhiteSpace(Doc.ShippingCostsType) Then
                ' ShippingCostsType "1" maps to payer 2, and any other non-blank value maps to
                ' payer 1. A blank type leaves TransportCostPayer unset.
                .TransportCostPayer = If(Doc.ShippingCostsType = "1", 2, 1)
            End If
            .ReceptionInfo = Doc.SubmittPerson
            .ReceiverInfo = Doc.ReceiverPerson
            .Comment = Doc.Comment
        End With

    End Sub

#End Region

End Class
