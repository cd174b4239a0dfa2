' Builds a read-only print model of an overhead-expense document for materials from a document
' object and a business-objects server. The constructor copies the header fields and resolves
' supplier, storage and analytic captions through the server's caches. It then fills the row list,
' either from the database for saved, active documents or from the document's own in-memory rows.
' Finally it sets both totals from the rows.
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.PrintUtils
Imports QuataVik.Accountant.BusinessObjects.Directories

Public Class MTOverheadExpPrint
    Implements IAnalyticable

    Public Property Company() As CompanyRequisites
    Public Property DocNum() As String = String.Empty
    Public Property DocDate() As String = String.Empty
    Public Property Comment() As String = String.Empty
    Public Property MTIncomeSumm() As Decimal = 0D
    Public Property DistributedSumm() As Decimal = 0D

    Public Property ChiefAccountantFIO() As String = String.Empty

    Public Property AnalyticGroup1Code() As String = String.Empty Implements IAnalyticable.AnalyticGroup1Code
    Public Property AnalyticGroup1Caption() As String = String.Empty Implements IAnalyticable.AnalyticGroup1Caption
    Public Property AnalyticGroup2Code() As String = String.Empty Implements IAnalyticable.AnalyticGroup2Code
    Public Property AnalyticGroup2Caption() As String = String.Empty Implements IAnalyticable.AnalyticGroup2Caption
    ''' <summary>
    ''' Starts as an empty row so its Code can be set first; it is replaced by the cached storage
    ''' row when the lookup finds one.
    ''' </summary>
    Public Property Storage() As New StoragesRow
    Public Property MTList() As New System.ComponentModel.BindingList(Of MTOverheadExpGridRow)
    Public Property Supplier() As New SupplierInfo


    Sub New(ByVal Doc As MTOverheadExp, ByVal BOS As BusinessObjectsServer)
        Dim il As MTOverheadExpGridRow
        Dim comExchangeRate As Decimal = 0D
        Dim baseExchangeRate As Decimal = 0D
        With Doc
            ' The rates convert the header sum as Summ * rate / base, rounded to 2 places; for
            ' example, 1000 * 90 / 1 gives 90000.00.
            baseExchangeRate = .CurrExChngBase
            comExchangeRate = .CurrExChngRate
            Supplier.Code = .SupplierCode.Trim
            Supplier.SyntAcc = .SupplierSyntAcc.Trim
            AnalyticGroup1Code = .AnalyticGroup1
            AnalyticGroup2Code = .AnalyticGroup2
            AnalyticGroup1Caption = Utils.GetAnalyticCaptionByCode(BOS, .AnalyticGroup1, True)
            AnalyticGroup2Caption = Utils.GetAnalyticCaptionByCode(BOS, .AnalyticGroup2, False)

            ' Supplier name, full name and phone stay unset when the supplier code is blank or the
            ' partner is not found.
            If Not String.IsNullOrWhiteSpace(Doc.SupplierCode) Then
                Dim cp As PartnersCacheRow = Nothing

                ' A PartnerID of -1 sends the lookup by code; any other value looks the partner up
                ' by ID.
                If Doc.PartnerID = -1 Then
                    cp = BOS.Cache.Partners.GetPartnerByCode(Doc.SupplierCode, True)
                Else
                    cp = BOS.Cache.Partners.GetPartnerByID(Doc.PartnerID, True)
                End If

                If cp IsNot Nothing Then
                    With cp
                        Supplier.Name = .Caption
                        ' Falls back to the short caption when the full caption is blank, so
                        ' FullName is never left empty for a found partner.
                        Supplier.FullName = If(String.IsNullOrWhiteSpace(.FullCaption), .Caption, .FullCaption)
                        Supplier.PhoneNumber = cp.Phone
                    End With
                End If
            End If

            Me.Company = New CompanyRequisites(BOS)

            Me.DocNum = .DocNum.Trim
            ' A date equal to the type's default is treated as unset, and DocDate stays an empty
            ' string.
            If .DocDate <> Nothing Then
                Me.DocDate = DateExtension.FormatDDMMYY(.DocDate)
            End If
            Me.Comment = .Comment.Trim()

            Me.ChiefAccountantFIO = BOS.Params.ChiefAccountantName

            'Склад
            Storage.Code = .Storage.Trim
            ' Only the code from the document is known at this point; the cache lookup fills in
            ' the remaining storage details.
            Dim CS As StoragesRow = BOS.Cache.Storages.GetStorageByCode(Storage.Code, True)
            If CS IsNot Nothing Then Storage = CS

            'Сумма по заголовку
            MTIncomeSumm = (.Summ * comExchangeRate / baseExchangeRate).RoundAs(2)

        End With

        ' Saved documents that are neither draft nor deleted read their rows from the database,
        ' keeping only rows with fINCLUDE = 1 and ordering them by row number. All other documents
        ' use the rows held in memory.
        If Doc.StoredInDb AndAlso Not Doc.IsDraftOrDeleted Then
            Dim ID As New SqlClient.SqlCommand
            Try
                ID.Connection = BOS.Connection
                ID.CommandTimeout = BOS.ReportQueryTimeout

                'Табл. часть
                ID.CommandText = _
      " SELECT M.fMTCODE, M.fFULLCAPTION, M.fCAPTION AS fMTNAME, " + _
      "        Q.fBRIEF, L.fQUANTITY, " + _
      "        L.fSUMMA, L.fDISTRSUMMA, L.fACC, L.fROWNUM " + _
      " FROM  MTOVERHEADEXPLIST AS L " + _
      "       INNER JOIN MATERIALS AS M ON (L.fMTID = M.fMTID) " + _
      "       INNER JOIN QNTUNIT AS Q ON (Q.fCODE = M.fUNIT) " + _
      " WHERE L.fISN = @ISN AND L.fINCLUDE = 1 " + _
      " ORDER BY L.fROWNUM  ASC "

                ' The document's ISN links its list rows to it through a typed parameter.
                ID.Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = Doc.ISN
                Using rs As SqlClient.SqlDataReader = ID.ExecuteReader
                    ' Column ordinals are resolved once before the loop, so each row is read by
                    ' index.
                    Dim iexUnitBrief As Integer = rs.GetOrdinal("fBRIEF")
                    Dim iexMTCode As Integer = rs.GetOrdinal("fMTCODE")
                    Dim iexMTName As Integer = rs.GetOrdinal("fMTNAME")
                    Dim iexFullName As Integer = rs.GetOrdinal("fFULLCAPTION")
                    Dim iexQuantity As Integer = rs.GetOrdinal("fQUANTITY")
                    Dim iexSumm As Integer = rs.GetOrdinal("fSUMMA")
                    Dim iexDistrSumm As Integer = rs.GetOrdinal("fDISTRSUMMA")
                    Dim iexSyntAcc As Integer = rs.GetOrdinal("fACC")
                    Do While rs.Read
                        il = New MTOverheadExpGridRow
                        With il
                            .Code = rs.GetString(iexMTCode)
                            .Name = rs.GetString(iexMTName)
                            ' As with the supplier, a blank full caption is replaced by the
                            ' material's short name.
                            .FullName = If(String.IsNullOrWhiteSpace(rs.GetString(iexFullName)), rs.GetString(iexMTName), rs.GetString(iexFullName))
                            .UnitBrief = rs.GetString(iexUnitBrief)
                            ' Quantity is rounded to 4 decimal places, while both sums are rounded
                            ' to 2.
                            .Quantity = rs.GetDecimal(iexQuantity).RoundAs(4)
                            .MTIncomeSumm = rs.GetDecimal(iexSumm).RoundAs(2)
                            .DistributedSumm = rs.GetDecimal(iexDistrSumm).RoundAs(2)
                            .SyntAcc = rs.GetString(iexSyntAcc)
                        End With
                        MTList.Add(il)
                    Loop
                End Using
            Finally
                ' The command is disposed in Finally, so it is released even when the query or a
                ' read throws.
                If ID IsNot Nothing Then
                    ID.Dispose()
                End If
            End Try
        Else
            Dim cm As MaterialsCacheRow = Nothing
            ' In-memory rows are copied without rounding; FullName is set only when the material
            ' is found in the cache by its ID.
            For Each el In Doc.MTList
                il = New MTOverheadExpGridRow
                With il
                    .Code = el.MTCode
                    .Name = el.MTName
                    .UnitBrief = el.UnitBrief
                    .Quantity = el.Quantity
                    .MTIncomeSumm = el.Summa
                    .DistributedSumm = el.DistributedSumma
                    .SyntAcc = el.SyntAcc
                End With
                cm = BOS.Cache.Materials.GetMaterialByID(el.MTID, True)
                If cm IsNot Nothing Then
                    il.FullName = If(String.IsNullOrWhiteSpace(cm.FullCaption), cm.Caption, cm.FullCaption)
                End If

                MTList.Add(il)
            Next

        End If
        'Сумма по строкам
        MTIncomeSumm = MTList.Sum(Function(el As MTOverheadExpGridRow) el.MTIncomeSumm).RoundAs(2)
        ' Both totals are the rounded sums of the row values. For example, rows of 100.10 and
        ' 50.25 give 150.35, and an empty list gives 0.
        DistributedSumm = MTList.Sum(Function(el As MTOverheadExpGridRow) el.DistributedSumm).RoundAs(2)
    End Sub

End Class
