namespace QuataVik.TaxService.Native {
    using System;
    
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    internal class InvoiceServicePortTypeClient : System.ServiceModel.ClientBase<InvoiceServicePortType>, InvoiceServicePortType {
        
        public InvoiceServicePortTypeClient() {
        }
        
        public InvoiceServicePortTypeClient(string endpointConfigurationName) : 
                base(endpointConfigurationName) {
        }
        
        public InvoiceServicePortTypeClient(string endpointConfigurationName, string remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public InvoiceServicePortTypeClient(string endpointConfigurationName, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public InvoiceServicePortTypeClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(binding, remoteAddress) {
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        checkVatPayerStatusResponse1 InvoiceServicePortType.checkVatPayerStatus(checkVatPayerStatusRequest1 request) {
            return base.Channel.checkVatPayerStatus(request);
        }
        
        public CheckVatPayerStatusResponse checkVatPayerStatus(CheckVatPayerStatusRequest CheckVatPayerStatusRequest) {
            checkVatPayerStatusRequest1 inValue = new checkVatPayerStatusRequest1();
            inValue.CheckVatPayerStatusRequest = CheckVatPayerStatusRequest;
            checkVatPayerStatusResponse1 retVal = ((InvoiceServicePortType)(this)).checkVatPayerStatus(inValue);
            return retVal.CheckVatPayerStatusResponse;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        existWaitingInvalidationApprovementInvoicesResponse1 InvoiceServicePortType.existWaitingInvalidationApprovementInvoices(existWaitingInvalidationApprovementInvoicesRequest1 request) {
            return base.Channel.existWaitingInvalidationApprovementInvoices(request);
        }
        
        public ExistWaitingInvalidationApprovementInvoicesResponse existWaitingInvalidationApprovementInvoices(ExistWaitingInvalidationApprovementInvoicesRequest ExistWaitingInvalidationApprovementInvoicesRequest) {
            existWaitingInvalidationApprovementInvoicesRequest1 inValue = new existWaitingInvalidationApprovementInvoicesRequest1();
            inValue.ExistWaitingInvalidationApprovementInvoicesRequest = ExistWaitingInvalidationApprovementInvoicesRequest;
            existWaitingInvalidationApprovementInvoicesResponse1 retVal = ((InvoiceServicePortType)(this)).existWaitingInvalidationApprovementInvoices(inValue);
            return retVal.ExistWaitingInvalidationApprovementInvoicesResponse;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        existInvalidationApprovedInvoicesResponse1 InvoiceServicePortType.existInvalidationApprovedInvoices(existInvalidationApprovedInvoicesRequest1 request) {
            return base.Channel.existInvalidationApprovedInvoices(request);
        }
        
        public ExistInvalidationApprovedInvoicesResponse existInvalidationApprovedInvoices(ExistInvalidationApprovedInvoicesRequest ExistInvalidationApprovedInvoicesRequest) {
            existInvalidationApprovedInvoicesRequest1 inValue = new existInvalidationApprovedInvoicesRequest1();
            inValue.ExistInvalidationApprovedInvoicesRequest = ExistInvalidationApprovedInvoicesRequest;
            existInvalidationApprovedInvoicesResponse1 retVal = ((InvoiceServicePortType)(this)).existInvalidationApprovedInvoices(inValue);
            return retVal.ExistInvalidationApprovedInvoicesResponse;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        existInvalidationCanceledInvoicesResponse1 InvoiceServicePortType.existInvalidationCanceledInvoices(existInvalidationCanceledInvoicesRequest1 request) {
            return base.Channel.existInvalidationCanceledInvoices(request);
        }
        
        public ExistInvalidationCanceledInvoicesResponse existInvalidationCanceledInvoices(ExistInvalidationCanceledInvoicesRequest ExistInvalidationCanceledInvoicesRequest) {
            existInvalidationCanceledInvoicesRequest1 inValue = new existInvalidationCanceledInvoicesRequest1();
            inValue.ExistInvalidationCanceledInvoicesRequest = ExistInvalidationCanceledInvoicesRequest;
            existInvalidationCanceledInvoicesResponse1 retVal = ((InvoiceServicePortType)(this)).existInvalidationCanceledInvoices(inValue);
            return retVal.ExistInvalidationCanceledInvoicesResponse;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        existDeletedInvoicesResponse1 InvoiceServicePortType.existDeletedInvoices(existDeletedInvoicesRequest1 request) {
            return base.Channel.existDeletedInvoices(request);
        }
        
        public ExistDeletedInvoicesResponse existDeletedInvoices(ExistDeletedInvoicesRequest ExistDeletedInvoicesRequest) {
            existDeletedInvoicesRequest1 inValue = new existDeletedInvoicesRequest1();
            inValue.ExistDeletedInvoicesRequest = ExistDeletedInvoicesRequest;
            existDeletedInvoicesResponse1 retVal = ((InvoiceServicePortType)(this)).existDeletedInvoices(inValue);
            return retVal.ExistDeletedInvoicesResponse;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        existOnBehalfOfSupplierInvoicesResponse1 InvoiceServicePortType.existOnBehalfOfSupplierInvoices(existOnBehalfOfSupplierInvoicesRequest1 request) {
            return base.Channel.existOnBehalfOfSupplierInvoices(request);
        }
        
        public ExistOnBehalfOfSupplierInvoicesResponse existOnBehalfOfSupplierInvoices(ExistOnBehalfOfSupplierInvoicesRequest ExistOnBehalfOfSupplierInvoicesRequest) {
            existOnBehalfOfSupplierInvoicesRequest1 inValue = new existOnBehalfOfSupplierInvoicesRequest1();
            inValue.ExistOnBehalfOfSupplierInvoicesRequest = ExistOnBehalfOfSupplierInvoicesRequest;
            existOnBehalfOfSupplierInvoicesResponse1 retVal = ((InvoiceServicePortType)(this)).existOnBehalfOfSupplierInvoices(inValue);
            return retVal.ExistOnBehalfOfSupplierInvoicesResponse;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        existInvalidatedOnBehalfOfSupplierInvoicesResponse1 InvoiceServicePortType.existInvalidatedOnBehalfOfSupplierInvoices(existInvalidatedOnBehalfOfSupplierInvoicesRequest1 request) {
            return base.Channel.existInvalidatedOnBehalfOfSupplierInvoices(request);
        }
        
        public ExistInvalidatedOnBehalfOfSupplierInvoicesResponse existInvalidatedOnBehalfOfSupplierInvoices(ExistInvalidatedOnBehalfOfSupplierInvoicesRequest ExistInvalidatedOnBehalfOfSupplierInvoicesRequest) {
            existInvalidatedOnBehalfOfSupplierInvoicesRequest1 inValue = new existInvalidatedOnBehalfOfSupplierInvoicesRequest1();
            inValue.ExistInvalidatedOnBehalfOfSupplierInvoicesRequest = ExistInvalidatedOnBehalfOfSupplierInvoicesRequest;
            existInvalidatedOnBehalfOfSupplierInvoicesResponse1 retVal = ((InvoiceServicePortType)(this)).existInvalidatedOnBehalfOfSupplierInvoices(inValue);
            return retVal.ExistInvalidatedOnBehalfOfSupplierInvoicesResponse;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        resignInvoiceByBuyerResponse1 InvoiceServicePortType.resignInvoiceByBuyer(resignInvoiceByBuyerRequest1 request) {
            return base.Channel.resignInvoiceByBuyer(request);
        }
        
        public ResignInvoiceByBuyerResponse resignInvoiceByBuyer(ResignInvoiceByBuyerRequest ResignInvoiceByBuyerRequest) {
            resignInvoiceByBuyerRequest1 inValue = new resignInvoiceByBuyerRequest1();
            inValue.ResignInvoiceByBuyerRequest = ResignInvoiceByBuyerRequest;
            resignInvoiceByBuyerResponse1 retVal = ((InvoiceServicePortType)(this)).resignInvoiceByBuyer(inValue);
            return retVal.ResignInvoiceByBuyerResponse;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        checkInvoicePrintStatusResponse1 InvoiceServicePortType.checkInvoicePrintStatus(checkInvoicePrintStatusRequest1 request) {
            return base.Channel.checkInvoicePrintStatus(request);
        }
        
        public CheckInvoicePrintStatusResponse checkInvoicePrintStatus(CheckInvoicePrintStatusRequest CheckInvoicePrintStatusRequest) {
            checkInvoicePrintStatusRequest1 inValue = new checkInvoicePrintStatusRequest1();
            inValue.CheckInvoicePrintStatusRequest = CheckInvoicePrintStatusRequest;
            checkInvoicePrintStatusResponse1 retVal = ((InvoiceServicePortType)(this)).checkInvoicePrintStatus(inValue);
            return retVal.CheckInvoicePrintStatusResponse;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        getTaxpayerInfoResponse1 InvoiceServicePortType.getTaxpayerInfo(getTaxpayerInfoRequest1 request) {
            return base.Channel.getTaxpayerInfo(request);
        }
        
        public GetTaxpayerInfoResponse getTaxpayerInfo(GetTaxpayerInfoRequest GetTaxpayerInfoRequest) {
            getTaxpayerInfoRequest1 inValue = new getTaxpayerInfoRequest1();
            inValue.GetTaxpayerInfoRequest = GetTaxpayerInfoRequest;
            getTaxpayerInfoResponse1 retVal = ((InvoiceServicePortType)(this)).getTaxpayerInfo(inValue);
            return retVal.GetTaxpayerInfoResponse;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        getInvoiceNumberResponse1 InvoiceServicePortType.getInvoiceNumber(getInvoiceNumberRequest1 request) {
            return base.Channel.getInvoiceNumber(request);
        }
        
        public GetInvoiceNumberResponse getInvoiceNumber(GetInvoiceNumberRequest GetInvoiceNumberRequest) {
            getInvoiceNumberRequest1 inValue = new getInvoiceNumberRequest1();
            inValue.GetInvoiceNumberRequest = GetInvoiceNumberRequest;
            getInvoiceNumberResponse1 retVal = ((InvoiceServicePortType)(this)).getInvoiceNumber(inValue);
            return retVal.GetInvoiceNumberResponse;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        getCertificateStatusResponse1 InvoiceServicePortType.getCertificateStatus(getCertificateStatusRequest1 request) {
            return base.Channel.getCertificateStatus(request);
        }
        
        public GetCertificateStatusResponse getCertificateStatus(GetCertificateStatusRequest GetCertificateStatusRequest) {
            getCertificateStatusRequest1 inValue = new getCertificateStatusRequest1();
            inValue.GetCertificateStatusRequest = GetCertificateStatusRequest;
            getCertificateStatusResponse1 retVal = ((InvoiceServicePortType)(this)).getCertificateStatus(inValue);
            return retVal.GetCertificateStatusResponse;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        getSubmittedListResponse InvoiceServicePortType.getSubmittedList(getSubmittedListRequest request) {
            return base.Channel.getSubmittedList(request);
        }
        
        public GetInvoicesResponse getSubmittedList(GetInvoicesRequest GetSubmittedListRequest1) {
            getSubmittedListRequest inValue = new getSubmittedListRequest();
            inValue.GetSubmittedListRequest1 = GetSubmittedListRequest1;
            getSubmittedListResponse retVal = ((InvoiceServicePortType)(this)).getSubmittedList(inValue);
            return retVal.GetSubmittedListResponse1;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        getSubmittedListCountResponse InvoiceServicePortType.getSubmittedListCount(getSubmittedListCountRequest request) {
            return base.Channel.getSubmittedListCount(request);
        }
        
        public GetListCountResponse getSubmittedListCount(GetInvoicesRequest GetSubmittedListCountRequest1) {
            getSubmittedListCountRequest inValue = new getSubmittedListCountRequest();
            inValue.GetSubmittedListCountRequest1 = GetSubmittedListCountRequest1;
            getSubmittedListCountResponse retVal = ((InvoiceServicePortType)(this)).getSubmittedListCount(inValue);
            return retVal.GetSubmittedListCountResponse1;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        getInvalidListResponse InvoiceServicePortType.getInvalidList(getInvalidListRequest request) {
            return base.Channel.getInvalidList(request);
        }
        
        public GetInvoicesResponse getInvalidList(GetInvoicesRequest GetInvalidListRequest1) {
            getInvalidListRequest inValue = new getInvalidListRequest();
            inValue.GetInvalidListRequest1 = GetInvalidListRequest1;
            getInvalidListResponse retVal = ((InvoiceServicePortType)(this)).getInvalidList(inValue);
            return retVal.GetInvalidListResponse1;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        getInvalidListCountResponse InvoiceServicePortType.getInvalidListCount(getInvalidListCountRequest request) {
            return base.Channel.getInvalidListCount(request);
        }
        
        public GetListCountResponse getInvalidListCount(GetInvoicesRequest GetInvalidListCountRequest1) {
            getInvalidListCountRequest inValue = new getInvalidListCountRequest();
            inValue.GetInvalidListCountRequest1 = GetInvalidListCountRequest1;
            getInvalidListCountResponse retVal = ((InvoiceServicePortType)(this)).getInvalidListCount(inValue);
            return retVal.GetInvalidListCountResponse1;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        getOverdueInvalidListResponse InvoiceServicePortType.getOverdueInvalidList(getOverdueInvalidListRequest request) {
            return base.Channel.getOverdueInvalidList(request);
        }
        
        public GetInvoicesResponse getOverdueInvalidList(GetInvoicesRequest GetOverdueInvalidListRequest1) {
            getOverdueInvalidListRequest inValue = new getOverdueInvalidListRequest();
            inValue.GetOverdueInvalidListRequest1 = GetOverdueInvalidListRequest1;
            getOverdueInvalidListResponse retVal = ((InvoiceServicePortType)(this)).getOverdueInvalidList(inValue);
            return retVal.GetOverdueInvalidListResponse1;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        getOverdueInvalidListCountResponse InvoiceServicePortType.getOverdueInvalidListCount(getOverdueInvalidListCountRequest request) {
            return base.Channel.getOverdueInvalidListCount(request);
        }
        
        public GetListCountResponse getOverdueInvalidListCount(GetInvoicesRequest GetOverdueInvalidListCountRequest1) {
            getOverdueInvalidListCountRequest inValue = new getOverdueInvalidListCountRequest();
            inValue.GetOverdueInvalidListCountRequest1 = GetOverdueInvalidListCountRequest1;
            getOverdueInvalidListCountResponse retVal = ((InvoiceServicePortType)(this)).getOverdueInvalidListCount(inValue);
            return retVal.GetOverdueInvalidListCountResponse1;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        getReceivedListResponse InvoiceServicePortType.getReceivedList(getReceivedListRequest request) {
            return base.Channel.getReceivedList(request);
        }
        
        public GetInvoicesResponse getReceivedList(GetInvoicesRequest GetReceivedListRequest1) {
            getReceivedListRequest inValue = new getReceivedListRequest();
            inValue.GetReceivedListRequest1 = GetReceivedListRequest1;
            getReceivedListResponse retVal = ((InvoiceServicePortType)(this)).getReceivedList(inValue);
            return retVal.GetReceivedListResponse1;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        getReceivedListCountResponse InvoiceServicePortType.getReceivedListCount(getReceivedListCountRequest request) {
            return base.Channel.getReceivedListCount(request);
        }
        
        public GetListCountResponse getReceivedListCount(GetInvoicesRequest GetReceivedListCountRequest1) {
            getReceivedListCountRequest inValue = new getReceivedListCountRequest();
            inValue.GetReceivedListCountRequest1 = GetReceivedListCountRequest1;
            getReceivedListCountResponse retVal = ((InvoiceServicePortType)(this)).getReceivedListCount(inValue);
            return retVal.GetReceivedListCountResponse1;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        getDocByInvoiceNumberResponse1 InvoiceServicePortType.getDocByInvoiceNumber(getDocByInvoiceNumberRequest1 request) {
            return base.Channel.getDocByInvoiceNumber(request);
        }
        
        public GetDocByInvoiceNumberResponse getDocByInvoiceNumber(GetDocByInvoiceNumberRequest GetDocByInvoiceNumberRequest) {
            getDocByInvoiceNumberRequest1 inValue = new getDocByInvoiceNumberRequest1();
            inValue.GetDocByInvoiceNumberRequest = GetDocByInvoiceNumberRequest;
            getDocByInvoiceNumberResponse1 retVal = ((InvoiceServicePortType)(this)).getDocByInvoiceNumber(inValue);
            return retVal.GetDocByInvoiceNumberResponse;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        getParentDocByInvoiceNumberResponse1 InvoiceServicePortType.getParentDocByInvoiceNumber(getParentDocByInvoiceNumberRequest1 request) {
            return base.Channel.getParentDocByInvoiceNumber(request);
        }
        
        public GetParentDocByInvoiceNumberResponse getParentDocByInvoiceNumber(GetParentDocByInvoiceNumberRequest GetParentDocByInvoiceNumberRequest) {
            getParentDocByInvoiceNumberRequest1 inValue = new getParentDocByInvoiceNumberRequest1();
            inValue.GetParentDocByInvoiceNumberRequest = GetParentDocByInvoiceNumberRequest;
            getParentDocByInvoiceNumberResponse1 retVal = ((InvoiceServicePortType)(this)).getParentDocByInvoiceNumber(inValue);
            return retVal.GetParentDocByInvoiceNumberResponse;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        signInvoiceByBuyerResponse1 InvoiceServicePortType.signInvoiceByBuyer(signInvoiceByBuyerRequest1 request) {
            return base.Channel.signInvoiceByBuyer(request);
        }
        
        public SignInvoiceByBuyerResponse signInvoiceByBuyer(SignInvoiceByBuyerRequest SignInvoiceByBuyerRequest) {
            signInvoiceByBuyerRequest1 inValue = new signInvoiceByBuyerRequest1();
            inValue.SignInvoiceByBuyerRequest = SignInvoiceByBuyerRequest;
            signInvoiceByBuyerResponse1 retVal = ((InvoiceServicePortType)(this)).signInvoiceByBuyer(inValue);
            return retVal.SignInvoiceByBuyerResponse;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        getReceiptResponse1 InvoiceServicePortType.getReceipt(getReceiptRequest1 request) {
            return base.Channel.getReceipt(request);
        }
        
        public GetReceiptResponse getReceipt(GetReceiptRequest GetReceiptRequest) {
            getReceiptRequest1 inValue = new getReceiptRequest1();
            inValue.GetReceiptRequest = GetReceiptRequest;
            getReceiptResponse1 retVal = ((InvoiceServicePortType)(this)).getReceipt(inValue);
            return retVal.GetReceiptResponse;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        getInvalidationRequestResponse1 InvoiceServicePortType.getInvalidationRequest(getInvalidationRequestRequest1 request) {
            return base.Channel.getInvalidationRequest(request);
        }
        
        public GetInvalidationRequestResponse getInvalidationRequest(GetInvalidationRequestRequest GetInvalidationRequestRequest) {
            getInvalidationRequestRequest1 inValue = new getInvalidationRequestRequest1();
            inValue.GetInvalidationRequestRequest = GetInvalidationRequestRequest;
            getInvalidationRequestResponse1 retVal = ((InvoiceServicePortType)(this)).getInvalidationRequest(inValue);
            return retVal.GetInvalidationRequestResponse;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        getSignatureRevokationRequestResponse1 InvoiceServicePortType.getSignatureRevokationRequest(getSignatureRevokationRequestRequest1 request) {
            return base.Channel.getSignatureRevokationRequest(request);
        }
        
        public GetSignatureRevokationRequestResponse getSignatureRevokationRequest(GetSignatureRevokationRequestRequest GetSignatureRevokationRequestRequest) {
            getSignatureRevokationRequestRequest1 inValue = new getSignatureRevokationRequestRequest1();
            inValue.GetSignatureRevokationRequestRequest = GetSignatureRevokationRequestRequest;
            getSignatureRevokationRequestResponse1 retVal = ((InvoiceServicePortType)(this)).getSignatureRevokationRequest(inValue);
            return retVal.GetSignatureRevokationRequestResponse;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        getInvoiceNumberStatusResponse1 InvoiceServicePortType.getInvoiceNumberStatus(getInvoiceNumberStatusRequest1 request) {
            return base.Channel.getInvoiceNumberStatus(request);
        }
        
        public GetInvoiceNumberStatusResponse getInvoiceNumberStatus(GetInvoiceNumberStatusRequest GetInvoiceNumberStatusRequest) {
            getInvoiceNumberStatusRequest1 inValue = new getInvoiceNumberStatusRequest1();
            inValue.GetInvoiceNumberStatusRequest = GetInvoiceNumberStatusRequest;
            getInvoiceNumberStatusResponse1 retVal = ((InvoiceServicePortType)(this)).getInvoiceNumberStatus(inValue);
            return retVal.GetInvoiceNumberStatusResponse;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        getTaxFreeGoodsListResponse1 InvoiceServicePortType.getTaxFreeGoodsList(getTaxFreeGoodsListRequest1 request) {
            return base.Channel.getTaxFreeGoodsList(request);
        }
        
        public GetTaxFreeGoodsListResponse getTaxFreeGoodsList(GetTaxFreeGoodsListRequest GetTaxFreeGoodsListRequest) {
            getTaxFreeGoodsListRequest1 inValue = new getTaxFreeGoodsListRequest1();
            inValue.GetTaxFreeGoodsListRequest = GetTaxFreeGoodsListRequest;
            getTaxFreeGoodsListResponse1 retVal = ((InvoiceServicePortType)(this)).getTaxFreeGoodsList(inValue);
            return retVal.GetTaxFreeGoodsListResponse;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        getTaxFreeCountryListResponse1 InvoiceServicePortType.getTaxFreeCountryList(getTaxFreeCountryListRequest1 request) {
            return base.Channel.getTaxFreeCountryList(request);
        }
        
        public GetTaxFreeCountryListResponse getTaxFreeCountryList(GetTaxFreeCountryListRequest GetTaxFreeCountryListRequest) {
            getTaxFreeCountryListRequest1 inValue = new getTaxFreeCountryListRequest1();
            inValue.GetTaxFreeCountryListRequest = GetTaxFreeCountryListRequest;
            getTaxFreeCountryListResponse1 retVal = ((InvoiceServicePortType)(this)).getTaxFreeCountryList(inValue);
            return retVal.GetTaxFreeCountryListResponse;
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3190.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class RegisterSignedInvoiceRequest : GenericAuthenticatedRequest {
        
        private byte[] xmlFileField;
        
        [System.Xml.Serialization.XmlElementAttribute(DataType="base64Binary", Order=0)]
        public byte[] xmlFile {
            get {
                return this.xmlFileField;
            }
            set {
                this.xmlFileField = value;
                this.RaisePropertyChanged("xmlFile");
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3190.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class ResignInvoiceBySupplierRequest : GenericAuthenticatedRequest {
        
        private byte[] xmlFileField;
        
        [System.Xml.Serialization.XmlElementAttribute(DataType="base64Binary", Order=0)]
        public byte[] xmlFile {
            get {
                return this.xmlFileField;
            }
            set {
                this.xmlFileField = value;
                this.RaisePropertyChanged("xmlFile");
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3190.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class CheckInvalidateInvoiceRequest : GenericAuthenticatedRequest {
        
        private InvoiceNumber invoiceNumberField;
        
        private int byBuyerFlagField;
        
        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public InvoiceNumber InvoiceNumber {
            get {
                return this.invoiceNumberField;
            }
            set {
                this.invoiceNumberField = value;
                this.RaisePropertyChanged("InvoiceNumber");
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=1)]
        public int ByBuyerFlag {
            get {
                return this.byBuyerFlagField;
            }
            set {
                this.byBuyerFlagField = value;
                this.RaisePropertyChanged("ByBuyerFlag");
            }
        }
    }
}
