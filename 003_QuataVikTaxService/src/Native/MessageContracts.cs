/*
 * Declares the SOAP message shapes for the tax service's invoice, AccDoc, Ebook, Decl and login
 * operations. Each class is a WCF message contract with IsWrapped set to false, so its one public
 * field is written straight into the SOAP body as the only element, with no operation wrapper
 * around it. Requests and responses come in pairs; LoginServicePortTypeClient shows the pattern,
 * putting a LoginRequest into loginRequest1, sending it through the channel and returning the
 * LoginResponse field of loginResponse1. Element names come from the field name unless
 * MessageBodyMember sets Name, and every body element sits in the same definitions namespace.
 * Several payload types, such as GetInvoicesRequest and GetAccDocsRequest, are shared by many
 * wrappers, so two messages can carry identical bodies and differ only in the operation that sends
 * them.
 */
namespace QuataVik.TaxService.Native {
    // Message wrappers of the service contracts: each carries one body element. XmlElement repeats the namespace
    // for Mono, whose XmlSerializer formatter reads it from there and not from MessageBodyMember.
    
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class checkVatPayerStatusRequest1 {
        /// <summary>
        /// MessageBodyMember sets no Name here, so the body element is named after this field,
        /// CheckVatPayerStatusRequest. Renaming the field renames the element the service receives,
        /// while renaming the enclosing class changes nothing on the wire.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public CheckVatPayerStatusRequest CheckVatPayerStatusRequest;
    }
    
