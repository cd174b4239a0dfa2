' Builds a print-ready snapshot of a material income document. The constructor copies header
' fields from an MTIncome and resolves the supplier, storage, material names and analytic captions
' through the BusinessObjectsServer cache. It then turns each document line into an
' MTIncomeGridRow. Before the lines are built, one SQL query collects cost sums per row; each row
' looks up its RowID there to get MatRepSum and SelfCost. Line amounts keep their
' document-currency value and are also converted with the document exchange rate, and totals are
' summed over the finished list.
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.PrintUtils

Public Class MTIncomePrint
	Implements IAnalyticable

	Public Property Company As CompanyRequisites
	Public Property DocNum As String = String.Empty
	Public Property DocDate As String = String.Empty
	Public Property Comment As String = String.Empty
	Public Property Supplier As SupplierInfo
	Public Property InvoiceNumber As String = String.Empty
	Public Property StorageIncome As Directories.StoragesRow

	Public Property TotalQty As Decimal = 0D
	Public Property TotalCost As Decimal = 0D
	Public Property TotalSumm As Decimal = 0D
	Public Property TotalCostCur As Decimal = 0D
	Public Property TotalSummCur As Decimal = 0D

	Public Property Mediator As String = String.Empty
	Public Property Allower As String = String.Empty
	Public Property ChiefAccountantFIO As String = String.Empty
	Public Property Respons As String = String.Empty
	Public Property Trust As String = String.Empty
	Public Property Machine As String = String.Empty

	Public Property AnalyticGroup1Code As String = String.Empty Implements IAnalyticable.AnalyticGroup1Code
	Public Property AnalyticGroup1Caption As String = String.Empty Implements IAnalyticable.AnalyticGroup1Caption
	Public Property AnalyticGroup2Code As String = String.Empty Implements IAnalyticable.AnalyticGroup2Code
	Public Property AnalyticGroup2Caption As String = String.Empty Implements IAnalyticable.AnalyticGroup2Caption

	Public Property MTList As System.ComponentModel.BindingList(Of MTIncomeGridRow)

	''' <summary>
	''' Maps a document RowID to its summed cost. It is filled once in the constructor before the
	''' row loop, which reads it with TryGetValue.
	''' </summary>
	Private RowIDCostSumsDictionary As Dictionary(Of Integer, Decimal)

	Public Sub New(ByVal Doc As MTIncome, ByVal BOS As BusinessObjectsServer)

		Dim ExRateBase As Decimal = 0D
           Dim ExRate As Decimal = 0D

		MTList = New System.ComponentModel.BindingList(Of MTIncomeGridRow)
		' Created up front so the assignments below always have an object, even when the cache
		' lookups find nothing.
		StorageIncome = New Directories.StoragesRow
		Supplier = New SupplierInfo

		Dim mtRow As MTIncomeGridRow

		With Doc

			ExRateBase = .CurrExChngBase
               ExRate = .CurrExChngRate

			' A MinValue date leaves DocDate as String.Empty.
			If .DocDate <> Date.MinValue Then
				DocDate = .DocDate.FormatDDMMYY
			End If

			DocNum = .DocNum.Trim
			Comment = .Comment.Trim

			AnalyticGroup1Code = .AnalyticGroup1
			AnalyticGroup2Code = .AnalyticGroup2
			AnalyticGroup1Caption = Utils.GetAnalyticCaptionByCode(BOS, .AnalyticGroup1, True)
               AnalyticGroup2Caption = Utils.GetAnalyticCaptionByCode(BOS, .AnalyticGroup2, False)

               If Not String.IsNullOrWhiteSpace(.PartnerCode) Then
				Dim ptr As Directories.PartnersCacheRow = Nothing
                   If .PartnerID = -1 Then
                       ptr = BOS.Cache.Partners.GetPartnerByCode(.PartnerCode, True)
                   Else
                       ptr = BOS.Cache.Partners.GetPartnerByID(.PartnerID, True)
                   End If
                   ' On a cache miss FullName and PhoneNumber stay unset, while Code, Name and
                   ' SyntAcc below are copied from the document either way.
                   If ptr IsNot Nothing Then
                       Supplier.FullName = If(String.IsNullOrWhiteSpace(ptr.FullCaption), ptr.Caption, ptr.FullCaption)
                       Supplier.PhoneNumber = ptr.Phone
                   End If
               End If
               Supplier.Code = .PartnerCode
			Supplier.Name = .PartnerName
			Supplier.SyntAcc = .PartnerSyntAcc

			InvoiceNumber = .InvoiceNumber.Trim

			' The code is stored first so the printed storage still carries the document's code
			' when the cache has no match. A found row replaces the whole object.
			StorageIncome.Code = .Storage.Trim
			Dim storageRow As Directories.StoragesRow = BOS.Cache.Storages.GetStorageByCode(StorageIncome.Code, True)
			If storageRow IsNot Nothing Then StorageIncome = storageRow

			Mediator = .Mediator
			Allower = .Allower
			ChiefAccountantFIO = .Chief
			Respons = .Response
			Trust = .Trust.Trim
			Machine = .Machine.Trim

		End With

           ' Must run before the loop, because every row takes its MatRepSum from this dictionary.
           RowIDCostSumsDictionary = GetRowIDCostSumsDictionary(Doc.ISN, BOS)

           For Each t In Doc.MTList
               mtRow = New MTIncomeGridRow With {
                   .Name = t.MTName,
                   .Code = t.MTCode,
                   .IncomeAcc = t.SyntAcc,
                   .UnitBrief = t.UnitBrief
               }

               With mtRow
				If String.IsNullOrWhiteSpace(t.FullName) Then
					Dim mat As Directories.MaterialsCacheRow = BOS.Cache.Materials.GetMaterialByID(t.MTID, True)
					If mat IsNot Nothing Then
						.FullName = If(String.IsNullOrWhiteSpace(mat.FullCaption), mat.Caption, mat.FullCaption)
					End If
                   Else
					.FullName = t.FullName
				End If

				'дробные количества
                   If Doc.StoredInDb AndAlso Not Doc.IsDraftOrDeleted Then
                       If t.UnitFraction Then
                           .Quantity = t.Quantity.RoundAs(4)
                       Else
                           .Quantity = t.Quantity.RoundAs(0)
                       End If
                   Else
                       .Quantity = t.Quantity
                   End If

                   ' Other VAT types, and lines without the VAT flag, use Summa unchanged.
                   If Doc.VATType = "2" AndAlso t.VAT Then
					'из графы "сумма" строки с НДС нам надо вычесть НДС
                       .Summ = t.Summa - BOS.CS.CalcVATAmountByType(t.Summa, Doc.VATType, 2)
				Else
					.Summ = t.Summa
                   End If

                   ' Captured before the conversion below, so SummCur keeps the document-currency
                   ' amount.
                   .SummCur = .Summ.RoundAs(2)

                   ' Converts as amount × rate / base. For example, 100 with rate 450 and base 1
                   ' gives 45000.00.
                   .Summ = CType((.Summ * ExRate) / ExRateBase, Decimal).RoundAs(2)

                   ' With no entry for the RowID, TryGetValue writes the default, so MatRepSum
                   ' becomes 0.
                   RowIDCostSumsDictionary.TryGetValue(t.RowID, .MatRepSum)

                   ' A zero quantity skips all three unit prices, leaving them at their defaults
                   ' instead of dividing by zero. For example, Summ 45000 with Quantity 3 gives
                   ' Cost 15000.0000.
                   If .Quantity <> 0D Then
                       .CostCur = CType(.SummCur / .Quantity, Decimal).RoundAs(4)
                       .Cost = CType(.Summ / .Quantity, Decimal).RoundAs(4)
                       .SelfCost = CType(.MatRepSum / .Quantity, Decimal).RoundAs(4)
                   End If
			End With

			MTList.Add(mtRow)
		Next

           ' Totals add up row values that are already rounded. TotalCost and TotalCostCur are
           ' sums of unit prices, not of amounts.
           TotalCost = CType(MTList.Sum(Function(row) row.Cost), Decimal).RoundAs(4)
           TotalQty = CType(MTList.Sum(Function(row) row.Quantity), Decimal).RoundAs(4)
           TotalSumm = CType(MTList.Sum(Function(row) row.Summ), Decimal).RoundAs(2)
           TotalCostCur = CType(MTList.Sum(Function(row) row.CostCur), Decimal).RoundAs(4)
           TotalSummCur = CType(MTList.Sum(Function(row) row.SummCur), Decimal).RoundAs(2)

           Company = New CompanyRequisites(BOS)

	End Sub

	''' <summary>
	''' Returns a map from RowID to total cost for the document identified by ISN.
	''' </summary>
	Private Function GetRowIDCostSumsDictionary(ISN As Guid, BOS As BusinessObjectsServer) As Dictionary(Of Integer, Decimal)

           Dim result As New Dictionary(Of Integer, Decimal)

           Using com As New SqlClient.SqlCommand
               com.Connection = BOS.Connection
               com.CommandTimeout = BOS.ReportQueryTimeout
               ' Three UNION ALL branches feed the list. The first takes MTHI rows based directly
               ' on the document. The second takes op 'O' rows from documents whose base is this
               ' document. The third takes op 'B' rows from import declaration lists based on it,
               ' matched when the RowID equals the list row or the list row plus 15000, and
               ' credited to the list's base row. The last two keep only positive cost sums.
               com.CommandText = _
                   " WITH LIST AS " & _
                   " ( " & _
                   "     SELECT fROWID, fCOSTSUMM " & _
                   "     FROM MTHI " & _
                   "     WHERE fBASE = @BaseISN " & _
                   "     UNION ALL " & _
                   "     SELECT H.fROWID, H.fCOSTSUMM " & _
                   "     FROM MTHI AS H " & _
                   "     INNER JOIN DOCUMENTS AS D " & _
                   "             ON H.fBASE = D.fISN " & _
                   "     WHERE H.fOP = @OverHeadOp AND D.fBASEISN = @BaseISN AND H.fCOSTSUMM > 0 " & _
                   "     UNION ALL " & _
                   "     SELECT L.fBASEROWID AS fROWID, H.fCOSTSUMM " & _
                   "     FROM MTHI AS H " & _
                   "     INNER JOIN MTIMPORTDECLARATIONLIST AS L " & _
                   "             ON (H.fBASE = L.fISN AND (H.fROWID = L.fROWID OR " & _
                   "                 H.fROWID = L.fROWID + " & 15000 & ")) " & _
                   "     WHERE H.fOP = @ImpDeclOp AND L.fBASEISN = @BaseISN AND H.fCOSTSUMM > 0 " & _
                   " ) " & _
                   " SELECT fROWID, SUM(fCOSTSUMM) AS fCOSTSUMM " & _
                   " FROM LIST " & _
                   " GROUP BY fROWID " & _
                   " ORDER BY fROWID ASC "


               With com.Parameters
                   .Add("@BaseISN", SqlDbType.UniqueIdentifier).Value = ISN
                   ' Single-character operation codes, matched against H.fOP in the second and
                   ' third branches.
                   .Add("@OverHeadOp", SqlDbType.Char, 1).Value = "O"
                   .Add("@ImpDeclOp", SqlDbType.Char, 1).Value = "B"
               End With

               ' GROUP BY yields one row per RowID, so result.Add never meets a duplicate key.
               Using rdr As SqlClient.SqlDataReader = com.ExecuteReader
                   With rdr
                       ' Ordinals are looked up once, outside the read loop.
                       Dim rowIDIndex As Integer = .GetOrdinal("fROWID")
                       Dim costSumIndex As Integer = .GetOrdinal("fCOSTSUMM")

                       While .Read
                           result.Add(
                               .GetInt32(rowIDIndex),
                               .GetDecimal(costSumIndex))
                       End While
                   End With
               End Using
           End Using

           Return result
	End Function

End Class
