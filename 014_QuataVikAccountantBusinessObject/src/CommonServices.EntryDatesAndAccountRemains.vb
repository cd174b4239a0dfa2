' Reads and rewrites accounting data in the ENTRIES, ACCREST, DRAFTENTRIES and
' GROUPREVALUATIONLIST tables for a synthetic account, running commands on the connection that
' myBOS supplies. The public first and last entry date functions are thin wrappers that pass a
' direction flag to two private query builders. Those builders append optional filters and return
' either the date of the top row or CommonConstants.minOPDate. Other members update document
' number or comment fields of entries tied to a base document, test for remainder rows, and sum
' remainders per currency. The two conversion methods set an account flag and then rewrite every
' related table between myBOS.BeginTrans and CommitTrans.
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.Resources
Imports System.Data.SqlClient

Partial Public Class CommonServices
    Inherits CommonServicesBase

    ''' <summary>
    ''' Returns the latest fDATE posted to the account, or CommonConstants.minOPDate when no entry
    ''' matches. Blank CurrCode or OpCode and a default BaseISN each leave their filter out.
    ''' </summary>
    Public Function GetLastEntriesDate(ByVal SyntheticAcc As String, Optional ByVal CurrCode As String = "", Optional ByVal BaseISN As Guid = Nothing, Optional ByVal OpCode As String = "") As Date
        Return GetLastOrFirstEntriesDate(SyntheticAcc, CurrCode, BaseISN, OpCode, True)
    End Function


    ''' <summary>
    ''' Same as the overload above, but it can also narrow by partner and both analytics. Pass -1
    ''' for intPartID and blank strings for the analytics to skip those filters.
    ''' </summary>
    Public Function GetLastEntriesDate(ByVal SyntheticAcc As String, ByVal intPartID As Integer, ByVal Analytic1 As String, ByVal Analytic2 As String, Optional ByVal CurrCode As String = "", Optional ByVal BaseISN As Guid = Nothing, Optional ByVal OpCode As String = "") As Date
        Return GetLastOrFirstEntriesDateByPartnerAndAnalytics(SyntheticAcc, intPartID, Analytic1, Analytic2, CurrCode, BaseISN, OpCode, True)
    End Function

    ''' <summary>
    ''' Mirror of GetLastEntriesDate that returns the earliest matching fDATE, with the same
    ''' minOPDate fallback.
    ''' </summary>
    Public Function GetFirstEntriesDate(ByVal SyntheticAcc As String, Optional ByVal CurrCode As String = "", Optional ByVal BaseISN As Guid = Nothing, Optional ByVal OpCode As String = "") As Date
        Return GetLastOrFirstEntriesDate(SyntheticAcc, CurrCode, BaseISN, OpCode, False)
    End Function


    Public Function GetFirstEntriesDate(ByVal SyntheticAcc As String, ByVal intPartID As Integer, ByVal Analytic1 As String, ByVal Analytic2 As String, Optional ByVal CurrCode As String = "", Optional ByVal BaseISN As Guid = Nothing, Optional ByVal OpCode As String = "") As Date
        Return GetLastOrFirstEntriesDateByPartnerAndAnalytics(SyntheticAcc, intPartID, Analytic1, Analytic2, CurrCode, BaseISN, OpCode, False)
    End Function


    ''' <summary>
    ''' Builds the WHERE clause one optional condition at a time, adding the parameter that goes
    ''' with each condition. Ordering by fDATE under TOP(1) turns LastEntries into the choice
    ''' between the newest and the oldest date. With entries on days 5, 12 and 20, True returns day
    ''' 20 and False returns day 5.
    ''' </summary>
    Private Function GetLastOrFirstEntriesDateByPartnerAndAnalytics(ByVal SyntheticAcc As String, ByVal intPartID As Integer, ByVal Analytic1 As String, ByVal Analytic2 As String, ByVal CurrCode As String, ByVal BaseISN As Guid, ByVal OpCode As String, ByVal LastEntries As Boolean) As Date
        Dim Col As SqlParameterCollection
        Using SqlComm As New SqlCommand
            With SqlComm
                .Connection = myBOS.Connection()
                .CommandText = " SELECT TOP(1) fDATE " & _
                               " FROM ENTRIES " & _
                               " WHERE fACC = @Acc " & _
                               " "
                ' -1 is the value that means any partner; every other value, including 0, adds an
                ' equality filter.
                If intPartID <> -1 Then
                    .CommandText = .CommandText & " AND fPARTID = @PartID "
                    .Parameters.Add("@PartID", SqlDbType.Int).Value = intPartID
                End If
                ' Whitespace-only analytics count as absent, so an entry cannot be matched on an
                ' empty analytic value.
                If Not String.IsNullOrWhiteSpace(Analytic1) Then
                    .CommandText = .CommandText & " AND fANALYTIC1 = @Analytic1 "
                    .Parameters.Add("@Analytic1", SqlDbType.NVarChar, 12).Value = Analytic1
                End If
                If Not String.IsNullOrWhiteSpace(Analytic2) Then
                    .CommandText = .CommandText & " AND fANALYTIC2 = @Analytic2 "
                    .Parameters.Add("@Analytic2", SqlDbType.NVarChar, 12).Value = Analytic2
                End If
                ' Parameters are bound by name, so adding @Acc after the optional ones does not
                ' affect the query.
                Col = .Parameters
                Col.Add("@Acc", SqlDbType.NVarChar, 12).Value = SyntheticAcc
                If Not String.IsNullOrWhiteSpace(OpCode) Then
                    .CommandText &= " AND fOP = @Op "
                    Col.Add("@Op", SqlDbType.Char, 1).Value = OpCode
                End If
                If Not String.IsNullOrWhiteSpace(CurrCode) Then
                    .CommandText &= " AND fCUR = @CurrCode "
                    Col.Add("@CurrCode", SqlDbType.NChar, 3).Value = CurrCode
                End If
                ' When set, this excludes the entries whose fBASE is this document, for example to
                ' find dates from other documents while that one is being edited. The default
                ' value adds no filter.
                If BaseISN <> Nothing Then
                    .CommandText &= " AND NOT fBASE = @BaseISN "
                    Col.Add("@BaseISN", SqlDbType.UniqueIdentifier).Value = BaseISN
                End If
                .CommandText &= " ORDER BY fDATE " & If(LastEntries, " DESC ", " ASC ")
                Using SqlRdr As SqlDataReader = .ExecuteReader
                    With SqlRdr
                        ' With no matching row the reader yields nothing, and control falls
                        ' through to the minOPDate return below.
                        If .Read() Then
                            Return .GetDateTime(.GetOrdinal("fDATE"))
                        End If
                    End With
                End Using
            End With
        End Using
        Return CommonConstants.minOPDate
    End Function

    ''' <summary>
    ''' Same query as the partner/analytics builder without those three filters. Keep the two in
    ''' step when changing filters, parameter sizes or ordering.
    ''' </summary>
    Private Function GetLastOrFirstEntriesDate(ByVal SyntheticAcc As String, ByVal CurrCode As String, ByVal BaseISN As Guid, ByVal OpCode As String, ByVal LastEntries As Boolean) As Date
        Dim Col As SqlParameterCollection
        Using SqlComm As New SqlCommand
            With SqlComm
                .Connection = myBOS.Connection()
                .CommandText = " SELECT TOP(1) fDATE " & _
                               " FROM ENTRIES " & _
                               " WHERE fACC = @Acc "
                Col = .Parameters
                Col.Add("@Acc", SqlDbType.NVarChar, 12).Value = SyntheticAcc
                If Not String.IsNullOrWhiteSpace(OpCode) Then
                    .CommandText &= " AND fOP = @Op "
                    Col.Add("@Op", SqlDbType.Char, 1).Value = OpCode
                End If
                If Not String.IsNullOrWhiteSpace(CurrCode) Then
                    .CommandText &= " AND fCUR = @CurrCode "
                    Col.Add("@CurrCode", SqlDbType.NChar, 3).Value = CurrCode
                End If
                If BaseISN <> Nothing Then
                    .CommandText &= " AND NOT fBASE = @BaseISN "
                    Col.Add("@BaseISN", SqlDbType.UniqueIdentifier).Value = BaseISN
                End If
                .CommandText &= " ORDER BY fDATE " & If(LastEntries, " DESC ", " ASC ")
                Using SqlRdr As SqlDataReader = .ExecuteReader
                    With SqlRdr
                        If .Read() Then
                            Return .GetDateTime(.GetOrdinal("fDATE"))
                        End If
                    End With
                End Using
            End With
        End Using
        Return CommonConstants.minOPDate
    End Function


    ''' <summary>
    ''' Sets the document number on every entry whose fBASE is the given document. Zero matching
    ''' rows is not treated as an error.
    ''' </summary>
    Public Sub UpdateEntriesDocNumField(ByVal BaseDocISN As Guid, ByVal DocNumber As String)
        Using SqlComm As New SqlCommand
            With SqlComm
                .Connection = myBOS.Connection()
                .CommandText = " UPDATE ENTRIES SET fDOCNUM = @DocNum " & _
                               " WHERE fBASE = @ISN "
                With .Parameters
                    .Add("@ISN", SqlDbType.UniqueIdentifier).Value = BaseDocISN
                    .Add("@DocNum", SqlDbType.NVarChar, 13).Value = DocNumber
                End With
                .ExecuteNonQuery()
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Trans = -1 restricts the update to the document's system-generated entries. Any other value
    ''' updates only the entries with that fTRANS number, whether system-generated or not.
    ''' </summary>
    Public Sub UpdateEntriesCommentField(ByVal BaseDocISN As Guid, ByVal Comment As String, Optional ByVal Trans As Int16 = -1)
        Using SqlComm As New SqlCommand
            With SqlComm
                .Connection = myBOS.Connection()
                .CommandText = " UPDATE ENTRIES " & _
                               "   SET fCOMMENT = @Comment " & _
                               " WHERE fBASE = @ISN "
                If Trans = -1 Then
                    .CommandText &= " AND fSYSTEMGENERATE = 1 "
                Else
                    .CommandText &= " AND fTRANS = @Trans "
                    .Parameters.Add("@Trans", SqlDbType.SmallInt).Value = Trans
                End If
                With .Parameters
                    .Add("@ISN", SqlDbType.UniqueIdentifier).Value = BaseDocISN
                    .Add("@Comment", SqlDbType.NVarChar, 255).Value = Comment
                End With
                .ExecuteNonQuery()
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Calls asp_getRemByAccount and sums CURREM into dRemCurr and REM into dRemNCC over the
    ''' returned rows. With a blank CurrCode it sums every row; otherwise it sums only rows whose
    ''' trimmed fCUR equals CurrCode. The sums are added to whatever values the caller passes in, so
    ''' pass zeros to get plain totals.
    ''' </summary>
    Public Function ExistRemByAccount(ByVal SyntheticAcc As String, Optional ByVal CurrCode As String = "", Optional ByRef dRemCurr As Decimal = 0, Optional ByRef dRemNCC As Decimal = 0) As Boolean
        Dim fCurIndex As Integer
        Dim REMIndex As Integer
        Dim CURREMIndex As Integer
        Dim fCURValue As String
        ExistRemByAccount = False
        Using SqlCom As New SqlCommand
            With SqlCom
                .Connection = myBOS.Connection()
                ' Uses the report timeout instead of the default, since the procedure may scan
                ' many remainder rows.
                .CommandTimeout = myBOS.ReportQueryTimeout
                .CommandType = CommandType.StoredProcedure
                .CommandText = "asp_getRemByAccount"
                .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = SyntheticAcc
                Using SqlDR As SqlDataReader = .ExecuteReader
                    With SqlDR
                        ' Ordinals are looked up once before the loop, which also fails early if
                        ' the procedure stops returning one of these columns.
                        fCurIndex = .GetOrdinal("fCUR")
                        CURREMIndex = .GetOrdinal("CURREM")
                        REMIndex = .GetOrdinal("REM")
                        ' The return value reflects whether any row came back at all, before the
                        ' currency filter is applied. It can be True while the sums stay unchanged
                        ' when no row matches CurrCode.
                        ExistRemByAccount = .HasRows
                        While .Read
                            fCURValue = .GetString(fCurIndex).Trim
                            ' Example: rows (USD, CURREM 100, REM 400) and (EUR, 50, 250). With
                            ' CurrCode "USD" the sums grow by 100 and 400; with CurrCode blank
                            ' they grow by 150 and 650.
                            If String.IsNullOrWhiteSpace(CurrCode) OrElse fCURValue = CurrCode Then
                                dRemCurr += .GetDecimal(CURREMIndex)
                                dRemNCC += .GetDecimal(REMIndex)
                            End If
                        End While
                    End With
                End Using
            End With
        End Using
    End Function

    ''' <summary>
    ''' True when the account has at least one ACCREST row with a real partner, meaning fPARTID is
    ''' not -1.
    ''' </summary>
    Public Function ExistIdentRemByAccount(ByVal SyntheticAcc As String) As Boolean
        Using SqlComm As New SqlCommand
            With SqlComm
                .Connection = myBOS.Connection()
                .CommandText = " IF EXISTS(SELECT * FROM ACCREST " & _
                               " WHERE fACC = @Acc AND fPARTID <> -1 ) " & _
                               " SELECT 1 " & _
                               "ELSE SELECT 0 "
                .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = SyntheticAcc
                ' The batch always selects exactly one value, 1 or 0, so the scalar is never
                ' empty.
                ExistIdentRemByAccount = CShort(.ExecuteScalar) > 0
            End With
        End Using
    End Function

    ''' <summary>
    ''' True when some remainder row of the account carries a first analytic; the Analytic2 variant
    ''' below checks fANALYTIC2 the same way.
    ''' </summary>
    Public Function ExistAnalytic1RemByAccount(ByVal SyntheticAcc As String) As Boolean
        Using SqlComm As New SqlCommand
            With SqlComm
                .Connection = myBOS.Connection()
                .CommandText = " IF EXISTS(SELECT * FROM ACCREST " & _
                               " WHERE fACC = @Acc AND fANALYTIC1 <> '' ) " & _
                               " SELECT 1 " & _
                               "ELSE SELECT 0 "
                .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = SyntheticAcc
                ExistAnalytic1RemByAccount = CShort(.ExecuteScalar) > 0
            End With
        End Using
    End Function

    Public Function ExistAnalytic2RemByAccount(ByVal SyntheticAcc As String) As Boolean
        Using SqlComm As New SqlCommand
            With SqlComm
                .Connection = myBOS.Connection()
                .CommandText = " IF EXISTS(SELECT * FROM ACCREST " & _
                               " WHERE fACC = @Acc AND fANALYTIC2 <> '' ) " & _
                               " SELECT 1 " & _
                               "ELSE SELECT 0 "
                .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = SyntheticAcc
                ExistAnalytic2RemByAccount = CShort(.ExecuteScalar) > 0
            End With
        End Using
    End Function

    ''' <summary>
    ''' Checks ACCREST across all accounts, not just one, for any row with a first analytic.
    ''' </summary>
    Public Function ExistAnalytic1Rem() As Boolean
        Using SqlComm As New SqlCommand
            With SqlComm
                .Connection = myBOS.Connection()
                .CommandText = " IF EXISTS(SELECT * FROM ACCREST " & _
                               " WHERE fANALYTIC1 <> '' ) " & _
                               " SELECT 1 " & _
                               "ELSE SELECT 0 "
                ExistAnalytic1Rem = CShort(.ExecuteScalar) > 0
            End With
        End Using
    End Function

    Public Function ExistAnalytic2Rem() As Boolean
        Using SqlComm As New SqlCommand
            With SqlComm
                .Connection = myBOS.Connection()
                .CommandText = " IF EXISTS(SELECT * FROM ACCREST " & _
                               " WHERE fANALYTIC2 <> '' ) " & _
                               " SELECT 1 " & _
                               "ELSE SELECT 0 "
                ExistAnalytic2Rem = CShort(.ExecuteScalar) > 0
            End With
        End Using
    End Function

    ''' <summary>
    ''' Turns on partner tracking for an account that lacks it and assigns PartID to every existing
    ''' remainder, entry, draft and revaluation row of that account. Throws ASException when the
    ''' account is already partner based.
    ''' </summary>
    Public Sub MakeAccountPartnerBased(ByVal Account As String, ByVal PartID As Integer)
        Dim Acc As New SyntheticAccount(myBOS, Account)
        If Acc.Ident Then
            Throw New ASException(String.Format(ErrEntEnAccHavePartIdent, Account))
        End If
        ' The transaction opens before the check and the account store, so those calls and the
        ' updates below run inside it and are committed together.
        myBOS.BeginTrans()
        CheckExistenceMTHIRowsByAcc(Account)
        Acc.Ident = True
        Acc.Store(New StoreRequest())
        Using SqlComm As New SqlCommand
            With SqlComm
                .Connection = myBOS.Connection()
                .CommandTimeout = myBOS.ReportQueryTimeout
                ' The two parameters are added once and reused by all six statements, which differ
                ' only in CommandText.
                With .Parameters
                    .Add("@ACC", SqlDbType.NVarChar, 12).Value = Account
                    .Add("@PARTID", SqlDbType.Int).Value = PartID
                End With
                .CommandText = "UPDATE ACCREST SET fPARTID = @PARTID WHERE fACC = @ACC"
                .ExecuteNonQuery()
                ' Entries record the account on two sides. fACC/fPARTID hold the entry's own
                ' account, and fACCCOR/fPARTIDCOR hold the corresponding account, so both sides
                ' are rewritten.
                .CommandText = "UPDATE ENTRIES SET fPARTID = @PARTID WHERE fACC = @ACC"
                .ExecuteNonQuery()
                .CommandText = "UPDATE ENTRIES SET fPARTIDCOR = @PARTID WHERE fACCCOR = @ACC"
                .ExecuteNonQuery()
                ' Draft entries keep debit and credit accounts in separate columns, so each side
                ' is updated on its own.
                .CommandText = "UPDATE DRAFTENTRIES SET fPARTDBID = @PARTID WHERE fACCDB = @ACC"
                .ExecuteNonQuery()
                .CommandText = "UPDATE DRAFTENTRIES SET fPARTCRID = @PARTID WHERE fACCCR = @ACC"
                .ExecuteNonQuery()
                .CommandText = "UPDATE GROUPREVALUATIONLIST SET fPARTID = @PARTID WHERE fACC = @ACC"
                .ExecuteNonQuery()
            End With
        End Using
        myBOS.CommitTrans()
    End Sub

    ''' <summary>
    ''' Analytic counterpart of MakeAccountPartnerBased. IsAnalytic1 selects whether the first or
    ''' second analytic flag and column family is used, and AnalyticGroupCode is written into every
    ''' related row. Throws ASException when the chosen analytic is already enabled.
    ''' </summary>
    Public Sub MakeAccountAnalyticBased(ByVal Account As String, ByVal AnalyticGroupCode As String, ByVal IsAnalytic1 As Boolean)
        Dim Acc As New SyntheticAccount(myBOS, Account)
        If IsAnalytic1 AndAlso Acc.Analytic1 Then
            Throw New ASException(String.Format(ErrEntEnAccHaveAnalytic1, Account))
        End If
        If Not IsAnalytic1 AndAlso Acc.Analytic2 Then
            Throw New ASException(String.Format(ErrEntEnAccHaveAnalytic2, Account))
        End If
        myBOS.BeginTrans()
        CheckExistenceMTHIRowsByAcc(Account)
        If IsAnalytic1 Then
            Acc.Analytic1 = True
        Else
            Acc.Analytic2 = True
        End If
        Acc.Store(New StoreRequest())
        Using SqlComm As New SqlCommand
            With SqlComm
                .Connection = myBOS.Connection()
                .CommandTimeout = myBOS.ReportQueryTimeout
                With .Parameters
                    .Add("@ACC", SqlDbType.NVarChar, 12).Value = Account
                    .Add("@AnalyticGroupCode", SqlDbType.NVarChar, 12).Value = AnalyticGroupCode
                End With
                ' Column names come from fixed literals chosen by IsAnalytic1, because SQL
                ' parameters can carry only values, not column names.
                .CommandText = "UPDATE ACCREST SET " & If(IsAnalytic1, "fANALYTIC1", "fANALYTIC2") & " = @AnalyticGroupCode WHERE fACC = @ACC"
                .ExecuteNonQuery()
                .CommandText = "UPDATE ENTRIES SET " & If(IsAnalytic1, "fANALYTIC1", "fANALYTIC2") & " = @AnalyticGroupCode WHERE fACC = @ACC"
                .ExecuteNonQuery()
                ' The correspondent-side columns (…COR) are keyed on fACCCOR, and the draft debit
                ' and credit columns are keyed on fACCDB and fACCCR. This matches the side-by-side
                ' layout used in the partner conversion.
                .CommandText = "UPDATE ENTRIES SET " & If(IsAnalytic1, "fANALYTIC1COR", "fANALYTIC2COR") & " = @AnalyticGroupCode WHERE fACCCOR = @ACC"
                .ExecuteNonQuery()
                .CommandText = "UPDATE DRAFTENTRIES SET " & If(IsAnalytic1, "fANALYTIC1DB", "fANALYTIC2DB") & " = @AnalyticGroupCode WHERE fACCDB = @ACC"
                .ExecuteNonQuery()
                .CommandText = "UPDATE DRAFTENTRIES SET " & If(IsAnalytic1, "fANALYTIC1CR", "fANALYTIC2CR") & " = @AnalyticGroupCode WHERE fACCCR = @ACC"
                .ExecuteNonQuery()
                .CommandText = "UPDATE GROUPREVALUATIONLIST SET " & If(IsAnalytic1, "fANALYTIC1", "fANALYTIC2") & " = @AnalyticGroupCode WHERE fACC = @ACC"
                .ExecuteNonQuery()
            End With
        End Using
        myBOS.CommitTrans()
    End Sub

End Class
