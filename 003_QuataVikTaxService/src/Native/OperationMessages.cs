/*
 * Declares the shapes that XmlSerializer writes and reads for message bodies exchanged with the
 * invoice service. Requests derive from GenericAuthenticatedRequest and responses from
 * GenericResponse, so most of them add nothing and carry only what those bases define. A few add
 * their own elements: a tax number going out, taxpayer details or an auth token coming back, and
 * flat lists of invoice or document entries. Every type is placed in one shared XML namespace, so
 * their elements only match the service's elements in that namespace. The document and batch types
 * derive from SignableData.
 */
namespace QuataVik.TaxService.Native {
    // Body elements of the service operations, with the members that the client reads or sets.
    
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class Status {
        /// <summary>
        /// Order values 0 to 2 fix the element sequence as Code, Message, Value for both writing
        /// and reading. XmlSerializer rejects a type where only some elements carry Order, so any
        /// property added here needs its own Order value, such as 3.
        /// </summary>
        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public string Code { get; set; }
        /// <summary>
        /// A null Message is left out of the written XML rather than written as an empty element.
        /// An absent Message element leaves the property null after reading, so callers should test
        /// for null before using it.
        /// </summary>
        [System.Xml.Serialization.XmlElementAttribute(Order=1)]
        public string Message { get; set; }
        /// <summary>
        /// Value is kept as plain text. Nothing in this class parses it, so converting it to a
        /// number or date is up to the code that reads it.
        /// </summary>
        [System.Xml.Serialization.XmlElementAttribute(Order=2)]
        public string Value { get; set; }
    }
    
    /// <summary>
    /// Unlike the anonymous operation bodies further down, this class is a named type in the
    /// namespace, and the serializer gives it its own type name.
    /// </summary>
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class InvoiceNumber {
        /// <summary>
        /// Because both parts are strings, text such as leading zeros in Number or Series survives
        /// a read and write unchanged. Order puts Number before Series.
        /// </summary>
        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public string Number { get; set; }
        [System.Xml.Serialization.XmlElementAttribute(Order=1)]
        public string Series { get; set; }
    }
    
    /// <summary>
    /// Adds one member to what GenericResponse carries. The serializer writes the inherited
    /// elements first and this class's element after them.
    /// </summary>
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class GetInvoicesResponse : GenericResponse {
        /// <summary>
        /// Naming the element on an array property makes the serializer write each item as a
        /// sibling element directly inside the response, with no wrapper around the list. For
        /// example, three items produce three InvoiceListElement elements in a row.
        /// </summary>
        [System.Xml.Serialization.XmlElementAttribute("InvoiceListElement", Order=0)]
        public InvoiceListElement[] InvoiceListElement { get; set; }
    }
    
    /// <summary>
    /// Same shape as GetInvoicesResponse, but the repeated element is AccDocListElement.
    /// </summary>
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class GetAccDocsResponse : GenericResponse {
        /// <summary>
        /// The serializer matches incoming elements by this exact name. If the string were changed,
        /// elements sent under the old name would no longer fill the array.
        /// </summary>
        [System.Xml.Serialization.XmlElementAttribute("AccDocListElement", Order=0)]
        public AccDocListElement[] AccDocListElement { get; set; }
    }
    
    /// <summary>
    /// AnonymousType=true describes this body inline rather than as a named schema type. Because
    /// the class is empty, the body holds only the members of GenericAuthenticatedRequest. Most
    /// request classes below follow this pattern.
    /// </summary>
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class CancelEbookRowsRequest : GenericAuthenticatedRequest { }
    
