' Acts as a client proxy for the GateSoap exchange-rate contract. Each method passes its arguments
' to the channel that ClientBase supplies and returns the result unchanged, with no exception
' handling, so WCF faults and timeouts reach the caller. The constructors differ only in where the
' binding and address come from: named or default endpoint configuration, or objects passed in
' directly. Option Strict Off allows late binding and implicit narrowing conversions in this file.
Option Strict Off
Option Explicit On

Imports System
Imports System.CodeDom.Compiler
Imports System.Diagnostics
Imports System.ServiceModel
Imports System.Web.Services

Namespace InternetBank.cba
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
    Friend Class GateSoapClient
        Inherits System.ServiceModel.ClientBase(Of QuataVik.Accountant.BusinessObjects.InternetBank.cba.GateSoap)
        Implements QuataVik.Accountant.BusinessObjects.InternetBank.cba.GateSoap
        
        ''' <summary>
        ''' Uses the contract's default endpoint from the application configuration.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub
        
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Needs no configuration entry, because both binding and address are given directly.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Returns a typed DataTable from the ExchangeRatesDS dataset rather than an array.
        ''' </summary>
        Public Function ISOCodesDetailed() As ExchangeRatesDS.ISOCodesDataTable Implements QuataVik.Accountant.BusinessObjects.InternetBank.cba.GateSoap.ISOCodesDetailed
            Return MyBase.Channel.ISOCodesDetailed
        End Function
        
        Public Function ISOCodes() As String() Implements QuataVik.Accountant.BusinessObjects.InternetBank.cba.GateSoap.ISOCodes
            Return MyBase.Channel.ISOCodes
        End Function
        
        Public Function ExchangeRatesLatestByISO(ByVal ISO As String) As QuataVik.Accountant.BusinessObjects.InternetBank.cba.ExchangeRates Implements QuataVik.Accountant.BusinessObjects.InternetBank.cba.GateSoap.ExchangeRatesLatestByISO
            Return MyBase.Channel.ExchangeRatesLatestByISO(ISO)
        End Function
        
        ''' <summary>
        ''' The brackets let the keyword Date serve as a parameter name.
        ''' </summary>
        Public Function ExchangeRatesByDateByISO(ByVal [date] As Date, ByVal ISO As String) As QuataVik.Accountant.BusinessObjects.InternetBank.cba.ExchangeRates Implements QuataVik.Accountant.BusinessObjects.InternetBank.cba.GateSoap.ExchangeRatesByDateByISO
            Return MyBase.Channel.ExchangeRatesByDateByISO([date], ISO)
        End Function
        
        Public Function ExchangeRatesByDate(ByVal [date] As Date) As QuataVik.Accountant.BusinessObjects.InternetBank.cba.ExchangeRates Implements QuataVik.Accountant.BusinessObjects.InternetBank.cba.GateSoap.ExchangeRatesByDate
            Return MyBase.Channel.ExchangeRatesByDate([date])
        End Function
        
        Public Function ExchangeRatesLatest() As QuataVik.Accountant.BusinessObjects.InternetBank.cba.ExchangeRates Implements QuataVik.Accountant.BusinessObjects.InternetBank.cba.GateSoap.ExchangeRatesLatest
            Return MyBase.Channel.ExchangeRatesLatest
        End Function
        
        ''' <summary>
        ''' ISOCodes is passed through as one string, and the result comes back as a typed
        ''' DataTable.
        ''' </summary>
        Public Function ExchangeRatesByDateRangeByISO(ByVal ISOCodes As String, ByVal DateFrom As Date, ByVal DateTo As Date) As ExchangeRatesDS.ExchangeRatesByRangeDataTable Implements QuataVik.Accountant.BusinessObjects.InternetBank.cba.GateSoap.ExchangeRatesByDateRangeByISO
            Return MyBase.Channel.ExchangeRatesByDateRangeByISO(ISOCodes, DateFrom, DateTo)
        End Function
    End Class
End Namespace