    /// <summary>
    /// Reply half of the CheckVatPayerStatus pair. Because IsWrapped is false, the class name never
    /// appears in the message; the reply body's single element is read straight into the field
    /// below.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class checkVatPayerStatusResponse1 {
        /// <summary>
        /// The reply's root element must be CheckVatPayerStatusResponse in the definitions
        /// namespace for it to bind to this field; the field name and the Namespace value together
        /// form that match.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public CheckVatPayerStatusResponse CheckVatPayerStatusResponse;
    }
    
    /// <summary>
    /// Request wrapper for ExistWaitingInvalidationApprovementInvoices. As in every unwrapped
    /// contract here, the SOAP body holds exactly the one element below and nothing around it.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class existWaitingInvalidationApprovementInvoicesRequest1 {
        /// <summary>
        /// Written as the element ExistWaitingInvalidationApprovementInvoicesRequest, named after
        /// the field. Order 0 puts it first, and since it is the only member it is the whole body.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public ExistWaitingInvalidationApprovementInvoicesRequest ExistWaitingInvalidationApprovementInvoicesRequest;
    }
    
    /// <summary>
    /// Reply counterpart of the wrapper above. Its class name differs from its payload type only by
    /// case and the trailing 1; the wire never sees either class name, only the field below.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class existWaitingInvalidationApprovementInvoicesResponse1 {
        /// <summary>
        /// Filled only when the reply's root element is
        /// ExistWaitingInvalidationApprovementInvoicesResponse in the definitions namespace, the
        /// name coming from this field.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public ExistWaitingInvalidationApprovementInvoicesResponse ExistWaitingInvalidationApprovementInvoicesResponse;
    }
    
    /// <summary>
    /// Request wrapper for ExistInvalidationApprovedInvoices. The type name is not sent, so
    /// renaming this class is invisible to the service, while the field below fixes the body.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class existInvalidationApprovedInvoicesRequest1 {
        /// <summary>
        /// The field name doubles as the element name, so the service sees an
        /// ExistInvalidationApprovedInvoicesRequest element; both attributes name the same
        /// namespace.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public ExistInvalidationApprovedInvoicesRequest ExistInvalidationApprovedInvoicesRequest;
    }
    
    /// <summary>
    /// Reply wrapper for ExistInvalidationApprovedInvoices; the single body element of the answer
    /// is mapped onto the one field it declares.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class existInvalidationApprovedInvoicesResponse1 {
        /// <summary>
        /// Bound to the reply element ExistInvalidationApprovedInvoicesResponse; a different
        /// element name or namespace in the answer would not reach this field.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public ExistInvalidationApprovedInvoicesResponse ExistInvalidationApprovedInvoicesResponse;
    }
    
    /// <summary>
    /// Request wrapper for ExistInvalidationCanceledInvoices, following the same one-field,
    /// unwrapped shape as the other Exist wrappers above.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class existInvalidationCanceledInvoicesRequest1 {
        /// <summary>
        /// Sent as the element ExistInvalidationCanceledInvoicesRequest, taken from the field name
        /// since no Name is set on MessageBodyMember.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public ExistInvalidationCanceledInvoicesRequest ExistInvalidationCanceledInvoicesRequest;
    }
    
    /// <summary>
    /// Reply wrapper for ExistInvalidationCanceledInvoices; only the field below is read from the
    /// answer body.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class existInvalidationCanceledInvoicesResponse1 {
        /// <summary>
        /// Matches the reply element ExistInvalidationCanceledInvoicesResponse in the definitions
        /// namespace; the field stays at its default null until a reply fills it.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public ExistInvalidationCanceledInvoicesResponse ExistInvalidationCanceledInvoicesResponse;
    }
    
    /// <summary>
    /// Request wrapper for ExistDeletedInvoices; the class exists only to tell WCF which single
    /// element forms the body.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class existDeletedInvoicesRequest1 {
        /// <summary>
        /// Becomes the body element ExistDeletedInvoicesRequest. Keep the field name in step with
        /// the element the service expects, because no Name attribute decouples them.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public ExistDeletedInvoicesRequest ExistDeletedInvoicesRequest;
    }
    
    /// <summary>
    /// Reply wrapper for ExistDeletedInvoices, again unwrapped, so the answer's body element maps
    /// directly to the member below.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class existDeletedInvoicesResponse1 {
        /// <summary>
        /// Read from the reply element ExistDeletedInvoicesResponse; its name is this field's name
        /// and its namespace the definitions one.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public ExistDeletedInvoicesResponse ExistDeletedInvoicesResponse;
    }
    
    /// <summary>
    /// Request wrapper for ExistOnBehalfOfSupplierInvoices, one of a family of Exist wrappers that
    /// each carry their own request type rather than a shared one.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class existOnBehalfOfSupplierInvoicesRequest1 {
        /// <summary>
        /// Written as the element ExistOnBehalfOfSupplierInvoicesRequest; Order 0 is the only
        /// position used, as the body has no second part.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public ExistOnBehalfOfSupplierInvoicesRequest ExistOnBehalfOfSupplierInvoicesRequest;
    }
    
    /// <summary>
    /// Reply wrapper for ExistOnBehalfOfSupplierInvoices; its class name is not part of the
    /// message.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class existOnBehalfOfSupplierInvoicesResponse1 {
        /// <summary>
        /// The reply element ExistOnBehalfOfSupplierInvoicesResponse binds here, by field name and
        /// the definitions namespace.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public ExistOnBehalfOfSupplierInvoicesResponse ExistOnBehalfOfSupplierInvoicesResponse;
    }
    
    /// <summary>
    /// Request wrapper for ExistInvalidatedOnBehalfOfSupplierInvoices, with the same single-member
    /// shape as the ExistOnBehalfOfSupplier pair above.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class existInvalidatedOnBehalfOfSupplierInvoicesRequest1 {
        /// <summary>
        /// The element name ExistInvalidatedOnBehalfOfSupplierInvoicesRequest comes from this
        /// field, and the namespace appears twice so both attribute readers see it.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public ExistInvalidatedOnBehalfOfSupplierInvoicesRequest ExistInvalidatedOnBehalfOfSupplierInvoicesRequest;
    }
    
    /// <summary>
    /// Reply wrapper for ExistInvalidatedOnBehalfOfSupplierInvoices; what the service answers is
    /// read into the one field below.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class existInvalidatedOnBehalfOfSupplierInvoicesResponse1 {
        /// <summary>
        /// Bound to the reply element ExistInvalidatedOnBehalfOfSupplierInvoicesResponse in the
        /// definitions namespace.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public ExistInvalidatedOnBehalfOfSupplierInvoicesResponse ExistInvalidatedOnBehalfOfSupplierInvoicesResponse;
    }
    
    /// <summary>
    /// Request wrapper for ResignInvoiceByBuyer; unlike the list wrappers further down it carries
    /// an operation-specific payload type.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class resignInvoiceByBuyerRequest1 {
        /// <summary>
        /// Sent as the element ResignInvoiceByBuyerRequest, named after the field; the whole
        /// request content is whatever the caller puts in this object.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public ResignInvoiceByBuyerRequest ResignInvoiceByBuyerRequest;
    }
    
    /// <summary>
    /// Reply wrapper for ResignInvoiceByBuyer, whose answer body holds one element with no
    /// enclosing operation element.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class resignInvoiceByBuyerResponse1 {
        /// <summary>
        /// Filled from the reply element ResignInvoiceByBuyerResponse; the field name, not the type
        /// name, sets what element is expected.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public ResignInvoiceByBuyerResponse ResignInvoiceByBuyerResponse;
    }
    
    /// <summary>
    /// Request wrapper for CheckInvoicePrintStatus, carrying one payload element in the body.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class checkInvoicePrintStatusRequest1 {
        /// <summary>
        /// Serialised as the element CheckInvoicePrintStatusRequest in the definitions namespace,
        /// the name coming from this field.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public CheckInvoicePrintStatusRequest CheckInvoicePrintStatusRequest;
    }
    
    /// <summary>
    /// Reply wrapper for CheckInvoicePrintStatus; the class name is never sent or checked.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class checkInvoicePrintStatusResponse1 {
        /// <summary>
        /// Expects the reply element CheckInvoicePrintStatusResponse; field name and namespace
        /// together decide the match.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public CheckInvoicePrintStatusResponse CheckInvoicePrintStatusResponse;
    }
    
    /// <summary>
    /// Request wrapper for GetTaxpayerInfo; compare getAccDocTaxpayerInfoRequest1 further down,
    /// which uses a separate payload type and element.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getTaxpayerInfoRequest1 {
        /// <summary>
        /// Written as the element GetTaxpayerInfoRequest, taken from the field name because
        /// MessageBodyMember sets no Name.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetTaxpayerInfoRequest GetTaxpayerInfoRequest;
    }
    
    /// <summary>
    /// Reply wrapper for GetTaxpayerInfo, holding the one element of the answer body.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getTaxpayerInfoResponse1 {
        /// <summary>
        /// Bound to the reply element GetTaxpayerInfoResponse in the definitions namespace.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetTaxpayerInfoResponse GetTaxpayerInfoResponse;
    }
    
    /// <summary>
    /// Request wrapper for GetInvoiceNumber; getInvoiceNumberStatusRequest1 further down carries a
    /// different payload type.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getInvoiceNumberRequest1 {
        /// <summary>
        /// Becomes the body element GetInvoiceNumberRequest; renaming the field would rename that
        /// element on the wire.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetInvoiceNumberRequest GetInvoiceNumberRequest;
    }
    
    /// <summary>
    /// Reply wrapper for GetInvoiceNumber; the answer's single body element lands in the field
    /// below.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getInvoiceNumberResponse1 {
        /// <summary>
        /// Matches the reply element GetInvoiceNumberResponse by field name and the definitions
        /// namespace.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetInvoiceNumberResponse GetInvoiceNumberResponse;
    }
    
    /// <summary>
    /// Request wrapper for GetCertificateStatus, with the same one-field unwrapped layout as its
    /// neighbours.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getCertificateStatusRequest1 {
        /// <summary>
        /// Sent as the element GetCertificateStatusRequest, named after this field.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetCertificateStatusRequest GetCertificateStatusRequest;
    }
    
    /// <summary>
    /// Reply wrapper for GetCertificateStatus; only its field, never its class name, takes part in
    /// the message.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getCertificateStatusResponse1 {
        /// <summary>
        /// Read from the reply element GetCertificateStatusResponse in the definitions namespace.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetCertificateStatusResponse GetCertificateStatusResponse;
    }
    
    /// <summary>
    /// First of eight invoice list and count request wrappers that all carry a GetInvoicesRequest.
    /// Since the body type is shared, the element name set below is what tells the service which
    /// list is meant.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getSubmittedListRequest {
        /// <summary>
        /// Name sets the wire element to GetSubmittedListRequest, so the field can be called
        /// GetSubmittedListRequest1 without changing the message; renaming the field is
        /// wire-neutral here as long as Name stays.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Name="GetSubmittedListRequest", Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetInvoicesRequest GetSubmittedListRequest1;
    }
    
    /// <summary>
    /// Reply wrapper for the submitted list; its payload type GetInvoicesResponse is shared with
    /// the invalid, overdue and received list replies.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getSubmittedListResponse {
        /// <summary>
        /// Name maps the reply element GetSubmittedListResponse onto the field
        /// GetSubmittedListResponse1; a reply with that element name in the definitions namespace
        /// fills it.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Name="GetSubmittedListResponse", Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetInvoicesResponse GetSubmittedListResponse1;
    }
    
    /// <summary>
    /// Count request for the submitted list. It carries the same GetInvoicesRequest type as
    /// getSubmittedListRequest, so one filter object can be placed in both wrappers.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getSubmittedListCountRequest {
        /// <summary>
        /// Name makes the element GetSubmittedListCountRequest, while the field type matches the
        /// list request, so only the element name separates a count call from a list call.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Name="GetSubmittedListCountRequest", Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetInvoicesRequest GetSubmittedListCountRequest1;
    }
    
    /// <summary>
    /// Reply wrapper for the submitted count, carrying GetListCountResponse, the reply type shared
    /// by all four invoice count wrappers.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getSubmittedListCountResponse {
        /// <summary>
        /// Name binds the reply element GetSubmittedListCountResponse to the field
        /// GetSubmittedListCountResponse1.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Name="GetSubmittedListCountResponse", Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetListCountResponse GetSubmittedListCountResponse1;
    }
    
    /// <summary>
    /// Request wrapper for the invalid invoice list; its body type is the shared
    /// GetInvoicesRequest, so the filter fields are those of the submitted list.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getInvalidListRequest {
        /// <summary>
        /// Sent as the element GetInvalidListRequest through Name, with the field itself named
        /// GetInvalidListRequest1.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Name="GetInvalidListRequest", Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetInvoicesRequest GetInvalidListRequest1;
    }
    
    /// <summary>
    /// Reply wrapper for the invalid list, returning the same GetInvoicesResponse shape as the
    /// other three invoice lists.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getInvalidListResponse {
        /// <summary>
        /// Name maps the reply element GetInvalidListResponse onto the field
        /// GetInvalidListResponse1.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Name="GetInvalidListResponse", Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetInvoicesResponse GetInvalidListResponse1;
    }
    
    /// <summary>
    /// Count request for the invalid list, again carrying a GetInvoicesRequest, so the same filter
    /// used for the list can be counted.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getInvalidListCountRequest {
        /// <summary>
        /// Name sets the element to GetInvalidListCountRequest; the field name
        /// GetInvalidListCountRequest1 never reaches the service.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Name="GetInvalidListCountRequest", Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetInvoicesRequest GetInvalidListCountRequest1;
    }
    
    /// <summary>
    /// Reply wrapper for the invalid count, using the shared GetListCountResponse type.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getInvalidListCountResponse {
        /// <summary>
        /// Name binds the reply element GetInvalidListCountResponse to the field
        /// GetInvalidListCountResponse1.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Name="GetInvalidListCountResponse", Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetListCountResponse GetInvalidListCountResponse1;
    }
    
    /// <summary>
    /// Request wrapper for the overdue invalid list; the body type is the same GetInvoicesRequest
    /// as every other invoice list and count call.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getOverdueInvalidListRequest {
        /// <summary>
        /// Name fixes the wire element as GetOverdueInvalidListRequest, so the field suffix 1 stays
        /// local to the code.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Name="GetOverdueInvalidListRequest", Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetInvoicesRequest GetOverdueInvalidListRequest1;
    }
    
    /// <summary>
    /// Reply wrapper for the overdue invalid list, carrying a GetInvoicesResponse.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getOverdueInvalidListResponse {
        /// <summary>
        /// Name maps the reply element GetOverdueInvalidListResponse onto the field
        /// GetOverdueInvalidListResponse1.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Name="GetOverdueInvalidListResponse", Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetInvoicesResponse GetOverdueInvalidListResponse1;
    }
    
    /// <summary>
    /// Count request for the overdue invalid list, sharing its GetInvoicesRequest type with the
    /// list request above.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getOverdueInvalidListCountRequest {
        /// <summary>
        /// Name sets the element to GetOverdueInvalidListCountRequest; the element name is what
        /// differs from the plain overdue list request.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Name="GetOverdueInvalidListCountRequest", Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetInvoicesRequest GetOverdueInvalidListCountRequest1;
    }
    
    /// <summary>
    /// Reply wrapper for the overdue invalid count, using GetListCountResponse like the other
    /// invoice counts.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getOverdueInvalidListCountResponse {
        /// <summary>
        /// Name binds the reply element GetOverdueInvalidListCountResponse to the field
        /// GetOverdueInvalidListCountResponse1.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Name="GetOverdueInvalidListCountResponse", Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetListCountResponse GetOverdueInvalidListCountResponse1;
    }
    
    /// <summary>
    /// Request wrapper for the received invoice list, the last of the four invoice lists to share
    /// GetInvoicesRequest.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getReceivedListRequest {
        /// <summary>
        /// Name makes the element GetReceivedListRequest, independent of the field name
        /// GetReceivedListRequest1.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Name="GetReceivedListRequest", Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetInvoicesRequest GetReceivedListRequest1;
    }
    
    /// <summary>
    /// Reply wrapper for the received list, carrying the shared GetInvoicesResponse.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getReceivedListResponse {
        /// <summary>
        /// Name maps the reply element GetReceivedListResponse onto the field
        /// GetReceivedListResponse1.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Name="GetReceivedListResponse", Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetInvoicesResponse GetReceivedListResponse1;
    }
    
    /// <summary>
    /// Count request for the received list, with the same GetInvoicesRequest type as the received
    /// list request.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getReceivedListCountRequest {
        /// <summary>
        /// Name sets the element to GetReceivedListCountRequest; together with the seven wrappers
        /// above it makes eight different elements of one type.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Name="GetReceivedListCountRequest", Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetInvoicesRequest GetReceivedListCountRequest1;
    }
    
    /// <summary>
    /// Reply wrapper for the received count, the fourth invoice wrapper carrying
    /// GetListCountResponse.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getReceivedListCountResponse {
        /// <summary>
        /// Name binds the reply element GetReceivedListCountResponse to the field
        /// GetReceivedListCountResponse1.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Name="GetReceivedListCountResponse", Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetListCountResponse GetReceivedListCountResponse1;
    }
    
    /// <summary>
    /// Request wrapper for GetDocByInvoiceNumber; without a Name override the field name is the
    /// element name again from here on.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getDocByInvoiceNumberRequest1 {
        /// <summary>
        /// Written as the element GetDocByInvoiceNumberRequest, taken directly from this field.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetDocByInvoiceNumberRequest GetDocByInvoiceNumberRequest;
    }
    
    /// <summary>
    /// Reply wrapper for GetDocByInvoiceNumber, whose answer body holds one element.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getDocByInvoiceNumberResponse1 {
        /// <summary>
        /// Filled from the reply element GetDocByInvoiceNumberResponse in the definitions
        /// namespace.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetDocByInvoiceNumberResponse GetDocByInvoiceNumberResponse;
    }
    
    /// <summary>
    /// Request wrapper for GetParentDocByInvoiceNumber, a sibling of the GetDocByInvoiceNumber pair
    /// with its own payload types.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getParentDocByInvoiceNumberRequest1 {
        /// <summary>
        /// Sent as the element GetParentDocByInvoiceNumberRequest, named after the field.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetParentDocByInvoiceNumberRequest GetParentDocByInvoiceNumberRequest;
    }
    
    /// <summary>
    /// Reply wrapper for GetParentDocByInvoiceNumber; the class name has no effect on the message.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getParentDocByInvoiceNumberResponse1 {
        /// <summary>
        /// Bound to the reply element GetParentDocByInvoiceNumberResponse by field name and
        /// namespace.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetParentDocByInvoiceNumberResponse GetParentDocByInvoiceNumberResponse;
    }
    
    /// <summary>
    /// Request wrapper for SignInvoiceByBuyer; compare resignInvoiceByBuyerRequest1, which carries
    /// a different payload type.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class signInvoiceByBuyerRequest1 {
        /// <summary>
        /// Becomes the body element SignInvoiceByBuyerRequest; everything the call sends is inside
        /// this one object.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public SignInvoiceByBuyerRequest SignInvoiceByBuyerRequest;
    }
    
    /// <summary>
    /// Reply wrapper for SignInvoiceByBuyer, holding the answer's single body element.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class signInvoiceByBuyerResponse1 {
        /// <summary>
        /// Read from the reply element SignInvoiceByBuyerResponse in the definitions namespace.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public SignInvoiceByBuyerResponse SignInvoiceByBuyerResponse;
    }
    
    /// <summary>
    /// Request wrapper for GetReceipt on invoices; getAccDocReceiptRequest1 further down is the
    /// AccDoc counterpart with its own types.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getReceiptRequest1 {
        /// <summary>
        /// Sent as the element GetReceiptRequest, named after this field.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetReceiptRequest GetReceiptRequest;
    }
    
    /// <summary>
    /// Reply wrapper for GetReceipt; the answer maps onto the one field below.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getReceiptResponse1 {
        /// <summary>
        /// Matches the reply element GetReceiptResponse by the field name and the definitions
        /// namespace.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetReceiptResponse GetReceiptResponse;
    }
    
    /// <summary>
    /// Request wrapper for the invoice GetInvalidationRequest call.
    /// getAccDocInvalidationRequestRequest carries the same type under the same element name, so
    /// the two bodies are identical on the wire.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getInvalidationRequestRequest1 {
        /// <summary>
        /// Written as the element GetInvalidationRequestRequest, named after this field; the AccDoc
        /// wrapper uses the same field name and therefore the same element.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetInvalidationRequestRequest GetInvalidationRequestRequest;
    }
    
    /// <summary>
    /// Reply wrapper for the invoice GetInvalidationRequest call, sharing its payload type with
    /// getAccDocInvalidationRequestResponse.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getInvalidationRequestResponse1 {
        /// <summary>
        /// Bound to the reply element GetInvalidationRequestResponse; the AccDoc reply wrapper
        /// expects the very same element.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetInvalidationRequestResponse GetInvalidationRequestResponse;
    }
    
    /// <summary>
    /// Request wrapper for the invoice GetSignatureRevokationRequest call; its type and element are
    /// also used by getAccDocSignatureRevokationRequestRequest.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getSignatureRevokationRequestRequest1 {
        /// <summary>
        /// Sent as the element GetSignatureRevokationRequestRequest, the field name as it stands,
        /// which the AccDoc wrapper repeats.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetSignatureRevokationRequestRequest GetSignatureRevokationRequestRequest;
    }
    
    /// <summary>
    /// Reply wrapper for the invoice GetSignatureRevokationRequest call, with a payload type shared
    /// with the AccDoc reply.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getSignatureRevokationRequestResponse1 {
        /// <summary>
        /// Filled from the reply element GetSignatureRevokationRequestResponse in the definitions
        /// namespace.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetSignatureRevokationRequestResponse GetSignatureRevokationRequestResponse;
    }
    
    /// <summary>
    /// Request wrapper for GetInvoiceNumberStatus, separate from the GetInvoiceNumber pair above in
    /// both type and element.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getInvoiceNumberStatusRequest1 {
        /// <summary>
        /// Becomes the body element GetInvoiceNumberStatusRequest, named after the field.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetInvoiceNumberStatusRequest GetInvoiceNumberStatusRequest;
    }
    
    /// <summary>
    /// Reply wrapper for GetInvoiceNumberStatus, holding one element of the answer.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getInvoiceNumberStatusResponse1 {
        /// <summary>
        /// Read from the reply element GetInvoiceNumberStatusResponse.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetInvoiceNumberStatusResponse GetInvoiceNumberStatusResponse;
    }
    
    /// <summary>
    /// Request wrapper for GetTaxFreeGoodsList, one of two TaxFree lookup pairs.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getTaxFreeGoodsListRequest1 {
        /// <summary>
        /// Sent as the element GetTaxFreeGoodsListRequest; like the rest after the list block it
        /// has no Name override.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetTaxFreeGoodsListRequest GetTaxFreeGoodsListRequest;
    }
    
    /// <summary>
    /// Reply wrapper for GetTaxFreeGoodsList; the class name is not part of the message.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getTaxFreeGoodsListResponse1 {
        /// <summary>
        /// Bound to the reply element GetTaxFreeGoodsListResponse by field name and namespace.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetTaxFreeGoodsListResponse GetTaxFreeGoodsListResponse;
    }
    
    /// <summary>
    /// Request wrapper for GetTaxFreeCountryList, the second TaxFree lookup pair.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getTaxFreeCountryListRequest1 {
        /// <summary>
        /// Written as the element GetTaxFreeCountryListRequest, named after this field.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetTaxFreeCountryListRequest GetTaxFreeCountryListRequest;
    }
    
    /// <summary>
    /// Reply wrapper for GetTaxFreeCountryList, mapping the answer's single element onto its field.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getTaxFreeCountryListResponse1 {
        /// <summary>
        /// Matches the reply element GetTaxFreeCountryListResponse in the definitions namespace.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetTaxFreeCountryListResponse GetTaxFreeCountryListResponse;
    }
    
    /// <summary>
    /// Request wrapper for GetAccDocTaxpayerInfo, the AccDoc counterpart of getTaxpayerInfoRequest1
    /// with its own payload type and element.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getAccDocTaxpayerInfoRequest1 {
        /// <summary>
        /// Sent as the element GetAccDocTaxpayerInfoRequest, named after the field.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetAccDocTaxpayerInfoRequest GetAccDocTaxpayerInfoRequest;
    }
    
    /// <summary>
    /// Reply wrapper for GetAccDocTaxpayerInfo; only the field below is read from the answer.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getAccDocTaxpayerInfoResponse1 {
        /// <summary>
        /// Filled from the reply element GetAccDocTaxpayerInfoResponse.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetAccDocTaxpayerInfoResponse GetAccDocTaxpayerInfoResponse;
    }
    
    /// <summary>
    /// Request wrapper for ResignAccDocByBuyer; resignAccDocBySupplierRequest1 further down covers
    /// the supplier side with separate types.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class resignAccDocByBuyerRequest1 {
        /// <summary>
        /// Becomes the body element ResignAccDocByBuyerRequest, taken from the field name.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public ResignAccDocByBuyerRequest ResignAccDocByBuyerRequest;
    }
    
    /// <summary>
    /// Reply wrapper for ResignAccDocByBuyer, holding one answer element.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class resignAccDocByBuyerResponse1 {
        /// <summary>
        /// Bound to the reply element ResignAccDocByBuyerResponse by field name and namespace.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public ResignAccDocByBuyerResponse ResignAccDocByBuyerResponse;
    }
    
    /// <summary>
    /// First of eight AccDoc list and count request wrappers that all carry a GetAccDocsRequest,
    /// mirroring the invoice list block with GetAccDocs types in place of GetInvoices.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getAccDocSubmittedListRequest {
        /// <summary>
        /// Name fixes the wire element as GetAccDocSubmittedListRequest while the field is called
        /// GetAccDocSubmittedListRequest1; the element name is what selects the submitted list.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Name="GetAccDocSubmittedListRequest", Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetAccDocsRequest GetAccDocSubmittedListRequest1;
    }
    
    /// <summary>
    /// Reply wrapper for the AccDoc submitted list; GetAccDocsResponse is shared with the invalid,
    /// overdue and received AccDoc list replies.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getAccDocSubmittedListResponse {
        /// <summary>
        /// Name maps the reply element GetAccDocSubmittedListResponse onto the field
        /// GetAccDocSubmittedListResponse1.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Name="GetAccDocSubmittedListResponse", Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetAccDocsResponse GetAccDocSubmittedListResponse1;
    }
    
    /// <summary>
    /// Count request for the AccDoc submitted list, carrying the same GetAccDocsRequest type as the
    /// list request, so one filter can serve both.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getAccDocSubmittedListCountRequest {
        /// <summary>
        /// Name sets the element to GetAccDocSubmittedListCountRequest; only this name separates
        /// the count call from the list call in the body.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Name="GetAccDocSubmittedListCountRequest", Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetAccDocsRequest GetAccDocSubmittedListCountRequest1;
    }
    
    /// <summary>
    /// Reply wrapper for the AccDoc submitted count, carrying GetAccDocListCountResponse, the type
    /// shared by all four AccDoc count replies.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getAccDocSubmittedListCountResponse {
        /// <summary>
        /// Name binds the reply element GetAccDocSubmittedListCountResponse to the field
        /// GetAccDocSubmittedListCountResponse1.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Name="GetAccDocSubmittedListCountResponse", Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetAccDocListCountResponse GetAccDocSubmittedListCountResponse1;
    }
    
    /// <summary>
    /// Request wrapper for the AccDoc invalid list, again a GetAccDocsRequest body.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getAccDocInvalidListRequest {
        /// <summary>
        /// Name makes the element GetAccDocInvalidListRequest, independent of the field name
        /// GetAccDocInvalidListRequest1.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Name="GetAccDocInvalidListRequest", Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetAccDocsRequest GetAccDocInvalidListRequest1;
    }
    
    /// <summary>
    /// Reply wrapper for the AccDoc invalid list, carrying the shared GetAccDocsResponse.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getAccDocInvalidListResponse {
        /// <summary>
        /// Name maps the reply element GetAccDocInvalidListResponse onto the field
        /// GetAccDocInvalidListResponse1.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Name="GetAccDocInvalidListResponse", Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetAccDocsResponse GetAccDocInvalidListResponse1;
    }
    
    /// <summary>
    /// Count request for the AccDoc invalid list, sharing its GetAccDocsRequest type with the list
    /// request above.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getAccDocInvalidListCountRequest {
        /// <summary>
        /// Name sets the element to GetAccDocInvalidListCountRequest; the field suffix 1 does not
        /// reach the wire.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Name="GetAccDocInvalidListCountRequest", Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetAccDocsRequest GetAccDocInvalidListCountRequest1;
    }
    
    /// <summary>
    /// Reply wrapper for the AccDoc invalid count, using GetAccDocListCountResponse.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getAccDocInvalidListCountResponse {
        /// <summary>
        /// Name binds the reply element GetAccDocInvalidListCountResponse to the field
        /// GetAccDocInvalidListCountResponse1.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Name="GetAccDocInvalidListCountResponse", Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetAccDocListCountResponse GetAccDocInvalidListCountResponse1;
    }
    
    /// <summary>
    /// Request wrapper for the AccDoc overdue invalid list, with the same GetAccDocsRequest body
    /// type as the other AccDoc lists.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getAccDocOverdueInvalidListRequest {
        /// <summary>
        /// Name fixes the element as GetAccDocOverdueInvalidListRequest regardless of the field
        /// name.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Name="GetAccDocOverdueInvalidListRequest", Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetAccDocsRequest GetAccDocOverdueInvalidListRequest1;
    }
    
    /// <summary>
    /// Reply wrapper for the AccDoc overdue invalid list, carrying a GetAccDocsResponse.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getAccDocOverdueInvalidListResponse {
        /// <summary>
        /// Name maps the reply element GetAccDocOverdueInvalidListResponse onto the field
        /// GetAccDocOverdueInvalidListResponse1.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Name="GetAccDocOverdueInvalidListResponse", Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetAccDocsResponse GetAccDocOverdueInvalidListResponse1;
    }
    
    /// <summary>
    /// Count request for the AccDoc overdue invalid list, using the same GetAccDocsRequest type as
    /// the list request.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getAccDocOverdueInvalidListCountRequest {
        /// <summary>
        /// Name sets the element to GetAccDocOverdueInvalidListCountRequest, the one thing
        /// distinguishing it from the overdue list request body.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Name="GetAccDocOverdueInvalidListCountRequest", Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetAccDocsRequest GetAccDocOverdueInvalidListCountRequest1;
    }
    
    /// <summary>
    /// Reply wrapper for the AccDoc overdue invalid count, carrying GetAccDocListCountResponse.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getAccDocOverdueInvalidListCountResponse {
        /// <summary>
        /// Name binds the reply element GetAccDocOverdueInvalidListCountResponse to the field
        /// GetAccDocOverdueInvalidListCountResponse1.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Name="GetAccDocOverdueInvalidListCountResponse", Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetAccDocListCountResponse GetAccDocOverdueInvalidListCountResponse1;
    }
    
    /// <summary>
    /// Request wrapper for the AccDoc received list, the last AccDoc list to carry
    /// GetAccDocsRequest.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getAccDocReceivedListRequest {
        /// <summary>
        /// Name makes the element GetAccDocReceivedListRequest, so the field can keep its suffix 1.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Name="GetAccDocReceivedListRequest", Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetAccDocsRequest GetAccDocReceivedListRequest1;
    }
    
    /// <summary>
    /// Reply wrapper for the AccDoc received list, carrying the shared GetAccDocsResponse.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getAccDocReceivedListResponse {
        /// <summary>
        /// Name maps the reply element GetAccDocReceivedListResponse onto the field
        /// GetAccDocReceivedListResponse1.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Name="GetAccDocReceivedListResponse", Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetAccDocsResponse GetAccDocReceivedListResponse1;
    }
    
    /// <summary>
    /// Count request for the AccDoc received list; with the wrappers above it makes eight AccDoc
    /// elements built from one request type.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getAccDocReceivedListCountRequest {
        /// <summary>
        /// Name sets the element to GetAccDocReceivedListCountRequest, independent of the field
        /// name.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Name="GetAccDocReceivedListCountRequest", Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetAccDocsRequest GetAccDocReceivedListCountRequest1;
    }
    
    /// <summary>
    /// Reply wrapper for the AccDoc received count, the fourth AccDoc wrapper carrying
    /// GetAccDocListCountResponse.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getAccDocReceivedListCountResponse {
        /// <summary>
        /// Name binds the reply element GetAccDocReceivedListCountResponse to the field
        /// GetAccDocReceivedListCountResponse1.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Name="GetAccDocReceivedListCountResponse", Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetAccDocListCountResponse GetAccDocReceivedListCountResponse1;
    }
    
    /// <summary>
    /// Request wrapper for SignAccDocByBuyer, the AccDoc counterpart of signInvoiceByBuyerRequest1
    /// with its own payload type.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class signAccDocByBuyerRequest1 {
        /// <summary>
        /// Sent as the element SignAccDocByBuyerRequest; field names set element names again from
        /// here, with no Name overrides.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public SignAccDocByBuyerRequest SignAccDocByBuyerRequest;
    }
    
    /// <summary>
    /// Reply wrapper for SignAccDocByBuyer, holding one answer element.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class signAccDocByBuyerResponse1 {
        /// <summary>
        /// Filled from the reply element SignAccDocByBuyerResponse in the definitions namespace.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public SignAccDocByBuyerResponse SignAccDocByBuyerResponse;
    }
    
    /// <summary>
    /// Request wrapper for GetAccDocReceipt, with its own payload type apart from the invoice
    /// receipt pair.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getAccDocReceiptRequest1 {
        /// <summary>
        /// Becomes the body element GetAccDocReceiptRequest, named after the field.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetAccDocReceiptRequest GetAccDocReceiptRequest;
    }
    
    /// <summary>
    /// Reply wrapper for GetAccDocReceipt; the class name is not sent.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getAccDocReceiptResponse1 {
        /// <summary>
        /// Bound to the reply element GetAccDocReceiptResponse by field name and namespace.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetAccDocReceiptResponse GetAccDocReceiptResponse;
    }
    
    /// <summary>
    /// AccDoc request wrapper whose field has the same type and name as the one in
    /// getInvalidationRequestRequest1, so the body it produces is identical to the invoice call's;
    /// only the operation that sends it differs.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getAccDocInvalidationRequestRequest {
        /// <summary>
        /// Written as the element GetInvalidationRequestRequest, not an AccDoc-prefixed name,
        /// because the field name carries no prefix and no Name override is set.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetInvalidationRequestRequest GetInvalidationRequestRequest;
    }
    
    /// <summary>
    /// AccDoc reply wrapper carrying the same GetInvalidationRequestResponse type as the invoice
    /// reply wrapper.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getAccDocInvalidationRequestResponse {
        /// <summary>
        /// Expects the reply element GetInvalidationRequestResponse, the same element the invoice
        /// reply wrapper reads.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetInvalidationRequestResponse GetInvalidationRequestResponse;
    }
    
    /// <summary>
    /// AccDoc request wrapper that reuses the field type and name of
    /// getSignatureRevokationRequestRequest1, giving an identical body element.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getAccDocSignatureRevokationRequestRequest {
        /// <summary>
        /// Sent as the element GetSignatureRevokationRequestRequest, exactly as in the invoice
        /// wrapper, since the element comes from this unprefixed field name.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetSignatureRevokationRequestRequest GetSignatureRevokationRequestRequest;
    }
    
    /// <summary>
    /// AccDoc reply wrapper sharing GetSignatureRevokationRequestResponse with the invoice reply
    /// wrapper.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getAccDocSignatureRevokationRequestResponse {
        /// <summary>
        /// Reads the reply element GetSignatureRevokationRequestResponse, matching the invoice
        /// reply's element name.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetSignatureRevokationRequestResponse GetSignatureRevokationRequestResponse;
    }
    
    /// <summary>
    /// Request wrapper for ExistWaitingInvalidationApprovementAccDocs, the first of the AccDoc
    /// Exist pairs that mirror the invoice Exist pairs near the top.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class existWaitingInvalidationApprovementAccDocsRequest1 {
        /// <summary>
        /// Written as the element ExistWaitingInvalidationApprovementAccDocsRequest, named after
        /// the field.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public ExistWaitingInvalidationApprovementAccDocsRequest ExistWaitingInvalidationApprovementAccDocsRequest;
    }
    
    /// <summary>
    /// Reply wrapper for ExistWaitingInvalidationApprovementAccDocs; its single field receives the
    /// answer element.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class existWaitingInvalidationApprovementAccDocsResponse1 {
        /// <summary>
        /// Bound to the reply element ExistWaitingInvalidationApprovementAccDocsResponse in the
        /// definitions namespace.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public ExistWaitingInvalidationApprovementAccDocsResponse ExistWaitingInvalidationApprovementAccDocsResponse;
    }
    
    /// <summary>
    /// Request wrapper for ExistInvalidationApprovedAccDocs, AccDoc counterpart of
    /// existInvalidationApprovedInvoicesRequest1.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class existInvalidationApprovedAccDocsRequest1 {
        /// <summary>
        /// Sent as the element ExistInvalidationApprovedAccDocsRequest, taken from this field.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public ExistInvalidationApprovedAccDocsRequest ExistInvalidationApprovedAccDocsRequest;
    }
    
    /// <summary>
    /// Reply wrapper for ExistInvalidationApprovedAccDocs, holding one answer element.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class existInvalidationApprovedAccDocsResponse1 {
        /// <summary>
        /// Filled from the reply element ExistInvalidationApprovedAccDocsResponse.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public ExistInvalidationApprovedAccDocsResponse ExistInvalidationApprovedAccDocsResponse;
    }
    
    /// <summary>
    /// Request wrapper for ExistInvalidationCanceledAccDocs, with the same one-field shape as its
    /// invoice counterpart.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class existInvalidationCanceledAccDocsRequest1 {
        /// <summary>
        /// Becomes the body element ExistInvalidationCanceledAccDocsRequest, named after the field.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public ExistInvalidationCanceledAccDocsRequest ExistInvalidationCanceledAccDocsRequest;
    }
    
    /// <summary>
    /// Reply wrapper for ExistInvalidationCanceledAccDocs; the class name plays no part in the
    /// message.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class existInvalidationCanceledAccDocsResponse1 {
        /// <summary>
        /// Matches the reply element ExistInvalidationCanceledAccDocsResponse by field name and
        /// namespace.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public ExistInvalidationCanceledAccDocsResponse ExistInvalidationCanceledAccDocsResponse;
    }
    
    /// <summary>
    /// Request wrapper for ExistDeletedAccDocs, AccDoc counterpart of existDeletedInvoicesRequest1.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class existDeletedAccDocsRequest1 {
        /// <summary>
        /// Written as the element ExistDeletedAccDocsRequest, named after this field.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public ExistDeletedAccDocsRequest ExistDeletedAccDocsRequest;
    }
    
    /// <summary>
    /// Reply wrapper for ExistDeletedAccDocs, mapping the answer element onto its field.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class existDeletedAccDocsResponse1 {
        /// <summary>
        /// Bound to the reply element ExistDeletedAccDocsResponse in the definitions namespace.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public ExistDeletedAccDocsResponse ExistDeletedAccDocsResponse;
    }
    
    /// <summary>
    /// Request wrapper for ExistOnBehalfOfSupplierAccDocs, with its own payload type apart from the
    /// invoice version.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class existOnBehalfOfSupplierAccDocsRequest1 {
        /// <summary>
        /// Sent as the element ExistOnBehalfOfSupplierAccDocsRequest, taken from the field name.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public ExistOnBehalfOfSupplierAccDocsRequest ExistOnBehalfOfSupplierAccDocsRequest;
    }
    
    /// <summary>
    /// Reply wrapper for ExistOnBehalfOfSupplierAccDocs, holding the answer's one element.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class existOnBehalfOfSupplierAccDocsResponse1 {
        /// <summary>
        /// Filled from the reply element ExistOnBehalfOfSupplierAccDocsResponse.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public ExistOnBehalfOfSupplierAccDocsResponse ExistOnBehalfOfSupplierAccDocsResponse;
    }
    
    /// <summary>
    /// Request wrapper for ExistInvalidatedOnBehalfOfSupplierAccDocs, the last of the AccDoc Exist
    /// pairs.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class existInvalidatedOnBehalfOfSupplierAccDocsRequest1 {
        /// <summary>
        /// Becomes the body element ExistInvalidatedOnBehalfOfSupplierAccDocsRequest, named after
        /// the field.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public ExistInvalidatedOnBehalfOfSupplierAccDocsRequest ExistInvalidatedOnBehalfOfSupplierAccDocsRequest;
    }
    
    /// <summary>
    /// Reply wrapper for ExistInvalidatedOnBehalfOfSupplierAccDocs; only its field is read from the
    /// answer.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class existInvalidatedOnBehalfOfSupplierAccDocsResponse1 {
        /// <summary>
        /// Bound to the reply element ExistInvalidatedOnBehalfOfSupplierAccDocsResponse by field
        /// name and namespace.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public ExistInvalidatedOnBehalfOfSupplierAccDocsResponse ExistInvalidatedOnBehalfOfSupplierAccDocsResponse;
    }
    
    /// <summary>
    /// Request wrapper for RegisterSignedAccDoc, carrying one payload element in the body.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class registerSignedAccDocRequest1 {
        /// <summary>
        /// Sent as the element RegisterSignedAccDocRequest, named after this field.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public RegisterSignedAccDocRequest RegisterSignedAccDocRequest;
    }
    
    /// <summary>
    /// Reply wrapper for RegisterSignedAccDoc, holding the answer's single element.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class registerSignedAccDocResponse1 {
        /// <summary>
        /// Filled from the reply element RegisterSignedAccDocResponse in the definitions namespace.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public RegisterSignedAccDocResponse RegisterSignedAccDocResponse;
    }
    
    /// <summary>
    /// Request wrapper for ResignAccDocBySupplier, the supplier-side sibling of
    /// resignAccDocByBuyerRequest1 with separate types.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class resignAccDocBySupplierRequest1 {
        /// <summary>
        /// Written as the element ResignAccDocBySupplierRequest, taken from the field name.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public ResignAccDocBySupplierRequest ResignAccDocBySupplierRequest;
    }
    
    /// <summary>
    /// Reply wrapper for ResignAccDocBySupplier; the class name never appears on the wire.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class resignAccDocBySupplierResponse1 {
        /// <summary>
        /// Matches the reply element ResignAccDocBySupplierResponse.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public ResignAccDocBySupplierResponse ResignAccDocBySupplierResponse;
    }
    
    /// <summary>
    /// Request wrapper for CheckInvalidateAccDoc; the InvalidateAccDoc pair further down carries
    /// different payload types.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class checkInvalidateAccDocRequest1 {
        /// <summary>
        /// Becomes the body element CheckInvalidateAccDocRequest, named after the field.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public CheckInvalidateAccDocRequest CheckInvalidateAccDocRequest;
    }
    
    /// <summary>
    /// Reply wrapper for CheckInvalidateAccDoc, holding one answer element.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class checkInvalidateAccDocResponse1 {
        /// <summary>
        /// Bound to the reply element CheckInvalidateAccDocResponse by field name and namespace.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public CheckInvalidateAccDocResponse CheckInvalidateAccDocResponse;
    }
    
    /// <summary>
    /// Request wrapper for CheckAccDocDeletePermition; the class and field names are used exactly
    /// as spelled here.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class checkAccDocDeletePermitionRequest1 {
        /// <summary>
        /// Sent as the element CheckAccDocDeletePermitionRequest; because the field name is the
        /// element name, its spelling must match what the service expects.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public CheckAccDocDeletePermitionRequest CheckAccDocDeletePermitionRequest;
    }
    
    /// <summary>
    /// Reply wrapper for CheckAccDocDeletePermition, mapping the answer onto its one field.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class checkAccDocDeletePermitionResponse1 {
        /// <summary>
        /// Filled from the reply element CheckAccDocDeletePermitionResponse, spelled as the field
        /// is.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public CheckAccDocDeletePermitionResponse CheckAccDocDeletePermitionResponse;
    }
    
    /// <summary>
    /// Request wrapper for InvalidateAccDoc, carrying one payload element.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class invalidateAccDocRequest1 {
        /// <summary>
        /// Written as the element InvalidateAccDocRequest, named after this field.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public InvalidateAccDocRequest InvalidateAccDocRequest;
    }
    
    /// <summary>
    /// Reply wrapper for InvalidateAccDoc; only the field below takes part in the message.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class invalidateAccDocResponse1 {
        /// <summary>
        /// Bound to the reply element InvalidateAccDocResponse in the definitions namespace.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public InvalidateAccDocResponse InvalidateAccDocResponse;
    }
    
    /// <summary>
    /// Request wrapper for ConfirmAccDocInvalidationRequest, paired with the reject wrapper below,
    /// which has its own types.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class confirmAccDocInvalidationRequestRequest1 {
        /// <summary>
        /// Sent as the element ConfirmAccDocInvalidationRequestRequest, the field name as it
        /// stands.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public ConfirmAccDocInvalidationRequestRequest ConfirmAccDocInvalidationRequestRequest;
    }
    
    /// <summary>
    /// Reply wrapper for ConfirmAccDocInvalidationRequest, holding one answer element.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class confirmAccDocInvalidationRequestResponse1 {
        /// <summary>
        /// Filled from the reply element ConfirmAccDocInvalidationRequestResponse.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public ConfirmAccDocInvalidationRequestResponse ConfirmAccDocInvalidationRequestResponse;
    }
    
    /// <summary>
    /// Request wrapper for RejectAccDocInvalidationRequest, the counterpart of the confirm wrapper
    /// above.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class rejectAccDocInvalidationRequestRequest1 {
        /// <summary>
        /// Becomes the body element RejectAccDocInvalidationRequestRequest, named after the field.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public RejectAccDocInvalidationRequestRequest RejectAccDocInvalidationRequestRequest;
    }
    
    /// <summary>
    /// Reply wrapper for RejectAccDocInvalidationRequest; its class name is not sent.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class rejectAccDocInvalidationRequestResponse1 {
        /// <summary>
        /// Bound to the reply element RejectAccDocInvalidationRequestResponse by field name and
        /// namespace.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public RejectAccDocInvalidationRequestResponse RejectAccDocInvalidationRequestResponse;
    }
    
    /// <summary>
    /// Request wrapper for DeleteAccDocRequest, separate from the CheckAccDocDeletePermition pair
    /// above.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class deleteAccDocRequestRequest1 {
        /// <summary>
        /// Written as the element DeleteAccDocRequestRequest, taken from the field name.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public DeleteAccDocRequestRequest DeleteAccDocRequestRequest;
    }
    
    /// <summary>
    /// Reply wrapper for DeleteAccDocRequest, holding the answer's single element.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class deleteAccDocRequestResponse1 {
        /// <summary>
        /// Filled from the reply element DeleteAccDocRequestResponse in the definitions namespace.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public DeleteAccDocRequestResponse DeleteAccDocRequestResponse;
    }
    
    /// <summary>
    /// Request wrapper for CheckOverdueInvalidateAccDoc, which has its own types apart from the
    /// OverdueInvalidateAccDoc pair below.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class checkOverdueInvalidateAccDocRequest1 {
        /// <summary>
        /// Sent as the element CheckOverdueInvalidateAccDocRequest, named after this field.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public CheckOverdueInvalidateAccDocRequest CheckOverdueInvalidateAccDocRequest;
    }
    
    /// <summary>
    /// Reply wrapper for CheckOverdueInvalidateAccDoc, mapping the answer element onto its field.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class checkOverdueInvalidateAccDocResponse1 {
        /// <summary>
        /// Matches the reply element CheckOverdueInvalidateAccDocResponse.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public CheckOverdueInvalidateAccDocResponse CheckOverdueInvalidateAccDocResponse;
    }
    
    /// <summary>
    /// Request wrapper for OverdueInvalidateAccDoc, carrying one payload element.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class overdueInvalidateAccDocRequest1 {
        /// <summary>
        /// Becomes the body element OverdueInvalidateAccDocRequest, named after the field.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public OverdueInvalidateAccDocRequest OverdueInvalidateAccDocRequest;
    }
    
    /// <summary>
    /// Reply wrapper for OverdueInvalidateAccDoc; only the field below is read from the answer.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class overdueInvalidateAccDocResponse1 {
        /// <summary>
        /// Bound to the reply element OverdueInvalidateAccDocResponse by field name and namespace.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public OverdueInvalidateAccDocResponse OverdueInvalidateAccDocResponse;
    }
    
    /// <summary>
    /// Request wrapper for CheckRevokeAccDocSignature; its reply wrapper below carries a type whose
    /// name is ordered differently.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class checkRevokeAccDocSignatureRequest1 {
        /// <summary>
        /// Sent as the element CheckRevokeAccDocSignatureRequest, taken from the field name.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public CheckRevokeAccDocSignatureRequest CheckRevokeAccDocSignatureRequest;
    }
    
    /// <summary>
    /// Reply wrapper whose field name and type are CheckAccDocRevokeSingatureResponse, not a name
    /// built from this class's name; the element read is the field's name.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class checkRevokeAccDocSignatureResponse {
        /// <summary>
        /// Filled only from a reply element named CheckAccDocRevokeSingatureResponse exactly as
        /// spelled, since the field name sets it and no Name overrides it.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public CheckAccDocRevokeSingatureResponse CheckAccDocRevokeSingatureResponse;
    }
    
    /// <summary>
    /// Request wrapper for RevokeAccDocSignature, carrying one payload element.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class revokeAccDocSignatureRequest1 {
        /// <summary>
        /// Written as the element RevokeAccDocSignatureRequest, named after this field.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public RevokeAccDocSignatureRequest RevokeAccDocSignatureRequest;
    }
    
    /// <summary>
    /// Reply wrapper whose payload field is RevokeAccDocSingatureResponse; as with the check reply
    /// above, the field name rather than the class name decides the element.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class revokeAccDocSignatureResponse {
        /// <summary>
        /// Bound to the reply element RevokeAccDocSingatureResponse spelled as the field is, in the
        /// definitions namespace.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public RevokeAccDocSingatureResponse RevokeAccDocSingatureResponse;
    }
    
    /// <summary>
    /// Request wrapper for RegisterSignedBookDecl, first of three RegisterDecl pairs with separate
    /// types.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class registerSignedBookDeclRequest1 {
        /// <summary>
        /// Sent as the element RegisterSignedBookDeclRequest, taken from the field name.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public RegisterSignedBookDeclRequest RegisterSignedBookDeclRequest;
    }
    
    /// <summary>
    /// Reply wrapper for RegisterSignedBookDecl, holding the answer's single element.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class registerSignedBookDeclResponse1 {
        /// <summary>
        /// Filled from the reply element RegisterSignedBookDeclResponse.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public RegisterSignedBookDeclResponse RegisterSignedBookDeclResponse;
    }
    
    /// <summary>
    /// Request wrapper for RegisterInvalidationDecl, the second RegisterDecl pair.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class registerInvalidationDeclRequest1 {
        /// <summary>
        /// Becomes the body element RegisterInvalidationDeclRequest, named after the field.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public RegisterInvalidationDeclRequest RegisterInvalidationDeclRequest;
    }
    
    /// <summary>
    /// Reply wrapper for RegisterInvalidationDecl; its class name is not part of the message.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class registerInvalidationDeclResponse1 {
        /// <summary>
        /// Bound to the reply element RegisterInvalidationDeclResponse by field name and namespace.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public RegisterInvalidationDeclResponse RegisterInvalidationDeclResponse;
    }
    
    /// <summary>
    /// Request wrapper for RegisterOverdueDecl, the third RegisterDecl pair.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class registerOverdueDeclRequest1 {
        /// <summary>
        /// Written as the element RegisterOverdueDeclRequest, named after this field.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public RegisterOverdueDeclRequest RegisterOverdueDeclRequest;
    }
    
    /// <summary>
    /// Reply wrapper for RegisterOverdueDecl, mapping the answer onto its one field.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class registerOverdueDeclResponse1 {
        /// <summary>
        /// Filled from the reply element RegisterOverdueDeclResponse in the definitions namespace.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public RegisterOverdueDeclResponse RegisterOverdueDeclResponse;
    }
    
    /// <summary>
    /// Request wrapper for the Ebook list; the class is spelled Ebook while the field and element
    /// use EBook, and only the latter reaches the wire.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getEbookListRequest1 {
        /// <summary>
        /// Sent as the element GetEBookListRequest, with capital B, because the element name comes
        /// from this field.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetEBookListRequest GetEBookListRequest;
    }
    
    /// <summary>
    /// Reply wrapper for the Ebook list, holding one answer element.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getEbookListResponse1 {
        /// <summary>
        /// Filled from the reply element GetEBookListResponse, with the capital B that the field
        /// name carries.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetEBookListResponse GetEBookListResponse;
    }
    
    /// <summary>
    /// Count request wrapper for the Ebook list; unlike the invoice and AccDoc counts it has its
    /// own request type instead of sharing the list request type.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getEbookListCountRequest1 {
        /// <summary>
        /// Becomes the body element GetEBookListCountRequest, named after the field.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetEBookListCountRequest GetEBookListCountRequest;
    }
    
    /// <summary>
    /// Reply wrapper for the Ebook list count, carrying its own GetEBookListCountResponse type.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getEbookListCountResponse1 {
        /// <summary>
        /// Bound to the reply element GetEBookListCountResponse by field name and namespace.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetEBookListCountResponse GetEBookListCountResponse;
    }
    
    /// <summary>
    /// Request wrapper for fetching a single Ebook, with the same class-versus-element spelling
    /// difference as the list wrappers.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getEbookRequest1 {
        /// <summary>
        /// Written as the element GetEBookRequest, taken from this field.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetEBookRequest GetEBookRequest;
    }
    
    /// <summary>
    /// Reply wrapper for a single Ebook; its class name is not sent.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getEbookResponse1 {
        /// <summary>
        /// Filled from the reply element GetEBookResponse in the definitions namespace.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetEBookResponse GetEBookResponse;
    }
    
    /// <summary>
    /// Request wrapper for CancelEbookRows; here the field and element keep the lowercase b of the
    /// class name.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class cancelEbookRowsRequest1 {
        /// <summary>
        /// Sent as the element CancelEbookRowsRequest, spelled as the field is.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public CancelEbookRowsRequest CancelEbookRowsRequest;
    }
    
    /// <summary>
    /// Reply wrapper for CancelEbookRows, holding one answer element.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class cancelEbookRowsResponse1 {
        /// <summary>
        /// Bound to the reply element CancelEbookRowsResponse by field name and namespace.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public CancelEbookRowsResponse CancelEbookRowsResponse;
    }
    
    /// <summary>
    /// Request wrapper for PostEbookRows, the counterpart of the cancel pair above with its own
    /// types.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class postEbookRowsRequest1 {
        /// <summary>
        /// Becomes the body element PostEbookRowsRequest, named after the field.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public PostEbookRowsRequest PostEbookRowsRequest;
    }
    
    /// <summary>
    /// Reply wrapper for PostEbookRows, mapping the answer element onto its field.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class postEbookRowsResponse1 {
        /// <summary>
        /// Filled from the reply element PostEbookRowsResponse.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public PostEbookRowsResponse PostEbookRowsResponse;
    }
    
    /// <summary>
    /// Request wrapper for the Ebook detail list count; its class name lacks the 1 suffix, yet the
    /// element still comes from the field below, not from a Name value.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getEbookDetailListCountRequest {
        /// <summary>
        /// Sent as the element GetEbookDetailListCountRequestRequest, the field name as it stands,
        /// in the definitions namespace.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetEbookDetailListCountRequestRequest GetEbookDetailListCountRequestRequest;
    }
    
    /// <summary>
    /// Reply wrapper for the Ebook detail list count, carrying
    /// GetEbookDetailListCountRequestResponse.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class getEbookDetailListCountResponse {
        /// <summary>
        /// Bound to the reply element GetEbookDetailListCountRequestResponse, spelled exactly as
        /// the field is.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GetEbookDetailListCountRequestResponse GetEbookDetailListCountRequestResponse;
    }
    
    /// <summary>
    /// Carries the LoginRequest that LoginServicePortTypeClient.login places here before calling
    /// the channel; it uses the same definitions namespace as the invoice messages, although login
    /// goes through a separate client.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class loginRequest1 {
        /// <summary>
        /// Sent as the element LoginRequest, named after this field; the client sets only this
        /// member before sending.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public LoginRequest LoginRequest;
    }
    
    /// <summary>
    /// LoginServicePortTypeClient.login keeps only the LoginResponse field of this wrapper and
    /// hands that back to its caller.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class loginResponse1 {
        /// <summary>
        /// Filled from the reply element LoginResponse; its value is exactly what
        /// LoginServicePortTypeClient.login returns.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public LoginResponse LoginResponse;
    }
    
    /// <summary>
    /// Built by LoginServicePortTypeClient.logout around the caller's LogoutRequest; nothing else
    /// goes into the body.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class logoutRequest1 {
        /// <summary>
        /// Written as the element LogoutRequest, taken from this field name.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public LogoutRequest LogoutRequest;
    }
    
    /// <summary>
    /// Reply wrapper for logout, whose payload is the GenericResponse type rather than a type named
    /// after logout.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class logoutResponse1 {
        /// <summary>
        /// The field name sets the reply element to LogoutResponse while its type is
        /// GenericResponse, so that element is read as a GenericResponse, which
        /// LoginServicePortTypeClient.logout returns.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
        public GenericResponse LogoutResponse;
    }
    
}
