' Builds a print-ready snapshot of a material revaluation document: header text, company
' requisites, analytic captions and two row lists for a report. The rows come from the database
' history table when the document is stored and is neither a draft nor deleted. Otherwise they
' come from the document's own in-memory specification. The extended list is then copied from the
' base list, with sums and price differences added. All the work happens in the constructor, so
' the object is complete as soon as it is created.
Imports System.ComponentModel
Imports QuataVik.Core

Public Class MTRevaluationPrint
       Implements IAnalyticable

       Public Property Company As PrintUtils.CompanyRequisites

	Public Property DocNum As String = String.Empty
	Public Property DocDate As String = String.Empty
       Public Property Comment As String = String.Empty
       Public Property AnalyticGroup1Code As String = String.Empty Implements IAnalyticable.AnalyticGroup1Code
       Public Property AnalyticGroup1Caption As String = String.Empty Implements IAnalyticable.AnalyticGroup1Caption
       Public Property AnalyticGroup2Code As String = String.Empty Implements IAnalyticable.AnalyticGroup2Code
       Public Property AnalyticGroup2Caption As String = String.Empty Implements IAnalyticable.AnalyticGroup2Caption
       ''' <summary>
       ''' Base rows, one per material line. The constructor fills this list first and then derives
       ''' MTListExt from it, so MTListExt reflects only what MTList holds at that moment.
       ''' </summary>
       Public Property MTList As BindingList(Of PrintUtils.MTRevaluationGridRow) = New BindingList(Of PrintUtils.MTRevaluationGridRow)()
	Public Property MTListExt As BindingList(Of PrintUtils.MTRevaluationExtGridRow) = New BindingList(Of PrintUtils.MTRevaluationExtGridRow)()
	Sub New(Doc As MTRevaluation, BOS As BusinessObjectsServer)
           Dim r As PrintUtils.MTRevaluationGridRow
           With Doc
               Me.DocNum = .DocNum.Trim
               Me.AnalyticGroup1Code = .AnalyticGroup1
               Me.AnalyticGroup2Code = .AnalyticGroup2

               Me.AnalyticGroup1Caption = PrintUtils.Utils.GetAnalyticCaptionByCode(BOS, .AnalyticGroup1, True)
               Me.AnalyticGroup2Caption = PrintUtils.Utils.GetAnalyticCaptionByCode(BOS, .AnalyticGroup2, False)

               ' An unset date (Date.MinValue) leaves DocDate as an empty string instead of
               ' printing a placeholder date.
               If (.DocDate <> Date.MinValue) Then Me.DocDate = .DocDate.FormatDDMMYY
               Me.Comment = .Comment.Trim
           End With
           Me.Company = New PrintUtils.CompanyRequisites(BOS)

           ' Saved, active documents are read from the history table. Unsaved, draft or deleted
           ' ones fall back to the rows held in the document object.
           If (Doc.StoredInDb AndAlso (Not Doc.IsDraftOrDeleted)) Then
               Using sc As SqlClient.SqlCommand = New SqlClient.SqlCommand
                   With sc
                       .Connection = BOS.Connection
                       .CommandTimeout = BOS.ReportQueryTimeout
                       ' Each history row H of the document is paired with a row H1 of the same
                       ' base and row id but a later transaction. H's cost sum divided by quantity
                       ' gives the old unit cost, and H1's gives the new one, both rounded to 4
                       ' places in SQL. Rows follow H's transaction order.
                       .CommandText = " " _
                           + "SELECT H.fSTORAGE, M.fMTCODE, M.fCAPTION, M.fFULLCAPTION, Q.fBRIEF " _
                            + "      , ROUND(H.fCOSTSUMM/H.fQTY  ," + CStr(4) + ") AS fCOST, H.fQTY " _
                            + "      , ROUND(H1.fCOSTSUMM/H1.fQTY," + CStr(4) + ") AS fNEWCOST, H.fACC " _
                            + " FROM MTHI AS H " _
                            + "         JOIN MATERIALS AS M " _
                            + "                ON(H.fMTID = M.fMTID) " _
                            + "         JOIN QNTUNIT AS Q " _
                            + "                ON(M.fUNIT = Q.fCODE) " _
                            + "         JOIN MTHI AS H1 " _
                            + "                ON(H.fBASE = H1.fBASE) " _
                            + " WHERE H.fBASE = @ISN AND H1.fROWID = H.fROWID AND H1.fTRANS > H.fTRANS " _
                            + " ORDER BY H.fTRANS ASC "
                       ' Typed as uniqueidentifier, so the document's ISN is matched as a GUID
                       ' against fBASE.
                       .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = Doc.ISN

                       Using sdr As SqlClient.SqlDataReader = .ExecuteReader
                           With sdr
                               ' Column ordinals are looked up once before the loop, so each row
                               ' is read by index instead of by name.
                               Dim iStorage As Integer = .GetOrdinal("fSTORAGE")
                               Dim iMTcode As Integer = .GetOrdinal("fMTCODE")
                               Dim iName As Integer = .GetOrdinal("fCAPTION")
                               Dim iFullName As Integer = .GetOrdinal("fFULLCAPTION")
                               Dim iUnitBrief As Integer = .GetOrdinal("fBRIEF")
                               Dim iQty As Integer = .GetOrdinal("fQTY")
                               Dim iCost As Integer = .GetOrdinal("fCOST")
                               Dim iNewCost As Integer = .GetOrdinal("fNEWCOST")
                               Dim iSyntAcc As Integer = .GetOrdinal("fACC")

                               While (sdr.Read)
                                   r = New PrintUtils.MTRevaluationGridRow
                                   r.Storage = .GetString(iStorage)
                                   r.Code = .GetString(iMTcode)
                                   r.Name = .GetString(iName)
                                   ' A blank full caption falls back to the short name.
                                   r.FullName = If(String.IsNullOrWhiteSpace(.GetString(iFullName)), r.Name, .GetString(iFullName))
                                   r.UnitBrief = .GetString(iUnitBrief)
                                   r.Quantity = .GetDecimal(iQty).RoundAs(4)
                                   r.OldCost = .GetDecimal(iCost).RoundAs(4)
                                   r.NewCost = .GetDecimal(iNewCost).RoundAs(4)
                                   r.SyntAcc = .GetString(iSyntAcc)
                                   Me.MTList.Add(r)
                               End While
                           End With
                       End Using
                   End With
               End Using
           Else
               For Each mt As MTRevaluation.MTRevaluationSpecificationRow In Doc.MTList
                   ' AddNew appends a fresh row to the binding list and returns it, so the With
                   ' block fills that new row in place.
                   With MTList.AddNew
                       .Storage = mt.Storage
                       .Code = mt.MTCode
                       .Name = mt.MTName

                       ' When the material is not found in the cache, FullName keeps its default
                       ' value instead of falling back to the name.
                       Dim mtc As Directories.MaterialsCacheRow = BOS.Cache.Materials.GetMaterialByID(mt.MTID, True)
                       If (Not mtc Is Nothing) Then .FullName = If(String.IsNullOrWhiteSpace(mtc.FullCaption), mtc.Caption, mtc.FullCaption)

                       .UnitBrief = mt.UnitBrief
                       .Quantity = mt.Quantity
                       .OldCost = mt.Cost
                       .NewCost = mt.NewCost
                       .SyntAcc = mt.SyntAcc
                   End With
               Next
           End If
           For Each m As PrintUtils.MTRevaluationGridRow In Me.MTList
               With MTListExt.AddNew
                   .Storage = m.Storage
                   .Code = m.Code
                   .Name = m.Name
                   .FullName = m.FullName
                   .UnitBrief = m.UnitBrief
                   .Quantity = m.Quantity
                   .OldCost = m.OldCost
                   ' Sums are rounded to 2 places. For example, a quantity of 3 and an old cost of
                   ' 10.1234 give 30.3702, which rounds to an OldSum of 30.37.
                   .OldSum = (.Quantity * .OldCost).RoundAs(2)
                   .NewCost = m.NewCost
                   .NewSum = (.Quantity * .NewCost).RoundAs(2)
				' The absolute value drops the direction, so a fall in cost prints the same as a
				' rise. With the new cost at 12.5, DiffPrice is 2.3766 and DiffSum is 7.1298,
				' which rounds to 7.13.
				.DiffPrice = Math.Abs(.NewCost - .OldCost)
                   .DiffSum = (.DiffPrice * .Quantity).RoundAs(2)
                   .SyntAcc = m.SyntAcc
               End With
           Next
       End Sub
   End Class
