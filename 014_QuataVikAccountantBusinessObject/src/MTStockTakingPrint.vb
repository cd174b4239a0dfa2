' Builds a print model for a stock-taking document. The constructor copies header and commission
' fields, resolves the storage and company details, and turns each material line into a rounded
' grid row. Lines whose counted and book quantities differ also get a row in a second
' deficit/surplus list. Grand totals, the row count and their word forms are computed from those
' two lists after the loop, so they reflect the rounded row values.
Imports System.ComponentModel
Imports QuataVik.Core

Public Class MTStockTakingPrint
    Sub New(Doc As MTStockTaking, BOS As BusinessObjectsServer)

        Dim MTRow As PrintUtils.MTStockTakingMTListGridRow
        Dim MTColStRow As PrintUtils.MTColStListGridRow
        Dim Rec = DirectCast(Doc, MTStockTaking)

        ' An unset date leaves DocDate as the empty string instead of a formatted default date.
        If Rec.DocDate <> Nothing Then
            Me.DocDate = Rec.DocDate.FormatDDMMYY
        End If
        Me.DocNum = Rec.DocNum
        ' The code is written onto the default StoragesRow from the property initializer, so if
        ' the cache lookup below finds nothing, the printout still shows the storage code.
        Me.Storage.Code = Rec.Storage.Trim
        Dim Storage = BOS.Cache.Storages.GetStorageByCode(Me.Storage.Code, True)
        If Storage IsNot Nothing Then
            Me.Storage = Storage
        End If
        Me.Comment = Rec.Comment.Trim

        Me.CommissionHeadName = Rec.CommissionHeadName
        Me.CommissionHeadPosition = Rec.CommissionHeadPosition
        Me.CommissionMember1Name = Rec.CommissionMember1Name
        Me.CommissionMember1Position = Rec.CommissionMember1Position
        Me.CommissionMember2Name = Rec.CommissionMember2Name
        Me.CommissionMember2Position = Rec.CommissionMember2Position

        ' The counter starts at 1 and is incremented after each line, so it ends one past the
        ' number of lines; this is why the count below uses RowCount - 1, giving 0 for an empty
        ' list.
        Dim RowCount = 1
        For Each Spec In Doc.MTList
            ' Quantities are rounded to 4 decimals and sums to 2, and both the comparison and the
            ' totals below use these rounded values.
            MTRow = New PrintUtils.MTStockTakingMTListGridRow() With {
                .RowNumber = RowCount,
                .Code = Spec.MTCode,
                .Name = Spec.MTName,
                .UnitBrief = Spec.UnitBrief,
                .ActualQty = Spec.ActualQuantity.RoundAs(4),
                .ActualSumm = Spec.ActualSumma.RoundAs(2),
                .AccQty = Spec.AccQuantity.RoundAs(4),
                .AccSumm = Spec.AccSumma.RoundAs(2)
            }
            ' The full name is taken from the line, else from the cached material's FullCaption,
            ' else its Caption; if the material is not found, FullName keeps its default.
            If String.IsNullOrWhiteSpace(Spec.FullName) Then
                Dim MT = BOS.Cache.Materials.GetMaterialByID(Spec.MTID, True)
                If MT IsNot Nothing Then
                    MTRow.FullName = If(String.IsNullOrWhiteSpace(MT.FullCaption), MT.Caption, MT.FullCaption)
                End If
            Else
                MTRow.FullName = Spec.FullName
            End If
            Me.MTList.Add(MTRow)
            With MTRow
                ' Only lines whose rounded quantities differ get a deficit/surplus row, so the row
                ' numbers here are consecutive within that list and need not match MTList numbers.
                If .AccQty <> .ActualQty Then
                    MTColStRow = New PrintUtils.MTColStListGridRow()
                    MTColStRow.RowNumber = MTColStList.Count + 1
                    MTColStRow.Code = .Code
                    MTColStRow.Name = .Name
                    MTColStRow.FullName = .FullName
                    MTColStRow.UnitBrief = .UnitBrief
                    ' The sign of the line's own variance picks the column. For example, book 10
                    ' and counted 7 give variance -3, so DeficitQTY is 3 and DeficitSumm is
                    ' AccSumm minus ActualSumm; a positive variance fills the surplus columns with
                    ' ActualSumm minus AccSumm.
                    If Spec.VarianceQuantity < 0 Then
                        MTColStRow.DeficitQTY = Math.Abs(Spec.VarianceQuantity)
                        MTColStRow.DeficitSumm = .AccSumm - .ActualSumm
                    Else
                        MTColStRow.SurplusQTY = Spec.VarianceQuantity
                        MTColStRow.SurplusSumm = .ActualSumm - .AccSumm
                    End If
                    Me.MTColStList.Add(MTColStRow)
                End If
            End With

            RowCount = RowCount + 1
        Next
        ' Totals add up the already-rounded row values, then round again to the same precision.
        Me.TotalActualValue = Me.MTList.Sum(Function(row) row.ActualSumm).RoundAs(2)
        Me.TotalActualQuantity = Me.MTList.Sum(Function(row) row.ActualQty).RoundAs(4)
        Me.TotalAccValue = Me.MTList.Sum(Function(row) row.AccSumm).RoundAs(2)
        Me.TotalAccQuantity = Me.MTList.Sum(Function(row) row.AccQty).RoundAs(4)
        Me.TotalDeficitSumm = Me.MTColStList.Sum(Function(row) row.DeficitSumm).RoundAs(2)
        Me.TotalDeficitQuantity = Me.MTColStList.Sum(Function(row) row.DeficitQTY).RoundAs(4)
        Me.TotalSurPlusSumm = Me.MTColStList.Sum(Function(row) row.SurplusSumm).RoundAs(2)
        Me.TotalSurplusQuantity = Me.MTColStList.Sum(Function(row) row.SurplusQTY).RoundAs(4)
        Me.RowCount = (RowCount - 1)
        ' Each word-form pair calls STOC with the same arguments except the final flag, True for
        ' the first property and False for the Eng one.
        Me.RowCountInWords = CDec(RowCount - 1).STOC(" ", "", True, True)
        Me.RowCountInWordsEng = CDec(RowCount - 1).STOC(" ", "", True, False)
        Me.TotalActualQuantityInWords = Me.TotalActualQuantity.STOC(Core.Resources.WholeWord, "", True, True)
        Me.TotalActualQuantityInWordsEng = Me.TotalActualQuantity.STOC(Core.Resources.WholeWord, "", True, False)
        Me.TotalActualValueInWords = Me.TotalActualValue.STOC(Resources.Resources.Dram, Resources.Resources.Luma, True, True)
        Me.TotalActualValueInWordsEng = Me.TotalActualValue.STOC(Resources.Resources.Dram, Resources.Resources.Luma, True, False)

        ' Company requisites are loaded last, through the same business-objects server used for
        ' the cache lookups.
        Me.Company = New PrintUtils.CompanyRequisites(BOS)

    End Sub

    Public Property Company As PrintUtils.CompanyRequisites
    Public Property DocNum As String = ""
    Public Property DocDate As String = ""
    Public Property Comment As String = ""
    Public Property TotalActualQuantity As Decimal = 0
    Public Property TotalActualQuantityInWords As String = ""
    Public Property TotalActualQuantityInWordsEng As String = ""
    Public Property TotalActualValue As Decimal = 0
    Public Property TotalActualValueInWords As String = ""
    Public Property TotalActualValueInWordsEng As String = ""
    Public Property TotalAccQuantity As Decimal = 0
    Public Property TotalAccValue As Decimal = 0
    Public Property TotalDeficitQuantity As Decimal = 0
    Public Property TotalDeficitSumm As Decimal = 0
    Public Property TotalSurplusQuantity As Decimal = 0
    Public Property TotalSurPlusSumm As Decimal = 0
    Public Property RowCountInWords As String = ""
    Public Property RowCountInWordsEng As String = ""
    Public Property RowCount As String = ""
    Public Property CommissionHeadPosition As String = ""
    Public Property CommissionHeadName As String = ""
    Public Property CommissionMember1Position As String = ""
    Public Property CommissionMember1Name As String = ""
    Public Property CommissionMember2Position As String = ""
    Public Property CommissionMember2Name As String = ""
    Public Property MTList As New BindingList(Of PrintUtils.MTStockTakingMTListGridRow)
    Public Property MTColStList As New BindingList(Of PrintUtils.MTColStListGridRow)
    Public Property Storage As New Directories.StoragesRow

End Class
