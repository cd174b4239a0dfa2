/*
 * Gives the rates service's SOAP messages C# shapes and offers one typed call. GetCurrentRates
 * puts the code string into a GetCurrentRatesRequest and sends it through the WCF channel that
 * ClientBase builds from the binding and address passed to the constructor. It then returns the
 * CurrencyRate list taken from the response. The GetLastRates pair has no body members and no
 * method on the client.
 */
namespace QuataVik.Core.GE.RatesGE {
    using System;
    using System.Collections.Generic;
    using System.Runtime.Serialization;
    using System.ServiceModel;
    
    // Client of the national bank rates service (ServiceSoap, SOAP 1.1 over BasicHttpBinding), written from the
    // contract in ServiceSoap.cs and the calls in NBRatesClient.cs: GetCurrentRates takes the currency codes
    // joined by commas (empty for all) and answers one CurrencyRate per currency.
    
    [DataContract(Name="CurrencyRate", Namespace="http://www.nbg.ge/")]
    public class CurrencyRate {
        
        /// <summary>
        /// DataContractSerializer writes members without an Order first, alphabetically, then the
        /// ordered ones, so each rate appears as Code, Quantity, Rate, Date; a null Code is left
        /// out of the XML.
        /// </summary>
        [DataMember(EmitDefaultValue=false)]
        public string Code { get; set; }
        
        [DataMember]
        public int Quantity { get; set; }
        
        [DataMember]
        public decimal Rate { get; set; }
        
        [DataMember(Order=5)]
        public DateTime Date { get; set; }
    }
    
    [MessageContract(WrapperName="GetCurrentRates", WrapperNamespace="http://www.nbg.ge/", IsWrapped=true)]
    public class GetCurrentRatesRequest {
        
        [MessageBodyMember(Namespace="http://www.nbg.ge/", Order=0)]
        public string currencies;
    }
    
    [MessageContract(WrapperName="GetCurrentRatesResponse", WrapperNamespace="http://www.nbg.ge/", IsWrapped=true)]
    public class GetCurrentRatesResponse {
        
        [MessageBodyMember(Namespace="http://www.nbg.ge/", Order=0)]
        public List<CurrencyRate> GetCurrentRatesResult;
    }
    
    [MessageContract(WrapperName="GetLastRates", WrapperNamespace="http://www.nbg.ge/", IsWrapped=true)]
    public class GetLastRatesRequest { }
    
    [MessageContract(WrapperName="GetLastRatesResponse", WrapperNamespace="http://www.nbg.ge/", IsWrapped=true)]
    public class GetLastRatesResponse { }
    
    public class ServiceSoapClient : ClientBase<ServiceSoap> {
        
        public ServiceSoapClient(System.ServiceModel.Channels.Binding binding, EndpointAddress remoteAddress) : 
                base(binding, remoteAddress) {
        }
        
        /// <summary>
        /// Each call makes a fresh request, so calls share only the channel; service faults and
        /// transport errors are not caught here and reach the caller as exceptions.
        /// </summary>
        public List<CurrencyRate> GetCurrentRates(string currencies) {
            GetCurrentRatesRequest request = new GetCurrentRatesRequest();
            request.currencies = currencies;
            return Channel.GetCurrentRates(request).GetCurrentRatesResult;
        }
    }
}
