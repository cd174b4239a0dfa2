' Holds one account's report data: codes and captions, plus start, turnover and end balances, each
' split into debit and credit across two currency columns. The detail rows live in TAccountRows.
' The three compaction methods merge detail rows that share a key. They add the four sums into one
' surviving row and remove the others. TAccountRows must be assigned before any of these methods
' is called, because the constructor leaves it Nothing.
Imports System.Data.SqlClient
Namespace Reports
    Public Class TAccountData
        ''' <summary>
        ''' Every string property starts as an empty string rather than Nothing, while Boolean and
        ''' Integer properties keep their defaults.
        ''' </summary>
        Public Sub New()

            _AccountCode = ""
            _AccCaption = ""
            _AccType = ""
            _AccPath = ""
            _PartCode = ""
            _PartCaption = ""
            _Analytic1Code = ""
            _Analytic1Caption = ""
            _Analytic2Code = ""
            _Analytic2Caption = ""
            _StartRemDbCurr = 0
            _StartRemCrCurr = 0
            _StartRemDbNCC = 0
            _StartRemCrNCC = 0
            _TurnOverDbCurr = 0
            _TurnOverCrCurr = 0
            _TurnOverDbNCC = 0
            _TurnOverCrNCC = 0
            _EndRemDbCurr = 0
            _EndRemCrCurr = 0
            _EndRemDbNCC = 0
            _EndRemCrNCC = 0

        End Sub
        Public Property AccountCode As String
        Public Property AccCaption As String
        Public Property AccLeaf As Boolean
        Public Property AccIdent As Boolean
        Public Property AccType As String
        Public Property AccPath As String
        Public Property PartID As Integer
        Public Property PartCode As String
        Public Property PartCaption As String
        Public Property Analytic1Code As String
        Public Property Analytic1Caption As String
        Public Property Analytic2Code As String
        Public Property Analytic2Caption As String
        Public Property StartRemDbCurr As Decimal
        Public Property StartRemCrCurr As Decimal
        Public Property StartRemDbNCC As Decimal
        Public Property StartRemCrNCC As Decimal
        Public Property TurnOverDbCurr As Decimal
        Public Property TurnOverCrCurr As Decimal
        Public Property TurnOverDbNCC As Decimal
        Public Property TurnOverCrNCC As Decimal
        Public Property EndRemDbCurr As Decimal
        Public Property EndRemCrCurr As Decimal
        Public Property EndRemDbNCC As Decimal
        Public Property EndRemCrNCC As Decimal
        Public TAccountRows As List(Of TAccountRow)
        ''' <summary>
        ''' Collapses rows with equal Base and Trans into the last such row in list order. Scanning
        ''' backward, the current row absorbs its nearest earlier match. Removing that match shifts
        ''' the current row down to index i-1, so the next outer pass revisits it and keeps
        ''' absorbing. Example: three rows with one key and SummDbCurr 10, 20 and 30 leave only the
        ''' third row, holding 60.
        ''' </summary>
        Public Sub Compact()
            Dim key As Guid
            Dim trans As Integer
            For i = (TAccountRows.Count - 1) To 0 Step -1
                Dim row = TAccountRows(i)
                key = row.Base
                trans = row.Trans
                For j = i - 1 To 0 Step -1
                    Dim jrow = TAccountRows(j)
                    If jrow.Base = key AndAlso jrow.Trans = trans Then
                        row.SummDbCurr += jrow.SummDbCurr
                        row.SummCrCurr += jrow.SummCrCurr
                        row.SummDbNCC += jrow.SummDbNCC
                        row.SummCrNCC += jrow.SummCrNCC
                        TAccountRows.Remove(jrow)
                        Exit For
                    End If
                Next
                row = Nothing
            Next
        End Sub
        ''' <summary>
        ''' Uses the same backward merge as Compact, keyed only on AccountCodeCorr, so each
        ''' corresponding account ends up with exactly one row.
        ''' </summary>
        Public Sub CompactByCorrAcc()
            Dim acc As String
            For i = (TAccountRows.Count - 1) To 0 Step -1
                Dim row = TAccountRows(i)
                acc = row.AccountCodeCorr
                For j = i - 1 To 0 Step -1
                    Dim jrow = TAccountRows(j)
                    If jrow.AccountCodeCorr = acc Then
                        row.SummDbCurr += jrow.SummDbCurr
                        row.SummCrCurr += jrow.SummCrCurr
                        row.SummDbNCC += jrow.SummDbNCC
                        row.SummCrNCC += jrow.SummCrNCC
                        TAccountRows.Remove(jrow)
                        Exit For
                    End If
                Next
                row = Nothing
            Next
            ' TAccountRows is pointed at a new sorted list, so any reference to the old list still
            ' sees the merged rows in their unsorted order.
            Dim newtarows As New List(Of TAccountRow)
            newtarows.AddRange(TAccountRows.OrderBy(Function(row) row.AccountCodeCorr))
            TAccountRows = newtarows
        End Sub
        Public Sub CompactByCorrAccByMonth()
            Dim acc As String
            Dim iMonth, iYear As Integer
            For i = (TAccountRows.Count - 1) To 0 Step -1
                Dim row = TAccountRows(i)
                acc = row.AccountCodeCorr
                iMonth = Month(row.OpDate)
                iYear = Year(row.OpDate)
                For j = i - 1 To 0 Step -1
                    Dim jrow = TAccountRows(j)
                    If jrow.AccountCodeCorr = acc Then
                        ' Rows merge only when they share the corresponding account and the
                        ' calendar year and month of OpDate, and the survivor keeps its own
                        ' OpDate. Example: X on 5 Jan with debit 100, then Y on 9 Jan, then X on
                        ' 20 Jan with 50 leave one X row dated 20 Jan holding 150.
                        If Year(jrow.OpDate) = iYear AndAlso Month(jrow.OpDate) = iMonth Then

                            row.SummDbCurr += jrow.SummDbCurr
                            row.SummCrCurr += jrow.SummCrCurr
                            row.SummDbNCC += jrow.SummDbNCC
                            row.SummCrNCC += jrow.SummCrNCC
                            TAccountRows.Remove(jrow)
                            Exit For
                        End If
                    End If
                Next
                row = Nothing
            Next
            ' Sorts by year, then month, then corresponding account, giving one row per account
            ' per month in date order.
            Dim newtarows As New List(Of TAccountRow)
            newtarows.AddRange(TAccountRows.OrderBy(Function(row) Year(row.OpDate)).ThenBy(Function(row) Month(row.OpDate)).ThenBy(Function(row) row.AccountCodeCorr))
            TAccountRows = newtarows
        End Sub
    End Class
End Namespace
