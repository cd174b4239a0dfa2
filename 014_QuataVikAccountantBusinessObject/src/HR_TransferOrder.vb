' Represents a transfer order that reuses the HR order's body, save and export logic. The
' inherited save refreshes the current department for this type only when a department is given.
' The only added rule is a check that runs before the inherited store.
Imports QuataVik.Accountant.BusinessObjects.Exchange
Imports System.Data.SqlClient
Imports QuataVik.Accountant.BusinessObjects.Resources
Imports QuataVik.Core

Public Class HR_TransferOrder
    Inherits HR_InOrder

    Public Sub New(ByVal BOS As BusinessObjectsServer, Optional ByVal ETLExportState As String = "")
        Me.New(BOS, Guid.Empty, ETLExportState)
    End Sub

    Public Sub New(ByVal BOS As BusinessObjectsServer, mISN As Guid, Optional ByVal ETLExportState As String = "")
        MyBase.New(BOS, ETLExportState)

        If mISN <> Guid.Empty Then MyBase.Load(mISN)
    End Sub

    Public Overrides Sub Store(ByVal sr As StoreRequest)
        'check if the Department and Position fields are filled
        If String.IsNullOrWhiteSpace(Department) AndAlso String.IsNullOrWhiteSpace(Position) AndAlso EmplFeesHolds.Count = 0 Then
            Throw New ASException(Core.Resources.OperationNotWritten, "Department")
        End If
        MyBase.Store(sr)

    End Sub

    Friend Overrides Function Clone() As Document
        Dim ClonedDoc As New HR_TransferOrder(BOS)
        CopyDoc(ClonedDoc)
        Return ClonedDoc
    End Function

    Public Overrides Function PrepareToExport() As Core.Exchange.ExchangeBase()
        Dim VacDoc As New HRTransferOrder()
        CopyDocForExport(VacDoc)
        Return New Core.Exchange.ExchangeBase() {VacDoc}
    End Function

End Class
