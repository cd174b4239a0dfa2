/*
 * Common reply envelope for static QR calls. ReadResponse throws an IdramException with Message
 * when succeeded is false, and IsSucceeded also requires an empty exceptionCode.
 */
using System.Runtime.Serialization;

namespace PaymentSystems.IdramClient.Responses
{
    [DataContract]
    public class ResponseBase
    {
        [DataMember(Name = "succeeded")]
        public bool Succeeded { get; set; }

        [DataMember(Name = "message")]
        public string Message { get; set; }

        [DataMember(Name = "exceptionCode")]
        public string ExceptionCode { get; set; }

        public virtual bool IsSucceeded => Succeeded && string.IsNullOrWhiteSpace(ExceptionCode);
    }
}
