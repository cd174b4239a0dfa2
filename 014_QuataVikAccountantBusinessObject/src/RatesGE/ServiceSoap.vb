' Declares a SOAP contract for current and last exchange rates, where each call wraps its input
' and output in request and response message objects.
#Region " Imports "

Imports System.ServiceModel


#End Region


Namespace RatesGE

    ''' <summary>
    ''' With no access modifier this interface is Friend, visible only inside its assembly.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>
    <ServiceContract(Namespace:="http://www.nbg.ge/", ConfigurationName:="RatesGE.ServiceSoap")>
    Interface ServiceSoap


        <OperationContract(Action:="http://www.nbg.ge/GetCurrentRates", ReplyAction:="*")>
        Function GetCurrentRates(request As GetCurrentRatesRequest) As GetCurrentRatesResponse

        <OperationContract(Action:="http://www.nbg.ge/GetLastRates", ReplyAction:="*")>
        Function GetLastRates(request As GetLastRatesRequest) As GetLastRatesResponse


    End Interface


End Namespace
