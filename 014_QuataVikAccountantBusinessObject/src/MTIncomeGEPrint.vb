' Builds a printable snapshot of an incoming materials document. The constructor trims and copies
' header fields, then looks up the supplier and storage through the BOS cache. It turns each
' specification line into a grid row holding quantity, amount and unit cost, both before and after
' rate conversion, and then totals the rows. All work happens once in the constructor, so the
' properties reflect the document only as it was at that moment.
Imports System.ComponentModel
Imports QuataVik.Core

Public Class MTIncomeGEPrint
    Implements IAnalyticable
    Public Property Company As QuataVik.Accountant.BusinessObjects.PrintUtils.CompanyRequisites
    Public Property DocNum As String = String.Empty
    Public Property DocDate As String = String.Empty
    Public Property Comment As String = String.Empty

    Public Property Supplier As PrintUtils.SupplierInfo
    Public Property StorageIncome As Directories.StoragesRow

    Public Property TotalQty As Decimal = Decimal.Zero
    Public Property TotalCost As Decimal = Decimal.Zero
    Public Property TotalSumm As Decimal = Decimal.Zero

    Public Property TotalCostCur As Decimal = Decimal.Zero
    Public Property TotalSummCur As Decimal = Decimal.Zero

    Public Property AnalyticGroup1Code As String = String.Empty Implements IAnalyticable.AnalyticGroup1Code
    Public Property AnalyticGroup1Caption As String = String.Empty Implements IAnalyticable.AnalyticGroup1Caption
    Public Property AnalyticGroup2Code As String = String.Empty Implements IAnalyticable.AnalyticGroup2Code
    Public Property AnalyticGroup2Caption As String = String.Empty Implements IAnalyticable.AnalyticGroup2Caption
    Public Property MTList As New BindingList(Of PrintUtils.MTIncomeGridRow)

    Sub New(Doc As MTIncomeGE,
            BOS As BusinessObjectsServer)

        Dim CurRate As Decimal = Decimal.Zero
        Dim CurExchangeBase As Decimal = Decimal.Zero

        StorageIncome = New Directories.StoragesRow
        Supplier = New PrintUtils.SupplierInfo

        With Doc
            CurExchangeBase = .CurrExChngBase
            CurRate = .CurrExChngRate
            ' An unset date (Date.MinValue) leaves DocDate as the empty string.
            If Not (.DocDate = Date.MinValue) Then
                Me.DocDate = .DocDate.FormatDDMMYY
            End If
            Me.DocNum = .DocNum.Trim()
            Me.Comment = .Comment.Trim
            Me.AnalyticGroup1Code = .AnalyticGroup1
            Me.AnalyticGroup2Code = .AnalyticGroup2
            Me.AnalyticGroup1Caption = PrintUtils.Utils.GetAnalyticCaptionByCode(BOS, .AnalyticGroup1, True)
            Me.AnalyticGroup2Caption = PrintUtils.Utils.GetAnalyticCaptionByCode(BOS, .AnalyticGroup2, False)

            If Not (String.IsNullOrWhiteSpace(.PartnerCode)) Then
                Dim row As Directories.PartnersCacheRow = Nothing
                ' A PartnerID of -1 makes the lookup use the partner code; any other ID is looked
                ' up directly. FullName prefers FullCaption over Caption, and if no cache row is
                ' found, FullName and PhoneNumber stay unset.
                If (.PartnerID = -1) Then
                    row = BOS.Cache.Partners.GetPartnerByCode(.PartnerCode, True)
                Else
                    row = BOS.Cache.Partners.GetPartnerByID(.PartnerID, True)
                End If
                If (row IsNot Nothing) Then
                    Supplier.FullName = If(String.IsNullOrWhiteSpace(row.FullCaption), row.Caption, row.FullCaption)
                    Supplier.PhoneNumber = row.Phone
                End If
            End If
            Supplier.Code = .PartnerCode
            Supplier.Name = .PartnerName
            Supplier.SyntAcc = .PartnerSyntAcc
            StorageIncome.Code = .Storage.Trim()
            Dim row1 As Directories.StoragesRow = BOS.Cache.Storages.GetStorageByCode(StorageIncome.Code, True)
            ' When the code is not in the cache, StorageIncome stays the fresh row holding only
            ' the trimmed code.
            If (row1 Is Nothing) Then
            Else
                StorageIncome = row1
            End If
        End With
        Dim newRow1 As PrintUtils.MTIncomeGridRow
        Dim rowMaterial As Directories.MaterialsCacheRow
        For Each specRow In Doc.MTList
            newRow1 = New PrintUtils.MTIncomeGridRow With {
                .Name = specRow.MTName,
                .Code = specRow.MTCode,
                .IncomeAcc = specRow.SyntAcc,
                .UnitBrief = specRow.UnitBrief
            }
            With newRow1

                ' A full name stored on the line is used as is; otherwise it comes from the
                ' materials cache, preferring FullCaption over Caption.
                If (String.IsNullOrWhiteSpace(specRow.FullName)) Then
                    rowMaterial = BOS.Cache.Materials.GetMaterialByID(specRow.MTID, True)
                    If (rowMaterial IsNot Nothing) Then
                        .FullName = If(String.IsNullOrWhiteSpace(rowMaterial.FullCaption), rowMaterial.Caption, rowMaterial.FullCaption)
                    End If
                Else
                    .FullName = specRow.FullName
                End If

                ' Rounding applies only to saved documents that are not drafts or deleted.
                ' Fractional units keep four decimals, for example 12.34567 becomes 12.3457; other
                ' units round to whole numbers.
                If (Doc.StoredInDb AndAlso (Not Doc.IsDraftOrDeleted)) Then
                    If (specRow.UnitFraction) Then
                        .Quantity = specRow.Quantity.RoundAs(4)
                    Else
                        .Quantity = specRow.Quantity.RoundAs(0)
                    End If
                Else
                    .Quantity = specRow.Quantity
                End If

                ' With VATType "2" on a VAT-flagged line, the calculated VAT is subtracted, so
                ' Summ excludes it; otherwise Summa is taken unchanged.
                If (Doc.VATType = "2") AndAlso (specRow.VAT) Then
                    .Summ = specRow.Summa - BOS.CS.CalcVATAmountByType(specRow.Summa, Doc.VATType, 2)
                Else
                    .Summ = specRow.Summa
                End If

                ' SummCur keeps the amount before conversion. Summ is then multiplied by the rate
                ' and divided by the exchange base, so 100 at rate 41.5 and base 1 gives 4150.00.
                .SummCur = .Summ.RoundAs(2)

                .Summ = ((.Summ * CurRate) / CurExchangeBase).RoundAs(2)
                ' Lines with zero quantity leave both unit costs unset, which avoids dividing by
                ' zero.
                If .Quantity <> 0 Then
                    .CostCur = (.SummCur / .Quantity).RoundAs(4)
                    .Cost = (.Summ / .Quantity).RoundAs(4)
                End If
            End With
            MTList.Add(newRow1)
        Next

        ' TotalCost and TotalCostCur add up the per-line unit costs; they do not divide the total
        ' amount by the total quantity.
        TotalCost = MTList.Sum(Function(row) row.Cost).RoundAs(4)
        TotalQty = MTList.Sum(Function(row) row.Quantity).RoundAs(4)
        TotalSumm = MTList.Sum(Function(row) row.Summ).RoundAs(2)
        TotalCostCur = MTList.Sum(Function(row) row.CostCur).RoundAs(4)
        TotalSummCur = MTList.Sum(Function(row) row.SummCur).RoundAs(2)

        Company = New PrintUtils.CompanyRequisites(BOS)
    End Sub

End Class
