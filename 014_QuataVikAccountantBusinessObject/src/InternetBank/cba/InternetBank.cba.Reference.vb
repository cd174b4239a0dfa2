' Describes the SOAP contract of an exchange-rate web service as a Friend interface. Operations
' return ISO currency codes as a string array or a typed data table. Exchange rates come back as
' an ExchangeRates object, for the latest rates or a given date, optionally for one ISO code, or
' as a data table over a date range.
Option Strict On
Option Explicit On


Namespace InternetBank.cba
    
    ''' <summary>
    ''' ConfigurationName is the key that a client endpoint in configuration must use; changing it
    ''' detaches this contract from that endpoint.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(Namespace:="http://www.cba.am/", ConfigurationName:="InternetBank.cba.GateSoap")>  _
    Friend Interface GateSoap
        
        ''' <summary>
        ''' Each operation uses XmlSerializer with fault support, and ReplyAction "*" lets a reply
        ''' with any action match.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.cba.am/ISOCodesDetailed", ReplyAction:="*")>  _
        <System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function ISOCodesDetailed() As ExchangeRatesDS.ISOCodesDataTable
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.cba.am/ISOCodes", ReplyAction:="*")>  _
        <System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function ISOCodes() As String()
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.cba.am/ExchangeRatesLatestByISO", ReplyAction:="*")>  _
        <System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function ExchangeRatesLatestByISO(ByVal ISO As String) As ExchangeRates
        
        ''' <summary>
        ''' The parameter is bracketed because Date is a Visual Basic keyword; the SOAP element is
        ''' still named date.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.cba.am/ExchangeRatesByDateByISO", ReplyAction:="*")>  _
        <System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function ExchangeRatesByDateByISO(ByVal [date] As Date, ByVal ISO As String) As ExchangeRates
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.cba.am/ExchangeRatesByDate", ReplyAction:="*")>  _
        <System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function ExchangeRatesByDate(ByVal [date] As Date) As ExchangeRates
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.cba.am/ExchangeRatesLatest", ReplyAction:="*")>  _
        <System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function ExchangeRatesLatest() As ExchangeRates
        
        ''' <summary>
        ''' ISOCodes is a single string, not a list, so more than one code has to be packed into
        ''' that one value.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.cba.am/ExchangeRatesByDateRangeByISO", ReplyAction:="*")>  _
        <System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function ExchangeRatesByDateRangeByISO(ByVal ISOCodes As String, ByVal DateFrom As Date, ByVal DateTo As Date) As ExchangeRatesDS.ExchangeRatesByRangeDataTable
        
    End Interface
    
End Namespace
