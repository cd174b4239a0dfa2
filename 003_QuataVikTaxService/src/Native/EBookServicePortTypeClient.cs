namespace QuataVik.TaxService.Native
{
    using System.Xml.Serialization;

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3190.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class PostEbookRowsRequest : GenericAuthenticatedRequest {
        private string bookNumberField;
        private TpBookDetails[] bookDetailsField;
        
        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public string BookNumber {
            get {
                return this.bookNumberField;
            }
            set {
                this.bookNumberField = value;
                this.RaisePropertyChanged("BookNumber");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("BookDetails", Order=1)]
        public TpBookDetails[] BookDetails {
            get {
                return this.bookDetailsField;
            }
            set {
                this.bookDetailsField = value;
                this.RaisePropertyChanged("BookDetails");
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3190.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class PostEbookRowsResponse : GenericResponse {
        private string[] errorsListField;
        private int[] successIndexesListField;
        
        [System.Xml.Serialization.XmlElementAttribute("ErrorsList", Order=0)]
        public string[] ErrorsList {
            get {
                return this.errorsListField;
            }
            set {
                this.errorsListField = value;
                this.RaisePropertyChanged("ErrorsList");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("SuccessIndexesList", Order=1)]
        public int[] SuccessIndexesList {
            get {
                return this.successIndexesListField;
            }
            set {
                this.successIndexesListField = value;
                this.RaisePropertyChanged("SuccessIndexesList");
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3190.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class GetEbookDetailListCountRequestRequest : GenericAuthenticatedRequest {
        private string bookNumberField;
        
        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public string BookNumber {
            get {
                return this.bookNumberField;
            }
            set {
                this.bookNumberField = value;
                this.RaisePropertyChanged("BookNumber");
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3190.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class GetEbookDetailListCountRequestResponse : GenericResponse {
        private long countField;
        
        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public long Count {
            get {
                return this.countField;
            }
            set {
                this.countField = value;
                this.RaisePropertyChanged("Count");
            }
        }
    }

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    internal class EBookServicePortTypeClient : System.ServiceModel.ClientBase<EBookServicePortType>, EBookServicePortType {
        
        public EBookServicePortTypeClient() {
        }
        
        public EBookServicePortTypeClient(string endpointConfigurationName) : 
                base(endpointConfigurationName) {
        }
        
        public EBookServicePortTypeClient(string endpointConfigurationName, string remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public EBookServicePortTypeClient(string endpointConfigurationName, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public EBookServicePortTypeClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(binding, remoteAddress) {
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        getEbookListResponse1 EBookServicePortType.getEbookList(getEbookListRequest1 request) {
            return base.Channel.getEbookList(request);
        }
        
        public QuataVik.TaxService.Native.GetEBookListResponse getEbookList(QuataVik.TaxService.Native.GetEBookListRequest GetEBookListRequest) {
            getEbookListRequest1 inValue = new getEbookListRequest1();
            inValue.GetEBookListRequest = GetEBookListRequest;
            getEbookListResponse1 retVal = ((EBookServicePortType)(this)).getEbookList(inValue);
            return retVal.GetEBookListResponse;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        getEbookListCountResponse1 EBookServicePortType.getEbookListCount(getEbookListCountRequest1 request) {
            return base.Channel.getEbookListCount(request);
        }
        
        public QuataVik.TaxService.Native.GetEBookListCountResponse getEbookListCount(QuataVik.TaxService.Native.GetEBookListCountRequest GetEBookListCountRequest) {
            getEbookListCountRequest1 inValue = new getEbookListCountRequest1();
            inValue.GetEBookListCountRequest = GetEBookListCountRequest;
            getEbookListCountResponse1 retVal = ((EBookServicePortType)(this)).getEbookListCount(inValue);
            return retVal.GetEBookListCountResponse;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        getEbookResponse1 EBookServicePortType.getEbook(getEbookRequest1 request) {
            return base.Channel.getEbook(request);
        }
        
        public QuataVik.TaxService.Native.GetEBookResponse getEbook(QuataVik.TaxService.Native.GetEBookRequest GetEBookRequest) {
            getEbookRequest1 inValue = new getEbookRequest1();
            inValue.GetEBookRequest = GetEBookRequest;
            getEbookResponse1 retVal = ((EBookServicePortType)(this)).getEbook(inValue);
            return retVal.GetEBookResponse;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        cancelEbookRowsResponse1 EBookServicePortType.cancelEbookRows(cancelEbookRowsRequest1 request) {
            return base.Channel.cancelEbookRows(request);
        }
        
        public QuataVik.TaxService.Native.CancelEbookRowsResponse cancelEbookRows(QuataVik.TaxService.Native.CancelEbookRowsRequest CancelEbookRowsRequest) {
            cancelEbookRowsRequest1 inValue = new cancelEbookRowsRequest1();
            inValue.CancelEbookRowsRequest = CancelEbookRowsRequest;
            cancelEbookRowsResponse1 retVal = ((EBookServicePortType)(this)).cancelEbookRows(inValue);
            return retVal.CancelEbookRowsResponse;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        postEbookRowsResponse1 EBookServicePortType.postEbookRows(postEbookRowsRequest1 request) {
            return base.Channel.postEbookRows(request);
        }
        
        public QuataVik.TaxService.Native.PostEbookRowsResponse postEbookRows(QuataVik.TaxService.Native.PostEbookRowsRequest PostEbookRowsRequest) {
            postEbookRowsRequest1 inValue = new postEbookRowsRequest1();
            inValue.PostEbookRowsRequest = PostEbookRowsRequest;
            postEbookRowsResponse1 retVal = ((EBookServicePortType)(this)).postEbookRows(inValue);
            return retVal.PostEbookRowsResponse;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        getEbookDetailListCountResponse EBookServicePortType.getEbookDetailListCount(getEbookDetailListCountRequest request) {
            return base.Channel.getEbookDetailListCount(request);
        }
        
        public QuataVik.TaxService.Native.GetEbookDetailListCountRequestResponse getEbookDetailListCount(QuataVik.TaxService.Native.GetEbookDetailListCountRequestRequest GetEbookDetailListCountRequestRequest) {
            getEbookDetailListCountRequest inValue = new getEbookDetailListCountRequest();
            inValue.GetEbookDetailListCountRequestRequest = GetEbookDetailListCountRequestRequest;
            getEbookDetailListCountResponse retVal = ((EBookServicePortType)(this)).getEbookDetailListCount(inValue);
            return retVal.GetEbookDetailListCountRequestResponse;
        }
    }
}
