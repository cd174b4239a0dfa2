Imports QuataVik.Core

''' <summary>
''' A data provider whose rows come from a list handed in by the caller instead of from SQL. The
''' list is kept by reference, so changes made to it before a fill show up in the rows.
''' </summary>
Public MustInherit Class PlainDataProviderBase(Of T, B As BusinessObjectsServerBase)
    Inherits DataProviderBase(Of T, B)

    Protected _source As List(Of T)

    Public Sub New(BOS As B)
        MyBase.New(BOS)
    End Sub

    Public Overrides ReadOnly Property IsSSQLBased As Boolean
        Get
            Return False
        End Get
    End Property

    Protected Overrides Sub FillData(callback As RowProcessedCallback, ByRef TS As Byte())
        If _source Is Nothing Then Exit Sub
        For Each row As T In _source
            AddRow(row)
        Next
    End Sub
End Class
