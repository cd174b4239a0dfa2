' Extends the partial CommonServices class with nested row types. The partial MTExpDocSpecListRow
' gains a RowID property that reads and writes _RowID, while FATurnByOper and
' ImportFromOldTradeRepRow are plain field holders with no logic.
Imports System.Data.SqlClient
Imports System.ServiceModel
Imports QuataVik.Accountant.BusinessObjects.Engines
Imports QuataVik.Accountant.BusinessObjects.Reports
Imports QuataVik.Core
Imports QuataVik.Core.DBFactory

Partial Public Class CommonServices
    Inherits QuataVik.Core.CommonServicesBase

    Partial Public Class MTExpDocSpecListRow

        ''' <summary>
        ''' The property passes values straight through with no checks, so zero and negative values
        ''' are stored as given.
        ''' </summary>
        Public Property RowID As Integer
            Get
                Return _RowID
            End Get
            Set(value As Integer)
                _RowID = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' The Cost and Depr fields run in parallel, each group opening with RemS and closing with
    ''' RemE. Every field is a Decimal that starts at zero.
    ''' </summary>
    Public Class FATurnByOper

        Public Sub New()
        End Sub

        Public CostRemS As Decimal

        Public CostPUR_PIO As Decimal

        Public CostOFF As Decimal

        Public CostRVLDB As Decimal

        Public CostRVLCR As Decimal

        Public CostREC As Decimal

        Public CostPRT As Decimal

        Public CostRemE As Decimal

        Public DeprRemS As Decimal

        Public DeprPUR_PIO As Decimal

        Public DeprOFF As Decimal

        Public DeprRVLDB As Decimal

        Public DeprRVLCR As Decimal

        Public DeprAmt As Decimal

        Public DeprPRT As Decimal

        Public DeprRemE As Decimal

    End Class

    ''' <summary>
    ''' As a Structure, assigning it copies all four string fields.
    ''' </summary>
    Public Structure ImportFromOldTradeRepRow
        Public Imported As String
        Public Type As String
        Public DocNumOrCode As String
        Public Reason As String
    End Structure

End Class
