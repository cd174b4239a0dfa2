' Builds a materials turnover report with one row per material, storage, account and, optionally,
' party. Closing balances come from an availability query at DateEnd, and period movements from a
' separate turnover query between DateBegin and DateEnd. Opening balances are then derived by
' backing the movements out of the closing balances. The override hooks depend on each other's
' state: MakeSQLCommand refreshes the lookup dictionaries, BeforeFillRows caches column ordinals
' and creates the row dictionary, ProcessDataReaderRow fills that dictionary under a composite
' key, and AfterFillRows merges in turnovers and emits rows. They must therefore run in that
' order.
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core
Imports QuataVik.Core.MetaData

Namespace Reports

    ''' <summary>
    ''' Report provider whose nested DataRow type holds both the output rows and the turnover rows
    ''' returned by CreateRSForMTTurnOvers.
    ''' </summary>
    Public Class MTTurnOversDataProvider
        Inherits DataProviderBase(Of DataRow, BusinessObjectsServer)

        ''' <summary>
        ''' Used only by the turnover query, so the opening balance it yields is derived from the
        ''' DateEnd balance rather than read directly.
        ''' </summary>
        <DataProviderParameter("DateBegin")>
        Public Property DateBegin As Date
        ''' <summary>
        ''' Balance date for the availability query and the upper bound of the turnover period.
        ''' </summary>
        <DataProviderParameter("DateEnd")>
        Public Property DateEnd As Date

        ''' <summary>
        ''' Storage, MaterialGroup, MTID and AccountCode are passed unchanged as filters to both
        ''' queries, so both result sets cover the same scope.
        ''' </summary>
        <DataProviderParameter("Storage")>
        Public Property Storage As String = ""

        <DataProviderParameter("MaterialGroup")>
        Public Property MaterialGroup As String = ""

        <DataProviderParameter("MTID")>
        Public Property MTID As Integer

        <DataProviderParameter("AccountCode")>
        Public Property AccountCode As String = ""

        ''' <summary>
        ''' Changes the queries' grouping, makes BeforeFillRows and ProcessDataReaderRow read the
        ''' party columns, and enables the Cost calculation in AfterFillRows.
        ''' </summary>
        <DataProviderParameter("ShowByDifferentParties")>
        Public Property ShowByDifferentParties As Boolean

        <DataProviderParameter("ShowByOperations")>
        Public Property ShowByOperations As Boolean

        ''' <summary>
        ''' Passed to the turnover query and also gates accumulation of SaleSum and SaleSumVAT for
        ''' operations R and T.
        ''' </summary>
        <DataProviderParameter("ShowSaleSum")>
        Public Property ShowSaleSum As Boolean

        ''' <summary>
        ''' Gates reading COSTVATSUMM and deriving StartRemSumVAT. Turnover VAT sums are accumulated
        ''' whether or not this is set.
        ''' </summary>
        <DataProviderParameter("ShowVATSumma")>
        Public Property ShowVATSumma As Boolean

        ''' <summary>
        ''' With "2", ProcessDataReaderRow fills MTCodeCaption as "code - caption". Any other value
        ''' leaves it empty.
        ''' </summary>
        <DataProviderParameter("MTCodeCaptionOption")>
        Public Property MTCodeCaptionOption As String = "1"

        ''' <summary>
        ''' "1" skips loading group captions. "2" puts the caption in GroupCaption. Any other value
        ''' rewrites Group itself as "code - caption".
        ''' </summary>
        <DataProviderParameter("MTGroupCodeCaptionOption")>
        Public Property MTGroupCodeCaptionOption As String = "1"

        ''' <summary>
        ''' "1" skips loading storage captions. Any other value fills StorageCaption, and "3" also
        ''' builds StorageAndCaption.
        ''' </summary>
        <DataProviderParameter("StorageCodeCaptionOption")>
        Public Property StorageCodeCaptionOption As String = "1"

        ''' <summary>
        ''' Party key passed to the availability query only when the provider was constructed with
        ''' OnlyForTAccount.
        ''' </summary>
        Public Property PartyBase As Guid

        Public Property PartyRow As Integer

        ''' <summary>
        ''' Column ordinals cached once per run by BeforeFillRows. The VAT and party ordinals are
        ''' assigned only when their flags are set; otherwise they stay 0 and must not be used.
        ''' </summary>
        Private fMTIDOrdinal, fMTCodeOrdinal, fCaptionOrdinal, fUnitOrdinal, fStorageOrdinal, fGroupOrdinal, fAccOrdinal As Integer,
            fExpMethodOrdinal, fQtyOrdinal, fCostSummOrdinal, fCostVATSummOrdinal As Integer,
            fIncomeDateOrdinal, fPartyPartIdOrdinal, fPartyPartCodeOrdinal, fPartyPartCaptionOrdinal, fPartyPartTaxCodeOrdinal,
            fDocNumOrdinal, fDocTypeOrdinal, fPartyBaseOrdinal, fPartyRowOrdinal, fPartyCostOrdinal, fPartyCostVATOrdinal As Integer
        Private fMTBodyOrdinal As Integer
        ''' <summary>
        ''' Selects the T-account overload of the availability query in MakeSQLCommand.
        ''' </summary>
        Private bOnlyForTAccount As Boolean

        ''' <summary>
        ''' OnlyForTAccount fixes the query variant for the provider's lifetime. The lookup
        ''' dictionaries start empty and are refilled on each MakeSQLCommand.
        ''' </summary>
        Public Sub New(BOS As BusinessObjectsServer, Optional OnlyForTAccount As Boolean = False)
            MyBase.New(BOS)
            LockMode = LockReplacmentMode.ReadUnCommitted
            bOnlyForTAccount = OnlyForTAccount
            QntUnits = New Dictionary(Of String, String)
            MTGroups = New Dictionary(Of String, String)
            Storages = New Dictionary(Of String, String)
            ' The schema gains the XML columns of the "Product" extension definition under "Body".
            ' Each DataRow is created with this schema, and ProcessDataReaderRow fills Body from
            ' EXTBODY.
            Schema = New ExtendableRowSchema(GetType(DataRow))
            Schema.AddXMLColumns(BOS.MetaDataInfo.GetDocumentExtensionDefinition("Product"), "Body")
        End Sub

        ''' <summary>
        ''' Code-to-brief and code-to-caption lookups, consulted per reader row in
        ''' ProcessDataReaderRow.
        ''' </summary>
        Private QntUnits As Dictionary(Of String, String)
        Private MTGroups As Dictionary(Of String, String)
        Private Storages As Dictionary(Of String, String)

        Protected Overrides Function MakeSQLCommand() As SqlClient.SqlCommand
            ' Ensures the materials cache is current before ProcessDataReaderRow looks materials
            ' up by ID.
            BOS.Cache.Materials.ReloadIfNecessary()
            QntUnits.Clear()
            ' The unit lookup is always refreshed, because UnitBrief is filled regardless of any
            ' option.
            QntUnits = BOS.Cache.QntUnits.GetCodeBriefDictionary
            If MTGroupCodeCaptionOption <> "1" Then
                ' Groups are loaded only when a caption option needs them. Dictionary.Add throws
                ' if the list contains the same code twice.
                MTGroups.Clear : For Each Row As MTGroupRow In BOS.Cache.MTGroup.GetList("", True) : MTGroups.Add(Row.Code, Row.Caption) : Next
            End If
            ' Same pattern for storages: loaded only when StorageCodeCaptionOption needs captions,
            ' and a repeated code makes Add throw.
            If StorageCodeCaptionOption <> "1" Then
                Storages.Clear()
                For Each Row As StoragesRow In BOS.Cache.Storages.GetList()
                    Storages.Add(Row.Code, Row.Caption)
                Next
            End If
            ' The T-account variant passes fixed arguments plus PartyBase and PartyRow. The normal
            ' variant passes ShowByDifferentParties instead.
            If bOnlyForTAccount Then
                Return BOS.CS.CreateRSForMTAvailability(DateEnd, Storage, MaterialGroup, MTID, AccountCode, True, True, "", True, True, PartyBase, PartyRow)
            Else
                Return BOS.CS.CreateRSForMTAvailability(DateEnd, Storage, MaterialGroup, MTID, AccountCode, True, ShowByDifferentParties)
            End If
        End Function

        ''' <summary>
        ''' Resolves each column once so per-row reads use ordinals. GetOrdinal throws if a required
        ''' column is absent.
        ''' </summary>
        Protected Overrides Sub BeforeFillRows(Reader As SqlClient.SqlDataReader)
            With Reader
                fMTIDOrdinal = .GetOrdinal("fMTID")
                fMTCodeOrdinal = .GetOrdinal("fMTCODE")
                fCaptionOrdinal = .GetOrdinal("fCAPTION")
                fUnitOrdinal = .GetOrdinal("fUNIT")
                fStorageOrdinal = .GetOrdinal("fSTORAGE")
                fGroupOrdinal = .GetOrdinal("fGROUP")
                fAccOrdinal = .GetOrdinal("fACC")
                fExpMethodOrdinal = .GetOrdinal("fEXPMETHOD")
                fQtyOrdinal = .GetOrdinal("QTY")
                fCostSummOrdinal = .GetOrdinal("COSTSUMM")
                ' COSTVATSUMM only has to exist in the result when ShowVATSumma is set.
                If ShowVATSumma Then fCostVATSummOrdinal = .GetOrdinal("COSTVATSUMM")
                ' Party columns are looked up only in party mode, matching the reads guarded by
                ' the same flag in ProcessDataReaderRow.
                If ShowByDifferentParties Then
                    fIncomeDateOrdinal = .GetOrdinal("INDATE")
                    fPartyPartIdOrdinal = .GetOrdinal("PARTID")
                    fPartyPartCodeOrdinal = .GetOrdinal("PARTYPARTCODE")
                    fPartyPartCaptionOrdinal = .GetOrdinal("PARTYPARTCAPTION")
                    fPartyPartTaxCodeOrdinal = .GetOrdinal("PARTYPARTTAXCODE")
                    fDocNumOrdinal = .GetOrdinal("fDOCNUM")
                    fDocTypeOrdinal = .GetOrdinal("fDOCTYPE")
                    fPartyBaseOrdinal = .GetOrdinal("fPARTYBASE")
                    fPartyRowOrdinal = .GetOrdinal("fPARTYROW")
                    fPartyCostOrdinal = .GetOrdinal("fCOST")
                    fPartyCostVATOrdinal = .GetOrdinal("fCOSTVAT")
                End If
                ' EXTBODY is required in every mode.
                fMTBodyOrdinal = .GetOrdinal("EXTBODY")
            End With
            ' A new dictionary per run, so rows from an earlier execution never leak into
            ' AfterFillRows.
            FirstMTTurnOversRowsList = New Dictionary(Of String, DataRow)
        End Sub

        ''' <summary>
        ''' Builds one report row per balance record but does not emit it. The row is parked in
        ''' FirstMTTurnOversRowsList until AfterFillRows has added turnovers and opening balances.
        ''' </summary>
        Protected Overrides Sub ProcessDataReaderRow(Reader As SqlClient.SqlDataReader)
            Dim Row As New DataRow(Schema),
            TurnoverRowKey As String = ""
            With Row
                .MTID = Reader.GetInt32(fMTIDOrdinal)
                ' The material may be Nothing; ReferenceValue then returns Nothing.
                .Material = BOS.Cache.Materials.GetMaterialByID(.MTID)
                .MTCode = Reader.GetString(fMTCodeOrdinal)
                .Caption = Reader.GetString(fCaptionOrdinal)
                .DatabaseName = BOS.DatabaseName
                If MTCodeCaptionOption = "2" Then
                    ' Only the code is trimmed. For example, code "M10 " and caption "Bolt" give
                    ' "M10 - Bolt".
                    .MTCodeCaption = $"{ .MTCode.Trim } - { .Caption }"
                End If

                .Unit = Reader.GetString(fUnitOrdinal)
                ' An unknown unit code leaves UnitBrief empty.
                If QntUnits.ContainsKey(.Unit) Then .UnitBrief = QntUnits(.Unit)

                .Storage = Reader.GetString(fStorageOrdinal)
                ' An unknown storage code leaves StorageCaption empty.
                If StorageCodeCaptionOption <> "1" AndAlso Storages.ContainsKey(.Storage) Then .StorageCaption = Storages(.Storage)
                If StorageCodeCaptionOption = "3" Then
                    ' For example, storage "01 " with caption "Main" gives "01 - Main". With no
                    ' caption found the result is "01 - ".
                    .StorageAndCaption = $"{ .Storage.Trim } - { .StorageCaption }"
                End If

                .Group = Reader.GetString(fGroupOrdinal)
                If MTGroupCodeCaptionOption <> "1" AndAlso MTGroups.ContainsKey(.Group) Then
                    ' For example, group "A1" with caption "Tools" under option "3" becomes Group
                    ' "A1 - Tools" with GroupCaption left empty. Group is not part of the turnover
                    ' key, so rewriting it does not affect matching.
                    If MTGroupCodeCaptionOption = "2" Then .GroupCaption = MTGroups(.Group) Else .Group = $"{ .Group.Trim } - { MTGroups(.Group) }"
                End If

                .MTAccCode = Reader.GetString(fAccOrdinal)
                .MTExpMethod = Reader.GetString(fExpMethodOrdinal)


                If ShowByDifferentParties Then
                    ' PartyBase and PartyRow are read for every expense method, so they are always
                    ' part of the key in party mode.
                    .PartyBase = Reader.GetGuid(fPartyBaseOrdinal)
                    .PartyRow = Reader.GetInt32(fPartyRowOrdinal)


                    ' For expense method "5" the per-party details are blanked and not read from
                    ' the reader, and PartyCost and PartyCostVAT stay 0.
                    If .MTExpMethod = "5" Then
                        .IncomeDate = Nothing
                        .PartyPartID = -1
                        .PartyPartCode = ""
                        .PartyPartCaption = ""
                        .PartyPartTaxCode = ""
                        .DocNum = ""
                        .DocType = ""
                    Else
                        .IncomeDate = Reader.GetDateTime(fIncomeDateOrdinal)
                        .PartyPartID = Reader.GetInt32(fPartyPartIdOrdinal)
                        .PartyPartCode = Reader.GetString(fPartyPartCodeOrdinal)
                        .PartyPartCaption = Reader.GetString(fPartyPartCaptionOrdinal)
                        .PartyPartTaxCode = Reader.GetString(fPartyPartTaxCodeOrdinal)
                        .DocNum = Reader.GetString(fDocNumOrdinal)
                        Dim DocType As Byte = Reader.GetByte(fDocTypeOrdinal)
                        ' A document type of 0 yields an empty string. Any other value is decoded
                        ' through DecodeDocType.
                        .DocType = If(DocType = 0, "", DecodeDocType(DocType, False))
                        .PartyCost = Reader.GetDecimal(fPartyCostOrdinal)
                        .PartyCostVAT = Reader.GetDecimal(fPartyCostVATOrdinal)
                    End If
                End If

                .Body = Reader.GetString(fMTBodyOrdinal)
                ' Closing balances come from the availability query at DateEnd. Sums are rounded
                ' with RoundAs(2) so they match the rounded turnover sums later subtracted from
                ' them.
                .EndRemQuantity = Reader.GetDecimal(fQtyOrdinal)
                .EndRemSum = Reader.GetDecimal(fCostSummOrdinal).RoundAs(2)
                If ShowVATSumma Then .EndRemSumVAT = Reader.GetDecimal(fCostVATSummOrdinal).RoundAs(2)
                ' The key joins MTID, storage, account, PartyBase and PartyRow with "!". Outside
                ' party mode PartyBase and PartyRow keep their defaults, so the key varies only by
                ' material, storage and account. The format must match the keys returned by
                ' CreateRSForMTTurnOvers and the key rebuilt in AfterFillRows.
                TurnoverRowKey = CStr(.MTID).Trim() & "!" & .Storage.Trim() & "!" & .MTAccCode.Trim() & "!" & .PartyBase.ToString() & "!" & CStr(.PartyRow) & "!"
                ' Add throws if the availability query returns two rows with the same key.
                FirstMTTurnOversRowsList.Add(TurnoverRowKey, Row)
            End With
        End Sub

        ''' <summary>
        ''' Holds the closing-balance rows between ProcessDataReaderRow and AfterFillRows. It is
        ''' keyed like the turnover dictionary so each row finds its movements with one lookup.
        ''' </summary>
        Private FirstMTTurnOversRowsList As Dictionary(Of String, DataRow)

        ''' <summary>
        ''' Runs after every balance row is read. It fetches the period turnovers, adds them into
        ''' the matching balance rows, derives opening balances, and only then emits rows through
        ''' AddRow.
        ''' </summary>
        Protected Overrides Sub AfterFillRows(callback As RowProcessedCallback)
            Dim IsDebit As Boolean
            Dim TurnOvers As Dictionary(Of String, List(Of DataRow))
            ' Returns lists of DataRow keyed like FirstMTTurnOversRowsList. Each entry carries Op,
            ' DbCr and the TurnOver quantity and sums.
            TurnOvers = BOS.CS.CreateRSForMTTurnOvers(DateBegin, DateEnd, Storage, MaterialGroup, MTID, AccountCode, ShowByDifferentParties, ShowSaleSum)
            Dim TurnOverList As List(Of DataRow) = Nothing,
                TurnOverRowKey As String = ""
            For Each RowPair As KeyValuePair(Of String, DataRow) In FirstMTTurnOversRowsList
                With RowPair.Value
                    ' Same format as the key built when the row was read; trimming PartyRow's text
                    ' does not change an integer. A balance row with no turnovers keeps all
                    ' turnover fields at 0.
                    TurnOverRowKey = CStr(.MTID).Trim() & "!" & .Storage.Trim() & "!" & .MTAccCode.Trim() & "!" & .PartyBase.ToString() & "!" & CStr(.PartyRow).Trim() & "!"
                    If TurnOvers.TryGetValue(TurnOverRowKey, TurnOverList) Then
                        For Each TurnOverRow As DataRow In TurnOverList
                            ' Each operation code adds its amounts to a category pair and sets
                            ' IsDebit. I, A, V, B and F are always debit; W, E, R, T and Q are
                            ' always credit; M, P, O, K and D take their direction from DbCr.
                            Select Case TurnOverRow.Op
                                Case "I", "A"
                                    IsDebit = True
                                    With RowPair.Value
                                        ' Incoming amounts count both in the income category and
                                        ' in the general debit turnover.
                                        .IncomeDbQuantity += TurnOverRow.TurnOverQuantity : .IncomeDbSum += TurnOverRow.TurnOverSum.RoundAs(2) : .IncomeDbSumVAT += TurnOverRow.TurnOverSumVAT.RoundAs(2)
                                        .TurnOverDbQuantity += TurnOverRow.TurnOverQuantity : .TurnOverDbSum += TurnOverRow.TurnOverSum.RoundAs(2) : .TurnOverDbSumVAT += TurnOverRow.TurnOverSumVAT.RoundAs(2)
                                    End With
                                Case "W"
                                    IsDebit = False
                                    With RowPair.Value
                                        ' Returns to suppliers reduce stock, so they go to the
                                        ' credit side.
                                        .ReturnToSupCrQuantity += TurnOverRow.TurnOverQuantity : .ReturnToSupCrSum += TurnOverRow.TurnOverSum.RoundAs(2) : .ReturnToSupCrSumVAT += TurnOverRow.TurnOverSumVAT.RoundAs(2)
                                        .TurnOverCrQuantity += TurnOverRow.TurnOverQuantity : .TurnOverCrSum += TurnOverRow.TurnOverSum.RoundAs(2) : .TurnOverCrSumVAT += TurnOverRow.TurnOverSumVAT.RoundAs(2)
                                    End With
                                ' Customer returns come back into stock, so they are booked as
                                ' debit.
                                Case "V"
                                    IsDebit = True
                                    With RowPair.Value
                                        .ReturnFromCustDbQuantity += TurnOverRow.TurnOverQuantity : .ReturnFromCustDbSum += TurnOverRow.TurnOverSum.RoundAs(2) : .ReturnFromCustDbSumVAT += TurnOverRow.TurnOverSumVAT.RoundAs(2)
                                        .TurnOverDbQuantity += TurnOverRow.TurnOverQuantity : .TurnOverDbSum += TurnOverRow.TurnOverSum.RoundAs(2) : .TurnOverDbSumVAT += TurnOverRow.TurnOverSumVAT.RoundAs(2)
                                    End With
                                Case "E"
                                    IsDebit = False
                                    With RowPair.Value
                                        .ExpenseCrQuantity += TurnOverRow.TurnOverQuantity : .ExpenseCrSum += TurnOverRow.TurnOverSum.RoundAs(2) : .ExpenseCrSumVAT += TurnOverRow.TurnOverSumVAT.RoundAs(2)
                                        .TurnOverCrQuantity += TurnOverRow.TurnOverQuantity : .TurnOverCrSum += TurnOverRow.TurnOverSum.RoundAs(2) : .TurnOverCrSumVAT += TurnOverRow.TurnOverSumVAT.RoundAs(2)
                                    End With
                                ' R and T share the invoice credit totals. The sale amounts are
                                ' kept separately and only when ShowSaleSum is set.
                                Case "R", "T"
                                    IsDebit = False
                                    With RowPair.Value
                                        .InvoiceCrQuantity += TurnOverRow.TurnOverQuantity : .InvoiceCrSum += TurnOverRow.TurnOverSum.RoundAs(2) : .InvoiceCrSumVAT += TurnOverRow.TurnOverSumVAT.RoundAs(2)
                                        .TurnOverCrQuantity += TurnOverRow.TurnOverQuantity : .TurnOverCrSum += TurnOverRow.TurnOverSum.RoundAs(2) : .TurnOverCrSumVAT += TurnOverRow.TurnOverSumVAT.RoundAs(2)
                                        If ShowSaleSum Then
                                            .SaleSum += TurnOverRow.SaleSum.RoundAs(2) : .SaleSumVAT += TurnOverRow.SaleSumVAT.RoundAs(2)
                                        End If
                                    End With
                                ' Moves go to debit or credit per DbCr, so an inbound and an
                                ' outbound move on the same key both appear.
                                Case "M"
                                    IsDebit = TurnOverRow.DbCr
                                    If TurnOverRow.DbCr Then
                                        With RowPair.Value
                                            .MoveDbQuantity += TurnOverRow.TurnOverQuantity : .MoveDbSum += TurnOverRow.TurnOverSum.RoundAs(2) : .MoveDbSumVAT += TurnOverRow.TurnOverSumVAT.RoundAs(2)
                                            .TurnOverDbQuantity += TurnOverRow.TurnOverQuantity : .TurnOverDbSum += TurnOverRow.TurnOverSum.RoundAs(2) : .TurnOverDbSumVAT += TurnOverRow.TurnOverSumVAT.RoundAs(2)
                                        End With
                                    Else
                                        With RowPair.Value
                                            .MoveCrQuantity += TurnOverRow.TurnOverQuantity : .MoveCrSum += TurnOverRow.TurnOverSum.RoundAs(2) : .MoveCrSumVAT += TurnOverRow.TurnOverSumVAT.RoundAs(2)
                                            .TurnOverCrQuantity += TurnOverRow.TurnOverQuantity : .TurnOverCrSum += TurnOverRow.TurnOverSum.RoundAs(2) : .TurnOverCrSumVAT += TurnOverRow.TurnOverSumVAT.RoundAs(2)
                                        End With
                                    End If
                                ' Revaluation feeds the Reval and RevalOverhead totals but not
                                ' TurnOverDb or TurnOverCr. It still reaches TurnAll below, so it
                                ' does affect the opening balance.
                                Case "P"
                                    IsDebit = TurnOverRow.DbCr
                                    If TurnOverRow.DbCr Then
                                        With RowPair.Value
                                            .RevalDbQuantity += TurnOverRow.TurnOverQuantity : .RevalDbSum += TurnOverRow.TurnOverSum.RoundAs(2) : .RevalDbSumVAT += TurnOverRow.TurnOverSumVAT.RoundAs(2)
                                            .RevalOverheadDbQuantity += TurnOverRow.TurnOverQuantity : .RevalOverheadDbSum += TurnOverRow.TurnOverSum.RoundAs(2) : .RevalOverheadDbSumVAT += TurnOverRow.TurnOverSumVAT.RoundAs(2)
                                        End With
                                    Else
                                        With RowPair.Value
                                            .RevalCrQuantity += TurnOverRow.TurnOverQuantity : .RevalCrSum += TurnOverRow.TurnOverSum.RoundAs(2) : .RevalCrSumVAT += TurnOverRow.TurnOverSumVAT.RoundAs(2)
                                            .RevalOverheadCrQuantity += TurnOverRow.TurnOverQuantity : .RevalOverheadCrSum += TurnOverRow.TurnOverSum.RoundAs(2) : .RevalOverheadCrSumVAT += TurnOverRow.TurnOverSumVAT.RoundAs(2)
                                        End With
                                    End If
                                ' Overhead is handled like revaluation: it is counted in the
                                ' RevalOverhead totals and TurnAll, not in the TurnOver totals.
                                Case "O"
                                    IsDebit = TurnOverRow.DbCr
                                    If TurnOverRow.DbCr Then
                                        With RowPair.Value
                                            .OverHeadDbQuantity += TurnOverRow.TurnOverQuantity : .OverHeadDbSum += TurnOverRow.TurnOverSum.RoundAs(2) : .OverHeadDbSumVAT += TurnOverRow.TurnOverSumVAT.RoundAs(2)
                                            .RevalOverheadDbQuantity += TurnOverRow.TurnOverQuantity : .RevalOverheadDbSum += TurnOverRow.TurnOverSum.RoundAs(2) : .RevalOverheadDbSumVAT += TurnOverRow.TurnOverSumVAT.RoundAs(2)
                                        End With
                                    Else
                                        With RowPair.Value
                                            .OverHeadCrQuantity += TurnOverRow.TurnOverQuantity : .OverHeadCrSum += TurnOverRow.TurnOverSum.RoundAs(2) : .OverHeadCrSumVAT += TurnOverRow.TurnOverSumVAT.RoundAs(2)
                                            .RevalOverheadCrQuantity += TurnOverRow.TurnOverQuantity : .RevalOverheadCrSum += TurnOverRow.TurnOverSum.RoundAs(2) : .RevalOverheadCrSumVAT += TurnOverRow.TurnOverSumVAT.RoundAs(2)
                                        End With
                                    End If
                                ' B adds only sums, with no category quantity. Its
                                ' TurnOverQuantity still reaches TurnAllDbQuantity below.
                                Case "B"
                                    IsDebit = True
                                    With RowPair.Value
                                        .ImportDeclarationDbSum += TurnOverRow.TurnOverSum.RoundAs(2) : .ImportDeclarationDbSumVAT += TurnOverRow.TurnOverSumVAT.RoundAs(2)
                                        .RevalOverheadDbSum += TurnOverRow.TurnOverSum.RoundAs(2) : .RevalOverheadDbSumVAT += TurnOverRow.TurnOverSumVAT.RoundAs(2)
                                    End With
                                ' F affects VAT totals only; TurnAll below still adds whatever
                                ' quantity and sum the row carries.
                                Case "F" 'VATCorrection
                                    IsDebit = True
                                    With RowPair.Value
                                        .VATCorrectionDbSumVAT += TurnOverRow.TurnOverSumVAT.RoundAs(2)
                                        .RevalOverheadDbSumVAT += TurnOverRow.TurnOverSumVAT.RoundAs(2)
                                    End With
                                ' Q is booked as an outgoing credit in its own category and in the
                                ' credit turnover.
                                Case "Q"
                                    IsDebit = False
                                    With RowPair.Value
                                        .QWExploitCrQuantity += TurnOverRow.TurnOverQuantity : .QWExploitCrSum += TurnOverRow.TurnOverSum.RoundAs(2) : .QWExploitCrSumVAT += TurnOverRow.TurnOverSumVAT.RoundAs(2)
                                        .TurnOverCrQuantity += TurnOverRow.TurnOverQuantity : .TurnOverCrSum += TurnOverRow.TurnOverSum.RoundAs(2) : .TurnOverCrSumVAT += TurnOverRow.TurnOverSumVAT.RoundAs(2)
                                    End With
                                ' Completion and decompletion follow DbCr like moves and count in
                                ' the TurnOver totals.
                                Case "K"
                                    IsDebit = TurnOverRow.DbCr
                                    If TurnOverRow.DbCr Then
                                        With RowPair.Value
                                            .ComplectDbQuantity += TurnOverRow.TurnOverQuantity : .ComplectDbSum += TurnOverRow.TurnOverSum.RoundAs(2) : .ComplectDbSumVAT += TurnOverRow.TurnOverSumVAT.RoundAs(2)
                                            .TurnOverDbQuantity += TurnOverRow.TurnOverQuantity : .TurnOverDbSum += TurnOverRow.TurnOverSum.RoundAs(2) : .TurnOverDbSumVAT += TurnOverRow.TurnOverSumVAT.RoundAs(2)
                                        End With
                                    Else
                                        With RowPair.Value
                                            .ComplectCrQuantity += TurnOverRow.TurnOverQuantity : .ComplectCrSum += TurnOverRow.TurnOverSum.RoundAs(2) : .ComplectCrSumVAT += TurnOverRow.TurnOverSumVAT.RoundAs(2)
                                            .TurnOverCrQuantity += TurnOverRow.TurnOverQuantity : .TurnOverCrSum += TurnOverRow.TurnOverSum.RoundAs(2) : .TurnOverCrSumVAT += TurnOverRow.TurnOverSumVAT.RoundAs(2)
                                        End With
                                    End If
                                Case "D"
                                    IsDebit = TurnOverRow.DbCr
                                    If TurnOverRow.DbCr Then
                                        With RowPair.Value
                                            .DeComplectDbQuantity += TurnOverRow.TurnOverQuantity : .DeComplectDbSum += TurnOverRow.TurnOverSum.RoundAs(2) : .DeComplectDbSumVAT += TurnOverRow.TurnOverSumVAT.RoundAs(2)
                                            .TurnOverDbQuantity += TurnOverRow.TurnOverQuantity : .TurnOverDbSum += TurnOverRow.TurnOverSum.RoundAs(2) : .TurnOverDbSumVAT += TurnOverRow.TurnOverSumVAT.RoundAs(2)
                                        End With
                                    Else
                                        With RowPair.Value
                                            .DeComplectCrQuantity += TurnOverRow.TurnOverQuantity : .DeComplectCrSum += TurnOverRow.TurnOverSum.RoundAs(2) : .DeComplectCrSumVAT += TurnOverRow.TurnOverSumVAT.RoundAs(2)
                                            .TurnOverCrQuantity += TurnOverRow.TurnOverQuantity : .TurnOverCrSum += TurnOverRow.TurnOverSum.RoundAs(2) : .TurnOverCrSumVAT += TurnOverRow.TurnOverSumVAT.RoundAs(2)
                                        End With
                                    End If
                            End Select
                            ' TurnAll totals take every matched operation, including those kept
                            ' out of the TurnOver totals. These totals alone drive the
                            ' opening-balance derivation.
                            If IsDebit Then
                                With RowPair.Value
                                    .TurnAllDbQuantity += TurnOverRow.TurnOverQuantity : .TurnAllDbSum += TurnOverRow.TurnOverSum.RoundAs(2) : .TurnAllDbSumVAT += TurnOverRow.TurnOverSumVAT.RoundAs(2)
                                End With
                            Else
                                With RowPair.Value
                                    .TurnAllCrQuantity += TurnOverRow.TurnOverQuantity : .TurnAllCrSum += TurnOverRow.TurnOverSum.RoundAs(2) : .TurnAllCrSumVAT += TurnOverRow.TurnOverSumVAT.RoundAs(2)
                                End With
                            End If
                        Next
                    End If
                End With
            Next
            ' A second pass runs only after every turnover has been added, so each opening balance
            ' sees complete totals.
            For Each RowPair As KeyValuePair(Of String, DataRow) In FirstMTTurnOversRowsList
                With RowPair.Value
                    ' Rows with no turnover and zero closing quantity are dropped. For example, a
                    ' row with closing 0, debit 0 and credit 0 is never passed to AddRow.
                    If .TurnAllDbQuantity <> 0 OrElse .TurnAllCrQuantity <> 0 OrElse .EndRemQuantity <> 0 Then
                        ' Opening = closing − debit + credit. For example, closing 10, debit 15
                        ' and credit 8 give an opening quantity of 3.
                        .StartRemQuantity = .EndRemQuantity - .TurnAllDbQuantity + .TurnAllCrQuantity
                        .StartRemSum = .EndRemSum - .TurnAllDbSum + .TurnAllCrSum
                        ' Derived only with ShowVATSumma, because EndRemSumVAT is read only then.
                        If ShowVATSumma Then .StartRemSumVAT = .EndRemSumVAT - .TurnAllDbSumVAT + .TurnAllCrSumVAT
                        ' Unit cost at the opening balance. For example, 300.00 / 3 gives 100.0000
                        ' after RoundAs(4). A zero opening quantity leaves Cost at 0 and avoids
                        ' division by zero.
                        If ShowByDifferentParties AndAlso .StartRemQuantity <> 0 Then .Cost = (.StartRemSum / .StartRemQuantity).RoundAs(4)
                        AddRow(RowPair.Value)
                    End If
                End With
            Next

        End Sub

        ''' <summary>
        ''' One class serves as the output row (balance, category and TurnAll fields) and as a
        ''' turnover row (Op, DbCr and TurnOver fields). It extends ExtendableRow so the "Body" XML
        ''' columns from the provider's schema are available.
        ''' </summary>
        Public Class DataRow
            Inherits ExtendableRow
            Public Sub New(Schema As ExtendableRowSchema)
                MyBase.New(Schema)
            End Sub

            Public Property MTID As Integer

            Public Property MTCode As String = ""
            Public Property Caption As String = ""

            Public Property MTCodeCaption As String = ""

            Public Property Unit As String = ""
            Public Property UnitBrief As String = ""

            Public Property Storage As String = ""
            Public Property StorageAndCaption As String = ""
            Public Property StorageCaption As String = ""
            Public Property Group As String = ""
            Public Property GroupCaption As String = ""

            Public Property MTAccCode As String = ""
            Public Property MTExpMethod As String = ""

            ''' <summary>
            ''' Opening balances and Cost are derived in AfterFillRows, not read from the database.
            ''' </summary>
            Public Property StartRemQuantity As Decimal = 0
            Public Property StartRemSum As Decimal = 0
            Public Property StartRemSumVAT As Decimal = 0
            Public Property Cost As Decimal = 0

            ''' <summary>
            ''' Per-operation totals. Db fields grow on debit bookings and Cr fields on credit
            ''' bookings, all summed from values rounded with RoundAs(2).
            ''' </summary>
            Public Property IncomeDbQuantity As Decimal = 0
            Public Property IncomeDbSum As Decimal = 0
            Public Property IncomeDbSumVAT As Decimal = 0
            Public Property ReturnFromCustDbQuantity As Decimal = 0
            Public Property ReturnFromCustDbSum As Decimal = 0
            Public Property ReturnFromCustDbSumVAT As Decimal = 0
            Public Property ReturnToSupCrQuantity As Decimal = 0
            Public Property ReturnToSupCrSum As Decimal = 0
            Public Property ReturnToSupCrSumVAT As Decimal = 0
            Public Property MoveDbQuantity As Decimal = 0
            Public Property MoveDbSum As Decimal = 0
            Public Property MoveDbSumVAT As Decimal = 0
            Public Property ComplectDbQuantity As Decimal = 0
            Public Property ComplectDbSum As Decimal = 0
            Public Property ComplectDbSumVAT As Decimal = 0
            Public Property DeComplectDbQuantity As Decimal = 0
            Public Property DeComplectDbSum As Decimal = 0
            Public Property DeComplectDbSumVAT As Decimal = 0
            Public Property RevalDbQuantity As Decimal = 0
            Public Property RevalDbSum As Decimal = 0
            Public Property RevalDbSumVAT As Decimal = 0
            Public Property OverHeadDbQuantity As Decimal = 0
            Public Property OverHeadDbSum As Decimal = 0
            Public Property OverHeadDbSumVAT As Decimal = 0
            Public Property ImportDeclarationDbSum As Decimal = 0
            Public Property ImportDeclarationDbSumVAT As Decimal = 0
            Public Property VATCorrectionDbSumVAT As Decimal = 0
            Public Property InvoiceCrQuantity As Decimal = 0
            Public Property InvoiceCrSum As Decimal = 0
            Public Property InvoiceCrSumVAT As Decimal = 0
            Public Property SaleSum As Decimal = 0
            Public Property SaleSumVAT As Decimal = 0
            Public Property ExpenseCrQuantity As Decimal = 0
            Public Property ExpenseCrSum As Decimal = 0
            Public Property ExpenseCrSumVAT As Decimal = 0
            Public Property MoveCrQuantity As Decimal = 0
            Public Property MoveCrSum As Decimal = 0
            Public Property MoveCrSumVAT As Decimal = 0
            Public Property ComplectCrQuantity As Decimal = 0
            Public Property ComplectCrSum As Decimal = 0
            Public Property ComplectCrSumVAT As Decimal = 0
            Public Property DeComplectCrQuantity As Decimal = 0
            Public Property DeComplectCrSum As Decimal = 0
            Public Property DeComplectCrSumVAT As Decimal = 0
            Public Property RevalCrQuantity As Decimal = 0
            Public Property RevalCrSum As Decimal = 0
            Public Property RevalCrSumVAT As Decimal = 0
            Public Property OverHeadCrQuantity As Decimal = 0
            Public Property OverHeadCrSum As Decimal = 0
            Public Property OverHeadCrSumVAT As Decimal = 0
            Public Property QWExploitCrQuantity As Decimal = 0
            Public Property QWExploitCrSum As Decimal = 0
            Public Property QWExploitCrSumVAT As Decimal = 0
            ''' <summary>
            ''' General debit and credit turnover. It excludes revaluation, overhead, import
            ''' declaration and VAT correction.
            ''' </summary>
            Public Property TurnOverDbQuantity As Decimal = 0
            Public Property TurnOverDbSum As Decimal = 0
            Public Property TurnOverDbSumVAT As Decimal = 0
            Public Property TurnOverCrQuantity As Decimal = 0
            Public Property TurnOverCrSum As Decimal = 0
            Public Property TurnOverCrSumVAT As Decimal = 0
            ''' <summary>
            ''' Combined revaluation and overhead totals. Import declaration and VAT correction add
            ''' only to the debit sums.
            ''' </summary>
            Public Property RevalOverheadDbQuantity As Decimal = 0
            Public Property RevalOverheadDbSum As Decimal = 0
            Public Property RevalOverheadDbSumVAT As Decimal = 0
            Public Property RevalOverheadCrQuantity As Decimal = 0
            Public Property RevalOverheadCrSum As Decimal = 0
            Public Property RevalOverheadCrSumVAT As Decimal = 0
            ''' <summary>
            ''' Closing balances read from the availability query.
            ''' </summary>
            Public Property EndRemQuantity As Decimal = 0
            Public Property EndRemSum As Decimal = 0
            Public Property EndRemSumVAT As Decimal = 0

            ''' <summary>
            ''' Set only on rows returned by CreateRSForMTTurnOvers. AfterFillRows reads these
            ''' fields to classify and add each movement.
            ''' </summary>
            Public Property DbCr As Boolean
            Public Property Op As String = ""
            Public Property TurnOverQuantity As Decimal = 0
            Public Property TurnOverSum As Decimal = 0
            Public Property TurnOverSumVAT As Decimal = 0

            ''' <summary>
            ''' Totals of every matched operation by direction; they are the basis for the opening
            ''' balance.
            ''' </summary>
            Public Property TurnAllDbQuantity As Decimal = 0
            Public Property TurnAllCrQuantity As Decimal = 0
            Public Property TurnAllDbSum As Decimal = 0
            Public Property TurnAllDbSumVAT As Decimal = 0
            Public Property TurnAllCrSum As Decimal = 0
            Public Property TurnAllCrSumVAT As Decimal = 0

            ''' <summary>
            ''' Nullable so expense method "5" rows can carry no income date.
            ''' </summary>
            Public Property IncomeDate As Date?
            ''' <summary>
            ''' Party detail fields are filled only in party mode, and for expense method "5" they
            ''' are blanked.
            ''' </summary>
            Public Property PartyPartID As Integer
            Public Property PartyPartCode As String = ""
            Public Property PartyPartCaption As String = ""
            Public Property PartyPartTaxCode As String = ""
            Public Property DocNum As String = ""
            Public Property DocType As String = ""
            Public Property PartyCost As Decimal = 0
            Public Property PartyCostVAT As Decimal = 0
            ''' <summary>
            ''' Together with PartyRow this forms the party part of the row key.
            ''' </summary>
            Public Property PartyBase As Guid
            Public Property PartyRow As Integer

            Public Property Body As String = ""
            Public Property Material As MaterialsCacheRow
            Public Property DatabaseName As String = String.Empty

            ''' <summary>
            ''' Ignores Name and resolves Source through the cached material, returning Nothing when
            ''' the material was not found.
            ''' </summary>
            Public Overrides Function ReferenceValue(Name As String, Source As String) As Object
                If Material IsNot Nothing Then Return Material.GetReferenceValue(Source)
                Return Nothing
            End Function

            ''' <summary>
            ''' Must be assigned before GroupByCorrObject runs, which both reads and replaces it.
            ''' </summary>
            Public MTTAccountRows As List(Of MTOperationsJournalRow)
            ''' <summary>
            ''' Merges rows that share CorrObjectType and CorrObjectCode into the last of them, then
            ''' sorts them. For example, keys [A, B, A, A]: I=3 merges index 2 and removes it. The
            ''' list shifts, so I=2 lands on the same surviving A, which then absorbs index 0. The
            ''' result is [B, A].
            ''' </summary>
            Public Sub GroupByCorrObject()
                Dim RecCorrObjectCode As String, RecCorrObjectType As String
                For I As Integer = MTTAccountRows.Count - 1 To 0 Step -1
                    With MTTAccountRows(I)
                        RecCorrObjectType = .CorrObjectType
                        RecCorrObjectCode = .CorrObjectCode
                        For J As Integer = I - 1 To 0 Step -1
                            With MTTAccountRows(J)
                                ' The merged row's amounts go to the survivor's Db or Cr totals
                                ' according to the merged row's own DbCr, not the survivor's.
                                If .CorrObjectType = RecCorrObjectType AndAlso .CorrObjectCode = RecCorrObjectCode Then
                                    If .DbCr Then
                                        MTTAccountRows(I).QuantityDb += .Quantity
                                        MTTAccountRows(I).SummaDb += .CostSumm
                                        MTTAccountRows(I).VATSummaDb += .CostVATSumm
                                    Else
                                        MTTAccountRows(I).QuantityCr += .Quantity
                                        MTTAccountRows(I).SummaCr += .CostSumm
                                        MTTAccountRows(I).VATSummaCr += .CostVATSumm
                                    End If
                                    MTTAccountRows.Remove(MTTAccountRows(J))
                                    ' Only one match is merged per pass. Removing index J shifts
                                    ' the survivor down one place, so the next outer step revisits
                                    ' it and picks up the next earlier duplicate.
                                    Exit For
                                End If
                            End With
                        Next
                    End With
                Next
                ' Rebuilds the list in order of CorrObjectType, then CorrObjectCode, for display.
                Dim lst As List(Of MTOperationsJournalRow) = MTTAccountRows
                MTTAccountRows = New List(Of MTOperationsJournalRow)
                MTTAccountRows.AddRange(lst.OrderBy(Function(row) row.CorrObjectType).ThenBy(Function(row) row.CorrObjectCode))
                ' Each survivor's own amount is added last, on top of the amounts merged into it,
                ' using its own DbCr.
                For Each Row As MTOperationsJournalRow In MTTAccountRows
                    With Row
                        If .DbCr Then
                            .QuantityDb += .Quantity
                            .SummaDb += .CostSumm
                            .VATSummaDb += .CostVATSumm
                        Else
                            .QuantityCr += .Quantity
                            .SummaCr += .CostSumm
                            .VATSummaCr += .CostVATSumm
                        End If
                        If .OpType = "O" OrElse .OpType = "B" OrElse (.OpType = "I" AndAlso String.IsNullOrWhiteSpace(.CorrObjectCode)) Then .CorrObjectCaption = .OperationCaption
                    End With
                Next

            End Sub


        End Class
    End Class
End Namespace
