' Vacation-calculation document with an extra decimal Day value, written to the document body
' under the key "Day" after the base fields and read back the same way.
Imports QuataVik.Core

Public Class WG_VacCompensation
    Inherits WG_VacationCalc

    Public Property Day As Decimal

    Public Sub New(ByVal BOS As BusinessObjectsServer)
        Me.New(BOS, [Guid].Empty)
    End Sub
    Public Sub New(ByVal BOS As BusinessObjectsServer, ByVal mISN As Guid)
        MyBase.New(BOS)

        ' A new object, built with an empty ISN, keeps Day at zero.
        If mISN <> [Guid].Empty Then
            Me.Load(mISN)
        End If

    End Sub

    Protected Overrides Sub FillBody(bodyWriter As DocumentBodyWriter)
        MyBase.FillBody(bodyWriter)
        bodyWriter.WriteDecimal("Day", Me.Day)
    End Sub

    Protected Overrides Sub ParseBody(bodyReader As DocumentBodyReader)
        MyBase.ParseBody(bodyReader)
        With bodyReader
            Me.Day = .GetDecimal("Day")
        End With
    End Sub
End Class
