' Adds payment fields to the constant fee/hold document it derives from: calculation and
' transaction dates, correspondent and prepayment accounts, payment type, prepayment code, amount
' and percent. FillBody and ParseBody extend the base body with these values under matching keys,
' and PrepareToExport sets them after CopyDocForExport has filled the shared fields.
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.Exchange

Public Class WG_Payments
    Inherits WG_ConstFeeHold

    Public Property PrePaymentFeeHoldCode() As String
    Public Property PrePaymentSumma() As Decimal = 0
    Public Property Percent() As Decimal = 0

    Public Sub New(ByVal bos As BusinessObjectsServer)
        Me.New(bos, [Guid].Empty)
    End Sub
    ''' <summary>
    ''' Load runs only for a non-empty ISN, but ReloadCaches runs for new and loaded documents
    ''' alike.
    ''' </summary>
    Public Sub New(ByVal bos As BusinessObjectsServer, ByVal isn As Guid)
        MyBase.New(bos)
        If isn <> Guid.Empty Then
            Me.Load(isn)
        End If
        ReloadCaches()
    End Sub

    Protected Overrides Sub FillBody(ByVal bodyWriter As DocumentBodyWriter)
        MyBase.FillBody(bodyWriter)
        bodyWriter.WriteDate("CalcDate", Me.CalcDate)
        bodyWriter.WriteDate("TransDate", Me.TransDate)
        bodyWriter.WriteString("CorrSyntAcc", Me.CorrSyntAcc)
        bodyWriter.WriteString("PrePaySyntAcc", Me.PrePaySyntAcc)
        bodyWriter.WriteString("PaymentType", Me.PaymentType)
        bodyWriter.WriteString("PrePaymentFeeHoldCode", Me.PrePaymentFeeHoldCode)
        bodyWriter.WriteDecimal("PrePaymentSumma", Me.PrePaymentSumma)
        bodyWriter.WriteDecimal("Percent", Me.Percent)
    End Sub

    Protected Overrides Sub ParseBody(ByVal bodyReader As DocumentBodyReader)
        MyBase.ParseBody(bodyReader)
        With bodyReader
            Me.CalcDate = .GetDate("CalcDate")
            Me.TransDate = .GetDate("TransDate")
            Me.CorrSyntAcc = .GetString("CorrSyntAcc")
            Me.PrePaySyntAcc = .GetString("PrePaySyntAcc")
            Me.PaymentType = .GetString("PaymentType")

            Me.PrePaymentFeeHoldCode = .GetString("PrePaymentFeeHoldCode")
            Me.PrePaymentSumma = .GetDecimal("PrePaymentSumma")
            Me.Percent = .GetDecimal("Percent")
        End With
    End Sub

    Public Overrides Function PrepareToExport() As Core.Exchange.ExchangeBase()
        Dim exi = New WGPayments()

        CopyDocForExport(exi)
        With exi
            .CalcDate = Me.CalcDate.Value
            .TransDate = Me.TransDate
            .CorrSyntAcc = Me.CorrSyntAcc
            .PrePaySyntAcc = Me.PrePaySyntAcc
            .PaymentType = Me.PaymentType
            ' The exchange object names this value PrePaymentAmount, while the document and its
            ' body key use PrePaymentSumma.
            .PrePaymentAmount = Me.PrePaymentSumma
            .PrePaymentFeeHoldCode = Me.PrePaymentFeeHoldCode
            .Percent = Me.Percent

            ' True only when EntryState is exactly SystemGenerated_Processed.
            .DocHasSystemEntries = (Me.EntryState = EntryStates.SystemGenerated_Processed)

            .ManualEntriesList = GetManualEntriesList()
        End With

        Return {exi}
    End Function

End Class
