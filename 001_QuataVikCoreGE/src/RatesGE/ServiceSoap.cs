namespace QuataVik.Core.GE.RatesGE {
    using System.Xml.Serialization;
    using System;
    
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ServiceModel.ServiceContractAttribute(Namespace="http://www.nbg.ge/", ConfigurationName="RatesGE.ServiceSoap")]
    public interface ServiceSoap {
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.nbg.ge/GetCurrentRates", ReplyAction="*")]
        QuataVik.Core.GE.RatesGE.GetCurrentRatesResponse GetCurrentRates(QuataVik.Core.GE.RatesGE.GetCurrentRatesRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://www.nbg.ge/GetLastRates", ReplyAction="*")]
        QuataVik.Core.GE.RatesGE.GetLastRatesResponse GetLastRates(QuataVik.Core.GE.RatesGE.GetLastRatesRequest request);
    }
}
