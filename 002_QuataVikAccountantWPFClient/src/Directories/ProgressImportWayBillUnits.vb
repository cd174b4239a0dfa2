' Fetches the unit list from the eWayBills client on the progress window's worker, sorts it by Id
' and adds each named unit whose Id no cached QntUnits row carries yet, one transaction per unit.
' New codes continue from the last cached row's code through NextDocNum(3), so imported units
' extend the existing numbering. ImportedCount and FailedCount tally the outcomes, while Processed
' and TotalCount drive the progress display from ItemIndex and the size of the fetched list.
Imports System.Collections.Generic
Imports AccountantGE.BusinessObjects
Imports AccountantGE.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core
Imports QuataVik.Core.GE
Imports QuataVik.Core.UI
Imports QuataVik.Core.GE.eWayBills


Namespace Directories

    Friend Class ProgressImportWayBillUnits
        Inherits ProgressWindow

        Private mRSServiceWayBillUnitsList As List(Of WayBillUnit)
        Private mProvider As QntUnitsDataProvider

        Private mRSWayBillsClient As eWayBillsClient

        Public Sub New(ByVal RSWayBillsClient As eWayBillsClient, ByVal Provider As QntUnitsDataProvider)
            MyBase.New(Nothing)
            mRSWayBillsClient = RSWayBillsClient
            mProvider = Provider
        End Sub

        Protected Overrides Sub DoWork()


            mRSServiceWayBillUnitsList = mRSWayBillsClient.WayBillUnits()


            ' Abort is checked after the remote call, so a cancel made during the fetch stops
            ' before any row is written.
            If State = ProgressState.Aborting Then
                Exit Sub
            End If
            ' A null or empty reply ends the work with both counters still zero.
            If mRSServiceWayBillUnitsList Is Nothing OrElse mRSServiceWayBillUnitsList.Count = 0 Then
                Exit Sub
            End If

            State = ProgressState.RowProcessing


            Dim SortedList As New List(Of WayBillUnit)
            ' Sorting by Id fixes the order in which codes are handed out: a lower Id gets the
            ' earlier code.
            SortedList.AddRange(mRSServiceWayBillUnitsList.OrderBy(Function(Row) Row.Id))


            ' "000" is the seed when the cache has no rows; otherwise numbering resumes from the
            ' code of the last row in the cached list.
            Dim lastCode As String = "000"
            Dim lstBOLst = BOS.Cache.QntUnits().GetList(True)
            If lstBOLst.Count > 0 Then
                lastCode = lstBOLst(lstBOLst.Count - 1).Code
            End If
            Dim strNewName As String = ""
            Dim shUnitID As Short
            For Each RSServiceWayBillUnitRecord As WayBillUnit In SortedList
                If State = ProgressState.Aborting Then
                    Exit Sub
                End If
                ' ItemIndex advances for every record, including skipped and failed ones, so
                ' progress reflects rows seen, not rows imported.
                ItemIndex += 1
                If RSServiceWayBillUnitRecord.Name IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(RSServiceWayBillUnitRecord.Name) Then
                    strNewName = RSServiceWayBillUnitRecord.Name.Trim
                    shUnitID = RSServiceWayBillUnitRecord.Id

                    ' The check covers cached rows and rows added earlier in this run (see the Add
                    ' below), so a repeated Id in the reply is imported once.
                    If lstBOLst.Where(Function(UnitRow) UnitRow.UnitID = shUnitID).Select(Function(UnitRow) UnitRow).Count = 0 Then
                        ' The code is advanced before the insert, so a failed insert leaves that
                        ' code unused and the next unit takes the following one.
                        lastCode = lastCode.NextDocNum(3)
                        Try
                            BOS.BeginTrans()
                            mProvider.Add(lastCode, CType(strNewName.LeftAlign(50), String).Trim, CType(strNewName.LeftAlign(6), String).Trim, True, shUnitID)
                            BOS.CommitTrans()
                            ' Mirrors the inserted row into the local list with the same fitted
                            ' caption and brief, keeping the duplicate check current without
                            ' reloading the cache.
                            lstBOLst.Add(New QntUnitsRow() With {.Code = lastCode, .Caption = CType(strNewName.LeftAlign(50), String).Trim, .Brief = CType(strNewName.LeftAlign(6), String).Trim, .Fraction = True, .UnitID = shUnitID})
                            ImportedCount += 1
                        Catch ex As Exception
                            ' Each unit is rolled back on its own; the failure is counted and the
                            ' loop goes on to the next unit.
                            BOS.RollBackTrans()
                            FailedCount += 1
                            Continue For
                        End Try

                    End If

                End If
            Next
        End Sub

        Protected Overrides ReadOnly Property Processed As Integer
            Get
                Return ItemIndex + 1
            End Get
        End Property

        Protected Overrides ReadOnly Property TotalCount As Integer
            Get
                ' -1 reports an unknown total while rows are still being prepared.
                If State = ProgressState.PrepareRows Then Return -1
                Return mRSServiceWayBillUnitsList.Count
            End Get
        End Property

        ''' <summary>
        ''' Starts at -1 so the first record moves it to 0.
        ''' </summary>
        Private ItemIndex As Integer = -1
        Public ImportedCount As Integer = 0
        Public FailedCount As Integer = 0

    End Class

End Namespace
