' Upgrades an accounting database schema and its stored settings step by step, with each routine
' moving the data from one numbered version to a later one and returning the number it reached.
' The SQL routines run their commands on mBOS.Connection and ask the DBCreater passed in whether a
' table or column already exists, so most steps are skipped when their change is already present.
' The VB routines change no tables; they set parameters through mBOS, and two of them also write
' the new version into CoreParams. A column that must become NOT NULL is added as nullable, filled
' with a default, and then altered to NOT NULL.
Imports System.Data.SqlClient
Imports QuataVik.Core
Imports QuataVik.Core.Events
Imports QuataVik.Accountant.BusinessObjects.FinancialAccounting
Imports QuataVik.Core.Entities
Imports QuataVik.Core.DBManagement
Imports QuataVik.Accountant.BusinessObjects.Enumerations
Imports QuataVik.Accountant.GeneralNames
Imports QuataVik.Core.GE
Namespace DBManagement
    Partial Public Class DBManager
        Inherits DBManagerBase


#Region "Convert"
        ''' <summary>
        ''' Brings the schema to 6030 by adding, dropping or back-filling columns across many
        ''' tables. Each block checks for its own column or table first, so a rerun skips blocks
        ''' whose change is already in place. The one step without a guard is the EMPLOYEES column
        ''' change at the end, which runs on every call. Returns 6030 as a plain number; it does not
        ''' write the version anywhere itself.
        ''' </summary>
        Private Function Convert6027To6030_SQL(ByVal xDBCreater As DBCreater) As Integer
            ' TableName is reused for each section, and a later check can rely on the value a
            ' previous section left in it.
            Dim TableName As String = "MATERIALS"
            'fIMAGE
            If xDBCreater.ExistsColumnInTable(TableName, "fIMAGE") = False Then
                ' A varbinary(max) NULL column can be added directly because existing rows simply
                ' get NULL, so no back-fill pass is needed.
                Using Sqlcmd As New SqlCommand
                    Sqlcmd.Connection = mBOS.Connection
                    Sqlcmd.CommandText = " ALTER TABLE " & TableName & _
                                         "    ADD fIMAGE varbinary(max) NULL "
                    Sqlcmd.ExecuteNonQuery()
                End Using
            End If
            'BANKTRANSACTIONS
            TableName = "BANKTRANSACTIONS"
            If Not xDBCreater.ExistsTable(TableName) Then
                ' Table creation is left to DBCreater, so the table's layout is defined there and
                ' not in this routine.
                xDBCreater.CreateTableBankTransactions()
            End If
            'DOCUMENTS
            TableName = "DOCUMENTS"
            If xDBCreater.ExistsColumnInTable(TableName, "fVATTYPE") = False Then
                Using Sqlcmd As New SqlCommand
                    Sqlcmd.Connection = mBOS.Connection
                    ' 3600 seconds (one hour) replaces the SqlCommand default of 30 seconds,
                    ' because these statements touch every row of DOCUMENTS.
                    Sqlcmd.CommandTimeout = 3600
                    ' SQL Server refuses to add a NOT NULL column without a default to a table
                    ' that already has rows. The column is therefore added as nullable, filled
                    ' with '', and only then tightened.
                    Sqlcmd.CommandText = " ALTER TABLE " & TableName & _
                                         "    ADD fVATTYPE char(1) "
                    With Sqlcmd
                        .ExecuteNonQuery()
                        .CommandText = " UPDATE " & TableName & _
                                       " SET fVATTYPE = '' "
                        .ExecuteNonQuery()
                        .CommandText = " ALTER TABLE " & TableName & _
                                       "    ALTER COLUMN fVATTYPE char(1) NOT NULL "
                        .ExecuteNonQuery()
                    End With
                End Using
                ' A new command object starts with the default timeout, so the 3600-second timeout
                ' has to be set again here.
                Using Sqlcmd As New SqlCommand
                    With Sqlcmd
                        .Connection = mBOS.Connection
                        .CommandTimeout = 3600
                        ' Fills the new column from the 'VATTYPE' entry that dbo.asf_GetRekvValue
                        ' reads out of each document's fBODY text. Only rows whose fDOCTYPE
                        ' matches the condition that CreateListCondition builds from the numbers
                        ' 5, 20, 15, 6, 10 and 19 are touched; the call's last argument is False
                        ' here, where the condition follows WHERE directly.
                        .CommandText = " UPDATE DOCUMENTS " & _
                                            " SET fVATTYPE = dbo.asf_GetRekvValue(fBODY, 'VATTYPE') " & _
                                            " WHERE " & _
                                            StringExtension.CreateListCondition( _
                                                "+ " & CStr(5) & " " & _
                                                CStr(20) & " " & _
                                                CStr(15) & " " & _
                                                CStr(6) & " " & _
                                                CStr(10) & " " & _
                                                CStr(19), "fDOCTYPE", " ", False)
                        .ExecuteNonQuery()
                        ' The two FAINVNUM remaps must run in this order. Running '3'→'4' first
                        ' means rows that the next statement moves from '2' to '3' are not shifted
                        ' a second time. In the other order, a row holding '2' would end up at
                        ' '4'.
                        .CommandText = " UPDATE FAINVNUM " & _
                                       " SET fVATTYPE = '4' " & _
                                       " WHERE fVATTYPE = '3' "
                        .ExecuteNonQuery()
                        .CommandText = " UPDATE FAINVNUM " & _
                                       " SET fVATTYPE = '3' " & _
                                       " WHERE fVATTYPE = '2' "
                        .ExecuteNonQuery()
                        ' Copies fVATTYPE from FAINVNUM into the matching DOCUMENTS rows, joined
                        ' on D.fISN = F.fBASE, for the document types listed as 31 and 32. It runs
                        ' after the FAINVNUM remap, so the values copied are already the shifted
                        ' ones.
                        .CommandText = " UPDATE DOCUMENTS " & _
                                       " SET fVATTYPE = F.fVATTYPE " & _
                                       " FROM DOCUMENTS AS D" & _
                                       "    INNER JOIN FAINVNUM AS F" & _
                                       "            ON (D.fISN = F.fBASE) " & _
                                       " WHERE " & _
                                       StringExtension.CreateListCondition( _
                                                "+ " & CStr(31) & " " & _
                                                CStr(32), "D.fDOCTYPE", " ", False)
                        .ExecuteNonQuery()
                        ' This remap is limited by the condition built from 15, 6, 10 and 19,
                        ' which is appended right after the fVATTYPE filter; the call's last
                        ' argument is True here. As in FAINVNUM, '3'→'4' runs before '2'→'3' so no
                        ' row moves twice.
                        .CommandText = " UPDATE DOCUMENTS " & _
                                       " SET fVATTYPE = '4' " & _
                                       " WHERE fVATTYPE = '3' " & _
                                       StringExtension.CreateListCondition( _
                                                "+ " & CStr(15) & " " & _
                                                  CStr(6) & " " & _
                                                  CStr(10) & " " & _
                                                  CStr(19), "fDOCTYPE", " ", True)
                        .ExecuteNonQuery()
                        .CommandText = " UPDATE DOCUMENTS " & _
                                       " SET fVATTYPE = '3' " & _
                                       " WHERE fVATTYPE = '2' " & _
                                       StringExtension.CreateListCondition( _
                                                "+ " & CStr(15) & " " & _
                                                  CStr(6) & " " & _
                                                  CStr(10) & " " & _
                                                  CStr(19), "fDOCTYPE", " ", True)
                        .ExecuteNonQuery()
                    End With
                End Using
            End If
            ' TableName still holds "DOCUMENTS" from the section above, so this check and the
            ' statements below act on DOCUMENTS.
            If xDBCreater.ExistsColumnInTable(TableName, "fSPEC") = False Then
                Using Sqlcmd As New SqlCommand
                    With Sqlcmd
                        .Connection = mBOS.Connection
                        .CommandTimeout = 3600
                        .CommandText = " ALTER TABLE " & TableName & _
                                             "    ADD fSPEC nvarchar(" & CStr(100) & ") "
                        .ExecuteNonQuery()
                        .CommandText = " UPDATE " & TableName & _
                                       " SET fSPEC = '' "
                        .ExecuteNonQuery()
                        .CommandText = " ALTER TABLE " & TableName & _
                                       "    ALTER COLUMN fSPEC nvarchar(" & CStr(100) & ") NOT NULL "
                        .ExecuteNonQuery()
                    End With
                End Using
            End If
            'QNTUNIT
            TableName = "QNTUNIT"
            ' Follows the same add, fill and tighten sequence; every existing unit row starts with
            ' fUNITID = 0.
            If xDBCreater.ExistsColumnInTable(TableName, "fUNITID") = False Then
                Using Sqlcmd As New SqlCommand
                    With Sqlcmd
                        .Connection = mBOS.Connection
                        .CommandText = " ALTER TABLE " & TableName & _
                                             "    ADD fUNITID smallint "
                        .ExecuteNonQuery()
                        .CommandText = " UPDATE " & TableName & _
                                       " SET fUNITID = 0 "
                        .ExecuteNonQuery()
                        .CommandText = " ALTER TABLE " & TableName & _
                                       "    ALTER COLUMN fUNITID smallint NOT NULL "
                        .ExecuteNonQuery()
                    End With
                End Using
            End If
            'STORAGE
            TableName = "STORAGE"
            ' Each existing storage row starts with fDEFAULT = 0 (false) before the column becomes
            ' NOT NULL.
            If xDBCreater.ExistsColumnInTable(TableName, "fDEFAULT") = False Then
                Using Sqlcmd As New SqlCommand
                    With Sqlcmd
                        .Connection = mBOS.Connection
                        .CommandText = " ALTER TABLE " & TableName & _
                                             "    ADD fDEFAULT bit "
                        .ExecuteNonQuery()
                        .CommandText = " UPDATE " & TableName & _
                                       " SET fDEFAULT = 0 "
                        .ExecuteNonQuery()
                        .CommandText = " ALTER TABLE " & TableName & _
                                       "    ALTER COLUMN fDEFAULT bit NOT NULL "
                        .ExecuteNonQuery()
                    End With
                End Using
            End If
            'PARTIES
            TableName = "PARTIES"
            ' There are two paths. If the old fCURCOST column exists, it is dropped and only
            ' fCOSTVAT and fVAT are added, because fCOST is taken to be present already. Otherwise
            ' all three cost columns are added, but only when fCOST is missing. For example, a
            ' table with fCOST but without fCURCOST matches neither branch and is left unchanged.
            If xDBCreater.ExistsColumnInTable(TableName, "fCURCOST") Then
                Using Sqlcmd As New SqlCommand
                    With Sqlcmd
                        .Connection = mBOS.Connection
                        .CommandText = " ALTER TABLE " & TableName & _
                                             "    DROP COLUMN fCURCOST"
                        .ExecuteNonQuery()
                    End With
                End Using
                ' This runs only after fCURCOST has been dropped, and it is guarded separately so
                ' that a rerun does not add the columns a second time.
                If xDBCreater.ExistsColumnInTable(TableName, "fCOSTVAT") = False Then
                    Using Sqlcmd As New SqlCommand
                        With Sqlcmd
                            .Connection = mBOS.Connection
                            .CommandText = " ALTER TABLE " & TableName & _
                                           "    ADD fCOSTVAT money " & _
                                           "     , fVAT bit "
                            .ExecuteNonQuery()
                            ' New columns start at fCOSTVAT = 0 and fVAT = 1, and both are made
                            ' NOT NULL in separate statements.
                            .CommandText = " UPDATE " & TableName & _
                                           " SET fCOSTVAT = 0" & _
                                           ", fVAT = 1 "
                            .ExecuteNonQuery()
                            .CommandText = " ALTER TABLE " & TableName & _
                                           "    ALTER COLUMN fCOSTVAT money NOT NULL "
                            .ExecuteNonQuery()
                            .CommandText = " ALTER TABLE " & TableName & _
                                           "    ALTER COLUMN fVAT bit NOT NULL "
                            .ExecuteNonQuery()
                        End With
                    End Using
                End If
            ElseIf xDBCreater.ExistsColumnInTable(TableName, "fCOST") = False Then
                Using Sqlcmd As New SqlCommand
                    With Sqlcmd
                        .Connection = mBOS.Connection
                        ' Only this branch extends the timeout, because it back-fills three
                        ' columns on every row.
                        .CommandTimeout = 3600
                        .CommandText = " ALTER TABLE " & TableName & _
                                       "    ADD fCOST money " & _
                                       "     , fCOSTVAT money " & _
                                       "     , fVAT bit "
                        .ExecuteNonQuery()
                        .CommandText = " UPDATE " & TableName & _
                                       " SET fCOST = 0" & _
                                       ", fCOSTVAT = 0" & _
                                       ", fVAT = 1 "
                        .ExecuteNonQuery()
                        .CommandText = " ALTER TABLE " & TableName & _
                                       "    ALTER COLUMN fCOST money NOT NULL "
                        .ExecuteNonQuery()
                        .CommandText = " ALTER TABLE " & TableName & _
                                       "    ALTER COLUMN fCOSTVAT money NOT NULL "
                        .ExecuteNonQuery()
                        .CommandText = " ALTER TABLE " & TableName & _
                                       "    ALTER COLUMN fVAT bit NOT NULL "
                        .ExecuteNonQuery()
                    End With
                End Using
            End If
            'MTINCOMELIST
            TableName = "MTINCOMELIST"
            ' Each existing row's fCOSTVAT is seeded from its own fCOST, so a row with fCOST = 250
            ' gets fCOSTVAT = 250 and fVAT = 1.
            If xDBCreater.ExistsColumnInTable(TableName, "fCOSTVAT") = False Then
                Using Sqlcmd As New SqlCommand
                    With Sqlcmd
                        .Connection = mBOS.Connection
                        .CommandTimeout = 3600
                        .CommandText = " ALTER TABLE " & TableName & _
                                       "    ADD fCOSTVAT money " & _
                                       "     , fVAT bit "
                        .ExecuteNonQuery()
                        .CommandText = " UPDATE " & TableName & _
                                       " SET fCOSTVAT = fCOST" & _
                                       ", fVAT = 1 "
                        .ExecuteNonQuery()
                        .CommandText = " ALTER TABLE " & TableName & _
                                       "    ALTER COLUMN fCOSTVAT money NOT NULL "
                        .ExecuteNonQuery()
                        .CommandText = " ALTER TABLE " & TableName & _
                                       "    ALTER COLUMN fVAT bit NOT NULL "
                        .ExecuteNonQuery()
                    End With
                End Using
            End If
            'MTHI
            TableName = "MTHI"
            ' The price columns are dropped from MTHI and SALES independently, so a table missing
            ' one of them still loses the other.
            If xDBCreater.ExistsColumnInTable(TableName, "fSALEPRICE") Then
                Using Sqlcmd As New SqlCommand
                    With Sqlcmd
                        .Connection = mBOS.Connection
                        .CommandText = " ALTER TABLE " & TableName & _
                                             "    DROP COLUMN fSALEPRICE"
                        .ExecuteNonQuery()
                    End With
                End Using
            End If
            If xDBCreater.ExistsColumnInTable(TableName, "fCURSALEPRICE") Then
                Using Sqlcmd As New SqlCommand
                    With Sqlcmd
                        .Connection = mBOS.Connection
                        .CommandText = " ALTER TABLE " & TableName & _
                                             "    DROP COLUMN fCURSALEPRICE"
                        .ExecuteNonQuery()
                    End With
                End Using
            End If
            'SALES
            TableName = "SALES"
            If xDBCreater.ExistsColumnInTable(TableName, "fSALEPRICE") Then
                Using Sqlcmd As New SqlCommand
                    With Sqlcmd
                        .Connection = mBOS.Connection
                        .CommandText = " ALTER TABLE " & TableName & _
                                             "    DROP COLUMN fSALEPRICE"
                        .ExecuteNonQuery()
                    End With
                End Using
            End If
            If xDBCreater.ExistsColumnInTable(TableName, "fCURSALEPRICE") Then
                Using Sqlcmd As New SqlCommand
                    With Sqlcmd
                        .Connection = mBOS.Connection
                        .CommandText = " ALTER TABLE " & TableName & _
                                             "    DROP COLUMN fCURSALEPRICE"
                        .ExecuteNonQuery()
                    End With
                End Using
            End If
            'QWPARTIES
            TableName = "QWPARTIES"
            ' Repeats the PARTIES logic for QWPARTIES: dropping fCURCOST leads to adding fCOSTVAT
            ' and fVAT, and otherwise all three columns are added when fCOST is absent.
            If xDBCreater.ExistsColumnInTable(TableName, "fCURCOST") Then
                Using Sqlcmd As New SqlCommand
                    With Sqlcmd
                        .Connection = mBOS.Connection
                        .CommandText = " ALTER TABLE " & TableName & _
                                             "    DROP COLUMN fCURCOST"
                        .ExecuteNonQuery()
                    End With
                End Using
                If xDBCreater.ExistsColumnInTable(TableName, "fCOSTVAT") = False Then
                    Using Sqlcmd As New SqlCommand
                        With Sqlcmd
                            .Connection = mBOS.Connection
                            .CommandText = " ALTER TABLE " & TableName & _
                                           "    ADD fCOSTVAT money " & _
                                           "     , fVAT bit "
                            .ExecuteNonQuery()
                            .CommandText = " UPDATE " & TableName & _
                                           " SET fCOSTVAT = 0" & _
                                           ", fVAT = 1 "
                            .ExecuteNonQuery()
                            .CommandText = " ALTER TABLE " & TableName & _
                                           "    ALTER COLUMN fCOSTVAT money NOT NULL "
                            .ExecuteNonQuery()
                            .CommandText = " ALTER TABLE " & TableName & _
                                           "    ALTER COLUMN fVAT bit NOT NULL "
                            .ExecuteNonQuery()
                        End With
                    End Using
                End If
            ElseIf xDBCreater.ExistsColumnInTable(TableName, "fCOST") = False Then
                Using Sqlcmd As New SqlCommand
                    With Sqlcmd
                        .Connection = mBOS.Connection
                        .CommandTimeout = 3600
                        .CommandText = " ALTER TABLE " & TableName & _
                                       "    ADD fCOST money " & _
                                       "     , fCOSTVAT money " & _
                                       "     , fVAT bit "
                        .ExecuteNonQuery()
                        .CommandText = " UPDATE " & TableName & _
                                       " SET fCOST = 0" & _
                                       ", fCOSTVAT = 0" & _
                                       ", fVAT = 1 "
                        .ExecuteNonQuery()
                        .CommandText = " ALTER TABLE " & TableName & _
                                       "    ALTER COLUMN fCOST money NOT NULL "
                        .ExecuteNonQuery()
                        .CommandText = " ALTER TABLE " & TableName & _
                                       "    ALTER COLUMN fCOSTVAT money NOT NULL "
                        .ExecuteNonQuery()
                        .CommandText = " ALTER TABLE " & TableName & _
                                       "    ALTER COLUMN fVAT bit NOT NULL "
                        .ExecuteNonQuery()
                    End With
                End Using
            End If
            'RECEIVEDSERVICELIST
            TableName = "RECEIVEDSERVICELIST"
            ' fPRICEVAT is seeded from each row's fPRICE, and fVAT starts at 1.
            If xDBCreater.ExistsColumnInTable(TableName, "fPRICEVAT") = False Then
                Using Sqlcmd As New SqlCommand
                    With Sqlcmd
                        .Connection = mBOS.Connection
                        .CommandTimeout = 3600
                        .CommandText = " ALTER TABLE " & TableName & _
                                       "    ADD fPRICEVAT money " & _
                                       "     , fVAT bit "
                        .ExecuteNonQuery()
                        .CommandText = " UPDATE " & TableName & _
                                       " SET fPRICEVAT = fPRICE" & _
                                       ", fVAT = 1 "
                        .ExecuteNonQuery()
                        .CommandText = " ALTER TABLE " & TableName & _
                                       "    ALTER COLUMN fPRICEVAT money NOT NULL "
                        .ExecuteNonQuery()
                        .CommandText = " ALTER TABLE " & TableName & _
                                       "    ALTER COLUMN fVAT bit NOT NULL "
                        .ExecuteNonQuery()
                    End With
                End Using
            End If
            'WORDERS
            TableName = "WORDERS"
            ' WORDERS rows all start with fDEFAULT = 0 before the NOT NULL change.
            If xDBCreater.ExistsColumnInTable(TableName, "fDEFAULT") = False Then
                Using Sqlcmd As New SqlCommand
                    With Sqlcmd
                        .Connection = mBOS.Connection
                        .CommandText = " ALTER TABLE " & TableName & _
                                             "    ADD fDEFAULT bit "
                        .ExecuteNonQuery()
                        .CommandText = " UPDATE " & TableName & _
                                       " SET fDEFAULT = 0 "
                        .ExecuteNonQuery()
                        .CommandText = " ALTER TABLE " & TableName & _
                                       "    ALTER COLUMN fDEFAULT bit NOT NULL "
                        .ExecuteNonQuery()
                    End With
                End Using
            End If

            ' This statement has no existence check, so it runs on every call to this routine. It
            ' succeeds only while no EMPLOYEES row holds NULL in fSOCCARDNUM, because the column
            ' is made NOT NULL.
            Using Sqlcmd As New SqlCommand
                Sqlcmd.Connection = mBOS.Connection
                Sqlcmd.CommandText = " ALTER TABLE EMPLOYEES" & _
                              "       ALTER COLUMN fSOCCARDNUM nvarchar(" & CStr(11) & ") NOT NULL "
                Sqlcmd.ExecuteNonQuery()
            End Using
            Return 6030
        End Function

        ''' <summary>
        ''' Brings the schema to 6043. It adds the CASHES columns, adds the VAT flag to materials
        ''' and services, and appends a default key to the bodies of type-14 documents. It then
        ''' loads the parameter values for 6043 through ImportElement. Returns 6043 as a plain
        ''' number.
        ''' </summary>
        Private Function Convert6042To6043_SQL(ByVal xDBCreater As DBCreater) As Integer
            Dim TableName As String = "CASHES"

            'CASHES
            If xDBCreater.ExistsColumnInTable(TableName, "fECRIP") = False Then
                ' All seven CASHES columns are added in one ALTER, filled with '' in one UPDATE,
                ' and then made NOT NULL one column per statement. The existence check looks only
                ' at fECRIP, so it stands for the whole group.
                Using sqlcmd As New SqlCommand
                    With sqlcmd
                        .Connection = mBOS.Connection
                        .CommandText = " ALTER TABLE " & TableName & _
                                             "    ADD fECRIP nvarchar(" & CStr(15) & ") " & _
                                             "     , fECRPORT char(" & CStr(5) & ")  " & _
                                             "     , fECRPASSWORD nvarchar(" & CStr(255) & ") " & _
                                             "     , fECRDEPWITHVAT nvarchar(" & CStr(20) & ") " & _
                                             "     , fECRDEPWITHOUTVAT nvarchar(" & CStr(20) & ") " & _
                                             "     , fECRPRINTMODE char(1) " & _
                                             "     , fECRCRN nvarchar(" & CStr(13) & ") "
                        .ExecuteNonQuery()
                        ' An empty string is used as the default for every column, including the
                        ' fixed-length char ones.
                        .CommandText = " UPDATE " & TableName & _
                                       " SET fECRIP = ''" & _
                                       "    , fECRPORT = ''" & _
                                       "    , fECRPASSWORD = ''" & _
                                       "    , fECRDEPWITHVAT = ''" & _
                                       "    , fECRDEPWITHOUTVAT = ''" & _
                                       "    , fECRPRINTMODE = ''" & _
                                       "    , fECRCRN = '' "
                        .ExecuteNonQuery()
                        .CommandText = " ALTER TABLE " & TableName & _
                                       "    ALTER COLUMN fECRIP nvarchar(" & CStr(15) & ") NOT NULL "
                        .ExecuteNonQuery()
                        .CommandText = " ALTER TABLE " & TableName & _
                                       "    ALTER COLUMN fECRPORT char(" & CStr(5) & ") NOT NULL "
                        .ExecuteNonQuery()
                        .CommandText = " ALTER TABLE " & TableName & _
                                       "    ALTER COLUMN fECRPASSWORD nvarchar(" & CStr(255) & ") NOT NULL "
                        .ExecuteNonQuery()
                        .CommandText = " ALTER TABLE " & TableName & _
                                       "    ALTER COLUMN fECRDEPWITHVAT nvarchar(" & CStr(20) & ") NOT NULL "
                        .ExecuteNonQuery()
                        .CommandText = " ALTER TABLE " & TableName & _
                                       "    ALTER COLUMN fECRDEPWITHOUTVAT nvarchar(" & CStr(20) & ") NOT NULL "
                        .ExecuteNonQuery()
                        .CommandText = " ALTER TABLE " & TableName & _
                                       "    ALTER COLUMN fECRPRINTMODE char(1) NOT NULL "
                        .ExecuteNonQuery()
                        .CommandText = " ALTER TABLE " & TableName & _
                                       "    ALTER COLUMN fECRCRN nvarchar(" & CStr(13) & ") NOT NULL "
                        .ExecuteNonQuery()
                    End With
                End Using
            End If
            'MATERIALS
            TableName = "MATERIALS"
            ' Existing materials and services all start with fVAT = 1.
            If xDBCreater.ExistsColumnInTable(TableName, "fVAT") = False Then
                Using Sqlcmd As New SqlCommand
                    With Sqlcmd
                        .Connection = mBOS.Connection
                        .CommandTimeout = 3600
                        .CommandText = " ALTER TABLE " & TableName & _
                                       "    ADD fVAT bit "
                        .ExecuteNonQuery()
                        .CommandText = " UPDATE " & TableName & _
                                       " SET fVAT = 1 "
                        .ExecuteNonQuery()
                        .CommandText = " ALTER TABLE " & TableName & _
                                       "    ALTER COLUMN fVAT bit NOT NULL "
                        .ExecuteNonQuery()
                    End With
                End Using
            End If
            'SERVICES
            TableName = "SERVICES"
            If xDBCreater.ExistsColumnInTable(TableName, "fVAT") = False Then
                Using Sqlcmd As New SqlCommand
                    With Sqlcmd
                        .Connection = mBOS.Connection
                        .CommandTimeout = 3600
                        .CommandText = " ALTER TABLE " & TableName & _
                                             "    ADD fVAT bit "
                        .ExecuteNonQuery()
                        .CommandText = " UPDATE " & TableName & _
                                       " SET fVAT = 1 "
                        .ExecuteNonQuery()
                        .CommandText = " ALTER TABLE " & TableName & _
                                       "    ALTER COLUMN fVAT bit NOT NULL "
                        .ExecuteNonQuery()
                    End With
                End Using
            End If

            Using Sqlcmd As New SqlCommand
                With Sqlcmd
                    .Connection = mBOS.Connection
                    .CommandTimeout = 3600
                    ' Appends a new line "PRICEFORMATIONOPTYPE:1", with CR/LF around it, to fBODY
                    ' of documents with fDOCTYPE 14. Rows for which dbo.asf_GetRekvValue already
                    ' returns a non-empty value for that key are left unchanged, so running the
                    ' statement again does not add a second line.
                    .CommandText = " UPDATE DOCUMENTS" & _
                                        " SET fBODY = fBODY + '" & vbCrLf & "PRICEFORMATIONOPTYPE:1" & vbCrLf & "'" & _
                                        " WHERE fDOCTYPE = " & CStr(14) & _
                                        "    AND dbo.asf_GetRekvValue(fBODY, 'PRICEFORMATIONOPTYPE') = '' "
                    .ExecuteNonQuery()
                End With
            End Using

            ' Parameter values are imported after the schema changes, inside the same routine,
            ' using the same mBOS.
            Dim xImportElement As New ImportElement(mBOS)

            xImportElement.New_Param_Values_6043()
            Return 6043

        End Function


        ''' <summary>
        ''' Changes no tables. It imports the parameter values for 6046 through ImportElement and
        ''' then records DBV_6046 as the database version in CoreParams. The enum value is returned
        ''' as the resulting version number.
        ''' </summary>
        Private Function Convert6045To6046_VB() As Integer
            Dim mVersion As DBManager.DBVersionLogNumbers = DBVersionLogNumbers.DBV_6046

            Dim xImportElement As New ImportElement(mBOS)

            xImportElement.New_Param_Values_6046()
            mBOS.CoreParams().DBVersion = mVersion
            Return mVersion
        End Function


        ''' <summary>
        ''' Makes the material, service and received-invoice item code columns nvarchar(20) NOT
        ''' NULL, rebuilding the unique indexes that depend on them. It then imports the parameter
        ''' values for 6047. Returns 6047.
        ''' </summary>
        Private Function Convert6046To6047_SQL(ByVal xDBCreater As DBCreater) As Integer

            Dim TableName As String = "MATERIALS"

            Using SqlCMD As New SqlCommand
                With SqlCMD
                    .Connection = mBOS.Connection
                    .CommandTimeout = 3600

                    ' COL_LENGTH reports the column size in bytes, and nvarchar uses two bytes per
                    ' character. So 40 means the column is already nvarchar(20); for example, an
                    ' nvarchar(15) column gives 30, which triggers the change.
                    .CommandText = " SELECT COL_LENGTH('" & TableName & "', 'fMTCODE') "
                    If CInt(.ExecuteScalar()) <> 40 Then
                        ' SQL Server will not alter a column that an index depends on. The index
                        ' is dropped first and rebuilt as UNIQUE once the new type is in place.
                        .CommandText = " DROP INDEX I_MATERIALS1 ON " & TableName
                        .ExecuteNonQuery()

                        .CommandText = " ALTER TABLE " & TableName & _
                                       "    ALTER COLUMN fMTCODE nvarchar(" & CStr(20) & ") NOT NULL "
                        .ExecuteNonQuery()

                        .CommandText = "CREATE UNIQUE " & _
                                            "          INDEX I_MATERIALS1" & _
                                            " ON MATERIALS (fMTCODE)"
                        .ExecuteNonQuery()
                    End If
                    ' TableName is switched between checks while the same command object, with its
                    ' one-hour timeout, is reused for all three tables.
                    TableName = "SERVICES"

                    .CommandText = " SELECT COL_LENGTH('" & TableName & "', 'fSERVCODE') "
                    If CInt(.ExecuteScalar()) <> 40 Then

                        .CommandText = " DROP INDEX I_SERVICES1 ON " & TableName
                        .ExecuteNonQuery()

                        .CommandText = " ALTER TABLE " & TableName & _
                                       "    ALTER COLUMN fSERVCODE nvarchar(" & CStr(20) & ") NOT NULL "
                        .ExecuteNonQuery()

                        ' Removes trailing blanks from existing service codes before the unique
                        ' index on fSERVCODE is rebuilt.
                        .CommandText = " UPDATE " & TableName & _
                                       "  SET fSERVCODE = RTRIM(fSERVCODE) "
                        .ExecuteNonQuery()

                        .CommandText = "CREATE UNIQUE " & _
                                         "          INDEX I_SERVICES1" & _
                                         " ON SERVICES (fSERVCODE)"
                        .ExecuteNonQuery()
                    End If

                    TableName = "RECEIVEDTAXINVOICELIST"

                    ' No index is dropped or rebuilt for fITEMCODE; only its type and nullability
                    ' change.
                    .CommandText = " SELECT COL_LENGTH('" & TableName & "', 'fITEMCODE') "
                    If CInt(.ExecuteScalar()) <> 40 Then
                        .CommandText = " ALTER TABLE " & TableName & _
                                       "    ALTER COLUMN fITEMCODE nvarchar(" & CStr(20) & ") NOT NULL "
                        .ExecuteNonQuery()
                    End If

                End With
            End Using

            Dim xImportElement As New ImportElement(mBOS)

            xImportElement.New_Param_Values_6047()
            Return 6047

        End Function

        ''' <summary>
        ''' Changes no tables. It fills six account parameters from the chart of accounts in
        ''' mBOS.Cache, imports the parameter values for 6048, and records DBV_6048 in CoreParams.
        ''' The enum value is returned as the version.
        ''' </summary>
        Private Function Convert6047To6048_VB() As Integer
            Dim mVersion As DBManager.DBVersionLogNumbers = DBVersionLogNumbers.DBV_6048

            Dim Pr As ParamManager = mBOS.Params

            Dim mAc As Directories.AccountsCacheRow

            ' Each parameter gets the account code only when GetAccountByCode finds that account,
            ' and otherwise an empty string. For example, a database without account "3110" ends
            ' up with CreditForMTAcc = "".
            mAc = mBOS.Cache.Accounts.GetAccountByCode("3110", True)
            Pr.CreditForMTAcc = If(mAc Is Nothing, "", "3110")

            mAc = mBOS.Cache.Accounts.GetAccountByCode("3114", True)
            Pr.CreditForServAcc = If(mAc Is Nothing, "", "3114")

            mAc = mBOS.Cache.Accounts.GetAccountByCode("1480", True)
            Pr.DepositMTAcc = If(mAc Is Nothing, "", "1480")

            ' DepositServAcc uses the same account "1480" as DepositMTAcc, so both parameters are
            ' either set together or both left empty.
            mAc = mBOS.Cache.Accounts.GetAccountByCode("1480", True)
            Pr.DepositServAcc = If(mAc Is Nothing, "", "1480")

            mAc = mBOS.Cache.Accounts.GetAccountByCode("3120", True)
            Pr.GetDepositAcc = If(mAc Is Nothing, "", "3120")

            mAc = mBOS.Cache.Accounts.GetAccountByCode("1410", True)
            Pr.SaleDbAccount = If(mAc Is Nothing, "", "1410")

            ' Parameter values are imported after the account parameters have been assigned, and
            ' the version is written only after that import.
            Dim xImportElement As New ImportElement(mBOS)

            xImportElement.New_Param_Values_6048()
            mBOS.CoreParams().DBVersion = mVersion
            Return mVersion
        End Function

#End Region

    End Class

End Namespace
