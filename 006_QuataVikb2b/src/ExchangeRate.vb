' Holds one exchange rate copied from a b2b rate. It is exposed to COM with Base and Rate
' marshalled as the COM currency type and serialized as XML elements.
Imports System.Runtime.InteropServices
Imports System.Xml.Serialization

<Guid("4E671E52-6EAD-4328-8329-E7D7BE01A18C")> _
<ComVisible(True)> _
<ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class ExchangeRate
    Private mBase As Decimal
    Private mRate As Decimal

    Public Property CreationDate As Date
    Public Property Currency As String

    Public Sub New()
    End Sub
    Friend Sub New(sourceRate As QuataVik.b2b.b2b.ExchangeRate)
        ' The source Date property lands in CreationDate; every other value keeps its name.
        CreationDate = sourceRate.Date
        Currency = sourceRate.Currency
        [Base] = sourceRate.Base
        Rate = sourceRate.Rate
    End Sub

    <Xml.Serialization.XmlElement()> _
    Public Property [Base] As <MarshalAs(UnmanagedType.Currency)> Decimal
        Get
            Return mBase
        End Get
        Set(<MarshalAs(UnmanagedType.Currency)> value As Decimal)
            mBase = value
        End Set
    End Property

    <Xml.Serialization.XmlElement()> _
    Public Property Rate As <MarshalAs(UnmanagedType.Currency)> Decimal
        Get
            Return mRate
        End Get
        Set(<MarshalAs(UnmanagedType.Currency)> value As Decimal)
            mRate = value
        End Set
    End Property
End Class
