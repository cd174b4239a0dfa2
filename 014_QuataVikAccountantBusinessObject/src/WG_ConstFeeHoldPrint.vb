' Builds a print model of a fee/hold payroll document from the document and the business-objects
' server. The constructor copies the header fields and resolves the analytic and department
' captions. For automatic fee hold documents only, it first reads a flag from WENTRIES that
' decides which row amount is printed. It then joins the document's employee rows with cached
' employees to fill EmplList, and only after that loop derives the totals and row count in words.
' The amount-in-words properties are recomputed from TotalSumm on every read.
Imports System.ComponentModel
Imports QuataVik.Accountant.BusinessObjects.PrintUtils
Imports QuataVik.Accountant.BusinessObjects.PrintUtils.Utils
Imports QuataVik.Core

Public Class WG_ConstFeeHoldPrint
    Implements IAnalyticable
#Region "Public Properties"
    Public Property Company As CompanyRequisites  'Կազմակերպություն
    Public Property DocDate As String = String.Empty
    Public Property DocDateToSymbol As String = String.Empty
    Public Property DocNum As String = String.Empty
    Public Property Comment As String = String.Empty
    Public Property Department As String = String.Empty  'Բաժին
    Public Property EmplList As New BindingList(Of PaymentEmplListRow)
    Public Property TotalSumm As Decimal = 0
    Public Property CalculatedBy As String = String.Empty   'Կատարողի անունը 
    Public Property RowCountInWords As String = String.Empty
    Public Property RowCountInWordsEng As String = String.Empty
#Region "Totalները"
    Public Property Total As New PayJournalTotal
#End Region
#Region "Analytic"
    Public Property AnalyticGroup1Code As String = String.Empty Implements IAnalyticable.AnalyticGroup1Code
    Public Property AnalyticGroup1Caption As String = String.Empty Implements IAnalyticable.AnalyticGroup1Caption
    Public Property AnalyticGroup2Code As String = String.Empty Implements IAnalyticable.AnalyticGroup2Code
    Public Property AnalyticGroup2Caption As String = String.Empty Implements IAnalyticable.AnalyticGroup2Caption
