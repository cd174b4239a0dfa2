' Three import routines turn an XML element from an older trade system into a cash-in, cash-out or
' material expense document, store it in its own transaction, and record the outcome in a shared
' report list. Each method walks the child elements of Doc once, copying values into a new
' document object and checking codes against myBOS.Cache, and throws ASException at the first
' problem. On success the document is stored flagged as imported between BeginTrans and
' CommitTrans, a "Yes" row is appended and SuccImpCount grows. On any exception RollBackTrans is
' called, a "No" row with the exception message is appended and MatchedCount grows, so the ByRef
' counters accumulate across many calls.
Imports System
Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports QuataVik.Accountant.BusinessObjects.AM.Reports.Constants
Imports QuataVik.Core.CommonIter
Imports QuataVik.Accountant.BusinessObjects.AM
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.AM.Reports
Imports QuataVik.Accountant.BusinessObjects.BS
Imports QuataVik.Accountant.BusinessObjects.General
Imports QuataVik.Trade.TradeClientServer.B2B

Partial Public Class CommonServices
    Inherits Core.CommonServicesBase

    ''' <summary>
    ''' Imports one cash-in document. Element names not listed in the Select are ignored. CashDesk
    ''' must come before CurrencyCode in the XML, because the currency check compares against the
    ''' CurrCode that CashDesk sets.
    ''' </summary>
    Public Sub XMLImportTradeCashInDoc6(Doc As XElement, RepRows As List(Of ImportFromOldTradeRepRow), ByRef SuccImpCount As Long, ByRef MatchedCount As Long)

        ' Created before Try so the Catch block can still label the failed row with its date and
        ' number. If the failure happened before those elements were read, the row shows whatever
        ' values a new CashIn holds.
        Dim cashin As New CashIn(myBOS)
        Try
            With cashin
                For Each desc As XElement In Doc.Elements
                    Select Case desc.Name.LocalName
                        Case "CashDesk"
                            ' An empty or whitespace-only cash code fails the whole document with
                            ' the FieldIsEmpty message.
                            If String.IsNullOrWhiteSpace(desc.Value) Then
                                Throw New Core.ASException(String.Format(Core.Resources.FieldIsEmpty, Core.Resources.Cash))
                            Else
                                ' The cash desk is looked up by its trimmed code, and that desk's
                                ' currency becomes the document currency. The CurrencyCode element
                                ' only checks against it and never sets it.
                                Dim cash = myBOS.Cache.Cashes.GetCashByCode(desc.Value.Trim)
                                If Not cash Is Nothing Then
                                    .CashDesk = desc.Value.Trim
                                    .CurrCode = cash.Curr
                                Else
                                    Throw New Core.ASException(String.Format(Resources.Resources.InvalidCashCode, desc.Value.Trim))
                                End If
                            End If
                        Case "DocumentDate"
                            ' CDate parses with the current culture, and an unparsable date raises
                            ' an exception that the Catch turns into a failed report row.
                            .DocDate = CDate(desc.Value)
                        Case "DocumentNumber"
                            .DocNum = desc.Value.Trim
                        Case "CurrencyCode"
                            ' The check is exact, with only the element value trimmed. For
                            ' example, a desk whose currency is X and an element saying Y throws
                            ' InvalidCurrencyForCash naming the desk and Y.
                            If .CurrCode <> desc.Value.Trim Then
                                Throw New Core.ASException(String.Format(Resources.Resources.InvalidCurrencyForCash, cashin.CashDesk, desc.Value.Trim))
                            End If
                        Case "Amount"
                            ' Summ and SummNCC are taken independently from the XML, and neither
                            ' is derived from the other here.
                            .Summ = CDec(desc.Value)
                        Case "AmountNCC"
                            .SummNCC = CDec(desc.Value)
                        Case "PartnerCode"
                            .PartnerCode = desc.Value.Trim
                        Case "PayerName"
                            .PayerName = desc.Value.Trim
                        Case "Base"
                            .Base = desc.Value.Trim
                        Case "Appendix"
                            .Attached = desc.Value.Trim
                        Case "ECRCheckNumber"
                            ' Unlike the other text fields, the ECR check number is stored without
                            ' trimming.
                            .ECRCheckNum = desc.Value
                    End Select
                Next
                ' The transaction opens only after every element has been parsed and validated, so
                ' a rejected document never reaches Store.
                myBOS.BeginTrans()
                .Store(New Core.StoreRequest() With {.IsImported = True,
                    .DocLogComment = Resources.Resources.ImportedFromASTradeNewLogComment})
                myBOS.CommitTrans()
                ' The report key joins the formatted document date and the document number with a
                ' comma, and the same key is used for failures.
                RepRows.Add(New ImportFromOldTradeRepRow() With {.Imported = Core.Resources.Yes,
                    .Type = Core.Resources.DocCashInShort,
                  .DocNumOrCode = cashin.DocDate.FormatDDMMYY + ", " + cashin.DocNum,
                  .Reason = ""})
                SuccImpCount += 1
            End With
        Catch ex As Exception
            ' Reached for any exception, including those raised during parsing before BeginTrans
            ' was called.
            myBOS.RollBackTrans()
            If Not cashin Is Nothing Then
                RepRows.Add(New ImportFromOldTradeRepRow() With {.Imported = Core.Resources.No,
                    .Type = Core.Resources.DocCashInShort,
                  .DocNumOrCode = cashin.DocDate.FormatDDMMYY + ", " + cashin.DocNum,
                  .Reason = ex.Message})
                ' Failed documents are tallied in MatchedCount. SuccImpCount counts only stored
                ' ones.
                MatchedCount += 1
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors the cash-in import, with ReceiverName in place of PayerName, Appendix mapped to
    ''' Appendix instead of Attached, and no ECR check number. The same CashDesk-before-CurrencyCode
    ''' ordering applies.
    ''' </summary>
    Public Sub XMLImportTradeCashOutDoc6(Doc As XElement, RepRows As List(Of ImportFromOldTradeRepRow), ByRef SuccImpCount As Long, ByRef MatchedCount As Long)

        Dim cashout As New CashOut(myBOS)
        Try
            With cashout
                For Each desc As XElement In Doc.Elements
                    Select Case desc.Name.LocalName
                        Case "CashDesk"
                            If String.IsNullOrWhiteSpace(desc.Value) Then
                                Throw New Core.ASException(String.Format(Core.Resources.FieldIsEmpty, Core.Resources.Cash))
                            Else
                                Dim cash = myBOS.Cache.Cashes.GetCashByCode(desc.Value.Trim)
                                If Not cash Is Nothing Then
                                    .CashDesk = desc.Value.Trim
                                    .CurrCode = cash.Curr
                                Else
                                    Throw New Core.ASException(String.Format(Resources.Resources.InvalidCashCode, desc.Value.Trim))
                                End If
                            End If
                        Case "DocumentDate"
                            .DocDate = CDate(desc.Value)
                        Case "DocumentNumber"
                            .DocNum = desc.Value.Trim
                        Case "CurrencyCode"
                            ' The desk currency set from the cache must equal the trimmed
                            ' CurrencyCode element, otherwise the document is rejected.
                            If .CurrCode <> desc.Value.Trim Then
                                Throw New Core.ASException(String.Format(Resources.Resources.InvalidCurrencyForCash, cashout.CashDesk, desc.Value.Trim))
                            End If
                        Case "Amount"
                            .Summ = CDec(desc.Value)
                        Case "AmountNCC"
                            .SummNCC = CDec(desc.Value)
                        Case "PartnerCode"
                            .PartnerCode = desc.Value.Trim
                        Case "ReceiverName"
                            .ReceiverName = desc.Value.Trim
                        Case "Base"
                            .Base = desc.Value.Trim
                        Case "Appendix"
                            .Appendix = desc.Value.Trim
                    End Select
                Next
                ' Store runs only after all fields validate, and it gets the same imported flag
                ' and log comment as cash-in.
                myBOS.BeginTrans()
                .Store(New Core.StoreRequest() With {.IsImported = True,
                    .DocLogComment = Resources.Resources.ImportedFromASTradeNewLogComment})
                myBOS.CommitTrans()
                RepRows.Add(New ImportFromOldTradeRepRow() With {.Imported = Core.Resources.Yes,
                    .Type = Core.Resources.DocCashOutShort,
                  .DocNumOrCode = cashout.DocDate.FormatDDMMYY + ", " + cashout.DocNum,
                  .Reason = ""})
                SuccImpCount += 1
            End With
        Catch ex As Exception
            ' Called for every exception, whether or not a transaction was opened.
            myBOS.RollBackTrans()
            If Not cashout Is Nothing Then
                RepRows.Add(New ImportFromOldTradeRepRow() With {.Imported = Core.Resources.No,
                    .Type = Core.Resources.DocCashOutShort,
                  .DocNumOrCode = cashout.DocDate.FormatDDMMYY + ", " + cashout.DocNum,
                  .Reason = ex.Message})
                MatchedCount += 1
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Imports a material expense document with a storage and a specification of material rows. It
    ''' is stored as a draft, unlike the cash documents.
    ''' </summary>
    Public Sub XMLImportTradeMTExpenseDoc6(Doc As XElement, RepRows As List(Of ImportFromOldTradeRepRow), ByRef SuccImpCount As Long, ByRef MatchedCount As Long)

        Dim mtexp As New MTExpense(myBOS)
        Try
            With mtexp
                For Each desc As XElement In Doc.Elements
                    Select Case desc.Name.LocalName
                        Case "DocumentDate"
                            .DocDate = CDate(desc.Value)
                        Case "DocumentNumber"
                            .DocNum = desc.Value.Trim
                        Case "Storage"
                            .Storage = desc.Value.Trim
                            If String.IsNullOrWhiteSpace(.Storage) Then
                                Throw New Core.ASException(String.Format(Core.Resources.FieldIsEmpty, Core.Resources.Storage))
                            End If
                            ' An unknown storage code rejects the document even though the code
                            ' itself is not blank.
                            If IsNothing(myBOS.Cache.Storages.GetStorageByCode(.Storage, True)) Then
                                Throw New Core.ASException(String.Format(Resources.Resources.StorageNotExist, mtexp.Storage))
                            End If
                        Case "Comment"
                            .Comment = desc.Value.Trim
                        Case "Trust"
                            .Trust = desc.Value.Trim
                        Case "Mediator"
                            .Mediator = desc.Value.Trim
                        Case "Machine"
                            .Machine = desc.Value.Trim
                        Case "ChiefAccountant"
                            .Chief = desc.Value.Trim
                        Case "Allower"
                            .Allower = desc.Value.Trim
                        Case "Demand"
                            .Demand = desc.Value.Trim
                        Case "Specification"
                            ' Row numbering is zero-based. For three rows, RowNum and RowId become
                            ' 0, 1 and 2, and MaxRowId ends at 3.
                            Dim rownum As Integer = 0
                            For Each row As XElement In desc.Elements
                                Dim MTExpenseSpecificationRow As New MTExpense.MTExpenseSpecificationRow(mtexp)
                                Dim material As MaterialsCacheRow = Nothing
                                With MTExpenseSpecificationRow
                                    For Each spec As XElement In row.Elements
                                        Select Case spec.Name.LocalName
                                            Case "MTCode"
                                                .MTCode = spec.Value.Trim
                                            Case "Unit"
                                                ' The material is looked up only when Unit is read,
                                                ' using the MTCode seen so far. MTCode must
                                                ' therefore come before Unit in each row. If the
                                                ' material is not found, the unit check and the
                                                ' later fraction check are both skipped without
                                                ' error.
                                                material = myBOS.Cache.Materials.GetMaterialByCode(.MTCode, True)
                                                If Not IsNothing(material) Then
                                                    If material.Unit.Trim <> spec.Value.Trim Then
                                                        Throw New Core.ASException(String.Format(Resources.Resources.QntUnitMismatch, material.MTCode, spec.Value.Trim, material.Unit.Trim))
                                                    End If
                                                End If
                                            Case "Quantity"
                                                ' The quantity passes through RoundAs(4) before the
                                                ' fraction test. For a unit without fractions, 3
                                                ' passes, but 2.5 throws because Fix(2.5) is 2. The
                                                ' test needs the material found at Unit, so a row
                                                ' with Quantity before Unit escapes it.
                                                .Quantity = CDec(spec.Value).RoundAs(4)
                                                If Not IsNothing(material) Then
                                                    Dim qntunit = myBOS.Cache.QntUnits.GetQntUnitByCode(material.Unit, True)
                                                    If Not IsNothing(qntunit) Then
                                                        If Not qntunit.Fraction AndAlso .Quantity <> Fix(.Quantity) Then
                                                            Throw New Core.ASException(String.Format(Resources.Resources.MTQntUnitHavntFractionalPart, material.MTCode))
                                                        End If
                                                    End If
                                                End If
                                        End Select
                                    Next
                                    ' Every imported row gets automatic party selection, since the
                                    ' XML has no element that sets PartyMethod.
                                    .PartyMethod = Core.Resources.AutoSelection
                                    .RowNum = rownum
                                    .RowId = rownum
                                End With
                                rownum += 1
                                ' This With block has ended, so MTList belongs to mtexp. RowNum
                                ' was assigned before the increment, which keeps the row numbers
                                ' zero-based.
                                .MTList.Add(MTExpenseSpecificationRow)
                            Next
                            ' An empty Specification leaves MTList untouched and sets MaxRowId to
                            ' 0.
                            .MaxRowId = rownum
                    End Select
                Next
                myBOS.BeginTrans()
                ' MakeDraft is requested only for the material expense, in addition to the
                ' imported flag and log comment.
                .Store(New Core.StoreRequest() With {.IsImported = True,
                    .DocLogComment = Resources.Resources.ImportedFromASTradeNewLogComment,
                    .MakeDraft = True})
                myBOS.CommitTrans()
                RepRows.Add(New ImportFromOldTradeRepRow() With {.Imported = Core.Resources.Yes,
                    .Type = Core.Resources.DocMTExpenseShort,
                  .DocNumOrCode = mtexp.DocDate.FormatDDMMYY + ", " + mtexp.DocNum,
                  .Reason = ""})
                SuccImpCount += 1
            End With
        Catch ex As Exception
            ' Any failure in parsing, in a specification row or in Store is rolled back here and
            ' reported with the exception text.
            myBOS.RollBackTrans()
            If Not mtexp Is Nothing Then
                RepRows.Add(New ImportFromOldTradeRepRow() With {.Imported = Core.Resources.No,
                    .Type = Core.Resources.DocMTExpenseShort,
                  .DocNumOrCode = mtexp.DocDate.FormatDDMMYY + ", " + mtexp.DocNum,
                  .Reason = ex.Message})
                ' A failed material expense is counted in MatchedCount, just like the failed cash
                ' documents.
                MatchedCount += 1
            End If
        End Try
    End Sub

End Class
