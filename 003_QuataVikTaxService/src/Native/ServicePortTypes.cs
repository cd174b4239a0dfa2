namespace QuataVik.TaxService.Native {
    // Service contracts of the tax service (SOAP 1.1, document/literal), read from the clients that implement them.
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ServiceModel.ServiceContractAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", ConfigurationName="QuataVik.TaxService.Native.InvoiceServicePortType")]
    public interface InvoiceServicePortType {
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        checkVatPayerStatusResponse1 checkVatPayerStatus(checkVatPayerStatusRequest1 request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        existWaitingInvalidationApprovementInvoicesResponse1 existWaitingInvalidationApprovementInvoices(existWaitingInvalidationApprovementInvoicesRequest1 request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        existInvalidationApprovedInvoicesResponse1 existInvalidationApprovedInvoices(existInvalidationApprovedInvoicesRequest1 request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        existInvalidationCanceledInvoicesResponse1 existInvalidationCanceledInvoices(existInvalidationCanceledInvoicesRequest1 request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        existDeletedInvoicesResponse1 existDeletedInvoices(existDeletedInvoicesRequest1 request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        existOnBehalfOfSupplierInvoicesResponse1 existOnBehalfOfSupplierInvoices(existOnBehalfOfSupplierInvoicesRequest1 request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        existInvalidatedOnBehalfOfSupplierInvoicesResponse1 existInvalidatedOnBehalfOfSupplierInvoices(existInvalidatedOnBehalfOfSupplierInvoicesRequest1 request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        resignInvoiceByBuyerResponse1 resignInvoiceByBuyer(resignInvoiceByBuyerRequest1 request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        checkInvoicePrintStatusResponse1 checkInvoicePrintStatus(checkInvoicePrintStatusRequest1 request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        getTaxpayerInfoResponse1 getTaxpayerInfo(getTaxpayerInfoRequest1 request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        getInvoiceNumberResponse1 getInvoiceNumber(getInvoiceNumberRequest1 request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        getCertificateStatusResponse1 getCertificateStatus(getCertificateStatusRequest1 request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        getSubmittedListResponse getSubmittedList(getSubmittedListRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        getSubmittedListCountResponse getSubmittedListCount(getSubmittedListCountRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        getInvalidListResponse getInvalidList(getInvalidListRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        getInvalidListCountResponse getInvalidListCount(getInvalidListCountRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        getOverdueInvalidListResponse getOverdueInvalidList(getOverdueInvalidListRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        getOverdueInvalidListCountResponse getOverdueInvalidListCount(getOverdueInvalidListCountRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        getReceivedListResponse getReceivedList(getReceivedListRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        getReceivedListCountResponse getReceivedListCount(getReceivedListCountRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        getDocByInvoiceNumberResponse1 getDocByInvoiceNumber(getDocByInvoiceNumberRequest1 request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        getParentDocByInvoiceNumberResponse1 getParentDocByInvoiceNumber(getParentDocByInvoiceNumberRequest1 request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        signInvoiceByBuyerResponse1 signInvoiceByBuyer(signInvoiceByBuyerRequest1 request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        getReceiptResponse1 getReceipt(getReceiptRequest1 request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        getInvalidationRequestResponse1 getInvalidationRequest(getInvalidationRequestRequest1 request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        getSignatureRevokationRequestResponse1 getSignatureRevokationRequest(getSignatureRevokationRequestRequest1 request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        getInvoiceNumberStatusResponse1 getInvoiceNumberStatus(getInvoiceNumberStatusRequest1 request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        getTaxFreeGoodsListResponse1 getTaxFreeGoodsList(getTaxFreeGoodsListRequest1 request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        getTaxFreeCountryListResponse1 getTaxFreeCountryList(getTaxFreeCountryListRequest1 request);
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ServiceModel.ServiceContractAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", ConfigurationName="QuataVik.TaxService.Native.AccountingDocumentServicePortType")]
    public interface AccountingDocumentServicePortType {
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        getAccDocTaxpayerInfoResponse1 getAccDocTaxpayerInfo(getAccDocTaxpayerInfoRequest1 request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        resignAccDocByBuyerResponse1 resignAccDocByBuyer(resignAccDocByBuyerRequest1 request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        getInvoiceNumberResponse1 getInvoiceNumber(getInvoiceNumberRequest1 request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        getAccDocSubmittedListResponse getAccDocSubmittedList(getAccDocSubmittedListRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        getAccDocSubmittedListCountResponse getAccDocSubmittedListCount(getAccDocSubmittedListCountRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        getAccDocInvalidListResponse getAccDocInvalidList(getAccDocInvalidListRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        getAccDocInvalidListCountResponse getAccDocInvalidListCount(getAccDocInvalidListCountRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        getAccDocOverdueInvalidListResponse getAccDocOverdueInvalidList(getAccDocOverdueInvalidListRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        getAccDocOverdueInvalidListCountResponse getAccDocOverdueInvalidListCount(getAccDocOverdueInvalidListCountRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        getAccDocReceivedListResponse getAccDocReceivedList(getAccDocReceivedListRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        getAccDocReceivedListCountResponse getAccDocReceivedListCount(getAccDocReceivedListCountRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        getDocByInvoiceNumberResponse1 getDocByInvoiceNumber(getDocByInvoiceNumberRequest1 request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        getParentDocByInvoiceNumberResponse1 getParentDocByInvoiceNumber(getParentDocByInvoiceNumberRequest1 request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        signAccDocByBuyerResponse1 signAccDocByBuyer(signAccDocByBuyerRequest1 request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        getAccDocReceiptResponse1 getAccDocReceipt(getAccDocReceiptRequest1 request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        getAccDocInvalidationRequestResponse getAccDocInvalidationRequest(getAccDocInvalidationRequestRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        getAccDocSignatureRevokationRequestResponse getAccDocSignatureRevokationRequest(getAccDocSignatureRevokationRequestRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        existWaitingInvalidationApprovementAccDocsResponse1 existWaitingInvalidationApprovementAccDocs(existWaitingInvalidationApprovementAccDocsRequest1 request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        existInvalidationApprovedAccDocsResponse1 existInvalidationApprovedAccDocs(existInvalidationApprovedAccDocsRequest1 request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        existInvalidationCanceledAccDocsResponse1 existInvalidationCanceledAccDocs(existInvalidationCanceledAccDocsRequest1 request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        existDeletedAccDocsResponse1 existDeletedAccDocs(existDeletedAccDocsRequest1 request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        existOnBehalfOfSupplierAccDocsResponse1 existOnBehalfOfSupplierAccDocs(existOnBehalfOfSupplierAccDocsRequest1 request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        existInvalidatedOnBehalfOfSupplierAccDocsResponse1 existInvalidatedOnBehalfOfSupplierAccDocs(existInvalidatedOnBehalfOfSupplierAccDocsRequest1 request);
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ServiceModel.ServiceContractAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", ConfigurationName="QuataVik.TaxService.Native.AccDocSubmissionServicePortType")]
    public interface AccDocSubmissionServicePortType {
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        registerSignedAccDocResponse1 registerSignedAccDoc(registerSignedAccDocRequest1 request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        resignAccDocBySupplierResponse1 resignAccDocBySupplier(resignAccDocBySupplierRequest1 request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        checkInvalidateAccDocResponse1 checkInvalidateAccDoc(checkInvalidateAccDocRequest1 request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        checkAccDocDeletePermitionResponse1 checkAccDocDeletePermition(checkAccDocDeletePermitionRequest1 request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        invalidateAccDocResponse1 invalidateAccDoc(invalidateAccDocRequest1 request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        confirmAccDocInvalidationRequestResponse1 confirmAccDocInvalidationRequest(confirmAccDocInvalidationRequestRequest1 request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        rejectAccDocInvalidationRequestResponse1 rejectAccDocInvalidationRequest(rejectAccDocInvalidationRequestRequest1 request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        deleteAccDocRequestResponse1 deleteAccDocRequest(deleteAccDocRequestRequest1 request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        checkOverdueInvalidateAccDocResponse1 checkOverdueInvalidateAccDoc(checkOverdueInvalidateAccDocRequest1 request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        overdueInvalidateAccDocResponse1 overdueInvalidateAccDoc(overdueInvalidateAccDocRequest1 request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        checkRevokeAccDocSignatureResponse checkRevokeAccDocSignature(checkRevokeAccDocSignatureRequest1 request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        revokeAccDocSignatureResponse revokeAccDocSignature(revokeAccDocSignatureRequest1 request);
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ServiceModel.ServiceContractAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", ConfigurationName="QuataVik.TaxService.Native.BookDeclSubmissionServicePortType")]
    public interface BookDeclSubmissionServicePortType {
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        registerSignedBookDeclResponse1 registerSignedBookDecl(registerSignedBookDeclRequest1 request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        registerInvalidationDeclResponse1 registerInvalidationDecl(registerInvalidationDeclRequest1 request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        registerOverdueDeclResponse1 registerOverdueDecl(registerOverdueDeclRequest1 request);
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ServiceModel.ServiceContractAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", ConfigurationName="QuataVik.TaxService.Native.EBookServicePortType")]
    public interface EBookServicePortType {
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        getEbookListResponse1 getEbookList(getEbookListRequest1 request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        getEbookListCountResponse1 getEbookListCount(getEbookListCountRequest1 request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        getEbookResponse1 getEbook(getEbookRequest1 request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        cancelEbookRowsResponse1 cancelEbookRows(cancelEbookRowsRequest1 request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        postEbookRowsResponse1 postEbookRows(postEbookRowsRequest1 request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        getEbookDetailListCountResponse getEbookDetailListCount(getEbookDetailListCountRequest request);
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ServiceModel.ServiceContractAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", ConfigurationName="QuataVik.TaxService.Native.LoginServicePortType")]
    public interface LoginServicePortType {
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        loginResponse1 login(loginRequest1 request);
        
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        logoutResponse1 logout(logoutRequest1 request);
    }
    
}
