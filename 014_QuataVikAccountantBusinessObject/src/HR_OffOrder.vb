' Represents a dismissal order that extends the HR order with a DateOff and replaces its save
' step. The dismissal date is appended to the inherited document body, and saving records it as a
' position change with an empty position, dated DateOff, in the employee's history. Validation and
' the base store come from the inherited Store, which calls the SaveDocument defined here.
Imports QuataVik.Accountant.BusinessObjects.Exchange
Imports System.Data.SqlClient
Imports QuataVik.Accountant.BusinessObjects.Resources
Imports QuataVik.Core

Public Class HR_OffOrder
    Inherits HR_InOrder

    'Дата на уволнение
    Private _DateOff As Date
    Public Property DateOff() As Date
        Get
            Return _DateOff
        End Get
        Set(ByVal value As Date)
            _DateOff = value
        End Set
    End Property

    Public Sub New(ByVal BOS As BusinessObjectsServer, Optional ByVal ETLExportState As String = "")
        Me.New(BOS, Guid.Empty, ETLExportState)
    End Sub

    Protected Overrides Sub FillBody(ByVal bodyWriter As DocumentBodyWriter)
        MyBase.FillBody(bodyWriter)
        ' Written after the inherited fields; ParseBody reads it back under the same key.
        bodyWriter.WriteDate("DateOff", DateOff)
    End Sub

    Protected Overrides Sub ParseBody(ByVal bodyReader As DocumentBodyReader)
        MyBase.ParseBody(bodyReader)
        With bodyReader
            DateOff = .GetDate("DateOff").Value
        End With
    End Sub

    ''' <summary>
    ''' Replaces the inherited save entirely, so a dismissal's department and fee rows are never
    ''' written to the history tables. An edited live order updates its position history row and
    ''' recomputes the date off, while a first posting adds the empty-position change order, sets
    ''' the date off and clears the current position.
    ''' </summary>
    Protected Overrides Sub SaveDocument(ByVal sr As StoreRequest)
        'when the documentation check start the Lock
        BOS.AppLock("Employee", EmplIDRespIn.ToString(), String.Format(Resources.Resources.EmployeeResourceLocked, EmplCode), "Exclusive", "Transaction", 0, "public")
        'When the editing document by Document page is doing a changes
        If StoredInDb AndAlso Not IsDraftOrDeleted Then
            UpdateHRDocRowsForDateOff()
            WGEngine.HRUpdateCurrentEmplDateOff(EmplIDRespIn)
        Else
            If Not sr.MakeDraft Then
                WGEngine.HRAddPositionChangeOrder(ISN, EmplIDRespIn, DateOff, DocNum, "")
                WGEngine.HRUpdateCurrentEmplDateOff(EmplIDRespIn)
                WGEngine.HRUpdateSetEmptyEmplCurrentPos(EmplIDRespIn)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Upding the HRDocRows table DateOff field when the editing doc from Document page
    ''' </summary>
    Private Sub UpdateHRDocRowsForDateOff()
        Using Command As New SqlCommand()
            With Command
                .Connection = BOS.Connection
                .CommandType = CommandType.StoredProcedure
                .Parameters.Clear()
                .CommandText = "asp_updateWEmplPositionHI"
                .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
                .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplIDRespIn
                .Parameters.Add("@ORDERDATE", SqlDbType.SmallDateTime).Value = DateOff
                .Parameters.Add("@ORDERNUM", SqlDbType.NVarChar, 16).Value = DocNum
                ' The position is blank, as in the first-posting path, and the row is dated
                ' DateOff rather than OrderDate.
                .Parameters.Add("@POSITION", SqlDbType.NChar, 3).Value = ""
                .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                .ExecuteNonQuery()
            End With
        End Using
    End Sub

    Public Sub New(ByVal BOS As BusinessObjectsServer, mISN As Guid, Optional ByVal ETLExportState As String = "")
        ' The inherited one-argument constructor loads nothing; MyBase.Load then calls the
        ' HR_InOrder load directly, which also reads the fee rows.
        MyBase.New(BOS, ETLExportState)

        If mISN <> Guid.Empty Then MyBase.Load(mISN)
    End Sub

    Public Overrides Function PrepareToExport() As Core.Exchange.ExchangeBase()
        Dim VacDoc As New HROffOrder()
        ' DateOff is set here because the shared export helper copies only the inherited fields.
        VacDoc.DateOff = DateOff
        CopyDocForExport(VacDoc)
        Return New Core.Exchange.ExchangeBase() {VacDoc}
    End Function

    Friend Overrides Function Clone() As Document
        Dim ClonedDoc As New HR_OffOrder(BOS)
        CopyDoc(ClonedDoc)
        ClonedDoc.DateOff = DateOff
        Return ClonedDoc
    End Function

End Class
