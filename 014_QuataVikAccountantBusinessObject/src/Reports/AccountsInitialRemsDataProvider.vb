' Lists, adds and deletes initial account remainders from the ACCREST table, joined to the chart
' of accounts. The constructor's flags choose whether the list is broken down by partner and by
' each of two analytic codes, and whether it is narrowed to one account or one partner. Those same
' flags decide the SQL that InnerMakeUpdatedSQLCommand builds, which columns BeforeFillRows looks
' up, and which fields ProcessDataReaderRow fills, so all three must change together. Add checks a
' new remainder against cached account and partner data before calling a stored procedure. Delete
' runs ValidateDelete first, so a remainder that has entries raises an error instead of being
' removed. A partner ID of -1 means no partner throughout.
Imports QuataVik.Core
Imports System.Data.SqlClient

Namespace Reports
Public Class AccountsInitialRemsDataProvider
    Inherits Core.UpdatableDataProviderBase(Of AccountsInitialRemsRow, BusinessObjectsServer)

    ''' <summary>
    ''' Column positions that BeforeFillRows caches once per read, so ProcessDataReaderRow can read
    ''' each row by ordinal instead of by name. The partner and analytic-breakdown positions are set
    ''' only when their flag is on, and are read only under the same flag.
    ''' </summary>
    Private fPartIDOrdinal As Integer
    Private fPartCodeOrdinal As Integer
    Private fPartCaptionOrdinal As Integer
    Private fPartTaxCodeOrdinal As Integer
    Private fPartGroupOrdinal As Integer
    Private fAnalytic1CodeOrdinal As Integer
    Private fAnalytic1CaptionOrdinal As Integer
    Private fAnalytic2CodeOrdinal As Integer
    Private fAnalytic2CaptionOrdinal As Integer
    Private fAccOrdinal As Integer
    Private fAccCaptionOrdinal As Integer
    Private fAccTypeOrdinal As Integer
    Private fIdentOrdinal As Integer
    Private fAnalytic1Ordinal As Integer
    Private fAnalytic2Ordinal As Integer
    Private fCurrCodeOrdinal As Integer
    Private fInitCurrRemOrdinal As Integer
    Private fInitNCCRemOrdinal As Integer
    ''' <summary>
    ''' Breakdown flags fixed at construction. Each one adds joined columns, GROUP BY terms, ORDER
    ''' BY terms and key filters to the query.
    ''' </summary>
    Private mByPartnerRem As Boolean
    Private mByAnalytic1Rem As Boolean
    Private mByAnalytic2Rem As Boolean
    Private mSyntheticAcc As String
    Private mPartnerID As Integer
    ''' <summary>
    ''' Both derived once in the constructor from mSyntheticAcc and mPartnerID, so the query builder
    ''' only tests booleans.
    ''' </summary>
    Private bForSpecifiedSyntheticAcc As Boolean
    Private bShowPartColumn As Boolean
    Friend Sub New(ByVal BOS As BusinessObjectsServer, Optional ByVal ByPartnerRem As Boolean = False, Optional ByVal ByAnalytic1Rem As Boolean = False, Optional ByVal ByAnalytic2Rem As Boolean = False, _
            Optional ByVal SyntheticAcc As String = "", Optional ByVal PartnerID As Integer = 0)
        MyBase.New(BOS)
        Me.LockMode = LockReplacmentMode.ReadUnCommitted
        Me.mByPartnerRem = ByPartnerRem
        Me.mByAnalytic1Rem = ByAnalytic1Rem
        Me.mByAnalytic2Rem = ByAnalytic2Rem
        Me.mSyntheticAcc = SyntheticAcc
        Me.mPartnerID = PartnerID
        ' An empty or whitespace account, the default, means every account is listed.
        Me.bForSpecifiedSyntheticAcc = Not String.IsNullOrWhiteSpace(Me.mSyntheticAcc)
        ' Only a partner ID of 0 means all partners. Any other value, including -1, adds an
        ' fPARTID filter, so -1 lists only the remainders stored without a partner.
        Me.bShowPartColumn = (Me.mPartnerID = 0)
    End Sub
    ''' <summary>
    ''' Builds the full list query, with no key filter.
    ''' </summary>
    Protected Overrides Function MakeSQLCommand() As SqlCommand
        Return Me.InnerMakeUpdatedSQLCommand()
    End Function
    ''' <summary>
    ''' Builds the query that re-reads the single row identified by Key.
    ''' </summary>
    Protected Overrides Function MakeUpdatedSQLCommand(ByVal Key As Object) As System.Data.SqlClient.SqlCommand
        Return Me.InnerMakeUpdatedSQLCommand(Key)
    End Function

    ''' <summary>
    ''' With all three breakdown flags off, a fixed SELECT sums remainders per account and currency
    ''' only, and the assembled field and FROM strings are discarded. With any flag on, the query is
    ''' assembled from strSelectFields, strSelectFrom and strWhere, and the GROUP BY and ORDER BY
    ''' clauses grow to match. Each optional block is appended in the same order as in
    ''' BeforeFillRows and ProcessDataReaderRow.
    ''' </summary>
    Private Function InnerMakeUpdatedSQLCommand(Optional ByVal Key As Object = Nothing) As System.Data.SqlClient.SqlCommand
        Dim strSelectFields As String = ""
        Dim strSelectFrom As String = ""
        Dim strWhere As String = ""
        Dim bParamAdded As Boolean = False

        Dim result As New SqlCommand()
        With result
            .Connection = Me.BOS.Connection()
            .CommandTimeout = Me.BOS.ReportQueryTimeout
            ' The chart-of-accounts columns are not summed, so each of them must also appear in
            ' the GROUP BY clauses built below.
            strSelectFields = " SELECT   ACCREST.fACC, fCUR, SUM(fINITCURREM) AS INITCURREM, SUM(fINITREM) AS INITREM" & " , CHARTOFACC.fIDENT,  CHARTOFACC.fANALYTIC1, CHARTOFACC.fANALYTIC2 " & _
                ", CHARTOFACC.fTYPE" & ", CHARTOFACC.fCAPTION AS fACCCAPTION "
            strSelectFrom = " FROM ACCREST WITH(#Lock#) INNER JOIN CHARTOFACC WITH(#Lock#) " & _
                "           ON (ACCREST.fACC = CHARTOFACC.fACC) "
            ' The always-true condition lets every later filter start with AND, whichever filters
            ' are added.
            strWhere = " WHERE 1 = 1 "
            ' The partner join is a LEFT JOIN, so remainders whose fPARTID has no PARTNERS row are
            ' kept. IsNull turns those missing partner columns into empty strings, which
            ' ProcessDataReaderRow reads with GetString.
            If Me.mByPartnerRem Then
                strSelectFields = strSelectFields & _
                    ", ACCREST.fPARTID, IsNull(fPARTCODE,'') AS fPARTCODE" & ", IsNull(PART.fCAPTION,'') AS fPARTCAPTION " & _
                    ", IsNull(PART.fTYPE,'') AS fPARTGROUP" & ", IsNull(PART.fTAXCODE, '') AS fTAXCODE "
                strSelectFrom = strSelectFrom & _
                    " LEFT JOIN PARTNERS AS PART WITH(#Lock#) " & _
                    "           ON (PART.fPARTID = ACCREST.fPARTID) "
                ' Marks that the query must be assembled from the pieces rather than taken from
                ' the fixed text below.
                bParamAdded = True
            End If
            If Me.mByAnalytic1Rem Then
                strSelectFields = strSelectFields & _
                    ", ACCREST.fANALYTIC1 AS fANALYTIC1CODE, IsNull(ANALYTIC1.fCAPTION,'') AS fANALYTIC1CAPTION "
                strSelectFrom = strSelectFrom & _
                    " LEFT JOIN ANALYTICGROUPS1 AS ANALYTIC1 WITH(#Lock#) " & _
                    "           ON (ANALYTIC1.fCODE = ACCREST.fANALYTIC1) "
                bParamAdded = True
            End If
            If Me.mByAnalytic2Rem Then
                strSelectFields = strSelectFields & _
                    ", ACCREST.fANALYTIC2 AS fANALYTIC2CODE, IsNull(ANALYTIC2.fCAPTION,'') AS fANALYTIC2CAPTION "
                strSelectFrom = strSelectFrom & _
                    " LEFT JOIN ANALYTICGROUPS2 AS ANALYTIC2 WITH(#Lock#) " & _
                    "           ON (ANALYTIC2.fCODE = ACCREST.fANALYTIC2) "
                bParamAdded = True
            End If

            ' This fixed text carries the same columns as the assembled form without any
            ' breakdown. Its WHERE, GROUP BY and ORDER BY are appended at the end of the method.
            If Not bParamAdded Then
                .CommandText = " SELECT   ACCREST.fACC, fCUR, CHARTOFACC.fIDENT , CHARTOFACC.fANALYTIC1, CHARTOFACC.fANALYTIC2 ," & _
                    " CHARTOFACC.fTYPE" & ", CHARTOFACC.fCAPTION AS fACCCAPTION, SUM(fINITCURREM) AS INITCURREM " & _
                    ", SUM(fINITREM)    AS INITREM " & _
                    " FROM ACCREST WITH(#Lock#) INNER JOIN CHARTOFACC WITH(#Lock#) " & _
                    "           ON (ACCREST.fACC = CHARTOFACC.fACC) "
            End If

            ' A nonzero PartnerID narrows the list to that partner, whether or not the partner
            ' breakdown is on.
            If Not bShowPartColumn Then

                strWhere = strWhere & " AND  ACCREST.fPARTID = @PartnerID "
                .Parameters.Add("@PartnerID", SqlDbType.Int).Value = Me.mPartnerID
            End If

            If Me.bForSpecifiedSyntheticAcc Then
                strWhere = strWhere & _
                    " AND ACCREST.fACC = @Account "
                .Parameters.Add("@Account", SqlDbType.NVarChar, 12).Value = Me.mSyntheticAcc
            End If

            ' On this path no breakdown flag is on, so only the account and currency filters from
            ' the key apply.
            If Key IsNot Nothing Then
                ' Key must be an AccountsInitialRemsRowKey; any other type makes CType throw
                ' InvalidCastException.
                Dim K As AccountsInitialRemsRow.AccountsInitialRemsRowKey = CType(Key, AccountsInitialRemsRow.AccountsInitialRemsRowKey)

                ' The partner and each analytic code from the key filter the row only when the
                ' matching breakdown flag is on. Otherwise the list sums over them.
                If Me.mByPartnerRem Then
                    strWhere = strWhere & " AND ACCREST.fPARTID = @PartID "
                    .Parameters.Add("@PartID", SqlDbType.Int).Value = K.PartID
                End If
                If Me.mByAnalytic1Rem Then
                    strWhere = strWhere & " AND ACCREST.fANALYTIC1 = @Analytic1Code "
                    .Parameters.Add("@Analytic1Code", SqlDbType.NVarChar, 12).Value = K.Analytic1
                End If
                If Me.mByAnalytic2Rem Then
                    strWhere = strWhere & " AND ACCREST.fANALYTIC2 = @Analytic2Code "
                    .Parameters.Add("@Analytic2Code", SqlDbType.NVarChar, 12).Value = K.Analytic2
                End If
                ' Account and currency are always part of the key, so a refresh with no breakdown
                ' matches the one summed row for that pair.
                strWhere = strWhere & _
                    " AND ACCREST.fACC = @Acc AND fCUR = @CurrCode "
                .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = K.SyntAcc
                .Parameters.Add("@CurrCode", SqlDbType.NChar, 3).Value = K.CurrCode
            End If

            ' The unassembled path adds the filters and then groups and orders by account and
            ' currency only.
            If Not bParamAdded Then
                .CommandText = .CommandText & strWhere
                .CommandText = .CommandText & " GROUP BY ACCREST.fACC, fCUR " & _
                "      , CHARTOFACC.fIDENT,CHARTOFACC.fANALYTIC1, CHARTOFACC.fANALYTIC2" & _
                ", CHARTOFACC.fTYPE" & ", CHARTOFACC.fCAPTION " & _
                " ORDER BY ACCREST.fACC, fCUR "
            Else
                .CommandText = strSelectFields & strSelectFrom & strWhere
                ' Each breakdown adds its code and caption columns to the GROUP BY, since they are
                ' selected without aggregation. Partner columns come first, then each analytic
                ' block.
                .CommandText = .CommandText & " GROUP BY ACCREST.fACC, fCUR, CHARTOFACC.fIDENT, CHARTOFACC.fANALYTIC1, CHARTOFACC.fANALYTIC2, CHARTOFACC.fTYPE, CHARTOFACC.fCAPTION "
                If Me.mByPartnerRem Then
                    .CommandText = .CommandText & ", ACCREST.fPARTID, fPARTCODE, PART.fCAPTION, PART.fTYPE, PART.fTAXCODE "
                End If
                If Me.mByAnalytic1Rem Then
                    .CommandText = .CommandText & ", ACCREST.fANALYTIC1, ANALYTIC1.fCAPTION "
                End If
                If Me.mByAnalytic2Rem Then
                    .CommandText = .CommandText & ", ACCREST.fANALYTIC2, ANALYTIC2.fCAPTION "
                End If
                ' Each breakdown term ends with a comma, and the fixed tail closes the list.
                ' Partner plus the second analytic code gives ORDER BY fPARTCODE, fANALYTIC2CODE,
                ' ACCREST.fACC, fCUR.
                .CommandText = .CommandText & " ORDER BY "
                If Me.mByPartnerRem Then
                    .CommandText = .CommandText & " fPARTCODE, "
                End If
                If Me.mByAnalytic1Rem Then
                    .CommandText = .CommandText & " fANALYTIC1CODE, "
                End If
                If Me.mByAnalytic2Rem Then
                    .CommandText = .CommandText & " fANALYTIC2CODE, "
                End If
                .CommandText = .CommandText & " ACCREST.fACC, fCUR"
            End If
        End With
        Return result
    End Function

    ''' <summary>
    ''' Runs once before the rows are read. The breakdown columns are looked up only under their
    ''' flag because the query selects them only then, and GetOrdinal throws
    ''' IndexOutOfRangeException for a column name the reader lacks.
    ''' </summary>
    Protected Overrides Sub BeforeFillRows(ByVal reader As System.Data.SqlClient.SqlDataReader)
        With reader
            If Me.mByPartnerRem Then
                Me.fPartIDOrdinal = .GetOrdinal("fPARTID")
                Me.fPartCodeOrdinal = .GetOrdinal("fPARTCODE")
                Me.fPartCaptionOrdinal = .GetOrdinal("fPARTCAPTION")
                Me.fPartTaxCodeOrdinal = .GetOrdinal("fTAXCODE")
                Me.fPartGroupOrdinal = .GetOrdinal("fPARTGROUP")
            End If
            If Me.mByAnalytic1Rem Then
                Me.fAnalytic1CodeOrdinal = .GetOrdinal("fANALYTIC1CODE")
                Me.fAnalytic1CaptionOrdinal = .GetOrdinal("fANALYTIC1CAPTION")
            End If
            If Me.mByAnalytic2Rem Then
                Me.fAnalytic2CodeOrdinal = .GetOrdinal("fANALYTIC2CODE")
                Me.fAnalytic2CaptionOrdinal = .GetOrdinal("fANALYTIC2CAPTION")
            End If
            Me.fAccOrdinal = .GetOrdinal("fACC")
            Me.fAccCaptionOrdinal = .GetOrdinal("fACCCAPTION")
            Me.fAccTypeOrdinal = .GetOrdinal("fTYPE")
            Me.fIdentOrdinal = .GetOrdinal("fIDENT")
            Me.fAnalytic1Ordinal = .GetOrdinal("fANALYTIC1")
            Me.fAnalytic2Ordinal = .GetOrdinal("fANALYTIC2")
            Me.fCurrCodeOrdinal = .GetOrdinal("fCUR")
            Me.fInitCurrRemOrdinal = .GetOrdinal("INITCURREM")
            Me.fInitNCCRemOrdinal = .GetOrdinal("INITREM")
        End With
    End Sub
    ''' <summary>
    ''' Turns one grouped result row into an AccountsInitialRemsRow and adds it to the provider's
    ''' rows. Fields for breakdowns that are off keep their defaults, apart from PartID.
    ''' </summary>
    Protected Overrides Sub ProcessDataReaderRow(ByVal reader As System.Data.SqlClient.SqlDataReader)
        Dim obj As New AccountsInitialRemsRow()
        Dim InitRem As Decimal
        Dim InitRemDB As Decimal
        Dim InitRemCR As Decimal

        With obj
            If Me.mByPartnerRem Then
                .PartID = reader.GetInt32(Me.fPartIDOrdinal)
                .PartCode = reader.GetString(Me.fPartCodeOrdinal)
                .PartCaption = reader.GetString(Me.fPartCaptionOrdinal)
                .PartTaxCode = reader.GetString(Me.fPartTaxCodeOrdinal)
                .PartGroup = reader.GetString(Me.fPartGroupOrdinal)
            Else
                ' -1 is the same no-partner value that Add, ValidateDelete and Delete take for
                ' intPartID.
                .PartID = -1
            End If
            If Me.mByAnalytic1Rem Then
                .Analytic1Code = reader.GetString(Me.fAnalytic1CodeOrdinal)
                .Analytic1Caption = reader.GetString(Me.fAnalytic1CaptionOrdinal)
            End If
            If Me.mByAnalytic2Rem Then
                .Analytic2Code = reader.GetString(Me.fAnalytic2CodeOrdinal)
                .Analytic2Caption = reader.GetString(Me.fAnalytic2CaptionOrdinal)
            End If
            .SyntAcc = reader.GetString(Me.fAccOrdinal)
            .AccCaption = reader.GetString(Me.fAccCaptionOrdinal)
            .Type = reader.GetString(Me.fAccTypeOrdinal)
            .Ident = reader.GetBoolean(Me.fIdentOrdinal)
            .Analytic1 = reader.GetBoolean(Me.fAnalytic1Ordinal)
            .Analytic2 = reader.GetBoolean(Me.fAnalytic2Ordinal)
            .CurrCode = reader.GetString(Me.fCurrCodeOrdinal)

            ' SplitRem gets the summed remainder and the account type, and the values left in
            ' InitRemDB and InitRemCR afterwards become this row's debit and credit. The same
            ' locals are reused for the national-currency total, so each pair must be copied out
            ' before the next call.
            InitRem = reader.GetDecimal(Me.fInitCurrRemOrdinal)
            Me.BOS.CS().SplitRem(InitRem, InitRemDB, InitRemCR, .Type)
            .InitCurrRemDb = InitRemDB
            .InitCurrRemCr = InitRemCR

            InitRem = reader.GetDecimal(Me.fInitNCCRemOrdinal)
            Me.BOS.CS().SplitRem(InitRem, InitRemDB, InitRemCR, .Type)
            .InitNCCRemDb = InitRemDB
            .InitNCCRemCr = InitRemCR
        End With
        Me.AddRow(obj)
    End Sub

    ''' <summary>
    ''' Validates and inserts one initial remainder. The checks run in order: the account exists, it
    ''' allows the currency, it is a leaf, partner use matches the account's Ident flag, and the
    ''' remainder check passes unless the account type is "3". Only then is asp_addAccRestRow
    ''' called. Each failure throws ASException with a formatted resource message.
    ''' </summary>
    Public Sub Add(ByVal SyntheticAcc As String, ByVal intPartID As Integer, ByVal Analytic1Code As String, ByVal Analytic2Code As String, _
        ByVal CurrCode As String, ByVal InitNCCRem As Decimal, ByVal InitCurrRem As Decimal)

        ' Do the validation against the cached values.


        Analytic1Code = Analytic1Code.Trim
        ' Trim is called directly on both analytic codes, so Nothing for either one raises
        ' NullReferenceException before any validation.
        Analytic2Code = Analytic2Code.Trim

        ' Account and currency are passed through RemoveIllegalChars before the cache lookup, and
        ' the cleaned values are also the ones sent to the stored procedure.
        SyntheticAcc = QuataVik.Core.SettingsHelper.RemoveIllegalChars(SyntheticAcc)
        CurrCode = QuataVik.Core.SettingsHelper.RemoveIllegalChars(CurrCode)

        Dim Account As Directories.AccountsCacheRow = Me.BOS.Cache.Accounts().GetAccountByCode(SyntheticAcc, True)
        If Account Is Nothing Then
            Throw New Core.ASException(String.Format(Resources.Resources.AccNotExist, SyntheticAcc))
        End If

        ' This is a case-sensitive substring test against the account's currency list. A blank
        ' CurrCode is rejected before the test, because InStr finds an empty string anywhere.
        If String.IsNullOrWhiteSpace(CurrCode) OrElse InStr(1, Account.CurrString, CurrCode, CompareMethod.Binary) <= 0 Then
            Throw New Core.ASException(String.Format(Resources.Resources.ValidateCurrnotAvail, SyntheticAcc, CurrCode))
        End If

        ' Only leaf accounts may hold a remainder.
        If Not Account.Leaf Then
            Throw New Core.ASException(String.Format(Resources.Resources.ErrEntEnAccIsAccumulate, SyntheticAcc))
        End If

        Dim Partner As Directories.PartnersCacheRow = Nothing
        ' The partner is looked up only for a real ID. Partner stays Nothing for -1 and is used
        ' below only to choose and fill messages.
        If intPartID <> -1 Then
            Partner = Me.BOS.Cache.Partners().GetPartnerByID(intPartID, True)
        End If

        ' The account's Ident flag and the partner argument must agree: an Ident account needs a
        ' partner, and a non-Ident account must not have one.
        If Account.Ident AndAlso intPartID = -1 Then
            Throw New Core.ASException(String.Format(Resources.Resources.AccNoHaveRemWithPart, SyntheticAcc))
        End If

        If Not Account.Ident AndAlso intPartID <> -1 Then
            Throw New Core.ASException(String.Format(Resources.Resources.AccHaveRemWithPart, SyntheticAcc, If(Partner Is Nothing, "", Partner.PartCode)))
        End If

        ' Accounts of type "3" skip CheckSyntAccountRemains. All other accounts are checked with
        ' the partner code, or an empty string when there is no partner.
        If Account.Type <> "3" Then
            Me.BOS.CS().CheckSyntAccountRemains(Account, intPartID, If(Partner Is Nothing, "", Partner.PartCode), _
                       CurrCode, InitNCCRem, InitCurrRem, Analytic1Code, Analytic2Code, "")
        End If

        Using command As New System.Data.SqlClient.SqlCommand
            command.Connection = Me.BOS.Connection
            command.CommandType = CommandType.StoredProcedure
            command.CommandText = "asp_addAccRestRow"
            With command
                .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = SyntheticAcc
                .Parameters.Add("@PartID", SqlDbType.Int).Value = intPartID
                .Parameters.Add("@Analytic1", SqlDbType.NVarChar, 12).Value = Analytic1Code
                .Parameters.Add("@Analytic2", SqlDbType.NVarChar, 12).Value = Analytic2Code
                .Parameters.Add("@CurrCode", SqlDbType.NChar, 3).Value = CurrCode
                .Parameters.Add("@InitRemNC", SqlDbType.Money).Value = InitNCCRem
                .Parameters.Add("@InitRemCur", SqlDbType.Money).Value = InitCurrRem
                ' The current remainders are seeded with the initial amounts, so a new row starts
                ' with remainder equal to its initial value.
                .Parameters.Add("@RemNC", SqlDbType.Money).Value = InitNCCRem
                .Parameters.Add("@RemCur", SqlDbType.Money).Value = InitCurrRem
                .Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output
                .ExecuteNonQuery()

                ' Status 2 is the only value treated as an error here. The message is picked by
                ' which analytic codes are blank and whether a partner was given, giving eight
                ' variants; the same pattern is used in ValidateDelete.
                If CInt(.Parameters("@Status").Value) = 2 Then
                    Dim Analytic1CodeEmpty As Boolean = String.IsNullOrWhiteSpace(Analytic1Code)
                    Dim Analytic2CodeEmpty As Boolean = String.IsNullOrWhiteSpace(Analytic2Code)
                    Dim errMsg As String = ""

                    If Analytic1CodeEmpty AndAlso Analytic2CodeEmpty Then
                        If Partner Is Nothing Then
                            errMsg = String.Format(Resources.Resources.RemExistWithAccAndCur, SyntheticAcc, CurrCode)
                        Else
                            errMsg = String.Format(Resources.Resources.WithAccPartCurrRemExist, Partner.PartCode, SyntheticAcc, CurrCode)
                        End If

                    ElseIf Not Analytic1CodeEmpty AndAlso Analytic2CodeEmpty Then
                        If Partner Is Nothing Then
                            errMsg = String.Format(Resources.Resources.RemExistWithAccAndCurAn1, SyntheticAcc, Analytic1Code, CurrCode)
                        Else
                            errMsg = String.Format(Resources.Resources.WithAccPartCurrAn1RemExist, Partner.PartCode, SyntheticAcc, Analytic1Code, CurrCode)
                        End If

                    ElseIf Analytic1CodeEmpty AndAlso Not Analytic2CodeEmpty Then
                        If Partner Is Nothing Then
                            errMsg = String.Format(Resources.Resources.RemExistWithAccAndCurAn2, SyntheticAcc, Analytic2Code, CurrCode)
                        Else
                            errMsg = String.Format(Resources.Resources.WithAccPartCurrAn2RemExist, Partner.PartCode, SyntheticAcc, Analytic2Code, CurrCode)
                        End If

                    Else
                        If Partner Is Nothing Then
                            errMsg = String.Format(Resources.Resources.RemExistWithAccAndCurAn1An2, SyntheticAcc, Analytic1Code, Analytic2Code, CurrCode)
                        Else
                            errMsg = String.Format(Resources.Resources.WithAccPartCurrAn1An2RemExist, Partner.PartCode, SyntheticAcc, Analytic1Code, Analytic2Code, CurrCode)
                        End If
                    End If

                    Throw New ASException(errMsg)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Throws ASException if any ENTRIES row uses this exact key. Otherwise it returns 0 when no
    ''' initial record exists, 1 when one exists with all four amounts zero, and 2 when any amount
    ''' is nonzero.
    ''' </summary>
    Public Function ValidateDelete(ByVal SyntheticAcc As String, ByVal intPartID As Integer, ByVal Analytic1Code As String, ByVal Analytic2Code As String, _
                                ByVal CurrCode As String) As Short
        Analytic1Code = Analytic1Code.Trim
        Analytic2Code = Analytic2Code.Trim

        Dim Partner As Directories.PartnersCacheRow = Nothing
        If intPartID <> -1 Then
            Partner = Me.BOS.Cache.Partners().GetPartnerByID(intPartID, True)
        End If

        Dim Status As Short = 0

        Using command As New System.Data.SqlClient.SqlCommand
            command.Connection = Me.BOS.Connection
            ' Every key part is compared for equality, so -1 as partner and blank analytic codes
            ' match only entries stored with those same values, in the same way Add stores them.
            command.CommandText = " IF EXISTS (SELECT *  FROM ENTRIES " & _
                 " WHERE fACC = @Acc AND fPARTID = @PartID AND fCUR = @CurrCode AND        fANALYTIC1 = @Analytic1Code AND fANALYTIC2 = @Analytic2Code  ) " & _
                 " SELECT 1 ELSE SELECT 0 "

            With command
                .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = SyntheticAcc
                .Parameters.Add("@PartID", SqlDbType.Int).Value = intPartID
                .Parameters.Add("@CurrCode", SqlDbType.NChar, 3).Value = CurrCode
                .Parameters.Add("@Analytic1Code", SqlDbType.NVarChar, 12).Value = Analytic1Code
                .Parameters.Add("@Analytic2Code", SqlDbType.NVarChar, 12).Value = Analytic2Code

                ' The batch returns 1 or 0, so any value above zero means at least one entry
                ' exists.
                Dim resValue As Short = CShort(.ExecuteScalar())
                If resValue > 0 Then
                    Dim Analytic1CodeEmpty As Boolean = String.IsNullOrWhiteSpace(Analytic1Code)
                    Dim Analytic2CodeEmpty As Boolean = String.IsNullOrWhiteSpace(Analytic2Code)
                    Dim errMsg As String = ""

                    If Analytic1CodeEmpty AndAlso Analytic2CodeEmpty Then
                        If Partner Is Nothing Then
                            errMsg = String.Format(Resources.Resources.WithAccCurrEntryExist, SyntheticAcc, CurrCode)
                        Else
                            errMsg = String.Format(Resources.Resources.WithAccPartCurrEntryExist, Partner.PartCode, SyntheticAcc, CurrCode)
                        End If

                    ElseIf Not Analytic1CodeEmpty AndAlso Analytic2CodeEmpty Then
                        If Partner Is Nothing Then
                            errMsg = String.Format(Resources.Resources.WithAccCurrAn1EntryExist, SyntheticAcc, Analytic1Code, CurrCode)
                        Else
                            errMsg = String.Format(Resources.Resources.WithAccPartCurrAn1EntryExist, Partner.PartCode, SyntheticAcc, Analytic1Code, CurrCode)
                        End If

                    ElseIf Analytic1CodeEmpty AndAlso Not Analytic2CodeEmpty Then
                        If Partner Is Nothing Then
                            errMsg = String.Format(Resources.Resources.WithAccCurrAn2EntryExist, SyntheticAcc, Analytic2Code, CurrCode)
                        Else
                            errMsg = String.Format(Resources.Resources.WithAccPartCurrAn2EntryExist, Partner.PartCode, SyntheticAcc, Analytic2Code, CurrCode)
                        End If

                    Else
                        If Partner Is Nothing Then
                            errMsg = String.Format(Resources.Resources.WithAccCurrAn1An2EntryExist, SyntheticAcc, Analytic1Code, Analytic2Code, CurrCode)
                        Else
                            errMsg = String.Format(Resources.Resources.WithAccPartCurrAn1An2EntryExist, Partner.PartCode, SyntheticAcc, Analytic1Code, Analytic2Code, CurrCode)
                        End If
                    End If

                    Throw New Core.ASException(errMsg)
                End If
            End With

            Dim InitNCCRemDB As Decimal
            Dim InitNCCRemCR As Decimal
            Dim InitCurrRemDB As Decimal
            Dim InitCurrRemCR As Decimal
            Dim bInitialAccountExists As Boolean

            ' GetInitRem fills the four amounts and the existence flag that decide the status
            ' below.
            Me.BOS.CS().GetInitRem(SyntheticAcc, intPartID, Analytic1Code, _
                        Analytic2Code, CurrCode, InitNCCRemDB, InitNCCRemCR, _
                        InitCurrRemDB, InitCurrRemCR, bInitialAccountExists)
            If bInitialAccountExists Then
                Status = 1
            End If
            ' A nonzero amount overrides status 1. For example, an existing record with only a
            ' credit of 5 in national currency yields 2.
            If InitCurrRemDB <> 0 OrElse InitCurrRemCR <> 0 OrElse InitNCCRemDB <> 0 OrElse InitNCCRemCR <> 0 Then
                Status = 2
            End If
        End Using

        Return Status
    End Function

    ''' <summary>
    ''' Removes one initial remainder after ValidateDelete has checked for entries. Arguments are
    ''' not trimmed or cleaned here, so they must already match the stored key.
    ''' </summary>
    Public Sub Delete(ByVal SyntheticAcc As String, ByVal intPartID As Integer, ByVal Analytic1Code As String, ByVal Analytic2Code As String, _
                        ByVal CurrCode As String)

        ' The returned status is ignored. Only an exception from ValidateDelete stops the delete.
        Me.ValidateDelete(SyntheticAcc, intPartID, Analytic1Code, Analytic2Code, CurrCode)

        Using command As New SqlCommand
            command.Connection = Me.BOS.Connection
            command.CommandType = CommandType.StoredProcedure
            command.CommandText = "asp_deleteAccRestRow"

            With command
                .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = SyntheticAcc
                .Parameters.Add("@PartID", SqlDbType.Int).Value = intPartID
                .Parameters.Add("@Analytic1", SqlDbType.NVarChar, 12).Value = Analytic1Code
                .Parameters.Add("@Analytic2", SqlDbType.NVarChar, 12).Value = Analytic2Code
                .Parameters.Add("@CurrCode", SqlDbType.NChar, 3).Value = CurrCode
                .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                .ExecuteNonQuery()
                ' Zero affected rows means the key no longer matched a row when the procedure ran,
                ' which is reported as a row changed while being deleted.
                If CInt(.Parameters("@RowCount").Value) = 0 Then
                    Throw New ASException(Core.Resources.RowChangedWhenDeleted)
                End If
            End With
        End Using
    End Sub

End Class
End Namespace
