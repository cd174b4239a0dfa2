#Region " Imports "

Imports System.ServiceModel


#End Region


Namespace RatesGE

    ''' <summary>
    ''' The request of GetCurrentRates: the currency codes asked for, comma separated.
    ''' </summary>
    <MessageContract(WrapperName:="GetCurrentRates", WrapperNamespace:="http://www.nbg.ge/", IsWrapped:=True)>
    Friend Class GetCurrentRatesRequest

        ''' <summary>
        ''' Order 0 places this field as the only element inside the GetCurrentRates wrapper, in the
        ''' same namespace as the wrapper.
        ''' </summary>
        <MessageBodyMember(Namespace:="http://www.nbg.ge/", Order:=0)>
        Public currencies As String

        ''' <summary>
        ''' Leaves currencies as Nothing; the other constructor sets it for a call.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(currencies As String)
            Me.currencies = currencies
        End Sub
    End Class

    ''' <summary>
    ''' The reply wrapper holds one array of CurrencyRate items.
    ''' </summary>
    <MessageContract(WrapperName:="GetCurrentRatesResponse", WrapperNamespace:="http://www.nbg.ge/", IsWrapped:=True)>
    Friend Class GetCurrentRatesResponse

        ''' <summary>
        ''' The field is filled from the GetCurrentRatesResult element in the reply, so the name
        ''' must match that element.
        ''' </summary>
        <MessageBodyMember(Namespace:="http://www.nbg.ge/", Order:=0)>
        Public GetCurrentRatesResult As CurrencyRate()
    End Class

    ''' <summary>
    ''' The request of GetLastRates carries no values.
    ''' </summary>
    <MessageContract(WrapperName:="GetLastRates", WrapperNamespace:="http://www.nbg.ge/", IsWrapped:=True)>
    Friend Class GetLastRatesRequest
    End Class

    <MessageContract(WrapperName:="GetLastRatesResponse", WrapperNamespace:="http://www.nbg.ge/", IsWrapped:=True)>
    Friend Class GetLastRatesResponse

        ''' <summary>
        ''' Mapped like GetCurrentRatesResult, but from the GetLastRatesResult element.
        ''' </summary>
        <MessageBodyMember(Namespace:="http://www.nbg.ge/", Order:=0)>
        Public GetLastRatesResult As CurrencyRate()
    End Class

End Namespace
