' A memorial order document keeps an exchange rate, its base and a previous-day-rate flag
' alongside the common document fields. FillBody and ParseBody write and read these under the keys
' "Rate", "RateBase" and "PrevDayRate", so both must use the same names. Store checks the date and
' entries, then recomputes the total from the stored entries before saving. Clone and
' PrepareToExport copy the header values and entries into a new document or into one exchange
' record.
Imports QuataVik.Core

Public Class MemOrder : Inherits Document
#Region "Properties"
    ''' <summary>
    ''' Starts at 1 for a new document. ParseBody overwrites it on load.
    ''' </summary>
    Public Property CurrExChngRate As Decimal = 1
    Public Property CurrExChngBase As Decimal = 1
    Public Property PrevDayRate As Boolean
#End Region

#Region "Methods"

    Public Sub New(ByVal BOS As BusinessObjectsServer)
        Me.New(BOS, Guid.Empty)
    End Sub

    ''' <summary>
    ''' Passing Guid.Empty gives a new, unsaved document. Any other id loads that stored document.
    ''' </summary>
    Public Sub New(ByVal BOS As BusinessObjectsServer, ByVal mISN As Guid)
        MyBase.New(BOS, True, "")

        If mISN <> Guid.Empty Then MyBase.Load(mISN)
    End Sub

    Protected Overrides Sub FillBody(ByVal bodyWriter As Core.DocumentBodyWriter)
        CommonFillBody(bodyWriter)

        With bodyWriter
            .WriteDecimal("Rate", CurrExChngRate)
            .WriteDecimal("RateBase", CurrExChngBase)
            .WriteBoolean("PrevDayRate", PrevDayRate)
        End With
    End Sub

    Protected Overrides Sub ParseBody(ByVal bodyReader As Core.DocumentBodyReader)
        CommonParseBody(bodyReader)

        With bodyReader
            CurrExChngRate = .GetDecimal("Rate")
            CurrExChngBase = .GetDecimal("RateBase")
            PrevDayRate = .GetBoolean("PrevDayRate")

            ' The currency code is read from the body only in convert mode, or when upgrading from
            ' database version 603.
            If BOS.ConvertMode OrElse (BOS.UpgradeMode AndAlso CShort(BOS.CoreParams.DBVersion) = 603) Then
                CurrCode = .GetString("Curr")
            End If
        End With
    End Sub

    Public Overrides Sub Store(ByVal sr As Core.StoreRequest)
        MyBase.RemoveIllegalChars()

        If Not (BOS.ConvertMode OrElse BOS.ArchivationMode) Then
            ' When upgrading at version 605, these checks and the total recalculation are skipped.
            If Not BOS.UpgradeMode OrElse CShort(BOS.CoreParams.DBVersion) <> 605 Then
                BOS.CS.CheckWorkingPeriod(DocDate, True, "Date")
                ' A draft may have no entries. Any other save needs at least one.
                If Not sr.MakeDraft AndAlso GetStoredEntriesList.Count = 0 Then
                    Throw New ASException(Resources.Resources.ValidateEntrListIsEmpty, "Entries")
                End If

                ' The total is the sum of SummNCC, rounded to two places. For example, entries
                ' 10.126 and 5 give 15.126, which is stored as 15.13.
                Summ = CalcGLEntriesListSummNCC().RoundAs(2)
            End If
        End If

        ' The base Store runs only when ProcessStoreMode returns False.
        If Not ProcessStoreMode(sr) Then MyBase.Store(sr)
    End Sub

    Private Function CalcGLEntriesListSummNCC() As Decimal
        Dim sum As Decimal

        For Each row As EntriesEngine.EntriesRow In GetStoredEntriesList
            sum += row.SummNCC
        Next

        Return sum
    End Function

    Friend Overrides Function Clone() As Document
        Dim clonedDoc As Document = New MemOrder(BOS)

        With CType(clonedDoc, MemOrder)
            .DocDate = DocDate
            .Summ = Summ
            .CurrCode = CurrCode
            .CurrExChngRate = CurrExChngRate
            .CurrExChngBase = CurrExChngBase
            .AnalyticGroup1 = AnalyticGroup1
            .AnalyticGroup2 = AnalyticGroup2
            .PrevDayRate = PrevDayRate
            .Comment = Comment

            For Each genEntryRow As EntriesEngine.EntriesRow In GetStoredEntriesList
                ' Each entry is cloned against the new document, so the copies belong to it and
                ' not to the source.
                .AddNewEntry(genEntryRow.Clone(clonedDoc))
            Next
        End With

        Return clonedDoc
    End Function

    Public Overrides Function PrepareToExport() As Core.Exchange.ExchangeBase()
        Dim exchangeBase As New Exchange.MemOrder
        With exchangeBase
            .DocumentNumber = DocNum
            .DocumentDate = DocDate
            .Amount = Summ
            .Comment = Comment
            .CurrencyCode = CurrCode
            .CurrencyExchangeRate = CurrExChngRate
            .CurrencyExchangeBase = CurrExChngBase
            .AnalyticGroup1 = AnalyticGroup1
            .AnalyticGroup2 = AnalyticGroup2
            .ManualEntriesList = GetManualEntriesList()
            .IsDraft = IsDraftOrDeleted
            .IsDeleted = IsDeleted
        End With

        ' The export always returns an array with exactly one record.
        Return New Core.Exchange.ExchangeBase() {exchangeBase}
    End Function
#End Region

End Class