    /// <summary>
    /// Responses follow the same pattern with GenericResponse. Callers read results only through
    /// the inherited members unless a class adds its own, as the taxpayer and login responses do.
    /// </summary>
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class CancelEbookRowsResponse : GenericResponse { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class CheckAccDocDeletePermitionResponse : GenericResponse { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class CheckAccDocRevokeSingatureResponse : GenericResponse { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class CheckInvalidateAccDocResponse : GenericResponse { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class CheckInvoicePrintStatusRequest : GenericAuthenticatedRequest { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class CheckInvoicePrintStatusResponse : GenericResponse { }
    
    /// <summary>
    /// Each class repeats the full namespace string in its attribute. If one copy is changed, only
    /// that message moves to another namespace and stops matching the service's elements, while the
    /// rest keep working.
    /// </summary>
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class CheckOverdueInvalidateAccDocRequest : GenericAuthenticatedRequest { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class CheckOverdueInvalidateAccDocResponse : GenericResponse { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class CheckRevokeAccDocSignatureRequest : GenericAuthenticatedRequest { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class CheckVatPayerStatusRequest : GenericAuthenticatedRequest { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class CheckVatPayerStatusResponse : GenericResponse { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class ConfirmAccDocInvalidationRequestRequest : GenericAuthenticatedRequest { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class ConfirmAccDocInvalidationRequestResponse : GenericResponse { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class DeleteAccDocRequestRequest : GenericAuthenticatedRequest { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class DeleteAccDocRequestResponse : GenericResponse { }
    
    /// <summary>
    /// The Exist pairs share the empty shape. Any filter they send and any answer they return
    /// travel only in the inherited request and response members.
    /// </summary>
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class ExistDeletedAccDocsRequest : GenericAuthenticatedRequest { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class ExistDeletedAccDocsResponse : GenericResponse { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class ExistDeletedInvoicesRequest : GenericAuthenticatedRequest { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class ExistDeletedInvoicesResponse : GenericResponse { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class ExistInvalidatedOnBehalfOfSupplierAccDocsRequest : GenericAuthenticatedRequest { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class ExistInvalidatedOnBehalfOfSupplierAccDocsResponse : GenericResponse { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class ExistInvalidatedOnBehalfOfSupplierInvoicesRequest : GenericAuthenticatedRequest { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class ExistInvalidatedOnBehalfOfSupplierInvoicesResponse : GenericResponse { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class ExistInvalidationApprovedAccDocsRequest : GenericAuthenticatedRequest { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class ExistInvalidationApprovedAccDocsResponse : GenericResponse { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class ExistInvalidationApprovedInvoicesRequest : GenericAuthenticatedRequest { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class ExistInvalidationApprovedInvoicesResponse : GenericResponse { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class ExistInvalidationCanceledAccDocsRequest : GenericAuthenticatedRequest { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class ExistInvalidationCanceledAccDocsResponse : GenericResponse { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class ExistInvalidationCanceledInvoicesRequest : GenericAuthenticatedRequest { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class ExistInvalidationCanceledInvoicesResponse : GenericResponse { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class ExistOnBehalfOfSupplierAccDocsRequest : GenericAuthenticatedRequest { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class ExistOnBehalfOfSupplierAccDocsResponse : GenericResponse { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class ExistOnBehalfOfSupplierInvoicesRequest : GenericAuthenticatedRequest { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class ExistOnBehalfOfSupplierInvoicesResponse : GenericResponse { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class ExistWaitingInvalidationApprovementAccDocsRequest : GenericAuthenticatedRequest { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class ExistWaitingInvalidationApprovementAccDocsResponse : GenericResponse { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class ExistWaitingInvalidationApprovementInvoicesRequest : GenericAuthenticatedRequest { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class ExistWaitingInvalidationApprovementInvoicesResponse : GenericResponse { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class GetAccDocReceiptRequest : GenericAuthenticatedRequest { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class GetAccDocReceiptResponse : GenericResponse { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class GetAccDocTaxpayerInfoRequest : GenericAuthenticatedRequest { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class GetAccDocTaxpayerInfoResponse : GenericResponse { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class GetCertificateStatusRequest : GenericAuthenticatedRequest { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class GetCertificateStatusResponse : GenericResponse { }
    
    /// <summary>
    /// The count request and the list request below have the same empty shape. Which operation is
    /// meant depends on the class used, not on any element it adds.
    /// </summary>
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class GetEBookListCountRequest : GenericAuthenticatedRequest { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class GetEBookListCountResponse : GenericResponse { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class GetEBookListRequest : GenericAuthenticatedRequest { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class GetEBookListResponse : GenericResponse { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class GetEBookRequest : GenericAuthenticatedRequest { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class GetEBookResponse : GenericResponse { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class GetInvoiceNumberRequest : GenericAuthenticatedRequest { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class GetInvoiceNumberResponse : GenericResponse { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class GetInvoiceNumberStatusRequest : GenericAuthenticatedRequest { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class GetInvoiceNumberStatusResponse : GenericResponse { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class GetSignatureRevokationRequestResponse : GenericResponse { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class GetTaxFreeCountryListRequest : GenericAuthenticatedRequest { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class GetTaxFreeCountryListResponse : GenericResponse { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class GetTaxFreeGoodsListRequest : GenericAuthenticatedRequest { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class GetTaxFreeGoodsListResponse : GenericResponse { }
    
    /// <summary>
    /// This is the one request here that adds an element of its own. TIN is written after the
    /// inherited GenericAuthenticatedRequest members.
    /// </summary>
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class GetTaxpayerInfoRequest : GenericAuthenticatedRequest {
        /// <summary>
        /// TIN is a string, so it is written as text unchanged. A null TIN is left out of the body
        /// entirely rather than sent empty.
        /// </summary>
        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public string TIN { get; set; }
    }
    
    /// <summary>
    /// Pairs with GetTaxpayerInfoRequest. The lookup result arrives in TaxpayerInfo rather than in
    /// the inherited members.
    /// </summary>
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class GetTaxpayerInfoResponse : GenericResponse {
        /// <summary>
        /// This property stays null after reading when the response has no TaxpayerInfo element, so
        /// callers should check it before reading its members.
        /// </summary>
        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public TaxpayerInfo TaxpayerInfo { get; set; }
    }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class InvalidateAccDocRequest : GenericAuthenticatedRequest { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class InvalidateAccDocResponse : GenericResponse { }
    
    /// <summary>
    /// AuthToken is the only element this class adds to GenericResponse.
    /// </summary>
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class LoginResponse : GenericResponse {
        /// <summary>
        /// Order=0 places AuthToken first among this class's own elements, after the inherited
        /// ones. A second element added here would need Order=1 to keep the sequence consistent.
        /// </summary>
        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public AuthToken AuthToken { get; set; }
    }
    
    /// <summary>
    /// Logout sends only the inherited authenticated members and adds nothing of its own.
    /// </summary>
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class LogoutRequest : GenericAuthenticatedRequest { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class OverdueInvalidateAccDocRequest : GenericAuthenticatedRequest { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class OverdueInvalidateAccDocResponse : GenericResponse { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class RegisterSignedAccDocResponse : GenericResponse { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class RejectAccDocInvalidationRequestRequest : GenericAuthenticatedRequest { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class RejectAccDocInvalidationRequestResponse : GenericResponse { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class ResignAccDocByBuyerRequest : GenericAuthenticatedRequest { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class ResignAccDocByBuyerResponse : GenericResponse { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class ResignAccDocBySupplierResponse : GenericResponse { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class ResignInvoiceByBuyerRequest : GenericAuthenticatedRequest { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class ResignInvoiceByBuyerResponse : GenericResponse { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class RevokeAccDocSignatureRequest : GenericAuthenticatedRequest { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class RevokeAccDocSingatureResponse : GenericResponse { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class SignAccDocByBuyerRequest : GenericAuthenticatedRequest { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class SignAccDocByBuyerResponse : GenericResponse { }
    
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class SignInvoiceByBuyerResponse : GenericResponse { }
    
    /// <summary>
    /// Child, BatchError, TpBookType and TpBookDetails are empty named types. Their elements are
    /// recognised in the namespace, but they read back as instances with no data. The serializer
    /// skips any child elements inside them because no property matches those elements.
    /// </summary>
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class Child { }
    
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class BatchError { }
    
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class TpBookType { }
    
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class TpBookDetails { }
    
    /// <summary>
    /// AccDocBatch and the other types down to InvoiceNumberRequest derive from SignableData and
    /// add no members. What is written and read for them is exactly what that base defines.
    /// </summary>
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class AccDocBatch : SignableData { }
    
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class AccDocInvalidationRequest : SignableData { }
    
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class AccountingDocument : SignableData { }
    
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class BookDecl : SignableData { }
    
    /// <summary>
    /// InvoiceNumberBatch and InvoiceNumberRequest are not related by inheritance to the
    /// InvoiceNumber type above, which holds Number and Series directly.
    /// </summary>
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class InvoiceNumberBatch : SignableData { }
    
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public class InvoiceNumberRequest : SignableData { }
    
    /// <summary>
    /// AdjustingType has one member, written as the exact text ORIGINAL. Reading any other text for
    /// it makes the serializer throw, so any new value from the service needs an enum member with
    /// the same spelling.
    /// </summary>
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions")]
    public enum AdjustingType { ORIGINAL }
}