#End Region
#Region "Calculated Properties"
    ''' <summary>
    ''' The two amount-in-words properties differ only in the last flag passed to STOC.
    ''' </summary>
    Public ReadOnly Property SumInWords As String
        Get
            Return (TotalSumm.STOC(Resources.Resources.Dram, Resources.Resources.Luma, True, True))
        End Get
    End Property

    Public ReadOnly Property SumInWordsAMD_En As String
        Get
            Return (TotalSumm.STOC(Resources.Resources.Dram, Resources.Resources.Luma, True, False))
        End Get
    End Property
#End Region
#End Region

    Public Sub New(doc As WG_ConstFeeHold, BOS As BusinessObjectsServer)

        With doc
            ' When the date is unset, both date strings stay empty.
            If .DocDate <> Nothing Then
                DocDate = (.DocDate.FormatDDMMYY())

                DocDateToSymbol = BOS.CS.GetStringMonthYear(.DocDate, False, "", "")
            End If

            DocNum = .DocNum.Trim
            Comment = .Comment.Trim

            AnalyticGroup1Code = .AnalyticGroup1
            AnalyticGroup2Code = .AnalyticGroup2

            AnalyticGroup1Caption = GetAnalyticCaptionByCode(BOS, .AnalyticGroup1, True)
            AnalyticGroup2Caption = GetAnalyticCaptionByCode(BOS, .AnalyticGroup2, False)


            Dim ccpr As Directories.CodeCaptionPairsRow
            ' Department stays empty when the code is blank or missing from the DEPARTMENTS cache.
            If Not String.IsNullOrWhiteSpace(.Department) Then
                ccpr = BOS.Cache.CodeCaptionCache("DEPARTMENTS").GetRowByCode(.Department, True)
                If ccpr IsNot Nothing Then
                    Me.Department = ccpr.Caption
                End If
            End If
            Dim i As Integer = 1
            Dim isExcludeWFENTRIES As Boolean
            Dim EmplCalculatedSalary, EmplFeeHold, EmplEvsHold As Decimal
            ' For other document types the flag stays False, so rows print SummaR; a query that
            ' finds no row also gives False, since CBool(Nothing) is False.
            If doc.DocType = DocumentType.WG_AutoFeeHoldDoc Then
                Using SCom As New SqlClient.SqlCommand
                    SCom.Connection = BOS.Connection
                    SCom.CommandText = " SELECT fFHVARRS " & vbNewLine &
                                        "     FROM WENTRIES AS W " & vbNewLine &
                                        " WHERE fOPISN = @ISN "

                    With SCom
                        .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = doc.ISN
                    End With

                    isExcludeWFENTRIES = CBool(SCom.ExecuteScalar)
                End Using
            End If


            ' An inner join, so document rows whose EmplID has no cached employee are left out of
            ' the printout and of every total.
            For Each row In From L In .EmplList
                            Join E In BOS.Cache.Employees.GetList("")
                              On L.EmplID Equals E.EmployeeID
                           Select E.SocCardNum, E.DepositAcc, E.Position, L

                Dim r = Me.EmplList.AddNew
                r.RowNumber = i
                r.Code = row.L.EmplCode
                r.Department = row.L.Department
                r.FIO = row.L.EmplName
                ' PayableSalary copies InHand below, so the payable total matches TotalSumm.
                If isExcludeWFENTRIES Then
                    r.InHand = row.L.Summa
                Else
                    r.InHand = row.L.SummaR
                End If

                r.SocCard = row.SocCardNum
                r.AccountInBank = row.DepositAcc
                r.PayableSalary = r.InHand
                ' The HR position is taken as of CalcDate, or DocDate when CalcDate is Nothing; if
                ' no POSITIONS caption is found, Position stays unset.
                If BOS.Params.WgUseHRSystem Then
                    Dim positionRow As Directories.CodeCaptionPairsRow = BOS.Cache.CodeCaptionCache("POSITIONS").GetRowByCode(BOS.CS.GetEmplPositionByDate(If(doc.CalcDate, doc.DocDate), row.L.EmplID, Nothing), True)
                    If positionRow IsNot Nothing Then
                        r.Position = positionRow.Caption
                    End If
                Else
                    r.Position = row.Position
                End If

                BOS.CS.GetEmplFeesHoldsInHand(row.L.EmplID, EmplCalculatedSalary, EmplFeeHold, EmplEvsHold, True, (doc.CalcDate))
                ' CalculatedSalary is set only when salary minus fee hold is positive or the Evs
                ' hold is positive: 100000 and 20000 gives 80000 > 0, so it is set to 100000,
                ' while 50000 and 50000 with no Evs hold leaves it unset.
                If EmplCalculatedSalary - EmplFeeHold > 0 OrElse EmplEvsHold > 0 Then r.CalculatedSalary = EmplCalculatedSalary
                i += 1
            Next

            Company = New CompanyRequisites(BOS)
            ' Rows are summed unrounded and then rounded to two places, so these sums must follow
            ' the loop.
            TotalSumm = EmplList.Sum(Function(row As PaymentEmplListRow) row.InHand).RoundAs(2)
            CalculatedBy = BOS.ConnectionManager.UserDescription
            Total.CalculatedSalary = EmplList.Sum(Function(row As PaymentEmplListRow) row.CalculatedSalary).RoundAs(2)
            Total.PayableSalary = EmplList.Sum(Function(row As PaymentEmplListRow) row.PayableSalary).RoundAs(2)

            ' Converts the row count to words; the two versions differ only in the last STOC flag.
            RowCountInWords = CDec(EmplList.Count).STOC(" ", "", True, True)
            RowCountInWordsEng = CDec(EmplList.Count).STOC(" ", "", True, False)

        End With
    End Sub

End Class
