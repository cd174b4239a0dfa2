' Reads material-movement data from SQL Server for the shared CommonServices class. It reloads
' saved expense draft rows as PartyRow lists and fetches aggregated turnover, sale, movement and
' cost figures from stored procedures. Each public function starts a local Decimal at zero and
' passes it ByRef to a private worker. The worker opens a command on myBOS.Connection, reads at
' most the first result row and overwrites the output only when a row comes back. A missing row
' therefore returns zero rather than an error, and every call depends on myBOS.Connection already
' being open.
Imports System.Data.SqlClient
Imports QuataVik.Accountant.BusinessObjects.Engines
Imports QuataVik.Accountant.BusinessObjects.Engines.MTEngine
Imports QuataVik.Core

Partial Public Class CommonServices
    Inherits CommonServicesBase
#Region "MT"

    ''' <summary>
    ''' Loads every draft row stored under one ISN from MTEXPDRAFTLIST and returns it as a PartyRow
    ''' list. The list comes back empty, not Nothing, when no rows match. The rows arrive in
    ''' whatever order SQL Server returns them, because the query has no ORDER BY, so callers must
    ''' not rely on fROWID ordering.
    ''' </summary>
    Public Function RestoreMTExpDraftList(ISN As Guid) As List(Of PartyRow)
        Dim part As PartyRow
        Dim resultList As New List(Of PartyRow)
        ' The command takes its connection from myBOS rather than opening one, so the connection
        ' must already be open when this runs. The Using block disposes only the command, not the
        ' shared connection.
        Using localCmd As New SqlCommand
            localCmd.Connection = myBOS.Connection
            localCmd.CommandText = " SELECT   fROWID, fPARTYBASE, fPARTYROW " &
                ", fQUANTITY, fSUMMA, fACC " &
                " FROM MTEXPDRAFTLIST WHERE fISN = @ISN "
            ' ISN is passed as a typed UniqueIdentifier parameter, so the GUID is never formatted
            ' into the SQL text.
            With localCmd.Parameters
                .Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
            End With
            ' The reader is disposed before the command, which closes it before the shared
            ' connection can be used for another command.
            Using dtReader As SqlDataReader = localCmd.ExecuteReader
                With dtReader
                    ' Ordinals are looked up once, before the loop, so each row is read by index
                    ' instead of by name. A renamed or missing column fails here with
                    ' IndexOutOfRangeException before any row is read.
                    Dim gridRow As Integer = .GetOrdinal("fROWID")
                    Dim base As Integer = .GetOrdinal("fPARTYBASE")
                    Dim row As Integer = .GetOrdinal("fPARTYROW")
                    Dim qty As Integer = .GetOrdinal("fQUANTITY")
                    Dim summa As Integer = .GetOrdinal("fSUMMA")
                    Dim synt As Integer = .GetOrdinal("fACC")
                    ' Each pass builds a fresh PartyRow, so rows already in the list are not
                    ' overwritten. The typed getters throw on a NULL column, so a single NULL
                    ' value in any of these six columns stops the whole load.
                    Do While .Read()
                        part = New PartyRow
                        part.GridRow = .GetInt32(gridRow)
                        part.Base = .GetGuid(base)
                        part.Row = .GetInt32(row)
                        part.ExpQty = .GetDecimal(qty)
                        part.ExpSumma = .GetDecimal(summa)
                        ' Unit cost is derived from the stored sum and quantity rather than read
                        ' from the table. For example, a sum of 100 over a quantity of 3 gives
                        ' 33.3333... before RoundAs(4) is applied. A zero fQUANTITY skips the
                        ' division and leaves Cost at its default, so the row is still returned.
                        If part.ExpQty <> 0 Then part.Cost = (part.ExpSumma / part.ExpQty).RoundAs(4)
                        ' SyntAcc is only filled here, from fACC. The QW variant below has no such
                        ' column and leaves SyntAcc at its default.
                        part.SyntAcc = .GetString(synt)
                        resultList.Add(part)
                    Loop
                End With
            End Using
        End Using
        ' The list holds one PartyRow per table row, with ExpQty and ExpSumma copied exactly and
        ' Cost rounded to four places.
        Return resultList
    End Function
    ''' <summary>
    ''' Works the same way as RestoreMTExpDraftList but reads QWEXPDRAFTLIST and selects no account
    ''' column. Callers get PartyRow objects whose SyntAcc is never set, so code that needs an
    ''' account must not rely on it from this path.
    ''' </summary>
    Public Function RestoreQWExpDraftList(ISN As Guid) As List(Of PartyRow)
        Dim part As PartyRow
        Dim resultList As New List(Of PartyRow)
        Using localCmd As New SqlCommand
            localCmd.Connection = myBOS.Connection
            ' The select list has five columns, and each one is looked up by ordinal below. Adding
            ' a column here has no effect unless a matching GetOrdinal and assignment are also
            ' added.
            localCmd.CommandText = " SELECT   fROWID, fPARTYBASE, fPARTYROW " &
                ", fQUANTITY, fSUMMA  " &
                " FROM QWEXPDRAFTLIST WHERE fISN = @ISN "
            With localCmd.Parameters
                .Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
            End With
            Using dtReader As SqlDataReader = localCmd.ExecuteReader
                With dtReader
                    Dim gridRow As Integer = .GetOrdinal("fROWID")
                    Dim base As Integer = .GetOrdinal("fPARTYBASE")
                    Dim row As Integer = .GetOrdinal("fPARTYROW")
                    Dim qty As Integer = .GetOrdinal("fQUANTITY")
                    Dim summa As Integer = .GetOrdinal("fSUMMA")
                    Do While .Read()
                        part = New PartyRow
                        part.GridRow = .GetInt32(gridRow)
                        part.Base = .GetGuid(base)
                        part.Row = .GetInt32(row)
                        part.ExpQty = .GetDecimal(qty)
                        part.ExpSumma = .GetDecimal(summa)
                        ' The guard is the same as the MT version. A sum of 50 over a quantity of
                        ' 4 gives a Cost of 12.5, and a zero quantity leaves Cost unset instead of
                        ' raising DivideByZeroException on the Decimal division.
                        If part.ExpQty <> 0 Then part.Cost = (part.ExpSumma / part.ExpQty).RoundAs(4)
                        resultList.Add(part)
                    Loop
                End With
            End Using
        End Using
        Return resultList
    End Function

    ''' <summary>
    ''' Returns only the money part of the turnover for one MTID, operation type and date range.
    ''' SummaType chooses between the SUMM and VATSUMM columns, and the result is 0 when the
    ''' procedure returns no row or when SummaType is neither of those two cases.
    ''' </summary>
    Public Function GetMTTurnOperSum(ByVal SummaType As QuataVik.Accountant.BusinessObjects.Common.CommonConst.SummaTypes, _
                                     ByVal MTID As Integer, _
                                     ByVal OpType As String, _
                                     ByVal StartDate As Date, _
                                     ByVal EndDate As Date) As Decimal
        Dim TurnOperSum As Decimal = 0
        ' The quantity output is omitted, so the QTY value the worker reads is written to a
        ' discarded temporary.
        GetMTTurnOperInner(SummaType, MTID, OpType, StartDate, EndDate, TurnOperSum)
        Return TurnOperSum
    End Function
    ''' <summary>
    ''' Returns the turnover quantity alone, from the same procedure as GetMTTurnOperSum, so
    ''' fetching both sum and quantity this way costs two round trips.
    ''' </summary>
    Public Function GetMTTurnOperQty(ByVal MTID As Integer, _
                                      ByVal OpType As String, _
                                      ByVal StartDate As Date, _
                                      ByVal EndDate As Date) As Decimal
        Dim TurnOperQty As Decimal = 0
        ' SummaType is passed as 0 and the sum argument is left out, so whichever Select Case
        ' branch 0 matches only writes to a discarded temporary. QTY is assigned outside the
        ' Select Case, so the quantity is read whatever SummaType is.
        GetMTTurnOperInner(0, MTID, OpType, StartDate, EndDate, , TurnOperQty)
        Return TurnOperQty
    End Function
    ''' <summary>
    ''' Works like GetMTTurnOperSum but restricted to one storage. A blank or Nothing Storage
    ''' returns 0 without contacting the database, because the worker exits early.
    ''' </summary>
    Public Function GetMTTurnOperSumByStorage(ByVal SummaType As QuataVik.Accountant.BusinessObjects.Common.CommonConst.SummaTypes, _
                                              ByVal MTID As Integer, _
                                              ByVal OpType As String, _
                                              ByVal StartDate As Date, _
                                              ByVal EndDate As Date, _
                                              ByVal Storage As String) As Decimal
        Dim TurnOperSum As Decimal = 0
        ' The worker takes Storage before the dates, while this function takes it last, so the
        ' arguments are reordered here. Both dates and Storage are plain values, so swapping them
        ' would fail to compile only for the Date positions.
        GetMTTurnOperByStorageInner(SummaType, MTID, OpType, Storage, StartDate, EndDate, TurnOperSum)
        Return TurnOperSum
    End Function

    ''' <summary>
    ''' Returns the quantity for one storage. The same early exit applies, so a blank Storage yields
    ''' 0 and not the all-storage figure.
    ''' </summary>
    Public Function GetMTTurnOperQtyByStorage(ByVal MTID As Integer, _
                                             ByVal OpType As String, _
                                             ByVal StartDate As Date, _
                                             ByVal EndDate As Date, _
                                             ByVal Storage As String) As Decimal
        Dim TurnOperQty As Decimal = 0
        ' As in GetMTTurnOperQty, SummaType 0 and the omitted sum slot mean only the QTY column
        ' affects the returned value.
        GetMTTurnOperByStorageInner(0, MTID, OpType, Storage, StartDate, EndDate, , TurnOperQty)
        Return TurnOperQty
    End Function
    ''' <summary>
    ''' Returns the quantity moved for one MTID between two storages in the date range. Unlike the
    ''' by-storage turnover functions, no blank check is made, so empty storage codes are sent to
    ''' the procedure as they are.
    ''' </summary>
    Public Function GetMTMoveQty(ByVal MTID As Integer, _
                               ByVal StorageIn As String, _
                               ByVal StorageOut As String, _
                               ByVal StartDate As Date, _
                               ByVal EndDate As Date) As Decimal
        Dim MoveQty As Decimal = 0
        ' SummaType 0 with an omitted MoveSum slot leaves MoveQty as the only output that reaches
        ' the caller.
        GetMTMoveInner(0, MTID, StorageIn, StorageOut, StartDate, EndDate, , MoveQty)
        Return MoveQty
    End Function
    ''' <summary>
    ''' Shared worker for the two by-storage turnover functions. Because both outputs are Optional
    ''' ByRef, each caller supplies only the one it wants and the other is written to a temporary.
    ''' </summary>
    Private Sub GetMTTurnOperByStorageInner(ByVal SummaType As QuataVik.Accountant.BusinessObjects.Common.CommonConst.SummaTypes, _
                                                  ByVal MTID As Integer, _
                                                  ByVal OpType As String, _
                                                  ByVal Storage As String, _
                                                  ByVal StartDate As Date, _
                                                  ByVal EndDate As Date, _
                                                  Optional ByRef TurnOperSum As Decimal = 0, _
                                                  Optional ByRef TurnOperQty As Decimal = 0)
        ' Blank or whitespace-only storage codes end the call before any command is built. The
        ' outputs keep the values the caller passed in, which are 0 for both public wrappers.
        If String.IsNullOrWhiteSpace(Storage) Then
            Exit Sub
        End If

        Using localCmd As New System.Data.SqlClient.SqlCommand
            With localCmd
                .Connection = myBOS.Connection
                ' The report timeout from myBOS applies to these aggregate procedures. The two
                ' draft-list queries above keep the SqlCommand default instead.
                .CommandTimeout = myBOS.ReportQueryTimeout
                .CommandType = CommandType.StoredProcedure
                .CommandText = "asp_getMTTurnOperByStorage"
                With .Parameters
                    .Add("@MTID", SqlDbType.Int).Value = MTID
                    ' OpType is sent as a single Char, so callers should pass a one-character
                    ' code. A longer string is cut to the declared size by the parameter.
                    .Add("@OpType", SqlDbType.Char, 1).Value = OpType
                    ' Storage codes are bound as NChar of length 3. SQL Server pads shorter codes
                    ' with spaces, and longer input is truncated to three characters before it
                    ' reaches the procedure.
                    .Add("@Storage", SqlDbType.NChar, 3).Value = Storage
                    ' SmallDateTime holds dates only from 1900-01-01 to 2079-06-06, to the minute.
                    ' Dates outside that range make the command fail, and seconds are rounded when
                    ' the value is converted.
                    .Add("@StartDate", SqlDbType.SmallDateTime).Value = StartDate
                    .Add("@EndDate", SqlDbType.SmallDateTime).Value = EndDate
                End With
                ' Only the first row is read. Any further rows or result sets from the procedure
                ' are ignored when the reader is disposed.
                Using localReader = .ExecuteReader
                    With localReader
                        ' With no row, neither output is touched, which is why the wrappers see
                        ' their zero initial values.
                        If .Read Then
                            ' SummaType decides which money column fills the sum: NCCSumm reads
                            ' SUMM and NCCVATSumm reads VATSUMM. Any other value leaves the sum
                            ' unchanged.
                            Select Case SummaType
                                Case common.CommonConst.SummaTypes.NCCSumm
                                    TurnOperSum = .GetDecimal(.GetOrdinal("SUMM"))
                                Case common.CommonConst.SummaTypes.NCCVATSumm
                                    TurnOperSum = .GetDecimal(.GetOrdinal("VATSUMM"))
                            End Select
                            ' Quantity is read for every SummaType, and GetDecimal throws if QTY
                            ' is NULL in the returned row.
                            TurnOperQty = .GetDecimal(.GetOrdinal("QTY"))
                        End If
                    End With
                End Using
            End With
        End Using

    End Sub
    ''' <summary>
    ''' Same flow as the by-storage worker but calls asp_getMTTurnOper with no storage filter and no
    ''' early exit. It therefore always runs the procedure, even for arguments the procedure may
    ''' reject.
    ''' </summary>
    Private Sub GetMTTurnOperInner(ByVal SummaType As QuataVik.Accountant.BusinessObjects.Common.CommonConst.SummaTypes, _
                                                  ByVal MTID As Integer, _
                                                  ByVal OpType As String, _
                                                  ByVal StartDate As Date, _
                                                  ByVal EndDate As Date, _
                                                  Optional ByRef TurnOperSum As Decimal = 0, _
                                                  Optional ByRef TurnOperQty As Decimal = 0)
        ' A new command is created on each call and nothing is cached, so repeated calls for
        ' different periods each cost one round trip.
        Using localCmd As New System.Data.SqlClient.SqlCommand
            With localCmd
                .Connection = myBOS.Connection
                .CommandTimeout = myBOS.ReportQueryTimeout
                .CommandType = CommandType.StoredProcedure
                .CommandText = "asp_getMTTurnOper"
                With .Parameters
                    .Add("@MTID", SqlDbType.Int).Value = MTID
                    .Add("@OpType", SqlDbType.Char, 1).Value = OpType
                    .Add("@StartDate", SqlDbType.SmallDateTime).Value = StartDate
                    .Add("@EndDate", SqlDbType.SmallDateTime).Value = EndDate
                End With
                Using localReader = .ExecuteReader
                    With localReader
                        ' Zero rows leave both outputs untouched, so the callers' initial 0
                        ' becomes the result.
                        If .Read Then
                            Select Case SummaType
                                Case common.CommonConst.SummaTypes.NCCSumm
                                    TurnOperSum = .GetDecimal(.GetOrdinal("SUMM"))
                                Case common.CommonConst.SummaTypes.NCCVATSumm
                                    TurnOperSum = .GetDecimal(.GetOrdinal("VATSUMM"))
                            End Select
                            ' QTY is taken whether or not SummaType matched a case, so a
                            ' quantity-only call works with any SummaType value.
                            TurnOperQty = .GetDecimal(.GetOrdinal("QTY"))
                        End If
                    End With
                End Using
            End With
        End Using
    End Sub


    ''' <summary>
    ''' Returns the money value of a movement between StorageIn and StorageOut. SummaType picks SUMM
    ''' or VATSUMM, and the quantity read alongside is discarded.
    ''' </summary>
    Public Function GetMTMoveSum(ByVal SummaType As QuataVik.Accountant.BusinessObjects.Common.CommonConst.SummaTypes, _
                                 ByVal MTID As Integer, _
                                 ByVal StorageIn As String, _
                                 ByVal StorageOut As String, _
                                 ByVal StartDate As Date, _
                                 ByVal EndDate As Date) As Decimal
        Dim MoveSum As Decimal = 0
        ' MoveQty is omitted here, so only MoveSum flows back.
        GetMTMoveInner(SummaType, MTID, StorageIn, StorageOut, StartDate, EndDate, MoveSum)
        Return MoveSum
    End Function
    ''' <summary>
    ''' One call to asp_getMTTurnSale fills both the sum and the quantity. bGetQty then picks which
    ''' one to return, so SummaType still governs the sum even when only the quantity is wanted.
    ''' </summary>
    Public Function GetMTTurnSaleSum(ByVal bGetQty As Boolean, ByVal SummaType As QuataVik.Accountant.BusinessObjects.Common.CommonConst.SummaTypes, _
                                     ByVal MTID As Integer, _
                                     ByVal StartDate As Date, _
                                     ByVal EndDate As Date) As Decimal
        Dim MTTurnSaleSum As Decimal = 0
        Dim MTTurnSaleQty As Decimal = 0
        ' Both locals are passed ByRef and start at 0, so a missing result row returns 0 for
        ' either choice of bGetQty.
        GetMTTurnSaleInner(SummaType, MTID, StartDate, EndDate, MTTurnSaleSum, MTTurnSaleQty)
        ' For example, a row with SUMM 500 and QTY 20 returns 20 when bGetQty is True and 500 when
        ' it is False with SummaType NCCSumm.
        If bGetQty Then
            Return MTTurnSaleQty
        Else
            Return MTTurnSaleSum
        End If
    End Function

    ''' <summary>
    ''' Sale turnover limited to one storage. No blank-storage guard exists on this path, unlike the
    ''' turnover-by-storage worker.
    ''' </summary>
    Public Function GetMTTurnSaleSumByStorage(ByVal bGetQty As Boolean, ByVal SummaType As QuataVik.Accountant.BusinessObjects.Common.CommonConst.SummaTypes, _
                                                                  ByVal MTID As Integer, _
                                                                  ByVal StartDate As Date, _
                                                                  ByVal EndDate As Date, _
                                                                  ByVal Storage As String) As Decimal
        Dim MTTurnSaleSumByStorage As Decimal = 0
        Dim MTTurnSaleQtyByStorage As Decimal = 0
        ' The worker takes Storage after the dates, matching this function's own order.
        GetMTTurnSaleByStorageInner(SummaType, MTID, StartDate, EndDate, Storage, MTTurnSaleSumByStorage, MTTurnSaleQtyByStorage)
        If bGetQty Then
            Return MTTurnSaleQtyByStorage
        Else
            Return MTTurnSaleSumByStorage
        End If
    End Function
    ''' <summary>
    ''' Sale turnover for one partner id. The two outputs are filled together and bGetQty selects
    ''' between them.
    ''' </summary>
    Public Function GetMTTurnSaleSumByPartner(ByVal bGetQty As Boolean, ByVal SummaType As QuataVik.Accountant.BusinessObjects.Common.CommonConst.SummaTypes, _
                                                                 ByVal MTID As Integer, _
                                                                 ByVal StartDate As Date, _
                                                                 ByVal EndDate As Date, _
                                                                 ByVal PartID As Integer) As Decimal
        Dim MTTurnSaleSumByPartner As Decimal = 0
        Dim MTTurnSaleQtyByPartner As Decimal = 0
        ' PartID is passed as an Int, and a partner with no sales simply yields no row and
        ' therefore 0.
        GetMTTurnSaleByPartnerInner(SummaType, MTID, StartDate, EndDate, PartID, MTTurnSaleSumByPartner, MTTurnSaleQtyByPartner)
        If bGetQty Then
            Return MTTurnSaleQtyByPartner
        Else
            Return MTTurnSaleSumByPartner
        End If
    End Function
    ''' <summary>
    ''' Returns the cost of sales for one partner. There is no quantity output and no bGetQty
    ''' switch, since the worker reads only cost columns.
    ''' </summary>
    Public Function GetMTCostSaleSumByPartner(ByVal SummaType As QuataVik.Accountant.BusinessObjects.Common.CommonConst.SummaTypes, _
                                                             ByVal MTID As Integer, _
                                                             ByVal StartDate As Date, _
                                                             ByVal EndDate As Date, _
                                                             ByVal PartID As Integer) As Decimal
        Dim MTCostSaleSumByPartner As Decimal = 0
        ' The worker fills only the cost sum, and a missing row leaves it at 0.
        GetMTCostSaleSumByPartnerInner(SummaType, MTID, StartDate, EndDate, PartID, MTCostSaleSumByPartner)

        Return MTCostSaleSumByPartner
    End Function
    ''' <summary>
    ''' Sale turnover filtered by both storage and partner. Storage follows the same NChar(3) rule
    ''' as the other storage parameters, and bGetQty chooses the returned figure.
    ''' </summary>
    Public Function GetMTTurnSaleSumByStoragePartner(ByVal bGetQty As Boolean, ByVal SummaType As QuataVik.Accountant.BusinessObjects.Common.CommonConst.SummaTypes, _
                                                     ByVal MTID As Integer, _
                                                     ByVal StartDate As Date, _
                                                     ByVal EndDate As Date, _
                                                     ByVal Storage As String, _
                                                     ByVal PartID As Integer) As Decimal
        Dim MTTurnSaleSumByPartner As Decimal = 0
        Dim MTTurnSaleQtyByPartner As Decimal = 0
        ' Argument order here matches the worker: dates, then Storage, then PartID.
        GetMTTurnSaleByStoragePartnerInner(SummaType, MTID, StartDate, EndDate, Storage, PartID, MTTurnSaleSumByPartner, MTTurnSaleQtyByPartner)
        If bGetQty Then
            Return MTTurnSaleQtyByPartner
        Else
            Return MTTurnSaleSumByPartner
        End If
    End Function
    ''' <summary>
    ''' Cost of sales for one storage and partner pair. The worker it calls is not part of this
    ''' class region, so its column handling cannot be compared with the partner-only cost worker.
    ''' </summary>
    Public Function GetMTCostSaleSumByStoragePartner(ByVal SummaType As QuataVik.Accountant.BusinessObjects.Common.CommonConst.SummaTypes, _
                                                     ByVal MTID As Integer, _
                                                     ByVal StartDate As Date, _
                                                     ByVal EndDate As Date, _
                                                     ByVal Storage As String, _
                                                     ByVal PartID As Integer) As Decimal
        Dim MTCostSaleSumByPartner As Decimal = 0
        ' The result stays 0 unless the worker assigns the ByRef variable.
        GetMTCostSaleSumByStoragePartnerInner(SummaType, MTID, StartDate, EndDate, Storage, PartID, MTCostSaleSumByPartner)

        Return MTCostSaleSumByPartner
    End Function

    ''' <summary>
    ''' Worker for movement figures, calling asp_getMTMoveTurn with separate incoming and outgoing
    ''' storage codes. It follows the same single-row, conditional-assignment pattern as the
    ''' turnover workers.
    ''' </summary>
    Private Sub GetMTMoveInner(ByVal SummaType As QuataVik.Accountant.BusinessObjects.Common.CommonConst.SummaTypes, _
                               ByVal MTID As Integer, _
                               ByVal StorageIn As String, _
                               ByVal StorageOut As String, _
                               ByVal StartDate As Date, _
                               ByVal EndDate As Date, _
                               Optional ByRef MoveSum As Decimal = 0, _
                               Optional ByRef MoveQty As Decimal = 0)
        ' The command is built and disposed per call, while the shared connection stays open for
        ' the caller.
        Using localCmd As New System.Data.SqlClient.SqlCommand
            With localCmd
                .Connection = myBOS.Connection
                .CommandTimeout = myBOS.ReportQueryTimeout
                .CommandType = CommandType.StoredProcedure
                .CommandText = "asp_getMTMoveTurn"
                With .Parameters
                    .Add("@MTID", SqlDbType.Int).Value = MTID
                    ' Both storage codes are bound as NChar(3), so padding and truncation apply to
                    ' each one independently.
                    .Add("@StorageIn", SqlDbType.NChar, 3).Value = StorageIn
                    .Add("@StorageOut", SqlDbType.NChar, 3).Value = StorageOut
                    .Add("@StartDate", SqlDbType.SmallDateTime).Value = StartDate
                    .Add("@EndDate", SqlDbType.SmallDateTime).Value = EndDate
                End With
                Using localReader = .ExecuteReader
                    With localReader
                        ' An empty result leaves MoveSum and MoveQty as the caller passed them.
                        If .Read Then
                            Select Case SummaType
                                Case common.CommonConst.SummaTypes.NCCSumm
                                    MoveSum = .GetDecimal(.GetOrdinal("SUMM"))
                                Case common.CommonConst.SummaTypes.NCCVATSumm
                                    MoveSum = .GetDecimal(.GetOrdinal("VATSUMM"))
                            End Select
                            MoveQty = .GetDecimal(.GetOrdinal("QTY"))
                        End If
                    End With
                End Using
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Worker for total sale turnover with no storage or partner filter. Both outputs are optional,
    ''' so callers may take the sum, the quantity or both from a single execution.
    ''' </summary>
    Private Sub GetMTTurnSaleInner(ByVal SummaType As QuataVik.Accountant.BusinessObjects.Common.CommonConst.SummaTypes, _
                                   ByVal MTID As Integer, _
                                   ByVal StartDate As Date, _
                                   ByVal EndDate As Date, _
                                   Optional ByRef MTTurnSaleSum As Decimal = 0, _
                                   Optional ByRef MTTurnSaleQty As Decimal = 0)

        Using localCmd As New System.Data.SqlClient.SqlCommand
            With localCmd
                .Connection = myBOS.Connection
                .CommandTimeout = myBOS.ReportQueryTimeout
                .CommandType = CommandType.StoredProcedure
                ' Only MTID and the date range are sent to the procedure, so the figure covers
                ' every storage and partner.
                .CommandText = "asp_getMTTurnSale"
                With .Parameters
                    .Add("@MTID", SqlDbType.Int).Value = MTID
                    .Add("@StartDate", SqlDbType.SmallDateTime).Value = StartDate
                    .Add("@EndDate", SqlDbType.SmallDateTime).Value = EndDate
                End With
                Using localReader = .ExecuteReader
                    With localReader
                        If .Read Then
                            Select Case SummaType
                                Case common.CommonConst.SummaTypes.NCCSumm
                                    MTTurnSaleSum = .GetDecimal(.GetOrdinal("SUMM"))
                                Case common.CommonConst.SummaTypes.NCCVATSumm
                                    MTTurnSaleSum = .GetDecimal(.GetOrdinal("VATSUMM"))
                            End Select
                            MTTurnSaleQty = .GetDecimal(.GetOrdinal("QTY"))
                        End If
                    End With
                End Using
            End With
        End Using
    End Sub
    Private Sub GetMTTurnSaleByStorageInner(ByVal SummaType As QuataVik.Accountant.BusinessObjects.Common.CommonConst.SummaTypes, _
                                                                      ByVal MTID As Integer, _
                                                                      ByVal StartDate As Date, _
                                                                      ByVal EndDate As Date, _
                                                                      ByVal Storage As String, _
                                                                      Optional ByRef MTTurnSaleSumByStorage As Decimal = 0, _
                                                                      Optional ByRef MTTurnSaleQtyByStorage As Decimal = 0)

        Using localCmd As New System.Data.SqlClient.SqlCommand
            With localCmd
                .Connection = myBOS.Connection
                .CommandTimeout = myBOS.ReportQueryTimeout
                .CommandType = CommandType.StoredProcedure
                .CommandText = "asp_getMTTurnSaleByStorage"
                With .Parameters
                    .Add("@MTID", SqlDbType.Int).Value = MTID
                    .Add("@StartDate", SqlDbType.SmallDateTime).Value = StartDate
                    .Add("@EndDate", SqlDbType.SmallDateTime).Value = EndDate
                    ' Storage is added after the dates, which does not matter for binding because
                    ' SqlClient matches stored procedure parameters by name.
                    .Add("@Storage", SqlDbType.NChar, 3).Value = Storage
                End With
                Using localReader = .ExecuteReader
                    With localReader
                        If .Read Then
                            Select Case SummaType
                                Case common.CommonConst.SummaTypes.NCCSumm
                                    MTTurnSaleSumByStorage = .GetDecimal(.GetOrdinal("SUMM"))
                                Case common.CommonConst.SummaTypes.NCCVATSumm
                                    MTTurnSaleSumByStorage = .GetDecimal(.GetOrdinal("VATSUMM"))
                            End Select
                            MTTurnSaleQtyByStorage = .GetDecimal(.GetOrdinal("QTY"))
                        End If
                    End With
                End Using
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Sale turnover worker restricted to one partner. It returns SUMM or VATSUMM plus QTY from the
    ''' first row only.
    ''' </summary>
    Private Sub GetMTTurnSaleByPartnerInner(ByVal SummaType As QuataVik.Accountant.BusinessObjects.Common.CommonConst.SummaTypes, _
                                                                    ByVal MTID As Integer, _
                                                                    ByVal StartDate As Date, _
                                                                    ByVal EndDate As Date, _
                                                                    ByVal PartID As Integer, _
                                                                    Optional ByRef MTTurnSaleSumByPartner As Decimal = 0, _
                                                                    Optional ByRef MTTurnSaleQtyByPartner As Decimal = 0)

        Using localCmd As New System.Data.SqlClient.SqlCommand
            With localCmd
                .Connection = myBOS.Connection
                .CommandTimeout = myBOS.ReportQueryTimeout
                .CommandType = CommandType.StoredProcedure
                .CommandText = "asp_getMTTurnSaleByPartner"
                With .Parameters
                    .Add("@MTID", SqlDbType.Int).Value = MTID
                    .Add("@StartDate", SqlDbType.SmallDateTime).Value = StartDate
                    .Add("@EndDate", SqlDbType.SmallDateTime).Value = EndDate
                    ' PartID is sent unchecked, so zero or negative ids reach the procedure as
                    ' they are.
                    .Add("@PartID", SqlDbType.Int).Value = PartID
                End With
                Using localReader = .ExecuteReader
                    With localReader
                        If .Read Then
                            Select Case SummaType
                                Case common.CommonConst.SummaTypes.NCCSumm
                                    MTTurnSaleSumByPartner = .GetDecimal(.GetOrdinal("SUMM"))
                                Case common.CommonConst.SummaTypes.NCCVATSumm
                                    MTTurnSaleSumByPartner = .GetDecimal(.GetOrdinal("VATSUMM"))
                            End Select
                            MTTurnSaleQtyByPartner = .GetDecimal(.GetOrdinal("QTY"))
                        End If
                    End With
                End Using
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Reads cost-of-sales totals for one partner. It differs from the turnover workers in the
    ''' columns it uses and in how the VAT case is built.
    ''' </summary>
    Private Sub GetMTCostSaleSumByPartnerInner(ByVal SummaType As QuataVik.Accountant.BusinessObjects.Common.CommonConst.SummaTypes, _
                                                                    ByVal MTID As Integer, _
                                                                    ByVal StartDate As Date, _
                                                                    ByVal EndDate As Date, _
                                                                    ByVal PartID As Integer, _
                                                                    Optional ByRef MTCostSaleSumByPartner As Decimal = 0)

        Using localCmd As New System.Data.SqlClient.SqlCommand
            With localCmd
                .Connection = myBOS.Connection
                .CommandTimeout = myBOS.ReportQueryTimeout
                .CommandType = CommandType.StoredProcedure
                ' The result columns are COSTSUMM and COSTVATSUMM rather than SUMM and VATSUMM, so
                ' this reader cannot be swapped for a turnover procedure.
                .CommandText = "asp_getMTCostSaleSumByPartner"
                With .Parameters
                    .Add("@MTID", SqlDbType.Int).Value = MTID
                    .Add("@StartDate", SqlDbType.SmallDateTime).Value = StartDate
                    .Add("@EndDate", SqlDbType.SmallDateTime).Value = EndDate
                    .Add("@PartID", SqlDbType.Int).Value = PartID
                End With
                Using localReader = .ExecuteReader
                    With localReader
                        If .Read Then
                            ' NCCSumm returns the net cost alone. NCCVATSumm returns net cost plus
                            ' VAT, so the two modes do not give the same figure.
                            Select Case SummaType
                                Case common.CommonConst.SummaTypes.NCCSumm
                                    MTCostSaleSumByPartner = .GetDecimal(.GetOrdinal("COSTSUMM"))
                                Case common.CommonConst.SummaTypes.NCCVATSumm
                                    ' The VAT case adds the two columns instead of reading one.
                                    ' With COSTSUMM 1000 and COSTVATSUMM 200 it returns 1200, and
                                    ' a NULL in either column makes GetDecimal throw.
                                    MTCostSaleSumByPartner = .GetDecimal(.GetOrdinal("COSTVATSUMM")) + .GetDecimal(.GetOrdinal("COSTSUMM"))
                            End Select
                        End If
                    End With
                End Using
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Sale turnover worker filtered by both storage and partner. It sends both filters to
    ''' asp_getMTTurnSaleByStoragePartner and reads SUMM or VATSUMM and QTY.
    ''' </summary>
    Private Sub GetMTTurnSaleByStoragePartnerInner(ByVal SummaType As QuataVik.Accountant.BusinessObjects.Common.CommonConst.SummaTypes, _
                                                   ByVal MTID As Integer, _
                                                   ByVal StartDate As Date, _
                                                   ByVal EndDate As Date, _
                                                   ByVal Storage As String, _
                                                   ByVal PartID As Integer, _
                                                   Optional ByRef MTTurnSaleSumByPartner As Decimal = 0, _
                                                   Optional ByRef MTTurnSaleQtyByPartner As Decimal = 0)
        Using localCmd As New System.Data.SqlClient.SqlCommand
            With localCmd
                .Connection = myBOS.Connection
                .CommandTimeout = myBOS.ReportQueryTimeout
                .CommandType = CommandType.StoredProcedure
                ' No early exit guards Storage here, so a blank code is sent as padded spaces and
                ' the procedure decides the result.
                .CommandText = "asp_getMTTurnSaleByStoragePartner"
                With .Parameters
                    .Add("@MTID", SqlDbType.Int).Value = MTID
                    .Add("@StartDate", SqlDbType.SmallDateTime).Value = StartDate
                    .Add("@EndDate", SqlDbType.SmallDateTime).Value = EndDate
                    .Add("@Storage", SqlDbType.NChar, 3).Value = Storage
                    .Add("@PartID", SqlDbType.Int).Value = PartID
                End With
                Using localReader = .ExecuteReader
                    With localReader
                        ' As with the other workers, only the first row counts, and no row leaves
                        ' both outputs at the caller's zeros.
                        If .Read Then
                            Select Case SummaType
                                Case common.CommonConst.SummaTypes.NCCSumm
                                    MTTurnSaleSumByPartner = .GetDecimal(.GetOrdinal("SUMM"))
                                Case common.CommonConst.SummaTypes.NCCVATSumm
                                    MTTurnSaleSumByPartner = .GetDecimal(.GetOrdinal("VATSUMM"))
                            End Select
                            MTTurnSaleQtyByPartner = .GetDecimal(.GetOrdinal("QTY"))
                        End If
                    End With
                End Using
            End With
        End Using
    End Sub


#End Region

End Class
