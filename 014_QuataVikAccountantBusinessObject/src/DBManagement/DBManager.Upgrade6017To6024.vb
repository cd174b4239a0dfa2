' Upgrades the accounting database from version 6017 to 6024, one version step per method, with
' every command sent through mBOS.Connection. Each _SQL method changes the schema and returns the
' new version number as a plain integer. Each _VB method adjusts data and parameters, then writes
' the new version into mBOS.CoreParams.DBVersion and returns it. A _VB step can depend on its _SQL
' partner, as Convert6017To6018_VB writes fMANDATORYPENSION, which Convert6017To6018_SQL creates.
' New columns follow a fixed pattern: add them as nullable, fill every existing row, then set NOT
' NULL, because SQL Server rejects NOT NULL while any row still holds NULL.
Imports QuataVik.Accountant.BusinessObjects.QueryConstructorProject

Imports QuataVik.Core
Imports QuataVik.Core.BusinessObjectManagement
Imports QuataVik.Core.DBManagement
Imports Ciloci.Flee

Namespace DBManagement
Partial Public Class DBManager : Inherits DBManagerBase

    ''' <summary>
    ''' 6017 -> 6018
    ''' </summary>
    ''' <param name="xDBCreater"></param>
    ''' <returns></returns>
    Private Function Convert6017To6018_SQL(ByVal xDBCreater As DBCreater) As Integer
        Dim xTableName As String

        xTableName = "WFEESHOLDS"
        ' Only fMANDATORYPENSION is tested, so both pension columns are treated as one unit. If
        ' that column exists, fEMPLOYERPENSION is assumed to exist as well and nothing in this
        ' block runs.
        If Not xDBCreater.ExistsColumnInTable(xTableName, "fMANDATORYPENSION") Then
            Using cmd As New SqlClient.SqlCommand
                cmd.Connection = mBOS.Connection()
                cmd.CommandText = " ALTER TABLE " & xTableName & "    ADD fMANDATORYPENSION bit "
                With cmd
                    .ExecuteNonQuery()

                    ' Existing rows get 0 before the column turns NOT NULL. Without this fill, the
                    ' ALTER at the next step would fail on the NULLs just created.
                    .CommandText = " UPDATE " & xTableName & " SET fMANDATORYPENSION = 0 "
                    .ExecuteNonQuery()

                    .CommandText = " ALTER TABLE " & xTableName & "    ALTER COLUMN fMANDATORYPENSION bit NOT NULL "
                    .ExecuteNonQuery()

                    .CommandText = " ALTER TABLE " & xTableName & "    ADD fEMPLOYERPENSION bit "
                    .ExecuteNonQuery()

                    .CommandText = " UPDATE " & xTableName & " SET fEMPLOYERPENSION = 0 "
                    .ExecuteNonQuery()

                    .CommandText = " ALTER TABLE " & xTableName & "    ALTER COLUMN fEMPLOYERPENSION bit NOT NULL "
                    .ExecuteNonQuery()

                End With
            End Using
        End If

        xTableName = "EMPLOYEES"
        If Not xDBCreater.ExistsColumnInTable(xTableName, "fPARTICIPATION") Then
            Using cmd As New SqlClient.SqlCommand
                cmd.Connection = mBOS.Connection()
                ' The timeout is 3600 seconds, one hour. The UPDATEs below touch every employee
                ' row, and the default timeout could cut them short on a large table.
                cmd.CommandTimeout = 3600
                cmd.CommandText = " ALTER TABLE " & xTableName & "    ADD fPARTICIPATION char(1) "
                With cmd
                    .ExecuteNonQuery()

                    ' Rows born in 1974 or later get '1' and older rows get '0'. For example, a
                    ' birth year of 1980 gives '1' and 1970 gives '0'. A NULL fBIRTHDAY makes the
                    ' comparison unknown, so CASE takes the ELSE branch and the row gets '0'.
                    .CommandText = " UPDATE " & xTableName & " SET fPARTICIPATION = ( CASE WHEN YEAR(fBIRTHDAY) >= @BirthDay THEN '1' " & _
                                    "                        ELSE '0' END )"
                    .Parameters.Add("@BirthDay", SqlDbType.Int).Value = 1974
                    .ExecuteNonQuery()

                    .CommandText = " ALTER TABLE " & xTableName & "    ALTER COLUMN fPARTICIPATION char(1) NOT NULL "
                    .ExecuteNonQuery()

                    .CommandText = " ALTER TABLE " & xTableName & "    ADD fEMPLOYERPERC smallmoney  "
                    .ExecuteNonQuery()

                    .CommandText = " UPDATE " & xTableName & " SET fEMPLOYERPERC = 0 "
                    .ExecuteNonQuery()

                    .CommandText = " ALTER TABLE " & xTableName & "    ALTER COLUMN fEMPLOYERPERC smallmoney NOT NULL "
                    .ExecuteNonQuery()

                    .CommandText = " ALTER TABLE " & xTableName & "    ADD fEMPLOYERSUMM money "
                    .ExecuteNonQuery()

                    .CommandText = " UPDATE " & xTableName & " SET fEMPLOYERSUMM = 0 "
                    .ExecuteNonQuery()

                    .CommandText = " ALTER TABLE " & xTableName & "    ALTER COLUMN fEMPLOYERSUMM money NOT NULL "
                    .ExecuteNonQuery()

                End With
            End Using
        End If

        ' This block adds six pension columns to WENTRIES, again keyed on the first one only.
        ' Unlike EMPLOYEES, fEMPLPARTICIPATION is set to '0' on every existing row, with no
        ' birth-year rule.
        xTableName = "WENTRIES"
        If Not xDBCreater.ExistsColumnInTable(xTableName, "fFHMANDPENS") Then
            Using cmd As New SqlClient.SqlCommand
                cmd.Connection = mBOS.Connection()
                cmd.CommandTimeout = 3600
                cmd.CommandText = " ALTER TABLE " & xTableName & "    ADD fFHMANDPENS bit "
                With cmd
                    .ExecuteNonQuery()

                    .CommandText = " UPDATE " & xTableName & " SET fFHMANDPENS = 0 "
                    .ExecuteNonQuery()

                    .CommandText = " ALTER TABLE " & xTableName & "    ALTER COLUMN fFHMANDPENS bit NOT NULL "
                    .ExecuteNonQuery()

                    .CommandText = " ALTER TABLE " & xTableName & "    ADD fFHEMPLPENS bit "
                    .ExecuteNonQuery()

                    .CommandText = " UPDATE " & xTableName & " SET fFHEMPLPENS = 0 "
                    .ExecuteNonQuery()

                    .CommandText = " ALTER TABLE " & xTableName & "    ALTER COLUMN fFHEMPLPENS bit NOT NULL "
                    .ExecuteNonQuery()

                    .CommandText = " ALTER TABLE " & xTableName & "    ADD fEMPLPARTICIPATION char(1) "
                    .ExecuteNonQuery()

                    .CommandText = " UPDATE " & xTableName & " SET fEMPLPARTICIPATION = '0'"
                    .ExecuteNonQuery()

                    .CommandText = " ALTER TABLE " & xTableName & "    ALTER COLUMN fEMPLPARTICIPATION char(1) NOT NULL "
                    .ExecuteNonQuery()

                    .CommandText = " ALTER TABLE " & xTableName & "    ADD fEMPLEMPLOYERPERC smallmoney "
                    .ExecuteNonQuery()

                    .CommandText = " UPDATE " & xTableName & " SET fEMPLEMPLOYERPERC = 0 "
                    .ExecuteNonQuery()

                    .CommandText = " ALTER TABLE " & xTableName & "    ALTER COLUMN fEMPLEMPLOYERPERC smallmoney NOT NULL "
                    .ExecuteNonQuery()

                    .CommandText = " ALTER TABLE " & xTableName & "    ADD fEMPLEMPLOYERSUMM money "
                    .ExecuteNonQuery()

                    .CommandText = " UPDATE " & xTableName & " SET fEMPLEMPLOYERSUMM = 0"
                    .ExecuteNonQuery()

                    .CommandText = " ALTER TABLE " & xTableName & "    ALTER COLUMN fEMPLEMPLOYERSUMM money NOT NULL "
                    .ExecuteNonQuery()

                    .CommandText = " ALTER TABLE " & xTableName & "    ADD fSUMMMANDPENS money "
                    .ExecuteNonQuery()

                    .CommandText = " UPDATE " & xTableName & " SET fSUMMMANDPENS = 0"
                    .ExecuteNonQuery()

                    .CommandText = " ALTER TABLE " & xTableName & "    ALTER COLUMN fSUMMMANDPENS money NOT NULL "
                    .ExecuteNonQuery()

                End With
            End Using
        End If


        ' The version is returned but not stored here. Convert6017To6018_VB writes DBV_6018 into
        ' CoreParams once the data changes are done.
        Return 6018
    End Function

    ''' <summary>
    ''' 6017 -> 6018
    ''' </summary>
    ''' <returns></returns>
    Private Function Convert6017To6018_VB() As Integer
        Dim xVersionLogNumbers As DBVersionLogNumbers = DBVersionLogNumbers.DBV_6018

        ' These are fixed starting values for the new pension parameters. They are assigned
        ' through mBOS.Params before any data update runs.
        mBOS.Params.WgMandatoryPercent = 5
        mBOS.Params.WgBudgetMandatoryPercent = 5
        mBOS.Params.WgBudgetMaxPayment = 25000
        mBOS.Params.WgEmployerVolPercReduce = 5
        mBOS.Params.WgDateOfPensionSystem = #1/1/2014#
        mBOS.Params.WgInversCalcWithPension = False

        ' This call runs before the UPDATE below, so any WFEESHOLDS rows it inserts are also
        ' covered by the fMANDATORYPENSION flag.
        InsertNewSysFeeHolds()
        Using cmd As New SqlClient.SqlCommand
            cmd.Connection = mBOS.Connection
            ' A row is flagged when its income type is '1', or when its fCODE meets the condition
            ' that StringExtension.CreateListCondition builds from the listed codes.
            cmd.CommandText = "UPDATE WFEESHOLDS SET fMANDATORYPENSION = 1 WHERE " & _
                                "  fINCOMETYPE = '1' OR " & _
                                StringExtension.CreateListCondition("+ 941 942 943 945", "fCODE", " ", False)
            cmd.ExecuteNonQuery()
        End Using

        ChangeMTHIOtherCorObject()

        mBOS.CoreParams.DBVersion = xVersionLogNumbers
        Return xVersionLogNumbers
    End Function

    ''' <summary>
    ''' MTHI rows with fOP 'E' receive, in fOTHERCOROBJECT, the value dbo.asf_GetRekvValue returns
    ''' for the joined document's fBODY and the key 'EXPENSEACC'. Only rows whose fBASE appears in
    ''' DOCUMENTSLOG with fOP 5 are touched. CByte(5) is concatenated into the text as the literal
    ''' 5.
    ''' </summary>
    Friend Sub ChangeMTHIOtherCorObject()
        Using cmd As New SqlClient.SqlCommand
            cmd.Connection = mBOS.Connection
            cmd.CommandTimeout = 3600
            cmd.CommandText = "UPDATE MTHI SET MTHI.fOTHERCOROBJECT = dbo.asf_GetRekvValue(D.fBODY, 'EXPENSEACC') " & _
                                "FROM MTHI JOIN DOCUMENTS AS D ON MTHI.fBASE = D.fISN " & _
                                "WHERE MTHI.fOP = 'E'     AND MTHI.fBASE IN (SELECT fISN FROM DOCUMENTSLOG WHERE fOP = " & CByte(5) & ") "
            cmd.ExecuteNonQuery()
        End Using


    End Sub

    ''' <summary>
    ''' 6018 -> 6019
    ''' </summary>
    ''' <returns></returns>
    Private Function Convert6018To6019_VB() As Integer
        Dim xVersionLogNumbers As DBVersionLogNumbers = DBVersionLogNumbers.DBV_6019

        Change_FAINVNUM_VATTYPE()

        mBOS.CoreParams.DBVersion = xVersionLogNumbers
        Return xVersionLogNumbers
    End Function

    ''' <summary>
    ''' 6019 -> 6020
    ''' </summary>
    ''' <returns></returns>
    Private Function Convert6019To6020_VB() As Integer
        Dim xVersionLogNumbers As DBVersionLogNumbers = DBVersionLogNumbers.DBV_6020

        Using cmd = New SqlClient.SqlCommand()
            cmd.Connection = mBOS.Connection
            ' The parameter row is inserted only when PARAMS has no row with that id. A rerun
            ' therefore leaves an existing value alone.
            cmd.CommandText = " IF NOT (exists(SELECT fVALUE from PARAMS  WHERE fPARID = @PARAMID)) " &
                                " INSERT INTO PARAMS(fPARID, fVALUE) values (@PARAMID, @PARAMVALUE) "

            With cmd
                .Parameters.Add("@PARAMID", SqlDbType.SmallInt).Value = ParamManager.WgInversCalcWithPensionID
                ' The Boolean False goes through an NVarChar parameter. It matches the
                ' WgInversCalcWithPension value assigned in the 6017 to 6018 step.
                .Parameters.Add("@PARAMVALUE", SqlDbType.NVarChar, 255).Value = False

                .ExecuteNonQuery()
            End With

        End Using

        mBOS.CoreParams.DBVersion = xVersionLogNumbers
        Return xVersionLogNumbers
    End Function

    Private Function Convert6020To6021_SQL() As Integer

        ' Each entry is a table name, one space, then a foreign key name. The Split below relies
        ' on that exact layout.
        Dim xContraints As List(Of String) = New List(Of String) From {
            "MTHI FK_MTHI_fBASE",
            "QWHI FK_QWHI_fBASE",
            "SALES FK_SALES_fBASE",
            "FAINVNUM FK_FAINVNUM_fBASE"
        }


        Using cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand()

            With cmd
                .Connection = mBOS.Connection()
                Dim xTableName, xConstraintName As String
                For Each fkParam As String In xContraints
                    Dim xpSplitted() As String = Split(fkParam, " ")
                    xTableName = xpSplitted(0)
                    xConstraintName = xpSplitted(1)


                    ' OBJECT_ID with type 'F' matches only a foreign key of that name. A missing
                    ' constraint is skipped, so this loop can run again without error.
                    .CommandText = " IF EXISTS (SELECT * FROM sys.objects  WHERE object_id = OBJECT_ID(N'" & xConstraintName & "') AND type in (N'F') ) " &
                                   " ALTER TABLE " & xTableName & " DROP CONSTRAINT " & xConstraintName & " "

                    .ExecuteNonQuery()
                Next


            End With
        End Using

        ' The helper is called once with True and once with False, in that order.
        AddCalcDateToPaymentAndSyntEntriesDocs(True)

        AddCalcDateToPaymentAndSyntEntriesDocs(False)

        Return 6021
    End Function

    Private Function Convert6020To6021_VB() As Integer
        Dim xVersionLogNumbers As DBVersionLogNumbers = DBVersionLogNumbers.DBV_6021

        ' True is the fallback. If no WFEESHOLDS row has fCODE '943', Read returns False and 942
        ' is set to True.
        Dim xMandatoryPension As Boolean = True
        Using xCommand As New SqlClient.SqlCommand
            With xCommand


                .Connection = mBOS.Connection
                .CommandText = " SELECT fMANDATORYPENSION FROM WFEESHOLDS " & _
                                " WHERE fCODE = '943'"
                Using xReader As SqlClient.SqlDataReader = .ExecuteReader
                    With xReader
                        If .Read Then
                            xMandatoryPension = .GetBoolean(.GetOrdinal("fMANDATORYPENSION"))
                        End If
                    End With
                End Using


                ' Code 942 takes the same mandatory-pension flag that 943 holds.
                .CommandText = " UPDATE WFEESHOLDS SET fMANDATORYPENSION = @943MandPens " & _
                    " WHERE fCODE = '942'"

                .Parameters.Add("@943MandPens", SqlDbType.Bit).Value = xMandatoryPension

                .ExecuteNonQuery()

                ' The two expressions are mirror images, with the account pair swapped. The
                ' doubled quotes become single double-quotes in the SQL literal. The UPDATE
                ' replaces the first form with the second only where fEXPRESSION matches exactly,
                ' so formulas already changed, or edited by hand, stay as they are.
                Dim xIncFormCondition As String = "'TurnDbCr(""343"",""331"")-TurnDbCr(""331"",""343"")'"
                Dim xOutFormCondition As String = "'TurnDbCr(""331"",""343"")-TurnDbCr(""343"",""331"")'"

                ' This clears @943MandPens, because the FORMULAS update uses no parameters.
                .Parameters.Clear()
                .CommandText = " UPDATE FORMULAS " & _
                    " SET fEXPRESSION = " & _
                    xOutFormCondition & _
                    " WHERE fCODE IN ('03/060100', '03/060140') " & _
                    "   AND fEXPRESSION = " & xIncFormCondition
                .ExecuteNonQuery()

            End With
        End Using


        mBOS.CoreParams.DBVersion = xVersionLogNumbers
        Return xVersionLogNumbers
    End Function

    Private Function Convert6021To6022_VB() As Integer
        Dim xVersionLogNumbers As DBVersionLogNumbers = DBVersionLogNumbers.DBV_6022
        ' The doc type number also serves as the template base name. For doc type 100, the delete
        ' removes its .repx templates, then the template named "100.1" is renamed to "100".
        Dim xDocType As Byte = 100
        Dim xNEW_TEMPL_NAME As String = CStr(xDocType)
        Using cmd As New SqlClient.SqlCommand
            With cmd
                .Connection = mBOS.Connection
                .CommandText = " DELETE FROM TEMPLATES " & _
                                " WHERE fDOCTYPE = @DOCTYPE AND fFILE like '%.repx%' "
                With .Parameters
                    .Add("@DOCTYPE", SqlDbType.TinyInt).Value = xDocType
                End With
                .ExecuteNonQuery()

                .CommandText = " UPDATE TEMPLATES SET fNAME = @NewNAME " & _
                                " WHERE fDOCTYPE = @DOCTYPE AND fNAME = @OldNAME "
                ' @DOCTYPE is still in the collection from the DELETE, so the UPDATE reuses it.
                ' Only the two name parameters are added here.
                With .Parameters
                    .Add("@OldNAME", SqlDbType.NVarChar, 20).Value = xNEW_TEMPL_NAME & ".1"
                    .Add("@NewNAME", SqlDbType.NVarChar, 20).Value = xNEW_TEMPL_NAME
                End With
                .ExecuteNonQuery()
            End With
        End Using
        mBOS.CoreParams.DBVersion = xVersionLogNumbers
        Return xVersionLogNumbers
    End Function

    Private Function Convert6023To6024_SQL(ByVal xDBCreater As DBCreater) As Integer
        Dim xTableName As String

        xTableName = "BANKAM"
        If Not xDBCreater.ExistsColumnInTable(xTableName, "fIBANCODE") Then
            Using cmd As New SqlClient.SqlCommand
                With cmd
                    .Connection = mBOS.Connection
                    ' The new nchar(2) column is filled with '', which nchar pads to two spaces.
                    ' That lets it become NOT NULL without real codes.
                    .CommandText = " ALTER TABLE " & xTableName & "    ADD fIBANCODE nchar(" & 2 & ") "
                    .ExecuteNonQuery()

                    .CommandText = " UPDATE " & xTableName & " SET fIBANCODE = '' "
                    .ExecuteNonQuery()

                    .CommandText = " ALTER TABLE " & xTableName & "    ALTER COLUMN fIBANCODE nchar(" & 2 & ") NOT NULL "
                    .ExecuteNonQuery()
                End With
            End Using
        End If

        Using cmd As New SqlClient.SqlCommand
            With cmd
                .Connection = mBOS.Connection

                ' COL_LENGTH returns bytes, and nchar takes two bytes per character, hence the
                ' LenBank * 2 comparison. For example, a 10-character code reads as 20. A missing
                ' table or column gives NULL, which CInt cannot convert, so it throws.
                .CommandText = " SELECT COL_LENGTH('BANKAM', 'fCODE') "
                Dim xResult As Integer
                xResult = CInt(.ExecuteScalar())

                If xResult <> CommonConstants.LenBank * 2 Then
                    ' fCODE is part of PK_BANKAM, and SQL Server will not alter a column an index
                    ' uses. The index is therefore dropped, the column is widened, and the index
                    ' is rebuilt as a unique clustered index in that order.
                    .CommandText = " DROP INDEX PK_BANKAM ON " & xTableName
                    .ExecuteNonQuery()

                    .CommandText = " ALTER TABLE " & xTableName & "    ALTER COLUMN fCODE nchar(" & CInt(CommonConstants.LenBank) & ") "
                    .ExecuteNonQuery()

                    .CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_BANKAM ON BANKAM (fCODE)"
                    .ExecuteNonQuery()
                End If

                ' This runs on every pass without a guard. It succeeds only if no row has a NULL
                ' fCOMMENT and no comment would be cut to fit 140 characters.
                .CommandText = "ALTER TABLE IBTRANSACTIONS ALTER COLUMN fCOMMENT nvarchar(" & 140 & ") NOT NULL "
                .ExecuteNonQuery()

                ' Each index is dropped or built only if needed, so a rerun of this step passes.
                .CommandText = " IF EXISTS (SELECT name FROM sysindexes WHERE name = 'PK_MTEXPDRAFTLIST') " &
                               " DROP INDEX PK_MTEXPDRAFTLIST ON MTEXPDRAFTLIST "
                .ExecuteNonQuery()
                .CommandText =
                    " IF NOT EXISTS (SELECT name FROM sysindexes WHERE name = 'I_MTEXPDRAFTLIST') " &
                    "CREATE CLUSTERED INDEX  I_MTEXPDRAFTLIST ON MTEXPDRAFTLIST " &
                    "(fISN, fROWID, fPARTYBASE, fPARTYROW)"
                .ExecuteNonQuery()
            End With
        End Using

        xTableName = "RECEIVEDSERVICELIST"
        If Not xDBCreater.ExistsColumnInTable(xTableName, "fQUANTITY") Then
            Using cmd As New SqlClient.SqlCommand
                cmd.Connection = mBOS.Connection()
                cmd.CommandTimeout = 3600
                ' Both columns are added in one ALTER statement. Existing rows then get quantity 1
                ' and price equal to fSUMMA, so quantity times price matches the stored sum. For
                ' example, fSUMMA 250 gives quantity 1 and price 250.
                cmd.CommandText = " ALTER TABLE " & xTableName & "    ADD fQUANTITY money  , fPRICE money "
                With cmd
                    .ExecuteNonQuery()

                    .CommandText = " UPDATE " & xTableName & " SET fQUANTITY = 1, fPRICE = fSUMMA "
                    .ExecuteNonQuery()

                    .CommandText = " ALTER TABLE " & xTableName & "    ALTER COLUMN fQUANTITY money NOT NULL "
                    .ExecuteNonQuery()

                    .CommandText = " ALTER TABLE " & xTableName & "    ALTER COLUMN fPRICE money NOT NULL "
                    .ExecuteNonQuery()

                End With
            End Using
        End If

        ' As with the other _SQL steps, only the number is returned. Nothing here writes
        ' CoreParams.DBVersion.
        Return 6024
    End Function
End Class
End Namespace
