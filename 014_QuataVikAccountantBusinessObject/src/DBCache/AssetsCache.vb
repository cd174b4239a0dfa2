Imports QuataVik.Accountant.BusinessObjects.Directories

Namespace DBCache

    ''' <summary>
    ''' Holds the fixed assets (FAINVNUM rows with their accounts, department and dates) by
    ''' inventory number ID. FAINVNUM has no stamp of its own, so the rows are read only when
    ''' CreateFASAMSCustomCache asks for them, and kept until the next call.
    ''' </summary>
    Public Class AssetsCache

        Private BOS As BusinessObjectsServer
        Private AssetsByID As Dictionary(Of Integer, FAInvNumsRow)

        Friend Sub New(ByVal bos As BusinessObjectsServer)
            Me.BOS = bos
            AssetsByID = New Dictionary(Of Integer, FAInvNumsRow)
        End Sub

        ''' <summary>
        ''' Reads every asset again through the full-mode data provider. The rows carry their own
        ''' dates, so they are the same whatever periodIsFirstDay says.
        ''' </summary>
        Public Sub CreateFASAMSCustomCache(periodIsFirstDay As Boolean)
            AssetsByID.Clear()
            For Each row As FAInvNumsRow In BOS.Data.GetFAInvNumsDataProvider(False).Execute(Nothing)
                AssetsByID.Add(row.InvNumID, row)
            Next
        End Sub

    End Class

End Namespace
