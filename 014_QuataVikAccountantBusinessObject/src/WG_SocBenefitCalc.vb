' Vacation-calculation document that adds BenefitType and Timesheet strings; loading and Store go
' straight to the base class, and export copies the base fields and then sets these two.
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.Exchange

Public Class WG_SocBenefitCalc
    Inherits WG_VacationCalc

    Public Property BenefitType As String
    Public Property Timesheet As String

    Public Sub New(ByVal BOS As BusinessObjectsServer)
        Me.New(BOS, [Guid].Empty)
    End Sub
    Public Sub New(ByVal BOS As BusinessObjectsServer, ByVal mISN As Guid)
        MyBase.New(BOS)
        If mISN <> [Guid].Empty Then
            MyBase.Load(mISN)
        End If
    End Sub

    Public Overrides Sub Store(ByVal sr As StoreRequest)
        MyBase.Store(sr)
    End Sub

    Public Overrides Function PrepareToExport() As Core.Exchange.ExchangeBase()
        Dim exi = New WGSocBenefitCalc()
        CopyDocForExport(exi)
        exi.BenefitType = Me.BenefitType
        exi.Timesheet = Me.Timesheet
        Return {exi}
    End Function

End Class
