' Upgrades an accounting database from version 6.01 onward in two kinds of step. Methods ending in
' _SQL change the schema through SqlCommand on the shared mBOS.Connection and return the version
' they reach. Methods ending in _VB repair data or parameters through mBOS and store the reached
' version in mBOS.CoreParams.DBVersion. ConvertVB passes one version number through a long run of
' If blocks, so each step's result feeds the next check and one call can climb many versions in
' order. Column and table additions check for existence first, but unconditional updates such as
' the document-type renumbering and the VAT recalculation rely on the version chain running them
' only once.
Imports System.Data.SqlClient
Imports QuataVik.AccountantDB.DataClasses
Imports QuataVik.AccountantDB.DataClasses.Interfaces
Imports QuataVik.AccountantDB.DataClasses.Types
Imports b2bClient

Namespace DBManagement
Partial Public Class DBManager
    Inherits QuataVik.Core.DBManagement.DBManagerBase

    'current version of database table

    Private Function ConvertVB(ByVal CurrentDBVersion As Integer) As Integer
        ' From DBV_601 the first two blocks only renumber the version to DBV_603 without touching
        ' data; Convert603To604_VB then does the first real data work.
        If CurrentDBVersion = DBVersionLogNumbers.DBV_601 Then
            CurrentDBVersion = DBVersionLogNumbers.DBV_602
            ' Storing the version after every step means mBOS.CoreParams.DBVersion holds the last
            ' finished step if a later call throws.
            mBOS.CoreParams.DBVersion = CurrentDBVersion
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_602 Then
            CurrentDBVersion = DBVersionLogNumbers.DBV_603
            mBOS.CoreParams.DBVersion = CurrentDBVersion
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_603 Then
            ' Each Convert..._VB call returns the version it reached and has already stored it, so
            ' the block only takes over the return value.
            CurrentDBVersion = Convert603To604_VB()
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_604 Then
            CurrentDBVersion = Convert604To605_VB()
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_605 Then
            CurrentDBVersion = Convert605To606_VB()
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_606 Then
            CurrentDBVersion = Convert606To607_VB()
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_607 Then
            CurrentDBVersion = DBVersionLogNumbers.DBV_608
            mBOS.CoreParams.DBVersion = CurrentDBVersion
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_608 Then
            CurrentDBVersion = Convert608To609_VB()
        End If
        'The DB version 6.09 contains merged 6.09 and 6.10 versions
        If CurrentDBVersion = DBVersionLogNumbers.DBV_609 OrElse CurrentDBVersion = DBVersionLogNumbers.DBV_6010 Then
            ' Both DBV_609 and DBV_6010 end up as DBV_6010 here; a database already at DBV_6010
            ' just has the same version stored again.
            CurrentDBVersion = DBVersionLogNumbers.DBV_6010
            mBOS.CoreParams.DBVersion = CurrentDBVersion
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_6010 Then
            CurrentDBVersion = DBVersionLogNumbers.DBV_6011
            mBOS.CoreParams.DBVersion = CurrentDBVersion
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_6011 Then
            CurrentDBVersion = Convert6011To6012_VB()
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_6012 Then
            CurrentDBVersion = Convert6012To6013_VB()
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_6013 Then
            CurrentDBVersion = Convert6013To6014_VB()
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_6014 Then
            CurrentDBVersion = DBVersionLogNumbers.DBV_6015
            mBOS.CoreParams.DBVersion = CurrentDBVersion
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_6015 Then
            CurrentDBVersion = DBVersionLogNumbers.DBV_6016
            mBOS.CoreParams.DBVersion = CurrentDBVersion
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_6016 Then
            CurrentDBVersion = Convert6016To6017_VB()
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_6017 Then
            CurrentDBVersion = Convert6017To6018_VB()
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_6018 Then
            CurrentDBVersion = Convert6018To6019_VB()
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_6019 Then
            CurrentDBVersion = Convert6019To6020_VB()
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_6020 Then
            CurrentDBVersion = Convert6020To6021_VB()
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_6021 Then
            CurrentDBVersion = Convert6021To6022_VB()
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_6022 Then
            CurrentDBVersion = DBVersionLogNumbers.DBV_6023
            mBOS.CoreParams.DBVersion = CurrentDBVersion
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_6023 Then
            CurrentDBVersion = DBVersionLogNumbers.DBV_6024
            mBOS.CoreParams.DBVersion = CurrentDBVersion
        End If
        ' This is a range test, not an equality test. Any version that still compares below
        ' DBV_6030 at this point goes through Convert6027To6030_VB, including a value no earlier
        ' block recognised.
        If CurrentDBVersion < DBVersionLogNumbers.DBV_6030 Then
            CurrentDBVersion = Convert6027To6030_VB()
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_6030 Then
            CurrentDBVersion = DBVersionLogNumbers.DBV_6040
            mBOS.CoreParams.DBVersion = CurrentDBVersion
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_6040 Then
            CurrentDBVersion = DBVersionLogNumbers.DBV_6041
            mBOS.CoreParams.DBVersion = CurrentDBVersion
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_6041 Then
            CurrentDBVersion = DBVersionLogNumbers.DBV_6042
            mBOS.CoreParams.DBVersion = CurrentDBVersion
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_6042 Then
            CurrentDBVersion = DBVersionLogNumbers.DBV_6043
            mBOS.CoreParams.DBVersion = CurrentDBVersion
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_6043 Then
            CurrentDBVersion = DBVersionLogNumbers.DBV_6044
            mBOS.CoreParams.DBVersion = CurrentDBVersion
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_6044 Then
            CurrentDBVersion = DBVersionLogNumbers.DBV_6045
            mBOS.CoreParams.DBVersion = CurrentDBVersion
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_6045 Then
            CurrentDBVersion = Convert6045To6046_VB()
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_6046 Then
            CurrentDBVersion = DBVersionLogNumbers.DBV_6047
            mBOS.CoreParams.DBVersion = CurrentDBVersion
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_6047 Then
            CurrentDBVersion = Convert6047To6048_VB()
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_6048 Then
            ' The next block matches only DBV_6101, so the chain goes on only if this call returns
            ' exactly that value; any other return skips every later equality block.
            CurrentDBVersion = Convert6048To6101_VB()
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_6101 Then
            CurrentDBVersion = DBVersionLogNumbers.DBV_6102
            mBOS.CoreParams.DBVersion = CurrentDBVersion
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_6102 Then
            CurrentDBVersion = Convert6102To6103_VB()
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_6103 Then
            CurrentDBVersion = DBVersionLogNumbers.DBV_6104
            mBOS.CoreParams.DBVersion = CurrentDBVersion
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_6104 Then
            CurrentDBVersion = DBVersionLogNumbers.DBV_6105
            mBOS.CoreParams.DBVersion = CurrentDBVersion
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_6105 Then
            CurrentDBVersion = DBVersionLogNumbers.DBV_6106
            mBOS.CoreParams.DBVersion = CurrentDBVersion
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_6106 Then
            CurrentDBVersion = DBVersionLogNumbers.DBV_6107
            mBOS.CoreParams.DBVersion = CurrentDBVersion
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_6107 Then
            CurrentDBVersion = DBVersionLogNumbers.DBV_6108
            mBOS.CoreParams.DBVersion = CurrentDBVersion
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_6108 Then
            CurrentDBVersion = Convert6108To6109_VB()
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_6109 Then
            CurrentDBVersion = Convert6109To6110_VB()
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_6110 Then
            CurrentDBVersion = Convert6110To6111_VB()
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_6111 Then
            CurrentDBVersion = DBVersionLogNumbers.DBV_6112
            mBOS.CoreParams.DBVersion = CurrentDBVersion
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_6112 Then
            CurrentDBVersion = Convert6112To6113_VB()
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_6113 Then
            CurrentDBVersion = Convert6113To6114_VB()
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_6114 Then
            CurrentDBVersion = Convert6114To6201_VB()
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_6201 Then
            CurrentDBVersion = Convert6201To6202_VB()
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_6202 Then
            CurrentDBVersion = DBVersionLogNumbers.DBV_6203
            mBOS.CoreParams.DBVersion = CurrentDBVersion
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_6203 Then
            CurrentDBVersion = Convert6203To6204_VB()
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_6204 Then
            CurrentDBVersion = DBVersionLogNumbers.DBV_6205
            mBOS.CoreParams.DBVersion = CurrentDBVersion
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_6205 Then
            CurrentDBVersion = Convert6205To6206_VB()
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_6206 Then
            CurrentDBVersion = Convert6206To6207_VB()
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_6207 Then
            CurrentDBVersion = DBVersionLogNumbers.DBV_6208
            mBOS.CoreParams.DBVersion = CurrentDBVersion
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_6208 Then
            CurrentDBVersion = Convert6208To6209_VB()
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_6209 Then
            CurrentDBVersion = Convert6209To6210_VB()
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_6210 Then
            CurrentDBVersion = DBVersionLogNumbers.DBV_6211
            mBOS.CoreParams.DBVersion = CurrentDBVersion
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_6211 Then
            CurrentDBVersion = Convert6211To6212_VB()
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_6212 Then
            CurrentDBVersion = Convert6212To7001_VB()
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_7001 Then
            CurrentDBVersion = DBVersionLogNumbers.DBV_7002
            mBOS.CoreParams.DBVersion = CurrentDBVersion
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_7002 Then
            CurrentDBVersion = Convert7002To7003_VB()
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_7003 Then
            CurrentDBVersion = Convert7003To7004_VB()
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_7004 Then
            ' No block tests DBV_7005, so the chain depends on Convert7004To7006_VB returning
            ' DBV_7006.
            CurrentDBVersion = Convert7004To7006_VB()
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_7006 Then
            CurrentDBVersion = Convert7006To7007_VB()
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_7007 Then
            CurrentDBVersion = Convert7007To7008_VB()
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_7008 Then
            CurrentDBVersion = Convert7008To7009_VB()
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_7009 Then
            CurrentDBVersion = Convert7009To7010_VB()
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_7010 Then
            CurrentDBVersion = Convert7010To7011_VB()
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_7011 Then
            CurrentDBVersion = DBVersionLogNumbers.DBV_7012
            mBOS.CoreParams.DBVersion = CurrentDBVersion
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_7012 Then
            CurrentDBVersion = DBVersionLogNumbers.DBV_7013
            mBOS.CoreParams.DBVersion = CurrentDBVersion
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_7013 Then
            CurrentDBVersion = Convert7013To7014_VB()
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_7014 Then
            CurrentDBVersion = DBVersionLogNumbers.DBV_7015
            mBOS.CoreParams.DBVersion = CurrentDBVersion
        End If
        If CurrentDBVersion = DBVersionLogNumbers.DBV_7015 Then
            CurrentDBVersion = Convert7015To7016_VB()
        End If
        ' This is the last version any block produced, or the input when no block matched it.
        Return CurrentDBVersion
    End Function

    ''' <summary>
    ''' Creates DICTIONARYTS if missing and adds a required DOCUMENTSLOG.fCOMPNAME column, returning
    ''' DBV_602. Unlike the _VB steps, it leaves mBOS.CoreParams.DBVersion untouched.
    ''' </summary>
    Private Function Convert601To602_SQL(ByVal xDBCreater As DBCreater) As Integer
        Dim TableName As String = ""

        ' The existence checks let this step run again without failing on objects it already
        ' created.
        If Not xDBCreater.ExistsTable("DICTIONARYTS") Then
            xDBCreater.CreateTableDICTIONARYTS()
        End If

        TableName = "DOCUMENTSLOG"
        If Not xDBCreater.ExistsColumnInTable(TableName, "fCOMPNAME") Then
            ' The column is added nullable, filled, then made NOT NULL, because SQL Server rejects
            ' adding a NOT NULL column with no default to a table that already has rows. Every
            ' existing log row ends up with 'Unknown'.
            Using xCommand As New SqlCommand()
                With xCommand
                    ' ExecuteNonQuery needs mBOS.Connection to be open already; the command does
                    ' not open it.
                    .Connection = mBOS.Connection
                    ' 3600 seconds allows an hour per statement on large tables, against
                    ' SqlCommand's default of 30 seconds.
                    .CommandTimeout = 3600
                    .CommandText = " ALTER TABLE " & TableName & "    ADD fCOMPNAME nvarchar(" & 32 & ")"
                    .ExecuteNonQuery()

                    .CommandText = " UPDATE " & TableName & " SET fCOMPNAME = 'Unknown'"
                    .ExecuteNonQuery()

                    .CommandText = " ALTER TABLE " & TableName & "    ALTER COLUMN fCOMPNAME nvarchar(" & 32 & ") NOT NULL"
                    .ExecuteNonQuery()
                End With
            End Using
        End If

        Return DBVersionLogNumbers.DBV_602
    End Function

    ''' <summary>
    ''' Schema step to DBV_604. It calls DeleteTable on WGVACBENLIST with no existence check and
    ''' creates three WG tables if missing. It then adds WENTRIES.fINCTAXSUMM, removes
    ''' WENTRIES.fUSERID and adds the DOCUMENTS.fCUR column.
    ''' </summary>
    Private Function Convert603To604_SQL(ByVal xDBCreater As DBCreater) As Integer
        Dim TableName As String = ""

        'Delete from WGVACBENLIST
        xDBCreater.DeleteTable("WGVACBENLIST")

        If Not xDBCreater.ExistsTable("WGAVERAGELIST") Then
            xDBCreater.CreateTableWGAverageList()
        End If
        If Not xDBCreater.ExistsTable("WGFACTPERIOD") Then
            xDBCreater.CreateTableWGFactPeriod()
        End If
        If Not xDBCreater.ExistsTable("WGINITAVG") Then
            xDBCreater.CreateTableWGInitAVG()
        End If

        ' Add fINCTAXSUMM fiels to WENTRIES table
        TableName = "WENTRIES"
        ' Same nullable, fill, NOT NULL sequence: existing entries get 0 so the money column can
        ' be required.
        If Not xDBCreater.ExistsColumnInTable(TableName, "fINCTAXSUMM") Then
            Using xCommand As New SqlCommand()
                With xCommand
                    .Connection = mBOS.Connection
                    .CommandTimeout = 3600
                    .CommandText = " ALTER TABLE " & TableName & "    ADD fINCTAXSUMM money "
                    .ExecuteNonQuery()

                    .CommandText = " UPDATE " & TableName & " SET fINCTAXSUMM = 0 "
                    .ExecuteNonQuery()

                    .CommandText = " ALTER TABLE " & TableName & "    ALTER COLUMN fINCTAXSUMM money NOT NULL"
                    .ExecuteNonQuery()

                End With
            End Using
        End If

        'Delete column WENTRIES fUSERID
        If xDBCreater.ExistsColumnInTable(TableName, "fUSERID") Then
            ' TableName still holds WENTRIES from the block above. This command sets no timeout,
            ' so it uses the 30-second default.
            Using xCommand As New SqlCommand()
                With xCommand
                    .Connection = mBOS.Connection

                    .CommandText = " ALTER TABLE " & TableName & "    DROP COLUMN fUSERID"
                    .ExecuteNonQuery()
                End With
            End Using
        End If

        'Documents Currency
        TableName = "DOCUMENTS"
        If Not xDBCreater.ExistsColumnInTable(TableName, "fCUR") Then
            Using xCommand As New SqlCommand()
                With xCommand
                    .Connection = mBOS.Connection
                    .CommandTimeout = 3600
                    .CommandText = " ALTER TABLE " & TableName & "    ADD fCUR nchar(" & 3 & ")"
                    .ExecuteNonQuery()

                    ' Every existing document is stamped with mBOS.NCC as its currency. Appending
                    ' an empty string turns a Nothing NCC into an empty string, so the parameter
                    ' always carries a value.
                    .CommandText = " UPDATE " & TableName & " SET fCUR = @NCC "
                    .Parameters.AddWithValue("@NCC", mBOS.NCC & "")
                    .ExecuteNonQuery()
                    ' Clearing removes @NCC from the reused command before the following ALTER
                    ' statement runs.
                    .Parameters.Clear()

                    .CommandText = " ALTER TABLE " & TableName & "    ALTER COLUMN fCUR nchar(" & 3 & ") NOT NULL"
                    .ExecuteNonQuery()
                End With
            End Using

        End If

        Return DBVersionLogNumbers.DBV_604
    End Function

    ''' <summary>
    ''' Data step to DBV_604. The version is stored only after the restore routine returns, so an
    ''' exception inside it leaves this method's version change undone.
    ''' </summary>
    Private Function Convert603To604_VB() As Integer
        Dim NewDBVersion = DBVersionLogNumbers.DBV_604
        ReStorePayOrdCashInCashOutDocumentsAndMovefCURToDocuments()
        mBOS.CoreParams.DBVersion = NewDBVersion
        Return NewDBVersion
    End Function

    ''' <summary>
    ''' Schema step to DBV_605: drops FASTOCKTAKINGLIST.fINVNUMNAME if present, requires
    ''' EMPLOYEES.fCOUNTRY2, adds WENTRIES.fPAIDBY and rebuilds WGINITAVG.
    ''' </summary>
    Private Function Convert604To605_SQL(ByVal xDBCreater As DBCreater) As Integer
        Dim TableName As String = ""

        TableName = "FASTOCKTAKINGLIST"
        If xDBCreater.ExistsColumnInTable(TableName, "fINVNUMNAME") Then
            Using xCommand As New SqlCommand()
                With xCommand
                    .Connection = mBOS.Connection

                    .CommandText = " ALTER TABLE " & TableName & "    DROP COLUMN fINVNUMNAME"
                    .ExecuteNonQuery()
                End With
            End Using
        End If

        'Make EMPLOYEES.fCOUNTRY2 NOT NULL
        Using xCommand As New SqlCommand()
            ' This ALTER has no existence check. EMPLOYEES.fCOUNTRY2 must exist and hold no NULLs,
            ' or ExecuteNonQuery throws and the step stops here.
            With xCommand
                .Connection = mBOS.Connection
                .CommandText = " ALTER TABLE EMPLOYEES    ALTER COLUMN fCOUNTRY2 nchar(" & 3 & ") NOT NULL"
                .ExecuteNonQuery()
            End With
        End Using

        'Add fPAIDBY to WENTRIES
        TableName = "WENTRIES"
        If Not xDBCreater.ExistsColumnInTable(TableName, "fPAIDBY") Then
            Using xCommand As New SqlCommand()
                With xCommand
                    .Connection = mBOS.Connection
                    .CommandTimeout = 3600
                    .CommandText = "ALTER TABLE " & TableName & " ADD fPAIDBY char(1) "
                    .ExecuteNonQuery()
                    ' char(1) pads the empty string to a single space when it is stored, so every
                    ' existing row holds one blank character.
                    .CommandText = "UPDATE " & TableName & " SET fPAIDBY = '' "
                    .ExecuteNonQuery()

                    .CommandText = "ALTER TABLE " & TableName & " ALTER COLUMN fPAIDBY char(1) NOT NULL "
                    .ExecuteNonQuery()
                End With
            End Using
        End If

        'Creating WGINITAVG Table
        xDBCreater.DeleteTable("WGINITAVG")
        ' DeleteTable runs before the check, so CreateTableWGInitAVG builds the table again
        ' whenever DeleteTable removed it. Convert605To606_SQL repeats the same pair.
        If Not xDBCreater.ExistsTable("WGINITAVG") Then
            xDBCreater.CreateTableWGInitAVG()
        End If

        Return DBVersionLogNumbers.DBV_605
    End Function

    Private Function Convert604To605_VB() As Integer
        Dim NewDBVersion = DBVersionLogNumbers.DBV_605
        mBOS.Params.ViceVersaAccConstFilterOffEAccPartParameter()
        mBOS.Params.WGInitialDataNumber = "001"
        ' WgInitDate becomes the first day of the previous month. In January, Month - 1 is 0, and
        ' DateSerial rolls that back to December 1 of the year before.
        mBOS.Params.WgInitDate = DateSerial(Date.Now.Year, Date.Now.Month - 1, 1)
        mBOS.CoreParams.DBVersion = NewDBVersion
        Return NewDBVersion
    End Function

    ''' <summary>
    ''' Schema step to DBV_606: rebuilds WGINITAVG, renumbers two document types, adds
    ''' PARTNERS.fPHONE and PARTBUSINESSADDRESS, and drops BANKAM.fISHSBC.
    ''' </summary>
    Private Function Convert605To606_SQL(ByVal xDBCreater As DBCreater) As Integer
        Dim TableName As String = ""

        xDBCreater.DeleteTable("WGINITAVG")

        If Not xDBCreater.ExistsTable("WGINITAVG") Then
            xDBCreater.CreateTableWGInitAVG()
        End If

        'Change Doc Types of direct Payable/Receivable operations
        Using xCommand As New SqlCommand()
            With xCommand
                .Connection = mBOS.Connection
                ' Order matters here: 59 is moved to 60 before 58 is moved to 59. Run the other
                ' way round, a document at 58 would become 59 and then 60 in the second statement,
                ' merging the two groups.
                .CommandText = "UPDATE DOCUMENTS SET fDOCTYPE = 60  WHERE fDOCTYPE = 59 "
                .ExecuteNonQuery()
                .CommandText = "UPDATE DOCUMENTS SET fDOCTYPE = 59  WHERE fDOCTYPE = 58 "
                .ExecuteNonQuery()
            End With
        End Using

        'Add fPHONE field to PARTNERS
        TableName = "PARTNERS"
        If Not xDBCreater.ExistsColumnInTable(TableName, "fPHONE") Then
            Using xCommand As New SqlCommand()
                With xCommand
                    .Connection = mBOS.Connection
                    .CommandTimeout = 3600
                    .CommandText = " ALTER TABLE " & TableName & "    ADD fPHONE nvarchar(" & 50 & ")"
                    .ExecuteNonQuery()

                    ' Existing partners get an empty phone so the following ALTER can make the
                    ' column NOT NULL.
                    .CommandText = " UPDATE " & TableName & " SET fPHONE = '' "
                    .ExecuteNonQuery()

                    .CommandText = " ALTER TABLE " & TableName & "    ALTER COLUMN fPHONE nvarchar(" & 50 & ") NOT NULL"
                    .ExecuteNonQuery()
                End With
            End Using
        End If

        'Creating PARTBUSINESSADDRESS Table
        If Not xDBCreater.ExistsTable("PARTBUSINESSADDRESS") Then
            xDBCreater.CreateTablePartnerBusinessAddresses()
        End If

        'fISHSBC filed in BANKAM table ist not used
        TableName = "BANKAM"
        ' The column is dropped only when present, so a database that never had fISHSBC passes
        ' this step unchanged.
        If xDBCreater.ExistsColumnInTable(TableName, "fISHSBC") Then
            Using xCommand As New SqlCommand()
                With xCommand
                    .Connection = mBOS.Connection
                    .CommandText = " ALTER TABLE " & TableName & "    DROP COLUMN fISHSBC"
                    .ExecuteNonQuery()
                End With
            End Using
        End If

        Return DBVersionLogNumbers.DBV_606
    End Function

    ''' <summary>
    ''' Data step to DBV_606. It calls CreateMemOrdDocumentsForSalaryEntries with 0, then
    ''' ReCalculateSummForGroupRevaluationDocuments, then changes two parameters. The version is
    ''' stored last, so it advances only after all of these return.
    ''' </summary>
    Private Function Convert605To606_VB() As Integer
        Dim NewDBVersion = DBVersionLogNumbers.DBV_606
        CreateMemOrdDocumentsForSalaryEntries(0)
        ReCalculateSummForGroupRevaluationDocuments()
        mBOS.Params.SwitchONAccConstRemByDayOnRedParameter()
        mBOS.Params.PaymentFromAccountNumber = "001"
        mBOS.CoreParams.DBVersion = NewDBVersion
        Return NewDBVersion
    End Function

    Private Function Convert606To607_SQL(ByVal xDBCreater As DBCreater) As Integer
        Dim TableName As String = ""

        'EMPLOYEES table modifications:
        TableName = "EMPLOYEES"
        ' Runs only when fEMAIL exists. No fill step comes first, so the ALTER throws if any
        ' employee row still holds NULL in it.
        If xDBCreater.ExistsColumnInTable(TableName, "fEMAIL") Then
            Using xCommand As New SqlCommand()
                With xCommand
                    .Connection = mBOS.Connection
                    .CommandText = " ALTER TABLE " & TableName & "    ALTER COLUMN fEMAIL nvarchar(" & 129 & ") NOT NULL"
                    .ExecuteNonQuery()

                End With
            End Using
        End If

        Return DBVersionLogNumbers.DBV_607
    End Function

    ''' <summary>
    ''' Data step to DBV_607: RestorefCRPARTIDColumnForFADocuments runs before
    ''' ChangeMinWagesParametr, and the version is stored after both.
    ''' </summary>
    Private Function Convert606To607_VB() As Integer
        Dim NewDBVersion = DBVersionLogNumbers.DBV_607
        RestorefCRPARTIDColumnForFADocuments()
        mBOS.Params.ChangeMinWagesParametr()
        mBOS.CoreParams.DBVersion = NewDBVersion
        Return NewDBVersion
    End Function

    ''' <summary>
    ''' Only deletes one parameter and stores DBV_609, which ConvertVB then folds into DBV_6010.
    ''' </summary>
    Private Function Convert608To609_VB() As Integer
        Dim NewDBVersion = DBVersionLogNumbers.DBV_609
        mBOS.Params.DeleteDateOfChageOfLegislationParametr()
        mBOS.CoreParams.DBVersion = NewDBVersion
        Return NewDBVersion
    End Function

    ''' <summary>
    ''' Returns DBV_6010 directly, in line with ConvertVB treating DBV_609 and DBV_6010 as one
    ''' version. It creates DIRSLOG if missing and drops QWEXPDRAFTLIST.fACC when present.
    ''' </summary>
    Private Function Convert609To6010_SQL(ByVal xDBCreater As DBCreater) As Integer
        Dim TableName As String


        'Creating DIRSLOG Table
        If Not xDBCreater.ExistsTable("DIRSLOG") Then
            xDBCreater.CreateTableDirsLog()
        End If


        TableName = "QWEXPDRAFTLIST"
        If xDBCreater.ExistsColumnInTable(TableName, "fACC") Then
            Using xCommand As New SqlCommand()
                With xCommand
                    .Connection = mBOS.Connection
                    .CommandText = " ALTER TABLE " & TableName & "    DROP COLUMN fACC"
                    .ExecuteNonQuery()
                End With
            End Using
        End If

        Return DBVersionLogNumbers.DBV_6010
    End Function

    Private Function Convert6011To6012_SQL(ByVal xDBCreater As DBCreater) As Integer
        Dim TableName As String

        'Drop fEXPMETHOD
        TableName = "MATERIALS"
        If xDBCreater.ExistsColumnInTable(TableName, "fEXPMETHOD") Then
            Using xCommand As New SqlCommand()
                With xCommand
                    .Connection = mBOS.Connection
                    ' Default constraints can carry system-generated names. The name is therefore
                    ' looked up in sys.default_constraints by table and column id, and the DROP
                    ' CONSTRAINT statement is built and run through sp_executesql.
                    .CommandText = " declare @default sysname, @sql nvarchar(max) " &
                                   " select @default = name  from sys.default_constraints " &
                                   " where parent_object_id = object_id('MATERIALS') " &
                                   " AND type = 'D'  AND parent_column_id = ( " &
                                   " select column_id  " &
                                   " from sys.columns " &
                                   " where object_id = object_id('MATERIALS')  and name = 'fEXPMETHOD' )" &
                                   " set @sql = N'alter table MATERIALS drop constraint ' + @default " &
                                   " exec sp_executesql @sql "
                    .ExecuteNonQuery()
                End With
            End Using
        End If

        Return DBVersionLogNumbers.DBV_6012
    End Function

    ''' <summary>
    ''' Schema step to DBV_6013 that consists of ChangeRURCurrencyToRUB followed by ChangeSymbols,
    ''' in that order.
    ''' </summary>
    Private Function Convert6012To6013_SQL(ByVal xDBCreater As DBCreater) As Integer

        ChangeRURCurrencyToRUB()
        ChangeSymbols()
        Return DBVersionLogNumbers.DBV_6013
    End Function


    ''' <summary>
    ''' Data step to DBV_6013 that rewrites MTHI and SALES amounts for system-generated entries in
    ''' four updates, after one restore routine and before another.
    ''' </summary>
    Private Function Convert6012To6013_VB() As Integer
        Dim NewDBVersion = DBVersionLogNumbers.DBV_6013
        ' The sum updates sit between RestoreMTInvoiceListWithVAT and RestoreMTInvoiceDocsForMTHI,
        ' so the first routine sees the amounts before the change and the second sees them after.
        RestoreMTInvoiceListWithVAT()

        Using xCommand As New SqlCommand()
            With xCommand
                .Connection = mBOS.Connection
                .CommandTimeout = 3600
                'Calculate Sums from WO VAT to With VAT
                .CommandText = " UPDATE MTHI " &
                                " SET MTHI.fSUMM =  MTHI.fSUMM - ROUND(MTHI.fSUMM * @ConstVAT / (100 + @ConstVAT), 2) " &
                                "    , MTHI.fCURSUMM = MTHI.fCURSUMM -ROUND(MTHI.fCURSUMM * @ConstVAT / (100 + @ConstVAT), 2) " &
                                " FROM MTHI JOIN DOCUMENTS AS D ON MTHI.fBASE = D.fISN " &
                                " WHERE MTHI.fOP = 'R' " &
                                " AND dbo.asf_GetRekvValue(D.fBODY, 'VATTYPE') = '2' " &
                                " AND MTHI.fBASE IN   " &
                                " (SELECT fISN FROM DOCUMENTSLOG WHERE fOP = " & DocumentLogOp.SystemEntriesGenerated & ") "
                ' @ConstVAT is added once as money and reused by all four updates. Only its Value
                ' changes: VAT for the 'R' rows and VATIncluded for the 'T' rows.
                .Parameters.Add("@ConstVAT", SqlDbType.Money)
                .Parameters("@ConstVAT").Value = mBOS.Params.VAT
                ' For operation 'R' with VATTYPE '2', the VAT share of a VAT-inclusive amount is
                ' removed. With VAT 20 and fSUMM 120, ROUND(120 * 20 / 120, 2) is 20, leaving 100;
                ' fCURSUMM is reduced the same way. Only rows whose base document is logged with
                ' SystemEntriesGenerated are touched.
                .ExecuteNonQuery()

                .CommandText = " UPDATE SALES " &
                                " SET SALES.fSUMM =  SALES.fSUMM - ROUND(SALES.fSUMM * @ConstVAT / (100 + @ConstVAT), 2) " &
                                "    , SALES.fCURSUMM = SALES.fCURSUMM -ROUND(SALES.fCURSUMM * @ConstVAT / (100 + @ConstVAT), 2) " &
                                " FROM SALES JOIN DOCUMENTS AS D ON SALES.fBASE = D.fISN " &
                                " WHERE SALES.fOP = 'R' " &
                                " AND dbo.asf_GetRekvValue(D.fBODY, 'VATTYPE') = '2' " &
                                " AND SALES.fBASE IN   " &
                                " (SELECT fISN FROM DOCUMENTSLOG WHERE fOP = " & DocumentLogOp.SystemEntriesGenerated & ") "
                .Parameters("@ConstVAT").Value = mBOS.Params.VAT
                ' Same formula and filter applied to SALES rows.
                .ExecuteNonQuery()

                .CommandText = " UPDATE MTHI " &
                                " SET MTHI.fSUMM =  MTHI.fSUMM - ROUND(MTHI.fSUMM * @ConstVAT / 100,2) " &
                                "    , MTHI.fCURSUMM = MTHI.fCURSUMM -ROUND(MTHI.fCURSUMM * @ConstVAT / 100, 2) " &
                                " FROM MTHI JOIN DOCUMENTS AS D ON MTHI.fBASE = D.fISN " &
                                " WHERE MTHI.fOP = 'T' " &
                                " AND dbo.asf_GetRekvValue(D.fBODY, 'VATTYPE') = '5' " &
                                " AND MTHI.fBASE IN   " &
                                " (SELECT fISN FROM DOCUMENTSLOG WHERE fOP = " & DocumentLogOp.SystemEntriesGenerated & ") "
                .Parameters("@ConstVAT").Value = mBOS.Params.VATIncluded
                ' For operation 'T' with VATTYPE '5', the rate is applied to the amount itself.
                ' With VATIncluded 20 and fSUMM 100, ROUND(100 * 20 / 100, 2) is 20, leaving 80.
                .ExecuteNonQuery()

                .CommandText = " UPDATE SALES " &
                                " SET SALES.fSUMM =  SALES.fSUMM - ROUND(SALES.fSUMM * @ConstVAT / 100, 2) " &
                                "    , SALES.fCURSUMM = SALES.fCURSUMM -ROUND(SALES.fCURSUMM * @ConstVAT / 100, 2) " &
                                " FROM SALES JOIN DOCUMENTS AS D ON SALES.fBASE = D.fISN " &
                                " WHERE SALES.fOP = 'T' " &
                                " AND dbo.asf_GetRekvValue(D.fBODY, 'VATTYPE') = '5' " &
                                " AND SALES.fBASE IN   " &
                                " (SELECT fISN FROM DOCUMENTSLOG WHERE fOP = " & DocumentLogOp.SystemEntriesGenerated & ") "
                .Parameters("@ConstVAT").Value = mBOS.Params.VATIncluded

                ' None of these updates checks whether it already ran, so a second run would
                ' reduce the same rows again; the version chain is what limits them to one pass.
                .ExecuteNonQuery()
            End With
        End Using
        RestoreMTInvoiceDocsForMTHI()
        mBOS.CoreParams.DBVersion = NewDBVersion
        Return NewDBVersion
    End Function

    ''' <summary>
    ''' Data step to DBV_6012. ConvertVB calls it before Convert6012To6013_VB even though it appears
    ''' after it here.
    ''' </summary>
    Private Function Convert6011To6012_VB() As Integer
        Dim NewDBVersion = DBVersionLogNumbers.DBV_6012
        RestoreMTInvoiceDocuments()
        mBOS.CoreParams.DBVersion = NewDBVersion
        Return NewDBVersion
    End Function

    Private Function Convert6013To6014_SQL(ByVal xDBCreater As DBCreater) As Integer
        Dim TableName As String

        'EMPLOYEES table 
        TableName = "EMPLOYEES"
        ' fPOSITIONSTART is copied from each employee's fDATEON and, unlike most columns added
        ' here, is left nullable.
        If Not xDBCreater.ExistsColumnInTable(TableName, "fPOSITIONSTART") Then
            Using xCommand As New SqlCommand()
                With xCommand
                    .Connection = mBOS.Connection
                    .CommandTimeout = 3600
                    .CommandText = " ALTER TABLE " & TableName & "    ADD fPOSITIONSTART smalldatetime "
                    .ExecuteNonQuery()

                    .CommandText = " UPDATE " & TableName & " SET fPOSITIONSTART = fDATEON "
                    .ExecuteNonQuery()
                End With
            End Using
        End If

        Return DBVersionLogNumbers.DBV_6014
    End Function

    ''' <summary>
    ''' Data step to DBV_6014 that runs RestoreMTQWIncomeDocuments and then stores the version.
    ''' </summary>
    Private Function Convert6013To6014_VB() As Integer
        Dim NewDBVersion = DBVersionLogNumbers.DBV_6014
        RestoreMTQWIncomeDocuments()
        mBOS.CoreParams.DBVersion = NewDBVersion
        Return NewDBVersion
    End Function

    ''' <summary>
    ''' Strips trailing spaces from the listed code and name columns. Each entry is a table name and
    ''' a column name separated by a space; FAINVNUM and ACCCORRS each appear twice, with different
    ''' columns.
    ''' </summary>
    Private Function Convert6015To6016_SQL(ByVal xDBCreater As DBCreater) As Integer
        Dim TableList As New List(Of String)
        TableList.Add("PARTNERS fPARTCODE")
        TableList.Add("EMPLOYEES fEMPLCODE")
        TableList.Add("ACCOUNTSINBANK fACCOUNT")
        TableList.Add("TEMPLATES fNAME")
        TableList.Add("CURR fCUR")
        TableList.Add("FATYPES fCODE")
        TableList.Add("FADEPARTMENTS fCODE")
        TableList.Add("STORAGE fCODE")
        TableList.Add("QNTUNIT fCODE")
        TableList.Add("MATERIALS fMTCODE")
        TableList.Add("SERVICES fSERVCODE")
        TableList.Add("FAINVNUM fINVNUMCODE")
        TableList.Add("FAINVNUM fCARD")
        TableList.Add("CHARTOFACC fACC")
        TableList.Add("ACCCORRS fACC")
        TableList.Add("ACCCORRS fACCCORR")
        TableList.Add("PARTTYPE fCODE")
        TableList.Add("MATERGRP fCODE")
        TableList.Add("STDCOMM fCODE")
        TableList.Add("DEPARTMENTS fCODE")
        TableList.Add("POSITIONS fCODE")
        TableList.Add("PROFESSIONS fCODE")
        TableList.Add("COUNTRIES fCODE")
        TableList.Add("BANKAM fCODE")
        Dim TableName, ColName As String

        Using xCommand As New SqlCommand()
            With xCommand
                .Connection = mBOS.Connection
                .CommandTimeout = 3600
                For Each item In TableList
                    ' Split with no delimiter cuts on spaces, so table and column names must not
                    ' contain spaces; only the first two pieces are read.
                    Dim strArr() As String = Split(item)
                    TableName = strArr(0)
                    ColName = strArr(1)
                    ' Names come from the fixed list above and are concatenated into the
                    ' statement, because identifiers cannot be passed as parameters. One reused
                    ' command runs all 24 updates, each under the one-hour timeout.
                    .CommandText = " UPDATE " & TableName & "  " &
                                      "SET " & ColName & " = RTRIM(" & ColName & ") "
                    .ExecuteNonQuery()
                Next
            End With
        End Using

        ' Only returns DBV_6016; the version is not stored here, matching the other _SQL steps.
        Return DBVersionLogNumbers.DBV_6016
    End Function
End Class
End Namespace
