namespace QuataVik.TaxService.Native {
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    internal class AccountingDocumentServicePortTypeClient : System.ServiceModel.ClientBase<AccountingDocumentServicePortType>, AccountingDocumentServicePortType {
        
        public AccountingDocumentServicePortTypeClient() {
        }
        
        public AccountingDocumentServicePortTypeClient(string endpointConfigurationName) : 
                base(endpointConfigurationName) {
        }
        
        public AccountingDocumentServicePortTypeClient(string endpointConfigurationName, string remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public AccountingDocumentServicePortTypeClient(string endpointConfigurationName, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public AccountingDocumentServicePortTypeClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(binding, remoteAddress) {
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        getAccDocTaxpayerInfoResponse1 AccountingDocumentServicePortType.getAccDocTaxpayerInfo(getAccDocTaxpayerInfoRequest1 request) {
            return base.Channel.getAccDocTaxpayerInfo(request);
        }
        
        public GetAccDocTaxpayerInfoResponse getAccDocTaxpayerInfo(GetAccDocTaxpayerInfoRequest GetAccDocTaxpayerInfoRequest) {
            getAccDocTaxpayerInfoRequest1 inValue = new getAccDocTaxpayerInfoRequest1();
            inValue.GetAccDocTaxpayerInfoRequest = GetAccDocTaxpayerInfoRequest;
            getAccDocTaxpayerInfoResponse1 retVal = ((AccountingDocumentServicePortType)(this)).getAccDocTaxpayerInfo(inValue);
            return retVal.GetAccDocTaxpayerInfoResponse;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        resignAccDocByBuyerResponse1 AccountingDocumentServicePortType.resignAccDocByBuyer(resignAccDocByBuyerRequest1 request) {
            return base.Channel.resignAccDocByBuyer(request);
        }
        
        public ResignAccDocByBuyerResponse resignAccDocByBuyer(ResignAccDocByBuyerRequest ResignAccDocByBuyerRequest) {
            resignAccDocByBuyerRequest1 inValue = new resignAccDocByBuyerRequest1();
            inValue.ResignAccDocByBuyerRequest = ResignAccDocByBuyerRequest;
            resignAccDocByBuyerResponse1 retVal = ((AccountingDocumentServicePortType)(this)).resignAccDocByBuyer(inValue);
            return retVal.ResignAccDocByBuyerResponse;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        getInvoiceNumberResponse1 AccountingDocumentServicePortType.getInvoiceNumber(getInvoiceNumberRequest1 request) {
            return base.Channel.getInvoiceNumber(request);
        }
        
        public GetInvoiceNumberResponse getInvoiceNumber(GetInvoiceNumberRequest GetInvoiceNumberRequest) {
            getInvoiceNumberRequest1 inValue = new getInvoiceNumberRequest1();
            inValue.GetInvoiceNumberRequest = GetInvoiceNumberRequest;
            getInvoiceNumberResponse1 retVal = ((AccountingDocumentServicePortType)(this)).getInvoiceNumber(inValue);
            return retVal.GetInvoiceNumberResponse;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        getAccDocSubmittedListResponse AccountingDocumentServicePortType.getAccDocSubmittedList(getAccDocSubmittedListRequest request) {
            return base.Channel.getAccDocSubmittedList(request);
        }
        
        public GetAccDocsResponse getAccDocSubmittedList(GetAccDocsRequest GetAccDocSubmittedListRequest1) {
            getAccDocSubmittedListRequest inValue = new getAccDocSubmittedListRequest();
            inValue.GetAccDocSubmittedListRequest1 = GetAccDocSubmittedListRequest1;
            getAccDocSubmittedListResponse retVal = ((AccountingDocumentServicePortType)(this)).getAccDocSubmittedList(inValue);
            return retVal.GetAccDocSubmittedListResponse1;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        getAccDocSubmittedListCountResponse AccountingDocumentServicePortType.getAccDocSubmittedListCount(getAccDocSubmittedListCountRequest request) {
            return base.Channel.getAccDocSubmittedListCount(request);
        }
        
        public GetAccDocListCountResponse getAccDocSubmittedListCount(GetAccDocsRequest GetAccDocSubmittedListCountRequest1) {
            getAccDocSubmittedListCountRequest inValue = new getAccDocSubmittedListCountRequest();
            inValue.GetAccDocSubmittedListCountRequest1 = GetAccDocSubmittedListCountRequest1;
            getAccDocSubmittedListCountResponse retVal = ((AccountingDocumentServicePortType)(this)).getAccDocSubmittedListCount(inValue);
            return retVal.GetAccDocSubmittedListCountResponse1;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        getAccDocInvalidListResponse AccountingDocumentServicePortType.getAccDocInvalidList(getAccDocInvalidListRequest request) {
            return base.Channel.getAccDocInvalidList(request);
        }
        
        public GetAccDocsResponse getAccDocInvalidList(GetAccDocsRequest GetAccDocInvalidListRequest1) {
            getAccDocInvalidListRequest inValue = new getAccDocInvalidListRequest();
            inValue.GetAccDocInvalidListRequest1 = GetAccDocInvalidListRequest1;
            getAccDocInvalidListResponse retVal = ((AccountingDocumentServicePortType)(this)).getAccDocInvalidList(inValue);
            return retVal.GetAccDocInvalidListResponse1;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        getAccDocInvalidListCountResponse AccountingDocumentServicePortType.getAccDocInvalidListCount(getAccDocInvalidListCountRequest request) {
            return base.Channel.getAccDocInvalidListCount(request);
        }
        
        public GetAccDocListCountResponse getAccDocInvalidListCount(GetAccDocsRequest GetAccDocInvalidListCountRequest1) {
            getAccDocInvalidListCountRequest inValue = new getAccDocInvalidListCountRequest();
            inValue.GetAccDocInvalidListCountRequest1 = GetAccDocInvalidListCountRequest1;
            getAccDocInvalidListCountResponse retVal = ((AccountingDocumentServicePortType)(this)).getAccDocInvalidListCount(inValue);
            return retVal.GetAccDocInvalidListCountResponse1;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        getAccDocOverdueInvalidListResponse AccountingDocumentServicePortType.getAccDocOverdueInvalidList(getAccDocOverdueInvalidListRequest request) {
            return base.Channel.getAccDocOverdueInvalidList(request);
        }
        
        public GetAccDocsResponse getAccDocOverdueInvalidList(GetAccDocsRequest GetAccDocOverdueInvalidListRequest1) {
            getAccDocOverdueInvalidListRequest inValue = new getAccDocOverdueInvalidListRequest();
            inValue.GetAccDocOverdueInvalidListRequest1 = GetAccDocOverdueInvalidListRequest1;
            getAccDocOverdueInvalidListResponse retVal = ((AccountingDocumentServicePortType)(this)).getAccDocOverdueInvalidList(inValue);
            return retVal.GetAccDocOverdueInvalidListResponse1;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        getAccDocOverdueInvalidListCountResponse AccountingDocumentServicePortType.getAccDocOverdueInvalidListCount(getAccDocOverdueInvalidListCountRequest request) {
            return base.Channel.getAccDocOverdueInvalidListCount(request);
        }
        
        public GetAccDocListCountResponse getAccDocOverdueInvalidListCount(GetAccDocsRequest GetAccDocOverdueInvalidListCountRequest1) {
            getAccDocOverdueInvalidListCountRequest inValue = new getAccDocOverdueInvalidListCountRequest();
            inValue.GetAccDocOverdueInvalidListCountRequest1 = GetAccDocOverdueInvalidListCountRequest1;
            getAccDocOverdueInvalidListCountResponse retVal = ((AccountingDocumentServicePortType)(this)).getAccDocOverdueInvalidListCount(inValue);
            return retVal.GetAccDocOverdueInvalidListCountResponse1;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        getAccDocReceivedListResponse AccountingDocumentServicePortType.getAccDocReceivedList(getAccDocReceivedListRequest request) {
            return base.Channel.getAccDocReceivedList(request);
        }
        
        public GetAccDocsResponse getAccDocReceivedList(GetAccDocsRequest GetAccDocReceivedListRequest1) {
            getAccDocReceivedListRequest inValue = new getAccDocReceivedListRequest();
            inValue.GetAccDocReceivedListRequest1 = GetAccDocReceivedListRequest1;
            getAccDocReceivedListResponse retVal = ((AccountingDocumentServicePortType)(this)).getAccDocReceivedList(inValue);
            return retVal.GetAccDocReceivedListResponse1;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        getAccDocReceivedListCountResponse AccountingDocumentServicePortType.getAccDocReceivedListCount(getAccDocReceivedListCountRequest request) {
            return base.Channel.getAccDocReceivedListCount(request);
        }
        
        public GetAccDocListCountResponse getAccDocReceivedListCount(GetAccDocsRequest GetAccDocReceivedListCountRequest1) {
            getAccDocReceivedListCountRequest inValue = new getAccDocReceivedListCountRequest();
            inValue.GetAccDocReceivedListCountRequest1 = GetAccDocReceivedListCountRequest1;
            getAccDocReceivedListCountResponse retVal = ((AccountingDocumentServicePortType)(this)).getAccDocReceivedListCount(inValue);
            return retVal.GetAccDocReceivedListCountResponse1;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        getDocByInvoiceNumberResponse1 AccountingDocumentServicePortType.getDocByInvoiceNumber(getDocByInvoiceNumberRequest1 request) {
            return base.Channel.getDocByInvoiceNumber(request);
        }
        
        public GetDocByInvoiceNumberResponse getDocByInvoiceNumber(GetDocByInvoiceNumberRequest GetDocByInvoiceNumberRequest) {
            getDocByInvoiceNumberRequest1 inValue = new getDocByInvoiceNumberRequest1();
            inValue.GetDocByInvoiceNumberRequest = GetDocByInvoiceNumberRequest;
            getDocByInvoiceNumberResponse1 retVal = ((AccountingDocumentServicePortType)(this)).getDocByInvoiceNumber(inValue);
            return retVal.GetDocByInvoiceNumberResponse;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        getParentDocByInvoiceNumberResponse1 AccountingDocumentServicePortType.getParentDocByInvoiceNumber(getParentDocByInvoiceNumberRequest1 request) {
            return base.Channel.getParentDocByInvoiceNumber(request);
        }
        
        public GetParentDocByInvoiceNumberResponse getParentDocByInvoiceNumber(GetParentDocByInvoiceNumberRequest GetParentDocByInvoiceNumberRequest) {
            getParentDocByInvoiceNumberRequest1 inValue = new getParentDocByInvoiceNumberRequest1();
            inValue.GetParentDocByInvoiceNumberRequest = GetParentDocByInvoiceNumberRequest;
            getParentDocByInvoiceNumberResponse1 retVal = ((AccountingDocumentServicePortType)(this)).getParentDocByInvoiceNumber(inValue);
            return retVal.GetParentDocByInvoiceNumberResponse;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        signAccDocByBuyerResponse1 AccountingDocumentServicePortType.signAccDocByBuyer(signAccDocByBuyerRequest1 request) {
            return base.Channel.signAccDocByBuyer(request);
        }
        
        public SignAccDocByBuyerResponse signAccDocByBuyer(SignAccDocByBuyerRequest SignAccDocByBuyerRequest) {
            signAccDocByBuyerRequest1 inValue = new signAccDocByBuyerRequest1();
            inValue.SignAccDocByBuyerRequest = SignAccDocByBuyerRequest;
            signAccDocByBuyerResponse1 retVal = ((AccountingDocumentServicePortType)(this)).signAccDocByBuyer(inValue);
            return retVal.SignAccDocByBuyerResponse;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        getAccDocReceiptResponse1 AccountingDocumentServicePortType.getAccDocReceipt(getAccDocReceiptRequest1 request) {
            return base.Channel.getAccDocReceipt(request);
        }
        
        public GetAccDocReceiptResponse getAccDocReceipt(GetAccDocReceiptRequest GetAccDocReceiptRequest) {
            getAccDocReceiptRequest1 inValue = new getAccDocReceiptRequest1();
            inValue.GetAccDocReceiptRequest = GetAccDocReceiptRequest;
            getAccDocReceiptResponse1 retVal = ((AccountingDocumentServicePortType)(this)).getAccDocReceipt(inValue);
            return retVal.GetAccDocReceiptResponse;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        getAccDocInvalidationRequestResponse AccountingDocumentServicePortType.getAccDocInvalidationRequest(getAccDocInvalidationRequestRequest request) {
            return base.Channel.getAccDocInvalidationRequest(request);
        }
        
        public GetInvalidationRequestResponse getAccDocInvalidationRequest(GetInvalidationRequestRequest GetInvalidationRequestRequest) {
            getAccDocInvalidationRequestRequest inValue = new getAccDocInvalidationRequestRequest();
            inValue.GetInvalidationRequestRequest = GetInvalidationRequestRequest;
            getAccDocInvalidationRequestResponse retVal = ((AccountingDocumentServicePortType)(this)).getAccDocInvalidationRequest(inValue);
            return retVal.GetInvalidationRequestResponse;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        getAccDocSignatureRevokationRequestResponse AccountingDocumentServicePortType.getAccDocSignatureRevokationRequest(getAccDocSignatureRevokationRequestRequest request) {
            return base.Channel.getAccDocSignatureRevokationRequest(request);
        }
        
        public GetSignatureRevokationRequestResponse getAccDocSignatureRevokationRequest(GetSignatureRevokationRequestRequest GetSignatureRevokationRequestRequest) {
            getAccDocSignatureRevokationRequestRequest inValue = new getAccDocSignatureRevokationRequestRequest();
            inValue.GetSignatureRevokationRequestRequest = GetSignatureRevokationRequestRequest;
            getAccDocSignatureRevokationRequestResponse retVal = ((AccountingDocumentServicePortType)(this)).getAccDocSignatureRevokationRequest(inValue);
            return retVal.GetSignatureRevokationRequestResponse;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        existWaitingInvalidationApprovementAccDocsResponse1 AccountingDocumentServicePortType.existWaitingInvalidationApprovementAccDocs(existWaitingInvalidationApprovementAccDocsRequest1 request) {
            return base.Channel.existWaitingInvalidationApprovementAccDocs(request);
        }
        
        public ExistWaitingInvalidationApprovementAccDocsResponse existWaitingInvalidationApprovementAccDocs(ExistWaitingInvalidationApprovementAccDocsRequest ExistWaitingInvalidationApprovementAccDocsRequest) {
            existWaitingInvalidationApprovementAccDocsRequest1 inValue = new existWaitingInvalidationApprovementAccDocsRequest1();
            inValue.ExistWaitingInvalidationApprovementAccDocsRequest = ExistWaitingInvalidationApprovementAccDocsRequest;
            existWaitingInvalidationApprovementAccDocsResponse1 retVal = ((AccountingDocumentServicePortType)(this)).existWaitingInvalidationApprovementAccDocs(inValue);
            return retVal.ExistWaitingInvalidationApprovementAccDocsResponse;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        existInvalidationApprovedAccDocsResponse1 AccountingDocumentServicePortType.existInvalidationApprovedAccDocs(existInvalidationApprovedAccDocsRequest1 request) {
            return base.Channel.existInvalidationApprovedAccDocs(request);
        }
        
        public ExistInvalidationApprovedAccDocsResponse existInvalidationApprovedAccDocs(ExistInvalidationApprovedAccDocsRequest ExistInvalidationApprovedAccDocsRequest) {
            existInvalidationApprovedAccDocsRequest1 inValue = new existInvalidationApprovedAccDocsRequest1();
            inValue.ExistInvalidationApprovedAccDocsRequest = ExistInvalidationApprovedAccDocsRequest;
            existInvalidationApprovedAccDocsResponse1 retVal = ((AccountingDocumentServicePortType)(this)).existInvalidationApprovedAccDocs(inValue);
            return retVal.ExistInvalidationApprovedAccDocsResponse;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        existInvalidationCanceledAccDocsResponse1 AccountingDocumentServicePortType.existInvalidationCanceledAccDocs(existInvalidationCanceledAccDocsRequest1 request) {
            return base.Channel.existInvalidationCanceledAccDocs(request);
        }
        
        public ExistInvalidationCanceledAccDocsResponse existInvalidationCanceledAccDocs(ExistInvalidationCanceledAccDocsRequest ExistInvalidationCanceledAccDocsRequest) {
            existInvalidationCanceledAccDocsRequest1 inValue = new existInvalidationCanceledAccDocsRequest1();
            inValue.ExistInvalidationCanceledAccDocsRequest = ExistInvalidationCanceledAccDocsRequest;
            existInvalidationCanceledAccDocsResponse1 retVal = ((AccountingDocumentServicePortType)(this)).existInvalidationCanceledAccDocs(inValue);
            return retVal.ExistInvalidationCanceledAccDocsResponse;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        existDeletedAccDocsResponse1 AccountingDocumentServicePortType.existDeletedAccDocs(existDeletedAccDocsRequest1 request) {
            return base.Channel.existDeletedAccDocs(request);
        }
        
        public ExistDeletedAccDocsResponse existDeletedAccDocs(ExistDeletedAccDocsRequest ExistDeletedAccDocsRequest) {
            existDeletedAccDocsRequest1 inValue = new existDeletedAccDocsRequest1();
            inValue.ExistDeletedAccDocsRequest = ExistDeletedAccDocsRequest;
            existDeletedAccDocsResponse1 retVal = ((AccountingDocumentServicePortType)(this)).existDeletedAccDocs(inValue);
            return retVal.ExistDeletedAccDocsResponse;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        existOnBehalfOfSupplierAccDocsResponse1 AccountingDocumentServicePortType.existOnBehalfOfSupplierAccDocs(existOnBehalfOfSupplierAccDocsRequest1 request) {
            return base.Channel.existOnBehalfOfSupplierAccDocs(request);
        }
        
        public ExistOnBehalfOfSupplierAccDocsResponse existOnBehalfOfSupplierAccDocs(ExistOnBehalfOfSupplierAccDocsRequest ExistOnBehalfOfSupplierAccDocsRequest) {
            existOnBehalfOfSupplierAccDocsRequest1 inValue = new existOnBehalfOfSupplierAccDocsRequest1();
            inValue.ExistOnBehalfOfSupplierAccDocsRequest = ExistOnBehalfOfSupplierAccDocsRequest;
            existOnBehalfOfSupplierAccDocsResponse1 retVal = ((AccountingDocumentServicePortType)(this)).existOnBehalfOfSupplierAccDocs(inValue);
            return retVal.ExistOnBehalfOfSupplierAccDocsResponse;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        existInvalidatedOnBehalfOfSupplierAccDocsResponse1 AccountingDocumentServicePortType.existInvalidatedOnBehalfOfSupplierAccDocs(existInvalidatedOnBehalfOfSupplierAccDocsRequest1 request) {
            return base.Channel.existInvalidatedOnBehalfOfSupplierAccDocs(request);
        }
        
        public ExistInvalidatedOnBehalfOfSupplierAccDocsResponse existInvalidatedOnBehalfOfSupplierAccDocs(ExistInvalidatedOnBehalfOfSupplierAccDocsRequest ExistInvalidatedOnBehalfOfSupplierAccDocsRequest) {
            existInvalidatedOnBehalfOfSupplierAccDocsRequest1 inValue = new existInvalidatedOnBehalfOfSupplierAccDocsRequest1();
            inValue.ExistInvalidatedOnBehalfOfSupplierAccDocsRequest = ExistInvalidatedOnBehalfOfSupplierAccDocsRequest;
            existInvalidatedOnBehalfOfSupplierAccDocsResponse1 retVal = ((AccountingDocumentServicePortType)(this)).existInvalidatedOnBehalfOfSupplierAccDocs(inValue);
            return retVal.ExistInvalidatedOnBehalfOfSupplierAccDocsResponse;
        }
    }
}
