' Builds the rows of an availability list from a query that BOS.CS creates for a date, a storage
' and a price-list type, reporting values in BOS.NCC. Each result row becomes one
' MTAvailabilityListRow. BeforeFillRows caches column ordinals, and ProcessDataReaderRow then
' reads through them, so it must run first for each reader. Storage and PriceListType decide which
' columns are read. Both methods test them the same way, so neither may change between the two
' calls.
Imports System.Data.SqlClient

Imports QuataVik.Core.Data
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Reports

Namespace Reports
    Public Class MTAvailabilityListDataProvider
        Inherits DataProviderBase(Of MTAvailabilityListRow, BusinessObjectsServer)

        Public Property AsOfDate As DateTime
        Public Property Storage As String = ""
        Public Property PriceListType As String = ""
        ''' <summary>
        ''' Set from BOS.NCC in the constructor and copied onto a row only when a price-list type is
        ''' given.
        ''' </summary>
        Public Property Curr As String

        ''' <summary>
        ''' Only one of fAccOrdinal and fQuantityOrdinal is set for a given Storage, and
        ''' fPriceOrdinal is set only with a price-list type.
        ''' </summary>
        Dim fMTIDOrdinal, fMTCodeOrdinal, fCaptionOrdinal, fUnitOrdinal, fGroupOrdinal, fAccOrdinal, fDescriptionOrdinal, fQuantityOrdinal, fPriceOrdinal As Integer
        ''' <summary>
        ''' Maps a unit code to its brief form, taken afresh from the cache each time MakeSQLCommand
        ''' runs.
        ''' </summary>
        Private QntUnits As New Dictionary(Of String, String)

        Friend Sub New(ByVal BOS As BusinessObjectsServer, ByVal DDate As Date, ByVal StorageCode As String, Optional sPriceListType As String = "")
            MyBase.New(BOS)
            Me.Curr = BOS.NCC
            AsOfDate = DDate
            Storage = StorageCode
            ' Trimmed so that a whitespace-only type counts as empty in the later `<> ""` tests.
            PriceListType = sPriceListType.Trim
        End Sub

        Protected Overrides Function MakeSQLCommand() As SqlClient.SqlCommand
            QntUnits.Clear()
            QntUnits = BOS.Cache.QntUnits.GetCodeBriefDictionary

            Return BOS.CS.CreateRSForMTAvailabilityForMTDocs(AsOfDate, Storage, PriceListType, Curr)
        End Function

        Protected Overrides Sub BeforeFillRows(ByVal reader As System.Data.SqlClient.SqlDataReader)
            With reader
                fMTIDOrdinal = .GetOrdinal("fMTID")
                fMTCodeOrdinal = .GetOrdinal("fMTCODE")
                fCaptionOrdinal = .GetOrdinal("fCAPTION")
                fUnitOrdinal = .GetOrdinal("fUNIT")
                fGroupOrdinal = .GetOrdinal("fGROUP")
                ' With a blank Storage the result is expected to carry an account column (fACC)
                ' instead of a quantity (QTY).
                If String.IsNullOrWhiteSpace(Storage) Then
                    fAccOrdinal = .GetOrdinal("fACC")
                Else
                    fQuantityOrdinal = .GetOrdinal("QTY")
                End If
                fDescriptionOrdinal = .GetOrdinal("fDESCR")
                If PriceListType <> "" Then
                    fPriceOrdinal = .GetOrdinal("fPRICE")
                End If
            End With
        End Sub


        Protected Overrides Sub ProcessDataReaderRow(ByVal reader As SqlClient.SqlDataReader)

            Dim NewRow = New MTAvailabilityListRow
            With NewRow
                .MTID = reader.GetInt32(fMTIDOrdinal)
                .MTCode = reader.GetString(fMTCodeOrdinal)
                .Caption = reader.GetString(fCaptionOrdinal)
                .Unit = reader.GetString(fUnitOrdinal)
                ' A unit code missing from the dictionary leaves UnitBrief as "".
                If QntUnits.ContainsKey(.Unit) Then
                    .UnitBrief = QntUnits(.Unit)
                End If
                .Group = reader.GetString(fGroupOrdinal)
                If String.IsNullOrWhiteSpace(Storage) Then
                    .MTAccCode = reader.GetString(fAccOrdinal)
                    ' With no storage, the quantity is reported as 0 and the account code is
                    ' filled instead.
                    .Quantity = 0
                Else
                    .Quantity = reader.GetDecimal(fQuantityOrdinal)
                End If
                .Description = reader.GetString(fDescriptionOrdinal)
                ' Without a price-list type, Price stays 0 and Curr stays Nothing.
                If PriceListType <> "" Then
                    .Curr = Curr
                    .Price = reader.GetDecimal(fPriceOrdinal)
                End If
            End With

            AddRow(NewRow)

        End Sub

    End Class

    Public Class MTAvailabilityListRow
        Public Property MTID As Integer
        Public Property MTCode As String = ""
        Public Property Caption As String = ""
        Public Property Unit As String = ""
        Public Property UnitBrief As String = ""
        Public Property Group As String = ""
        Public Property MTAccCode As String = ""
        Public Property Description As String = ""
        Public Property Quantity As Decimal
        Public Property Price As Decimal
        Public Property Curr As String
    End Class

End Namespace
