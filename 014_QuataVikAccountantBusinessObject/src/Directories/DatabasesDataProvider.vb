' Gathers statistics about an accounting database and creates new databases seeded with initial
' data. GetStatisticInfo opens one connection to the named database and passes a single SqlCommand
' through GetDirectoryInfo, GetDocumentsInfo and GetJournalsInfo in that order. Each helper
' rewrites the command text, runs a query and closes its reader before the next query. The results
' are three dictionaries: row counts per reference table, per-document-type counts with a date
' range and line-item counts, and per-journal counts with a date range. CreateNewDB creates the
' database through DBManager, signs a second server object into it, runs the imports and then logs
' that session out, even when an import throws.
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.DBManagement
Imports System.Data.SqlClient

Namespace Directories
''' <summary>
''' Every method here reads BOS from the base class, along with its ConnectionManager,
''' MasterSQLServer and ReportQueryTimeout. This class adds database creation and the statistics
''' queries.
''' </summary>
Public Class DatabasesDataProvider
    Inherits QuataVik.Core.Directories.DatabasesDataProviderBase

    ''' <summary>
    ''' Lets code in the same assembly choose ShowSQLMaster. All three arguments go straight to the
    ''' base constructor, and nothing in this class reads the flag afterwards.
    ''' </summary>
    Friend Sub New(BOS As QuataVik.Core.BusinessObjectsServerBase, ServerName As String, ShowSQLMaster As Boolean)
        MyBase.New(BOS, ServerName, ShowSQLMaster)
    End Sub

    ''' <summary>
    ''' Always passes False for ShowSQLMaster, so callers outside the assembly cannot turn it on
    ''' through this class.
    ''' </summary>
    Public Sub New(BOS As QuataVik.Core.BusinessObjectsServerBase, ServerName As String)
        MyBase.New(BOS, ServerName, False)
    End Sub

    ''' <summary>
    ''' The steps depend on each other in order: the database must exist before a session can
    ''' authenticate against it, and the imports need that authenticated session. Password is read
    ''' only when userName is not blank; a null, empty or whitespace userName falls back to the
    ''' caller's own credentials.
    ''' </summary>
    Public Sub CreateNewDB(DBName As String, Optional userName As String = Nothing, Optional Password As String = Nothing)
        Dim manager As DBManagement.DBManager
        ' CType throws InvalidCastException when BOS is a BusinessObjectsServerBase that is not a
        ' BusinessObjectsServer, so this method needs the provider to be built on one.
        manager = New DBManagement.DBManager(CType(BOS, BusinessObjectsServer))

        ' Runs through the caller's existing session, before any session on the new database
        ' exists.
        manager.CreateDB(DBName)

        ' A separate server object on the same master SQL server, so the imports run in a session
        ' bound to the new database rather than through BOS.
        Dim newBos = New BusinessObjectsServer(BOS.MasterSQLServer)
        If String.IsNullOrWhiteSpace(userName) Then
            ' Reuses the caller's user name and the password that user typed, with the last flag
            ' False. The database argument is the new DBName, not the caller's database.
            newBos.Authenticate(BOS.MasterSQLServer, BOS.ConnectionManager.UserName, DBName, BOS.ConnectionManager.UserEnteredPassword, False)
        Else
            ' Uses the credentials passed in, with the last flag True.
            newBos.Authenticate(BOS.MasterSQLServer, userName, DBName, Password, True)
        End If


        ' Authenticate sits before this Try. If it throws, the method exits before Logout is
        ' reached and no imports run.
        Try
            Dim il As New ImportElement(newBos)
            ' The imports run in a fixed sequence: local parameters, then directories, then
            ' templates. An exception in one skips the rest, while the Finally still logs out.
            il.ImportLocalParams()
            il.ImportDirectories()
            il.ImportTemplates()
        Finally
            ' The logout happens whether or not the imports succeed.
            newBos.Logout()
        End Try

    End Sub

    ''' <summary>
    ''' Each ByRef dictionary is replaced with a new instance, and the incoming values are never
    ''' read. DBName and ServerName go to CreateConnection, so the statistics can target a database
    ''' other than the one BOS is signed into. All queries share one connection and one command.
    ''' </summary>
    Public Sub GetStatisticInfo(DBName As String, ServerName As String, ByRef DirectoryInfo As Dictionary(Of String, Long), ByRef DocumentsInfo As Dictionary(Of Byte, DocInfo), ByRef JournalsInfo As Dictionary(Of String, JournalInfo))
        ' The connection is disposed at the end even when a query throws. In that case, outputs
        ' already assigned keep their new dictionaries and the rest keep whatever the caller
        ' passed.
        Using con As SqlConnection = BOS.ConnectionManager.CreateConnection(DBName, ServerName, False)
            Using cmd As SqlCommand = con.CreateCommand
                ' Because the three helpers share this command, this timeout applies to every one
                ' of their queries. One slow aggregate over a large table can exceed it and abort
                ' the whole call.
                cmd.CommandTimeout = BOS.ReportQueryTimeout

                'Get Directory info
                DirectoryInfo = GetDirectoryInfo(cmd)

                'Get documents info
                DocumentsInfo = GetDocumentsInfo(cmd)

                'Get Journal Info
                JournalsInfo = GetJournalsInfo(cmd)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Maps a table name to a row count. Reference tables get their counts from catalog metadata,
    ''' while MTCOMPLECTS and WFEESHOLDS get computed counts under their own names. Each reader is
    ''' closed before the next ExecuteReader, because a connection without MARS allows only one open
    ''' reader.
    ''' </summary>
    Private Function GetDirectoryInfo(cmd As SqlCommand) As Dictionary(Of String, Long)
        Dim dirInfo As New Dictionary(Of String, Long)

        ' sys.partitions has one row per partition of each heap or index, and every unfiltered
        ' index on a table reports the same row count, so DISTINCT collapses them to one row per
        ' table. A listed table that is absent from the database returns no row and so gets no
        ' key. O.Type = 'U' limits the match to user tables.
        cmd.CommandText = " SELECT DISTINCT O.name, P.rows " & vbCrLf &
                          " FROM sys.objects as O " & vbCrLf &
                          " INNER JOIN sys.partitions as P ON O.object_id = P.object_id " & vbCrLf &
                          " WHERE O.Type = 'U' and name in ('CHARTOFACC', 'PARTNERS', 'PARTTYPE', 'PARTACCOUNTSINBANK', " & vbCrLf &
                          " 'SERVICES', 'SERVPRICELIST', 'QNTUNIT', 'CURR', 'CURREXCHG', 'BANKAM', 'ACCOUNTSINBANK', " & vbCrLf &
                          " 'CASHES', 'STDCOMM', 'PATTERNS', 'FORMULAS', 'ACCCORRS', 'MATERIALS', 'MATERGRP', " & vbCrLf &
                          " 'CPACODES', 'PARTNERSMT', 'MTPRICELIST', 'STORAGE', 'FADEPARTMENTS', 'WORDERS', " & vbCrLf &
                          " 'DEPARTMENTS', 'POSITIONS', 'PROFESSIONS', 'EMPLOYEES', 'WTABELS', 'INCOMETAX', " & vbCrLf &
                          " 'FAINVNUM', 'FATYPES', 'FAGROUPS', 'FAINITVALUES') "

        Using r As SqlDataReader = cmd.ExecuteReader()
            Do While r.Read
                ' sys.partitions.rows is bigint, hence GetInt64. Each name must come back only
                ' once, because Dictionary.Add throws ArgumentException on a repeated key.
                dirInfo.Add(r.GetString(0), r.GetInt64(1))
            Loop
        End Using


        ' For MTCOMPLECTS table it will return distinct ID's (fMTDESTID) quantity
        cmd.CommandText = " SELECT 'MTCOMPLECTS' as [name], COUNT(DISTINCT fMTDESTID) as [rows] " & vbCrLf &
                          " FROM MTCOMPLECTS "

        Using r As SqlDataReader = cmd.ExecuteReader()
            ' An aggregate without GROUP BY always returns exactly one row, even on an empty
            ' table. So Read succeeds and the key is stored with 0. This differs from the catalog
            ' query above, where absent tables get no key at all.
            If r.Read Then
                ' COUNT returns int, so GetInt32 is used and the value widens to Long in the
                ' dictionary. COUNT(DISTINCT fMTDESTID) ignores NULLs and repeats: destination ids
                ' 5, 5 and 8 give 2.
                dirInfo.Add(r.GetString(0), r.GetInt32(1))
            End If
        End Using

        ' For MTCOMPLECTSPART it will return fMTDESTID values quantity
        cmd.CommandText = " SELECT 'MTCOMPLECTSPART' as [name], COUNT(fMTDESTID) as [rows] " & vbCrLf &
                          " FROM MTCOMPLECTS "

        Using r As SqlDataReader = cmd.ExecuteReader()
            If r.Read Then
                ' COUNT(fMTDESTID) counts every non-NULL value, repeats included, so ids 5, 5 and
                ' 8 give 3 under the name MTCOMPLECTSPART.
                dirInfo.Add(r.GetString(0), r.GetInt32(1))
            End If
        End Using

        ' For WFEESHOLDS table separate values for types ('1','2' and '9')
        cmd.CommandText = " SELECT 'WFEESHOLDS1' as [name], COUNT(fTYPE) as [rows] " & vbCrLf &
                          " FROM WFEESHOLDS " & vbCrLf &
                          " WHERE fTYPE = '1' "

        ' Each fTYPE value gets its own query and key. The WHERE clause already excludes NULL, so
        ' COUNT(fTYPE) equals the number of rows of that type. fTYPE is compared as a string
        ' literal.
        Using r As SqlDataReader = cmd.ExecuteReader()
            If r.Read Then
                dirInfo.Add(r.GetString(0), r.GetInt32(1))
            End If
        End Using

        cmd.CommandText = " SELECT 'WFEESHOLDS2' as [name], COUNT(fTYPE) as [rows] " & vbCrLf &
                          " FROM WFEESHOLDS " & vbCrLf &
                          " WHERE fTYPE = '2' "

        Using r As SqlDataReader = cmd.ExecuteReader()
            If r.Read Then
                ' Same shape as the type '1' query: a type with no rows still yields a key holding
                ' 0.
                dirInfo.Add(r.GetString(0), r.GetInt32(1))
            End If
        End Using

        cmd.CommandText = " SELECT 'WFEESHOLDS9' as [name], COUNT(fTYPE) as [rows] " & vbCrLf &
                          " FROM WFEESHOLDS " & vbCrLf &
                          " WHERE fTYPE = '9' "

        ' Rows whose fTYPE is anything other than '1', '2' or '9' are not counted under any key.
        Using r As SqlDataReader = cmd.ExecuteReader()
            If r.Read Then
                dirInfo.Add(r.GetString(0), r.GetInt32(1))
            End If
        End Using

        ' Catalog tables appear only if they exist. The five computed names are always present
        ' once their queries succeed. If MTCOMPLECTS or WFEESHOLDS does not exist, SQL Server
        ' rejects the query and the exception ends the whole statistics call.
        Return dirInfo
    End Function


    ''' <summary>
    ''' Builds one DocInfo per document type found in DOCUMENTS, then fills listOfRowsCount from the
    ''' line-item tables. Later blocks write only to types already in the dictionary, so a type with
    ''' no documents never gets an entry, even if its list table has rows. Most blocks assign with
    ''' =, replacing what an earlier block stored for that type. The fixed-asset blocks add with +=
    ''' on top of an earlier value, which is why block order decides the final counts.
    ''' </summary>
    Private Function GetDocumentsInfo(cmd As SqlCommand) As Dictionary(Of Byte, DocInfo)
        Dim docInf As New Dictionary(Of Byte, DocInfo)
        ' Serves as the TryGetValue output for every block. Each block reloads it through its own
        ' TryGetValue before use, so no block relies on the value left by the block before.
        Dim docInfElement As DocInfo = Nothing

        '!!!!!!!!!!DON'T CHANGE THE ORDER OF BLOCKS!!!!!!!!!

        cmd.CommandText = " SELECT fDOCTYPE, COUNT(fDOCTYPE) AS rowsCount, MAX(fDATE) AS maxDate, MIN(fDATE) AS minDate " & vbCrLf &
                          " FROM DOCUMENTS WITH(READUNCOMMITTED) " & vbCrLf &
                          " GROUP BY fDOCTYPE"

        ' Disposed in the Finally rather than by a Using. Either way, it must be closed before the
        ' next ExecuteReader on this connection.
        Dim docReader As SqlDataReader = cmd.ExecuteReader()
        Dim docType As Byte

        Dim maxDate As Date
        Dim minDate As Date

        Try
            Do While docReader.Read
                docInfElement = New DocInfo
                With docInfElement
                    ' GetByte requires fDOCTYPE to come back as tinyint; any other SQL type makes
                    ' it throw InvalidCastException. A NULL fDOCTYPE group would also throw here.
                    docType = docReader.GetByte(0)
                    .DocCaption = DecodeDocType(docType, False)
                    .rowsCount = docReader.GetInt32(1)
                    ' GetDateTime throws on NULL, so every document type needs at least one
                    ' non-NULL fDATE for this loop to finish.
                    maxDate = docReader.GetDateTime(2)
                    minDate = docReader.GetDateTime(3)
                    ' Earliest date first, then latest, each formatted by FormatDDMMYY and joined
                    ' by " - ". Documents dated from the first to the last day of a year give
                    ' those two dates in that order.
                    .dataPeriod = minDate.FormatDDMMYY & " - " & maxDate.FormatDDMMYY
                End With
                ' GROUP BY returns each fDOCTYPE once, so Add never meets a repeated key here.
                docInf.Add(docType, docInfElement)
            Loop
        Finally
            If docReader IsNot Nothing Then
                docReader.Dispose()
            End If
        End Try

        'ОПРИХОДОВАНИЕ НА ОСНОВЕ УЧЕТА ЗАТРАТ НА УСЛУГУ
        If docInf.TryGetValue(19, docInfElement) Then
            cmd.CommandText = " SELECT COUNT(*) AS listOfRowsCount " & vbCrLf &
                              " FROM RECEIVEDSERVICELIST WITH(READUNCOMMITTED) "
            ' COUNT(*) over the whole list table with no join to DOCUMENTS, so every row in
            ' RECEIVEDSERVICELIST is credited to type 19, whatever document it belongs to.
            Using r As SqlDataReader = cmd.ExecuteReader()
                If r.Read Then
                    docInfElement.listOfRowsCount = r.GetInt32(0)
                End If
            End Using
        End If


        ' Unlike the single-type blocks, this join splits MTINVOICELIST rows by the fDOCTYPE of
        ' their parent document, so one table can feed several types at once.
        cmd.CommandText = " SELECT fDOCTYPE, COUNT(fDOCTYPE) AS listOfRowsCount " & vbCrLf &
                          " FROM MTINVOICELIST AS M WITH(READUNCOMMITTED) INNER JOIN DOCUMENTS AS D WITH(READUNCOMMITTED) " & vbCrLf &
                          " ON M.fISN = D.fISN  " & vbCrLf &
                          " GROUP BY fDOCTYPE "
        Using r As SqlDataReader = cmd.ExecuteReader()
            Do While r.Read
                If docInf.TryGetValue(r.GetByte(0), docInfElement) Then
                    ' This assigns rather than adds. If type 19 got 5 from RECEIVEDSERVICELIST
                    ' above and this query returns (19, 3), type 19 ends with 3.
                    docInfElement.listOfRowsCount = r.GetInt32(1)
                End If
            Loop
        End Using

        'АКТ СВЕРКИ ПРИХОДА НА ОСНОВЕ РАСХОДОВ ДЛЯ ФОРМИРОВАНИЯ ПРЯМОЙ СТОИМОСТИ ТОВАРОВ
        If docInf.TryGetValue(79, docInfElement) Then
            cmd.CommandText = " SELECT COUNT(*) AS listOfRowsCount " & vbCrLf &
                              " FROM RECONCILIATIONACCLIST WITH(READUNCOMMITTED) "
            ' Same whole-table count pattern as the type 19 block, credited to type 79.
            Using r As SqlDataReader = cmd.ExecuteReader()
                If r.Read Then
                    docInfElement.listOfRowsCount = r.GetInt32(0)
                End If
            End Using
        End If

        'ВОЗВРАТ ПО ДОВЕРЕННОСТИ В ИСХОДНОМ ДОКУМЕНТЕ
        If docInf.TryGetValue(72, docInfElement) Then
            cmd.CommandText = " SELECT COUNT(*) AS listOfRowsCount " & vbCrLf &
                              " FROM MTRETFROMCUSTLIST WITH(READUNCOMMITTED) "
            ' The whole-table count replaces any value the invoice-list join stored for type 72.
            Using r As SqlDataReader = cmd.ExecuteReader()
                If r.Read Then
                    docInfElement.listOfRowsCount = r.GetInt32(0)
                End If
            End Using
        End If

        'УЧЕТ ОБЩЕХОЗЯЙСТВЕННЫХ РАСХОДОВ
        If docInf.TryGetValue(15, docInfElement) Then
            cmd.CommandText = " SELECT COUNT(*) AS listOfRowsCount " & vbCrLf &
                              " FROM MTOVERHEADEXPLIST WITH(READUNCOMMITTED) "
            Using r As SqlDataReader = cmd.ExecuteReader()
                If r.Read Then
                    docInfElement.listOfRowsCount = r.GetInt32(0)
                End If
            End Using
        End If

        'ИСПРАВЛЕНИЕ НДС
        If docInf.TryGetValue(81, docInfElement) Then
            cmd.CommandText = " SELECT COUNT(*) AS listOfRowsCount " & vbCrLf &
                              " FROM MTVATCORRECTIONLIST WITH(READUNCOMMITTED) "
            ' Type 81 takes the full row count of MTVATCORRECTIONLIST.
            Using r As SqlDataReader = cmd.ExecuteReader()
                If r.Read Then
                    docInfElement.listOfRowsCount = r.GetInt32(0)
                End If
            End Using
        End If


        ' Runs after the invoice-list join, so a type with rows in both MTINVOICELIST and
        ' MTINCOMELIST keeps the MTINCOMELIST count.
        cmd.CommandText = " SELECT fDOCTYPE, COUNT(fDOCTYPE) AS listOfRowsCount " & vbCrLf &
                          " FROM MTINCOMELIST AS M WITH(READUNCOMMITTED) INNER JOIN DOCUMENTS AS D WITH(READUNCOMMITTED) " & vbCrLf &
                          " ON M.fISN = D.fISN  " & vbCrLf &
                          " GROUP BY fDOCTYPE "
        Using r As SqlDataReader = cmd.ExecuteReader()
            Do While r.Read
                If docInf.TryGetValue(r.GetByte(0), docInfElement) Then
                    docInfElement.listOfRowsCount = r.GetInt32(1)
                End If
            Loop
        End Using

        ' Type 80's whole-table count replaces whatever the income-list join set for it.
        If docInf.TryGetValue(80, docInfElement) Then
            cmd.CommandText = " SELECT COUNT(*) AS listOfRowsCount " & vbCrLf &
                              " FROM MTIMPORTDECLARATIONLIST WITH(READUNCOMMITTED) "
            Using r As SqlDataReader = cmd.ExecuteReader()
                If r.Read Then
                    docInfElement.listOfRowsCount = r.GetInt32(0)
                End If
            End Using
        End If

        cmd.CommandText = " SELECT fDOCTYPE, COUNT(fDOCTYPE) AS listOfRowsCount " & vbCrLf &
                          " FROM MTEXPENSELIST AS M WITH(READUNCOMMITTED) INNER JOIN DOCUMENTS AS D WITH(READUNCOMMITTED) " & vbCrLf &
                          " ON M.fISN = D.fISN  " & vbCrLf &
                          " GROUP BY fDOCTYPE "
        ' A type found in MTEXPENSELIST loses any count the earlier joins gave it.
        Using r As SqlDataReader = cmd.ExecuteReader()
            Do While r.Read
                If docInf.TryGetValue(r.GetByte(0), docInfElement) Then
                    docInfElement.listOfRowsCount = r.GetInt32(1)
                End If
            Loop
        End Using

        cmd.CommandText = " SELECT fDOCTYPE, COUNT(fDOCTYPE) AS listOfRowsCount " & vbCrLf &
                          " FROM MTMOVELIST AS M WITH(READUNCOMMITTED) INNER JOIN DOCUMENTS AS D WITH(READUNCOMMITTED) " & vbCrLf &
                          " ON M.fISN = D.fISN  " & vbCrLf &
                          " GROUP BY fDOCTYPE "
        ' MTMOVELIST counts overwrite those from the expense, income and invoice joins for the
        ' same type.
        Using r As SqlDataReader = cmd.ExecuteReader()
            Do While r.Read
                If docInf.TryGetValue(r.GetByte(0), docInfElement) Then
                    docInfElement.listOfRowsCount = r.GetInt32(1)
                End If
            Loop
        End Using

        If docInf.TryGetValue(17, docInfElement) Then
            cmd.CommandText = " SELECT COUNT(*) AS listOfRowsCount " & vbCrLf &
                              " FROM MTCOMPLECTATIONLIST WITH(READUNCOMMITTED) "
            ' Types 17, 78, 16, 14, 74 and 75 each take the full row count of one list table, in
            ' this order.
            Using r As SqlDataReader = cmd.ExecuteReader()
                If r.Read Then
                    docInfElement.listOfRowsCount = r.GetInt32(0)
                End If
            End Using
        End If

        If docInf.TryGetValue(78, docInfElement) Then
            cmd.CommandText = " SELECT COUNT(*) AS listOfRowsCount " & vbCrLf &
                              " FROM MTDECOMPLECTATIONLIST WITH(READUNCOMMITTED) "
            Using r As SqlDataReader = cmd.ExecuteReader()
                If r.Read Then
                    docInfElement.listOfRowsCount = r.GetInt32(0)
                End If
            End Using
        End If

        If docInf.TryGetValue(16, docInfElement) Then
            cmd.CommandText = " SELECT COUNT(*) AS listOfRowsCount " & vbCrLf &
                              " FROM MTSTOCKTAKINGLIST WITH(READUNCOMMITTED) "
            Using r As SqlDataReader = cmd.ExecuteReader()
                If r.Read Then
                    docInfElement.listOfRowsCount = r.GetInt32(0)
                End If
            End Using
        End If

        If docInf.TryGetValue(14, docInfElement) Then
            cmd.CommandText = " SELECT COUNT(*) AS listOfRowsCount " & vbCrLf &
                              " FROM MTREVALUATIONLIST WITH(READUNCOMMITTED) "
            Using r As SqlDataReader = cmd.ExecuteReader()
                If r.Read Then
                    docInfElement.listOfRowsCount = r.GetInt32(0)
                End If
            End Using
        End If

        If docInf.TryGetValue(74, docInfElement) Then
            cmd.CommandText = " SELECT COUNT(*) AS listOfRowsCount " & vbCrLf &
                              " FROM MTINCOMEREMLIST WITH(READUNCOMMITTED) "
            Using r As SqlDataReader = cmd.ExecuteReader()
                If r.Read Then
                    docInfElement.listOfRowsCount = r.GetInt32(0)
                End If
            End Using
        End If

        If docInf.TryGetValue(75, docInfElement) Then
            cmd.CommandText = " SELECT COUNT(*) AS listOfRowsCount " & vbCrLf &
                              " FROM QWINCOMEREMLIST WITH(READUNCOMMITTED) "
            ' QWINCOMEREMLIST is the only QW-prefixed list table counted here, and it is credited
            ' to type 75.
            Using r As SqlDataReader = cmd.ExecuteReader()
                If r.Read Then
                    docInfElement.listOfRowsCount = r.GetInt32(0)
                End If
            End Using
        End If


        cmd.CommandText = " SELECT fDOCTYPE, COUNT(fDOCTYPE) AS listOfRowsCount " & vbCrLf &
                          " FROM WGDOCSLIST AS W WITH(READUNCOMMITTED) INNER JOIN DOCUMENTS AS D WITH(READUNCOMMITTED) " & vbCrLf &
                          " ON W.fISN = D.fISN  " & vbCrLf &
                          " GROUP BY fDOCTYPE "
        ' The last per-type join before the fixed-asset section, so its counts overwrite earlier
        ' ones for the same type.
        Using r As SqlDataReader = cmd.ExecuteReader()
            Do While r.Read
                If docInf.TryGetValue(r.GetByte(0), docInfElement) Then
                    docInfElement.listOfRowsCount = r.GetInt32(1)
                End If
            Loop
        End Using

        ' Everything up to the matching End If runs only when type 31 or type 32 has documents.
        ' Otherwise these fixed-asset types keep whatever earlier blocks
        ' set.
        If docInf.TryGetValue(31, docInfElement) OrElse docInf.TryGetValue(32, docInfElement) Then
            ' These five types get one list row per document: listOfRowsCount becomes the document
            ' count from the first query, replacing anything earlier blocks stored, so 12 purchase
            ' documents give 12. TryGetValue converts each enum member to the Byte key, so these
            ' members must have values that fit in a Byte.
            For Each dType In New List(Of DocumentType) From {DocumentType.FAPUR_PurchaseDoc, DocumentType.FAPPP_PurchasePuttingDoc,
                                                              DocumentType.FAREC_ReconstructionDoc, DocumentType.FARVL_RevaluationDoc,
                                                              DocumentType.FAPRT_PartialLiquidationDoc}
                If docInf.TryGetValue(dType, docInfElement) Then
                    docInfElement.listOfRowsCount = docInfElement.rowsCount
                End If
            Next

            'ОПЕРАЦИЯ С ВНЕОБОРОТНЫМИ АКТИВАМИ - ПОСТУПЛЕНИЕ
            If docInf.TryGetValue(34, docInfElement) Then
                ' This block is guarded by type 34 and filters on DocumentType.FAAMT_AmortisationDoc. The count
                ' lands wherever the returned fDOCTYPE is found in the dictionary.
                cmd.CommandText = " SELECT fDOCTYPE, COUNT(fDOCTYPE) AS listOfRowsCount " & vbCrLf &
                                  " FROM FAOPERATIONS AS F WITH(READUNCOMMITTED) " & vbCrLf &
                                  "   INNER JOIN DOCUMENTS AS D WITH(READUNCOMMITTED) " & vbCrLf &
                                  "           ON (F.fISN = D.fISN) " & vbCrLf &
                                  "   INNER JOIN FAAMTLIST AS AMT WITH(READUNCOMMITTED) " & vbCrLf &
                                  "           ON (AMT.fOPID = F.fOPID) " & vbCrLf &
                                  " WHERE fDOCSTATE = " & CStr(DocumentState.Saved) & vbCrLf &
                                  "   AND fDOCTYPE = " & CStr(DocumentType.FAAMT_AmortisationDoc) & vbCrLf &
                                  " GROUP BY fDOCTYPE "
                Using r As SqlDataReader = cmd.ExecuteReader()
                    Do While r.Read
                        If docInf.TryGetValue(r.GetByte(0), docInfElement) Then
                            ' += adds to what the type already holds, so this saved-state count
                            ' and the draft count below combine. For example, 40 saved
                            ' amortisation rows plus 6 draft rows raise the total by 46.
                            docInfElement.listOfRowsCount += r.GetInt32(1)
                        End If
                    Loop
                End Using

                ' Draft documents are counted from FADRAFTAMTLIST and saved ones from FAAMTLIST.
                ' The fDOCSTATE filter puts each document into only one of the two sums.
                cmd.CommandText = " SELECT fDOCTYPE, COUNT(fDOCTYPE) AS listOfRowsCount " & vbCrLf &
                                  " FROM FAOPERATIONS AS F WITH(READUNCOMMITTED) " & vbCrLf &
                                  "   INNER JOIN DOCUMENTS AS D WITH(READUNCOMMITTED) " & vbCrLf &
                                  "           ON (F.fISN = D.fISN) " & vbCrLf &
                                  "   INNER JOIN FADRAFTAMTLIST AS AMT WITH(READUNCOMMITTED) " & vbCrLf &
                                  "           ON (AMT.fOPID = F.fOPID) " & vbCrLf &
                                  " WHERE fDOCSTATE = " & CStr(DocumentState.Draft) & vbCrLf &
                                  "   AND fDOCTYPE = " & CStr(DocumentType.FAAMT_AmortisationDoc) & vbCrLf &
                                  " GROUP BY fDOCTYPE "
                Using r As SqlDataReader = cmd.ExecuteReader()
                    Do While r.Read
                        If docInf.TryGetValue(r.GetByte(0), docInfElement) Then
                            docInfElement.listOfRowsCount += r.GetInt32(1)
                        End If
                    Loop
                End Using
            End If

            'ОПЕРАЦИЯ С ВНЕОБОРОТНЫМИ АКТИВАМИ - ПЕРЕМЕЩЕНИЕ
            ' ОПЕРАЦИЯ С ВНЕОБОРОТНЫМИ АКТИВАМИ - РЕАЛИЗАЦИЯ
            'ОПЕРАЦИЯ С ВНЕОБОРОТНЫМИ АКТИВАМИ - СПИСАНИЕ
            'ОПЕРАЦИЯ С ВНЕОБОРОТНЫМИ АКТИВАМИ - ПЕРЕОЦЕНКА
            'ОПЕРАЦИЯ С ВНЕОБОРОТНЫМИ АКТИВАМИ - ВЫБЫТИЕ В СТИРОИТЕЛЬСТВЕ
            For Each faDocType As DocumentType In New List(Of DocumentType) From {DocumentType.FAMOV_MovementDoc, DocumentType.FAPIO_PuttingIntoOperationDoc, DocumentType.FAOFF_WriteOffDoc,
                                                                                   DocumentType.FATMP_TemporaryDemountingDoc, DocumentType.FARIO_ReturnInOperationDoc}
                ' Each of these types is queried only when it has documents. Its saved rows from
                ' FAMOVELIST and its draft rows from FADRAFTMOVELIST are both added to the value
                ' it already holds.
                If docInf.TryGetValue(faDocType, docInfElement) Then
                    ' CStr on an enum gives its numeric value, so the WHERE clause compares
                    ' fDOCTYPE with the number behind faDocType. The query returns at most one
                    ' row.
                    cmd.CommandText = " SELECT fDOCTYPE, COUNT(fDOCTYPE) AS listOfRowsCount " & vbCrLf &
                                  " FROM FAOPERATIONS AS F WITH(READUNCOMMITTED) " & vbCrLf &
                                  "   INNER JOIN DOCUMENTS AS D WITH(READUNCOMMITTED) " & vbCrLf &
                                  "           ON (F.fISN = D.fISN) " & vbCrLf &
                                  "   INNER JOIN FAMOVELIST AS MOV WITH(READUNCOMMITTED) " & vbCrLf &
                                  "           ON (MOV.fOPID = F.fOPID) " & vbCrLf &
                                  " WHERE fDOCSTATE = " & CStr(DocumentState.Saved) & vbCrLf &
                                  "   AND fDOCTYPE = " & CStr(faDocType) & vbCrLf &
                                  " GROUP BY fDOCTYPE "
                    Using r As SqlDataReader = cmd.ExecuteReader()
                        Do While r.Read
                            If docInf.TryGetValue(r.GetByte(0), docInfElement) Then
                                docInfElement.listOfRowsCount += r.GetInt32(1)
                            End If
                        Loop
                    End Using

                    cmd.CommandText = " SELECT fDOCTYPE, COUNT(fDOCTYPE) AS listOfRowsCount " & vbCrLf &
                                      " FROM FAOPERATIONS AS F WITH(READUNCOMMITTED) " & vbCrLf &
                                      "   INNER JOIN DOCUMENTS AS D WITH(READUNCOMMITTED) " & vbCrLf &
                                      "           ON (F.fISN = D.fISN) " & vbCrLf &
                                      "   INNER JOIN FADRAFTMOVELIST AS MOV WITH(READUNCOMMITTED) " & vbCrLf &
                                      "           ON (MOV.fOPID = F.fOPID) " & vbCrLf &
                                      " WHERE fDOCSTATE = " & CStr(DocumentState.Draft) & vbCrLf &
                                      "   AND fDOCTYPE = " & CStr(faDocType) & vbCrLf &
                                      " GROUP BY fDOCTYPE "
                    ' Draft counterpart of the query above. For example, 7 saved and 2 draft
                    ' movement rows raise that type's count by 9.
                    Using r As SqlDataReader = cmd.ExecuteReader()
                        Do While r.Read
                            If docInf.TryGetValue(r.GetByte(0), docInfElement) Then
                                docInfElement.listOfRowsCount += r.GetInt32(1)
                            End If
                        Loop
                    End Using
                End If
            Next

            'ОПЕРАЦИИ ПО НАЧИСЛЕНИЮ АМОРТИЗАЦИИ
            If docInf.TryGetValue(41, docInfElement) Then
                ' Guarded by type 41 but filtered on DocumentType.FASTR_StartDateDoc. Both sums go
                ' to whichever fDOCTYPE the query returns, and nothing is added if that type has
                ' no entry.
                cmd.CommandText = " SELECT fDOCTYPE, COUNT(fDOCTYPE) AS listOfRowsCount " & vbCrLf &
                                  " FROM FAOPERATIONS AS F WITH(READUNCOMMITTED) " & vbCrLf &
                                  "   INNER JOIN DOCUMENTS AS D WITH(READUNCOMMITTED) " & vbCrLf &
                                  "           ON (F.fISN = D.fISN) " & vbCrLf &
                                  "   INNER JOIN FACALCLIST AS CALC WITH(READUNCOMMITTED) " & vbCrLf &
                                  "           ON (CALC.fOPID = F.fOPID) " & vbCrLf &
                                  " WHERE fDOCSTATE = " & CStr(DocumentState.Saved) & vbCrLf &
                                  "   AND fDOCTYPE = " & CStr(DocumentType.FASTR_StartDateDoc) & vbCrLf &
                                  " GROUP BY fDOCTYPE "
                Using r As SqlDataReader = cmd.ExecuteReader()
                    Do While r.Read
                        If docInf.TryGetValue(r.GetByte(0), docInfElement) Then
                            docInfElement.listOfRowsCount += r.GetInt32(1)
                        End If
                    Loop
                End Using

                cmd.CommandText = " SELECT fDOCTYPE, COUNT(fDOCTYPE) AS listOfRowsCount " & vbCrLf &
                                  " FROM FAOPERATIONS AS F WITH(READUNCOMMITTED) " & vbCrLf &
                                  "   INNER JOIN DOCUMENTS AS D WITH(READUNCOMMITTED) " & vbCrLf &
                                  "           ON (F.fISN = D.fISN) " & vbCrLf &
                                  "   INNER JOIN FADRAFTCALCLIST AS CALC WITH(READUNCOMMITTED) " & vbCrLf &
                                  "           ON (CALC.fOPID = F.fOPID) " & vbCrLf &
                                  " WHERE fDOCSTATE = " & CStr(DocumentState.Draft) & vbCrLf &
                                  "   AND fDOCTYPE = " & CStr(DocumentType.FASTR_StartDateDoc) & vbCrLf &
                                  " GROUP BY fDOCTYPE "
                ' Adds the draft rows from FADRAFTCALCLIST in the same way as the saved rows
                ' above.
                Using r As SqlDataReader = cmd.ExecuteReader()
                    Do While r.Read
                        If docInf.TryGetValue(r.GetByte(0), docInfElement) Then
                            docInfElement.listOfRowsCount += r.GetInt32(1)
                        End If
                    Loop
                End Using
            End If

        End If

        ' Outside the fixed-asset guard, so type 18 gets its count whether or not types 31 or 32
        ' have documents. Assignment replaces any earlier value.
        If docInf.TryGetValue(18, docInfElement) Then
            cmd.CommandText = " SELECT COUNT(*) AS listOfRowsCount " & vbCrLf &
                              " FROM FASTOCKTAKINGLIST WITH(READUNCOMMITTED) "
            Using r As SqlDataReader = cmd.ExecuteReader()
                If r.Read Then
                    docInfElement.listOfRowsCount = r.GetInt32(0)
                End If
            End Using
        End If

        ' Keys are exactly the document types present in DOCUMENTS. A type whose list tables were
        ' never queried has whatever listOfRowsCount a new DocInfo starts with.
        Return docInf
    End Function


    ''' <summary>
    ''' Builds one JournalInfo per journal table that has rows, keyed by the literal name each query
    ''' selects. Every block runs an aggregate with no GROUP BY, which always returns one row, and
    ''' skips the table when its count is 0. So a missing key means an empty table. A table that
    ''' does not exist makes SQL Server raise an error, which leaves the method.
    ''' </summary>
    Private Function GetJournalsInfo(cmd As SqlCommand) As Dictionary(Of String, JournalInfo)

        '!!!!!!!!DON'T CHANGE THE ORDER!!!!!!!!

        Dim jI As New Dictionary(Of String, JournalInfo)
        ' Each block assigns a new instance before filling it, so no block's values carry into the
        ' next.
        Dim jIElement As JournalInfo

        ' MAX and MIN ignore NULL fDATE values, so the period covers only dated rows.
        cmd.CommandText = " SELECT 'ENTRIES' AS name, " & vbCrLf &
                          " 		COUNT(*) AS rowsCount, " & vbCrLf &
                          " 		MAX(fDATE) AS maxDate, " & vbCrLf &
                          " 		MIN(fDATE) AS minDate  " & vbCrLf &
                          " FROM ENTRIES WITH(READUNCOMMITTED) "

        Dim maxDate As Date
        Dim minDate As Date

        Using r As SqlDataReader = cmd.ExecuteReader()
            If r.Read Then
                jIElement = New JournalInfo
                jIElement.rowsCount = r.GetInt32(1)
                ' Empty tables fall into this empty branch and are never added to the dictionary.
                If jIElement.rowsCount = 0 Then

                Else
                    ' With rows present, MIN(fDATE) is NULL only when every fDATE is NULL;
                    ' dataPeriod then stays unset, but the entry is still added with its count.
                    ' Checking column 3 alone covers column 2, since MIN and MAX are either both
                    ' NULL or both set.
                    If Not r.IsDBNull(3) Then
                        minDate = r.GetDateTime(3)
                        maxDate = r.GetDateTime(2)
                        jIElement.dataPeriod = minDate.FormatDDMMYY & " - " & maxDate.FormatDDMMYY
                    End If
                    ' GetString(0) returns the literal from the query. Each block uses a different
                    ' literal, so Add never meets a repeated key.
                    jI.Add(r.GetString(0), jIElement)
                End If
            End If
        End Using

        ' Dates come from the parent document, matched from fBASE to fISN. The inner join drops
        ' draft entries whose fBASE matches no document, so those are neither counted nor dated.
        cmd.CommandText = " SELECT 'DRAFTENTRIES' AS name, " & vbCrLf &
                          " 		COUNT(*) AS rowsCount, " & vbCrLf &
                          " 		MAX(DOC.fDATE) AS maxDate, " & vbCrLf &
                          " 		MIN(DOC.fDATE) AS minDate  " & vbCrLf &
                          " FROM DRAFTENTRIES AS DRENT WITH(READUNCOMMITTED) INNER JOIN DOCUMENTS AS DOC WITH(READUNCOMMITTED) " & vbCrLf &
                          " ON DRENT.fBASE = DOC.fISN "

        Using r As SqlDataReader = cmd.ExecuteReader()
            If r.Read Then
                jIElement = New JournalInfo
                jIElement.rowsCount = r.GetInt32(1)
                If jIElement.rowsCount = 0 Then

                Else
                    If Not r.IsDBNull(3) Then
                        minDate = r.GetDateTime(3)
                        maxDate = r.GetDateTime(2)
                        jIElement.dataPeriod = minDate.FormatDDMMYY & " - " & maxDate.FormatDDMMYY
                    End If
                    jI.Add(r.GetString(0), jIElement)
                End If
            End If
        End Using

        ' Same pattern as ENTRIES, over the SALES table.
        cmd.CommandText = " SELECT 'SALES' AS name, " & vbCrLf &
                          " 		COUNT(*) AS rowsCount, " & vbCrLf &
                          " 		MAX(fDATE) AS maxDate, " & vbCrLf &
                          " 		MIN(fDATE) AS minDate  " & vbCrLf &
                          " FROM SALES WITH(READUNCOMMITTED) "

        Using r As SqlDataReader = cmd.ExecuteReader()
            If r.Read Then
                jIElement = New JournalInfo
                jIElement.rowsCount = r.GetInt32(1)
                If jIElement.rowsCount = 0 Then

                Else
                    If Not r.IsDBNull(3) Then
                        minDate = r.GetDateTime(3)
                        maxDate = r.GetDateTime(2)
                        jIElement.dataPeriod = minDate.FormatDDMMYY & " - " & maxDate.FormatDDMMYY
                    End If
                    jI.Add(r.GetString(0), jIElement)
                End If
            End If
        End Using


        ' Both ACCREST queries select NULL dates, so their entries never get a dataPeriod.
        ' ACCREST1 counts rows with fPARTID = -1 and ACCREST2 counts every other non-NULL fPARTID,
        ' both only where fINITREM or fINITCURREM is non-zero. Rows with a NULL fPARTID match
        ' neither query.
        cmd.CommandText = " SELECT 'ACCREST1' AS name, " & vbCrLf &
                          " 		COUNT(*) AS rowsCount, " & vbCrLf &
                          " 		NULL AS maxDate, " & vbCrLf &
                          " 		NULL AS minDate  " & vbCrLf &
                          " FROM ACCREST WITH(READUNCOMMITTED) " & vbCrLf &
                          " WHERE fPARTID = -1 and (fINITREM <> 0  or fINITCURREM <> 0) "


        Using r As SqlDataReader = cmd.ExecuteReader()
            If r.Read Then
                jIElement = New JournalInfo
                jIElement.rowsCount = r.GetInt32(1)
                ' No date handling here, because the query always returns NULL for both dates.
                If jIElement.rowsCount = 0 Then

                Else

                    jI.Add(r.GetString(0), jIElement)
                End If
            End If
        End Using

        cmd.CommandText = " SELECT 'ACCREST2' AS name, " & vbCrLf &
                          " 		COUNT(*) AS rowsCount, " & vbCrLf &
                          " 		NULL AS maxDate, " & vbCrLf &
                          " 		NULL AS minDate  " & vbCrLf &
                          " FROM ACCREST WITH(READUNCOMMITTED) " & vbCrLf &
                          " WHERE fPARTID <> -1 and (fINITREM <> 0  or fINITCURREM <> 0) "

        ' Same handling as ACCREST1, for rows whose fPARTID is not -1.
        Using r As SqlDataReader = cmd.ExecuteReader()
            If r.Read Then
                jIElement = New JournalInfo
                jIElement.rowsCount = r.GetInt32(1)
                If jIElement.rowsCount = 0 Then

                Else

                    jI.Add(r.GetString(0), jIElement)
                End If
            End If
        End Using

        cmd.CommandText = " SELECT 'MTHI' AS name, " & vbCrLf &
                          " 		COUNT(*) AS rowsCount, " & vbCrLf &
                          " 		MAX(fDATE) AS maxDate, " & vbCrLf &
                          " 		MIN(fDATE) AS minDate  " & vbCrLf &
                          " FROM MTHI WITH(READUNCOMMITTED) "

        ' MTHI and QWHI are counted and dated the same way as ENTRIES.
        Using r As SqlDataReader = cmd.ExecuteReader()
            If r.Read Then
                jIElement = New JournalInfo
                jIElement.rowsCount = r.GetInt32(1)
                If jIElement.rowsCount = 0 Then

                Else
                    If Not r.IsDBNull(3) Then
                        minDate = r.GetDateTime(3)
                        maxDate = r.GetDateTime(2)
                        jIElement.dataPeriod = minDate.FormatDDMMYY & " - " & maxDate.FormatDDMMYY
                    End If
                    jI.Add(r.GetString(0), jIElement)
                End If
            End If
        End Using

        cmd.CommandText = " SELECT 'QWHI' AS name, " & vbCrLf &
                          " 		COUNT(*) AS rowsCount, " & vbCrLf &
                          " 		MAX(fDATE) AS maxDate, " & vbCrLf &
                          " 		MIN(fDATE) AS minDate  " & vbCrLf &
                          " FROM QWHI WITH(READUNCOMMITTED) "

        Using r As SqlDataReader = cmd.ExecuteReader()
            If r.Read Then
                jIElement = New JournalInfo
                jIElement.rowsCount = r.GetInt32(1)
                If jIElement.rowsCount = 0 Then

                Else
                    If Not r.IsDBNull(3) Then
                        minDate = r.GetDateTime(3)
                        maxDate = r.GetDateTime(2)
                        jIElement.dataPeriod = minDate.FormatDDMMYY & " - " & maxDate.FormatDDMMYY
                    End If
                    jI.Add(r.GetString(0), jIElement)
                End If
            End If
        End Using

        cmd.CommandText = " SELECT 'WENTRIES' AS name, " & vbCrLf &
                          " 		COUNT(*) AS rowsCount, " & vbCrLf &
                          " 		MAX(fDATE) AS maxDate, " & vbCrLf &
                          " 		MIN(fDATE) AS minDate  " & vbCrLf &
                          " FROM WENTRIES WITH(READUNCOMMITTED) "

        ' Same pattern, over WENTRIES.
        Using r As SqlDataReader = cmd.ExecuteReader()
            If r.Read Then
                jIElement = New JournalInfo
                jIElement.rowsCount = r.GetInt32(1)
                If jIElement.rowsCount = 0 Then

                Else
                    If Not r.IsDBNull(3) Then
                        minDate = r.GetDateTime(3)
                        maxDate = r.GetDateTime(2)
                        jIElement.dataPeriod = minDate.FormatDDMMYY & " - " & maxDate.FormatDDMMYY
                    End If
                    jI.Add(r.GetString(0), jIElement)
                End If
            End If
        End Using

        cmd.CommandText = " SELECT 'FAOPERATIONS' AS name, " & vbCrLf &
                          " 		COUNT(*) AS rowsCount, " & vbCrLf &
                          " 		MAX(fDATE) AS maxDate, " & vbCrLf &
                          " 		MIN(fDATE) AS minDate  " & vbCrLf &
                          " FROM FAOPERATIONS WITH(READUNCOMMITTED) "

        ' Counts every FAOPERATIONS row, whatever its document type or state, unlike the filtered
        ' fixed-asset joins in GetDocumentsInfo.
        Using r As SqlDataReader = cmd.ExecuteReader()
            If r.Read Then
                jIElement = New JournalInfo
                jIElement.rowsCount = r.GetInt32(1)
                If jIElement.rowsCount = 0 Then

                Else
                    If Not r.IsDBNull(3) Then
                        minDate = r.GetDateTime(3)
                        maxDate = r.GetDateTime(2)
                        jIElement.dataPeriod = minDate.FormatDDMMYY & " - " & maxDate.FormatDDMMYY
                    End If
                    jI.Add(r.GetString(0), jIElement)
                End If
            End If
        End Using

        cmd.CommandText = " SELECT 'IBTRANSACTIONS' AS name, " & vbCrLf &
                          " 		COUNT(*) AS rowsCount, " & vbCrLf &
                          " 		MAX(fDATE) AS maxDate, " & vbCrLf &
                          " 		MIN(fDATE) AS minDate  " & vbCrLf &
                          " FROM IBTRANSACTIONS WITH(READUNCOMMITTED) "

        ' Same pattern, over IBTRANSACTIONS.
        Using r As SqlDataReader = cmd.ExecuteReader()
            If r.Read Then
                jIElement = New JournalInfo
                jIElement.rowsCount = r.GetInt32(1)
                If jIElement.rowsCount = 0 Then

                Else
                    If Not r.IsDBNull(3) Then
                        minDate = r.GetDateTime(3)
                        maxDate = r.GetDateTime(2)
                        jIElement.dataPeriod = minDate.FormatDDMMYY & " - " & maxDate.FormatDDMMYY
                    End If
                    jI.Add(r.GetString(0), jIElement)
                End If
            End If
        End Using

        cmd.CommandText = " SELECT 'BANKTRANSACTIONS' AS name, " & vbCrLf &
                          " 		COUNT(*) AS rowsCount, " & vbCrLf &
                          " 		MAX(fDATE) AS maxDate, " & vbCrLf &
                          " 		MIN(fDATE) AS minDate  " & vbCrLf &
                          " FROM BANKTRANSACTIONS WITH(READUNCOMMITTED) "

        ' Same pattern, over BANKTRANSACTIONS.
        Using r As SqlDataReader = cmd.ExecuteReader()
            If r.Read Then
                jIElement = New JournalInfo
                jIElement.rowsCount = r.GetInt32(1)
                If jIElement.rowsCount = 0 Then

                Else
                    If Not r.IsDBNull(3) Then
                        minDate = r.GetDateTime(3)
                        maxDate = r.GetDateTime(2)
                        jIElement.dataPeriod = minDate.FormatDDMMYY & " - " & maxDate.FormatDDMMYY
                    End If
                    jI.Add(r.GetString(0), jIElement)
                End If
            End If
        End Using

        ' Counts the whole DOCUMENTS table across all types. Its date range spans every document.
        cmd.CommandText = " SELECT 'DOCUMENTS' AS name, " & vbCrLf &
                          " 		COUNT(*) AS rowsCount, " & vbCrLf &
                          " 		MAX(fDATE) AS maxDate, " & vbCrLf &
                          " 		MIN(fDATE) AS minDate  " & vbCrLf &
                          " FROM DOCUMENTS WITH(READUNCOMMITTED) "

        Using r As SqlDataReader = cmd.ExecuteReader()
            If r.Read Then
                jIElement = New JournalInfo
                jIElement.rowsCount = r.GetInt32(1)
                If jIElement.rowsCount = 0 Then

                Else
                    If Not r.IsDBNull(3) Then
                        minDate = r.GetDateTime(3)
                        maxDate = r.GetDateTime(2)
                        jIElement.dataPeriod = minDate.FormatDDMMYY & " - " & maxDate.FormatDDMMYY
                    End If
                    jI.Add(r.GetString(0), jIElement)
                End If
            End If
        End Using

        ' Holds only the journals with at least one row, each with a dataPeriod unless it is one
        ' of the ACCREST entries or all its dates are NULL.
        Return jI
    End Function

End Class

End Namespace
