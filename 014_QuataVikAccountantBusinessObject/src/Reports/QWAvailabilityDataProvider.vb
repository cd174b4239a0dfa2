' Turns the result of the availability query into report rows, one per reader record.
' MakeSQLCommand refreshes the unit-brief dictionary and the off-balance account code, then asks
' BOS for the command with the filter properties. BeforeFillRows resolves column ordinals once,
' and ProcessDataReaderRow maps each record into a QWAvailabilityRow with them and adds it. Rows
' are only filled correctly if both earlier steps ran first, because the mapping reads the cached
' ordinals, QntUnits and sQWOffBalanceAcc. ShowByDifferentParties must not change between these
' calls, since it decides both which columns are looked up and which are read.
Imports QuataVik.Core

Namespace Reports

    Public Class QWAvailabilityDataProvider
        Inherits DataProviderBase(Of QWAvailabilityRow, BusinessObjectsServer)

        Public Property AsOfDate As Date
        Public Property Department As String = ""
        Public Property EmplID As Integer = 0
        Public Property MaterialGroup As String = ""
        Public Property MTID As Integer
        ''' <summary>
        ''' Besides being passed to the query, this flag switches on the party columns in
        ''' BeforeFillRows and ProcessDataReaderRow, as well as the per-unit Cost calculation.
        ''' </summary>
        Public Property ShowByDifferentParties As Boolean
        Public Property ShowAlsoBadRows As Boolean
        ''' <summary>
        ''' Column positions are resolved by name once per result set, so that each row can be read
        ''' by index.
        ''' </summary>
        Private fMTIDOrdinal As Integer
        Private fMTCodeOrdinal As Integer
        Private fCaptionOrdinal As Integer
        Private fUnitOrdinal As Integer
        Private fDepOrdinal As Integer
        Private fEmplCodeOrdinal As Integer
        Private fEmplNameOrdinal As Integer
        Private fGroupOrdinal As Integer
        Private fDescriptionOrdinal As Integer
        Private fExpMethodOrdinal As Integer
        Private fQtyOrdinal As Integer
        Private fCostSummOrdinal As Integer
        Private fIncomeDateOrdinal As Integer
        Private fPartyPartIdOrdinal As Integer
        Private fPartyPartCodeOrdinal As Integer
        Private fPartyPartCaptionOrdinal As Integer
        Private fDocNumOrdinal As Integer
        Private fDocTypeOrdinal As Integer
        Private fPartyCostOrdinal As Integer
        Private fPartyCostVATOrdinal As Integer
        Private fPartyVATOrdinal As Integer
        Private fPartyBaseOrdinal As Integer
        Private fPartyRowOrdinal As Integer
        ''' <summary>
        ''' Copied into every row's QWAccCode, so all rows of one run share the value read when the
        ''' command was built.
        ''' </summary>
        Private sQWOffBalanceAcc As String
        Private QntUnits As New Dictionary(Of String, String)

        Friend Sub New(BOS As BusinessObjectsServer)
            MyBase.New(BOS)
            Me.LockMode = Core.LockReplacmentMode.ReadUnCommitted
        End Sub
        Protected Overrides Function MakeSQLCommand() As SqlClient.SqlCommand
            ' The map is replaced with the cache's code-to-brief map on each command build, so
            ' rows use unit briefs current at query time.
            QntUnits.Clear()
            QntUnits = BOS.Cache.QntUnits().GetCodeBriefDictionary()
            sQWOffBalanceAcc = BOS.Params().QWOffBalanceAcc
            Return BOS.CS().CreateRSForQWAvailability(AsOfDate, Department, EmplID, MaterialGroup, MTID, ShowByDifferentParties, False, ShowAlsoBadRows)
        End Function
        Protected Overrides Sub BeforeFillRows(reader As SqlClient.SqlDataReader)
            With reader
                fMTIDOrdinal = .GetOrdinal("fMTID")
                fMTCodeOrdinal = .GetOrdinal("fMTCODE")
                fCaptionOrdinal = .GetOrdinal("fCAPTION")
                fUnitOrdinal = .GetOrdinal("fUNIT")
                fDepOrdinal = .GetOrdinal("fFADEPARTMENT")
                fEmplCodeOrdinal = .GetOrdinal("fEMPLCODE")
                fEmplNameOrdinal = .GetOrdinal("EMPLNAME")
                fGroupOrdinal = .GetOrdinal("fGROUP")
                fExpMethodOrdinal = .GetOrdinal("fEXPMETHOD")
                fDescriptionOrdinal = .GetOrdinal("fDESCR")
                fQtyOrdinal = .GetOrdinal("QTY")
                fCostSummOrdinal = .GetOrdinal("COSTSUMM")
                ' The party columns are only looked up in party mode, because GetOrdinal throws
                ' IndexOutOfRangeException when a name is absent from the result set.
                If ShowByDifferentParties Then
                    fIncomeDateOrdinal = .GetOrdinal("INDATE")
                    fPartyPartIdOrdinal = .GetOrdinal("PARTID")
                    fPartyPartCodeOrdinal = .GetOrdinal("PARTYPARTCODE")
                    fPartyPartCaptionOrdinal = .GetOrdinal("PARTYPARTCAPTION")
                    fDocNumOrdinal = .GetOrdinal("fDOCNUM")
                    fDocTypeOrdinal = .GetOrdinal("fDOCTYPE")
                    fPartyBaseOrdinal = .GetOrdinal("fPARTYBASE")
                    fPartyRowOrdinal = .GetOrdinal("fPARTYROW")
                    fPartyCostOrdinal = .GetOrdinal("fCOST")
                    fPartyCostVATOrdinal = .GetOrdinal("fCOSTVAT")
                    fPartyVATOrdinal = .GetOrdinal("fVAT")
                End If

            End With
        End Sub
        Protected Overrides Sub ProcessDataReaderRow(reader As SqlClient.SqlDataReader)
            Dim NewRow As New QWAvailabilityRow
            With NewRow
                .QWID = reader.GetInt32(fMTIDOrdinal)
                .QWCode = reader.GetString(fMTCodeOrdinal)
                .Caption = reader.GetString(fCaptionOrdinal)
                .Unit = reader.GetString(fUnitOrdinal)
                ' An unknown unit code leaves UnitBrief at the row's default instead of failing.
                If (QntUnits.ContainsKey(.Unit)) Then .UnitBrief = QntUnits.Item(.Unit)
                .Department = reader.GetString(fDepOrdinal)
                .EmployeeCode = reader.GetString(fEmplCodeOrdinal)
                .EmployeeName = reader.GetString(fEmplNameOrdinal)
                .Group = reader.GetString(fGroupOrdinal)
                .Description = reader.GetString(fDescriptionOrdinal)
                .MTExpMethod = reader.GetString(fExpMethodOrdinal)
                .QWAccCode = sQWOffBalanceAcc
                .Quantity = reader.GetDecimal(fQtyOrdinal).RoundAs(4)
                ' Cost is the unrounded sum over the already-rounded quantity. For example, a sum
                ' of 10 and a quantity of 3 give 3.3333. A zero quantity leaves Cost unset, which
                ' avoids a division by zero.
                If ShowByDifferentParties AndAlso .Quantity <> 0 Then .Cost = (reader.GetDecimal(fCostSummOrdinal) / .Quantity).RoundAs(4)
                .CostSumma = reader.GetDecimal(fCostSummOrdinal).RoundAs(2)
                If ShowByDifferentParties Then
                    .PartyBase = reader.GetGuid(fPartyBaseOrdinal)
                    .PartyRow = reader.GetInt32(fPartyRowOrdinal)
                    ' For expense method "5", the party-part fields are blanked and PartyPartID
                    ' becomes -1. PartyCost, PartyCostVAT and PartyVAT are not read and keep their
                    ' defaults.
                    If .MTExpMethod = "5" Then
                        .IncomeDate = Nothing
                        .PartyPartID = -1
                        .PartyPartCode = ""
                        .PartyPartCaption = ""
                        .DocNum = ""
                        .DocType = ""
                    Else
                        .IncomeDate = reader.GetDateTime(fIncomeDateOrdinal)
                        .PartyPartID = reader.GetInt32(fPartyPartIdOrdinal)
                        .PartyPartCode = reader.GetString(fPartyPartCodeOrdinal)
                        .PartyPartCaption = reader.GetString(fPartyPartCaptionOrdinal)
                        .DocNum = reader.GetString(fDocNumOrdinal)
                        Dim dt As Byte = reader.GetByte(fDocTypeOrdinal)
                        ' A document type byte of 0 gives an empty string. Any other value is
                        ' passed to DecodeDocType.
                        .DocType = If(dt = 0, "", DecodeDocType(dt, False))
                        .PartyCost = reader.GetDecimal(fPartyCostOrdinal)
                        .PartyCostVAT = reader.GetDecimal(fPartyCostVATOrdinal)
                        .PartyVAT = reader.GetBoolean(fPartyVATOrdinal)
                    End If
                End If
            End With

            AddRow(NewRow)
        End Sub

    End Class


End Namespace
