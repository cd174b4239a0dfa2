' Builds a list of items with their unit brief, group and description from a query filtered by
' date, department and employee code. MakeSQLCommand refreshes the unit dictionary and requests
' the command. BeforeFillRows caches column ordinals, and ProcessDataReaderRow maps each record to
' a QWAvailabilityListRow. When FADep or EmplCode is blank, the reader is expected to carry an
' account column instead of a quantity.
Imports QuataVik.Core

Namespace Reports
    Public Class QWAvailabilityListDataProvider
        Inherits DataProviderBase(Of QWAvailabilityListRow, BusinessObjectsServer)
        Public Property AsOfDate As Date
        Public Property FADep As String = ""
        Public Property EmplCode As String = ""
        Private fMTIDOrdinal As Integer
        Private fMTCodeOrdinal As Integer
        Private fCaptionOrdinal As Integer
        Private fUnitOrdinal As Integer
        Private fGroupOrdinal As Integer
        Private fAccOrdinal As Integer
        Private fDescriptionOrdinal As Integer
        Private fQuantityOrdinal As Integer
        Private QntUnits As New Dictionary(Of String, String)


        ''' <summary>
        ''' All three filters are fixed here, but they are public properties, so they can still be
        ''' changed before the query runs.
        ''' </summary>
        Friend Sub New(BOS As BusinessObjectsServer, DDate As Date, FADep As String, EmplCode As String)
            MyBase.New(BOS)
            Me.AsOfDate = DDate
            Me.FADep = FADep
            Me.EmplCode = EmplCode
        End Sub
        Protected Overrides Function MakeSQLCommand() As SqlClient.SqlCommand
            QntUnits.Clear()
            QntUnits = BOS.Cache.QntUnits().GetCodeBriefDictionary()
            Return BOS.CS().CreateRSForQWAvailabilityForQWDocs(AsOfDate, FADep, EmplCode)
        End Function
        Protected Overrides Sub BeforeFillRows(reader As SqlClient.SqlDataReader)
            With reader
                fMTIDOrdinal = .GetOrdinal("fMTID")
                fMTCodeOrdinal = .GetOrdinal("fMTCODE")
                fCaptionOrdinal = .GetOrdinal("fCAPTION")
                fUnitOrdinal = .GetOrdinal("fUNIT")
                fGroupOrdinal = .GetOrdinal("fGROUP")
                ' The same blank test appears in ProcessDataReaderRow. The two must stay
                ' identical, or a row would be read through an ordinal that was never resolved.
                If String.IsNullOrWhiteSpace(FADep) OrElse String.IsNullOrWhiteSpace(EmplCode) Then
                    fAccOrdinal = .GetOrdinal("fACC")
                Else
                    fQuantityOrdinal = .GetOrdinal("QTY")
                End If
                fDescriptionOrdinal = .GetOrdinal("fDESCR")

            End With
        End Sub
        Protected Overrides Sub ProcessDataReaderRow(reader As SqlClient.SqlDataReader)
            Dim NewRow As New QWAvailabilityListRow
            With NewRow
                .MTID = reader.GetInt32(fMTIDOrdinal)
                .MTCode = reader.GetString(fMTCodeOrdinal)
                .Caption = reader.GetString(fCaptionOrdinal)
                .Unit = reader.GetString(fUnitOrdinal)
                If (QntUnits.ContainsKey(.Unit)) Then .UnitBrief = QntUnits.Item(.Unit)
                .Group = reader.GetString(fGroupOrdinal)
                If String.IsNullOrWhiteSpace(FADep) OrElse String.IsNullOrWhiteSpace(EmplCode) Then
                    ' In this mode there is no quantity column, so Quantity is set to 0
                    ' explicitly.
                    .MTAccCode = reader.GetString(fAccOrdinal)
                    .Quantity = 0
                Else
                    .Quantity = reader.GetDecimal(fQuantityOrdinal)
                End If
                .Description = reader.GetString(fDescriptionOrdinal)
            End With
            AddRow(NewRow)
        End Sub
    End Class
End Namespace
