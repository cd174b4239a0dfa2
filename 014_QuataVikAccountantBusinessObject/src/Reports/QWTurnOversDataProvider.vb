' Builds a material turnover report for one period by working backwards from remainders at
' DateEnd. MakeSQLCommand loads the unit-brief dictionary and the off-balance account code, then
' returns the availability query for DateEnd. BeforeFillRows resolves the column ordinals and
' starts an empty row dictionary. ProcessDataReaderRow turns each record into a row keyed by
' material, department, employee and party. AfterFillRows fetches the period's turnovers under the
' same key format, sums debits and credits, derives the starting remainders and adds the rows that
' have movement or a remainder.
Imports QuataVik.Core
Imports System.Data.SqlClient
Imports QuataVik.Core.DecimalExtension
Namespace Reports
    Public Class QWTurnOversDataProvider
        Inherits DataProviderBase(Of QWTurnOversRow, BusinessObjectsServer)

        ''' <summary>
        ''' Only the turnover query in AfterFillRows uses DateBegin; DateEnd is the remainder
        ''' snapshot date and also closes the turnover range.
        ''' </summary>
        Public Property DateBegin() As Date
        Public Property DateEnd() As Date
        Public Property Department() As String = ""
        Public Property EmplID() As Integer = 0
        Public Property MaterialGroup() As String = ""
        Public Property QWID() As Integer
        ''' <summary>
        ''' When False, the party columns are never read, so PartyBase stays an empty Guid and
        ''' PartyRow stays 0 in every key. Rows then differ only by material, department and
        ''' employee.
        ''' </summary>
        Public Property ShowByDifferentParties() As Boolean

        ''' <summary>
        ''' The ordinals are set in BeforeFillRows and read in ProcessDataReaderRow. The
        ''' party-column ordinals are only set when ShowByDifferentParties is True.
        ''' </summary>
        Private fMTIDOrdinal As Integer
        Private fMTCodeOrdinal As Integer
        Private fCaptionOrdinal As Integer
        Private fUnitOrdinal As Integer
        Private fDepOrdinal As Integer
        Private fEmplCodeOrdinal As Integer
        Private fEmplIDOrdinal As Integer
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
        ''' Read in MakeSQLCommand and copied to the QWAccCode of every row, so it must be loaded
        ''' before any record is processed.
        ''' </summary>
        Private sQWOffBalanceAcc As String
        ''' <summary>
        ''' Maps a unit code to its brief name. It is replaced from the cache on every
        ''' MakeSQLCommand call.
        ''' </summary>
        Private QntUnits As New Generic.Dictionary(Of String, String)
        ''' <summary>
        ''' Keyed by the composite "QWID!Department!EmployeeID!PartyBase!PartyRow!" string. Because
        ''' Dictionary.Add throws on a duplicate key, each record from the availability query must
        ''' produce a distinct key.
        ''' </summary>
        Private FirstMTTurnOversRowsList As Generic.Dictionary(Of String, QWTurnOversRow)

        Friend Sub New(ByVal BOS As BusinessObjectsServer)
            MyBase.New(BOS)
            MyBase.LockMode = Core.LockReplacmentMode.ReadUnCommitted
        End Sub

        Protected Overrides Function MakeSQLCommand() As SqlCommand
            QntUnits.Clear()
            QntUnits = BOS.Cache.QntUnits.GetCodeBriefDictionary
            sQWOffBalanceAcc = BOS.Params.QWOffBalanceAcc

            ' DateBegin is not passed here, so the rows hold remainders as of DateEnd only. The
            ' period's movement is applied later in AfterFillRows.
            Return BOS.CS.CreateRSForQWAvailability(DateEnd, Department, EmplID, MaterialGroup, QWID, ShowByDifferentParties, True, False)

        End Function

        ''' <summary>
        ''' Looks up each column name once so that the per-record reads can use ordinals. GetOrdinal
        ''' throws if a listed column is missing from the result set.
        ''' </summary>
        Protected Overrides Sub BeforeFillRows(ByVal reader As System.Data.SqlClient.SqlDataReader)
            With reader
                fMTIDOrdinal = .GetOrdinal("fMTID")
                fMTCodeOrdinal = .GetOrdinal("fMTCODE")
                fCaptionOrdinal = .GetOrdinal("fCAPTION")
                fUnitOrdinal = .GetOrdinal("fUNIT")
                fDepOrdinal = .GetOrdinal("fFADEPARTMENT")
                fEmplCodeOrdinal = .GetOrdinal("fEMPLCODE")
                fEmplIDOrdinal = .GetOrdinal("fEMPLID")
                fEmplNameOrdinal = .GetOrdinal("EMPLNAME")

                fGroupOrdinal = .GetOrdinal("fGROUP")
                fDescriptionOrdinal = .GetOrdinal("fDESCR")
                fExpMethodOrdinal = .GetOrdinal("fEXPMETHOD")
                fQtyOrdinal = .GetOrdinal("QTY")
                fCostSummOrdinal = .GetOrdinal("COSTSUMM")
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

            ' A new dictionary is created for each fill, so rows from an earlier run are not
            ' carried over.
            FirstMTTurnOversRowsList = New Generic.Dictionary(Of String, QWTurnOversRow)
        End Sub

        Protected Overrides Sub ProcessDataReaderRow(ByVal reader As System.Data.SqlClient.SqlDataReader)
            Dim nRow As New QWTurnOversRow()
            Dim IDKey$ = ""

            With nRow
                .QWID = reader.GetInt32(fMTIDOrdinal)
                .QWCode = reader.GetString(fMTCodeOrdinal)
                .Caption = reader.GetString(fCaptionOrdinal)
                .Unit = reader.GetString(fUnitOrdinal)
                ' A unit code with no entry in the dictionary keeps UnitBrief at its empty
                ' default.
                If QntUnits.ContainsKey(.Unit) Then
                    .UnitBrief = QntUnits.Item(.Unit)
                End If

                .Department = reader.GetString(fDepOrdinal)
                .EmployeeCode = reader.GetString(fEmplCodeOrdinal)
                .EmployeeName = reader.GetString(fEmplNameOrdinal)
                .EmployeeID = reader.GetInt32(fEmplIDOrdinal)
                .MaterialGroup = reader.GetString(fGroupOrdinal)
                .Description = reader.GetString(fDescriptionOrdinal)
                .MTExpMethod = reader.GetString(fExpMethodOrdinal)

                .QWAccCode = sQWOffBalanceAcc

                If ShowByDifferentParties Then
                    .PartyBase = reader.GetGuid(fPartyBaseOrdinal)
                    .PartyRow = reader.GetInt32(fPartyRowOrdinal)

                    ' These rows keep PartyBase and PartyRow from the reader, but the income,
                    ' document and cost columns are not read. PartyPartID becomes -1, and
                    ' PartyCost, PartyCostVAT and PartyVAT stay at their defaults.
                    If .MTExpMethod = "5" Then
                        'списаны одноразово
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
                        Dim fDocType As Byte = reader.GetByte(fDocTypeOrdinal)
                        ' A stored document type of 0 gives an empty string; any other value is
                        ' turned into text by DecodeDocType.
                        .DocType = If(fDocType = 0, "", DecodeDocType(fDocType, False))
                        .PartyCost = reader.GetDecimal(fPartyCostOrdinal)
                        .PartyCostVAT = reader.GetDecimal(fPartyCostVATOrdinal)
                        .PartyVAT = reader.GetBoolean(fPartyVATOrdinal)
                    End If
                End If

                ' QTY and COSTSUMM are the remainders at DateEnd. The sum is rounded to 2 decimals
                ' before the start remainder is derived from it.
                .EndRemQuantity = reader.GetDecimal(fQtyOrdinal)
                .EndRemSum = reader.GetDecimal(fCostSummOrdinal).RoundAs(2)

                ' For QWID 15, Department "D1 ", EmployeeID 7, an empty PartyBase and PartyRow 3,
                ' the key is "15!D1!7!00000000-0000-0000-0000-000000000000!3!". It must match the
                ' key built in AfterFillRows character for character, or the row's turnovers will
                ' not be found.
                IDKey =
                    .QWID.ToString.Trim & "!" &
                    .Department.Trim & "!" &
                    .EmployeeID.ToString.Trim & "!" &
                    .PartyBase.ToString & "!" &
                    .PartyRow & "!"

                FirstMTTurnOversRowsList.Add(IDKey, nRow)

            End With
        End Sub

        Protected Overrides Sub AfterFillRows(ByVal callback As Core.RowProcessedCallback)
            'получим обороты за нужный период 
            Dim TurnOversList = BOS.CS.CreateRSForQWTurnOvers(DateBegin, DateEnd, Department, QWID, MaterialGroup, EmplID, ShowByDifferentParties)

            Dim OverRows As List(Of QWTurnOversRow) = Nothing
            Dim OverRowsKey As String = ""

            ' Rebuilds each row's key in the same format as ProcessDataReaderRow (Department
            ' trimmed, integer fields as text) so that it matches the keys in TurnOversList.
            For Each fMatFirstRemains In FirstMTTurnOversRowsList
                OverRowsKey =
                fMatFirstRemains.Value.QWID.ToString.Trim & "!" &
                fMatFirstRemains.Value.Department.Trim & "!" &
                fMatFirstRemains.Value.EmployeeID.ToString.Trim & "!" &
                fMatFirstRemains.Value.PartyBase.ToString & "!" &
                fMatFirstRemains.Value.PartyRow.ToString.Trim & "!"
                ' A row with no matching turnovers keeps zero debit and credit totals, so its
                ' start remainder equals its end remainder.
                If TurnOversList.TryGetValue(OverRowsKey, OverRows) Then
                    For Each fTurnOversRow In OverRows
                        ' DbCr True counts as a debit (incoming) and False as a credit (outgoing).
                        ' Each turnover sum is rounded to 2 decimals before it is added, so the
                        ' totals are sums of rounded values.
                        If fTurnOversRow.DbCr Then
                            fMatFirstRemains.Value.TurnOverDbQuantity += fTurnOversRow.TurnOverQuantity
                            fMatFirstRemains.Value.TurnOverDbSum += fTurnOversRow.TurnOverSum.RoundAs(2)
                        Else
                            fMatFirstRemains.Value.TurnOverCrQuantity += fTurnOversRow.TurnOverQuantity
                            fMatFirstRemains.Value.TurnOverCrSum += fTurnOversRow.TurnOverSum.RoundAs(2)
                        End If
                    Next
                End If
            Next

            For Each fMatFirstRemains In FirstMTTurnOversRowsList
                'If there are no turnovers for a period 
                If fMatFirstRemains.Value.TurnOverDbQuantity <> 0 OrElse fMatFirstRemains.Value.TurnOverCrQuantity <> 0 OrElse fMatFirstRemains.Value.EndRemQuantity <> 0 Then
                    'we do not add to result
                    fMatFirstRemains.Value.StartRemQuantity =
                        fMatFirstRemains.Value.EndRemQuantity -
                        fMatFirstRemains.Value.TurnOverDbQuantity +
                        fMatFirstRemains.Value.TurnOverCrQuantity

                    ' Same formula for money. For example, end 150.00, debit 40.00 and credit
                    ' 25.50 give 135.50.
                    fMatFirstRemains.Value.StartRemSum =
                        fMatFirstRemains.Value.EndRemSum -
                        fMatFirstRemains.Value.TurnOverDbSum +
                        fMatFirstRemains.Value.TurnOverCrSum

                    ' The zero check avoids dividing by zero. When the flag is off or the start
                    ' quantity is zero, Cost keeps its prior value. For example, StartRemSum 100
                    ' and StartRemQuantity 3 give Cost 33.3333 after rounding to 4 decimals.
                    If ShowByDifferentParties AndAlso
                       fMatFirstRemains.Value.StartRemQuantity <> 0 Then
                        'calculate cost price by StartRemSum and StartRemQuantity
                        fMatFirstRemains.Value.Cost =
                            (fMatFirstRemains.Value.StartRemSum /
                             fMatFirstRemains.Value.StartRemQuantity).
                            RoundAs(4)

                    End If
                    ' Only rows that pass the quantity filter above reach the result. A row whose
                    ' three quantities are all zero is left out.
                    AddRow(fMatFirstRemains.Value)
                End If
            Next
        End Sub

    End Class

End Namespace
