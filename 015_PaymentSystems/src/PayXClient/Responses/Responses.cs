/*
 * JSON envelope types for the client's responses. ResponseBase holds the shared success flag and
 * message, and each subclass adds the operation's payload under the content key. Newtonsoft honors
 * DataContract and DataMember, so only marked members are read and their JSON names come from
 * DataMember.
 */
namespace PaymentSystems.PayXClient.Responses
{
    using System.Runtime.Serialization;
    using PaymentSystems.PayXClient.ResponseContents;

    [DataContract]
    internal class AddTransferResponse : ResponseBase
    {
        /// <summary>
        /// Under DataContract, a property without DataMember is ignored when deserializing, so any
        /// new payload field needs the attribute.
        /// </summary>
        [DataMember(Name = "content")]
        public AddTransferResponseContent Content { get; set; }
    }
}

namespace PaymentSystems.PayXClient.Responses
{
    using System.Runtime.Serialization;
    using PaymentSystems.PayXClient.ResponseContents;

    [DataContract]
    internal class CheckStatusResponse : ResponseBase
    {
        [DataMember(Name = "content")]
        public CheckStatusResponseContent Content { get; set; }
    }
}

namespace PaymentSystems.PayXClient.Responses
{
    using System.Runtime.Serialization;
    using PaymentSystems.PayXClient.ResponseContents;

    [DataContract]
    internal class GenerateQRResponse : ResponseBase
    {
        [DataMember(Name = "content")]
        public GenerateQRResponseContent Content { get; set; }
    }
}

namespace PaymentSystems.PayXClient.Responses
{
    using System.Runtime.Serialization;
    using PaymentSystems.PayXClient.ResponseContents;

    [DataContract]
    internal class GetQRResponse : ResponseBase
    {
        [DataMember(Name = "content")]
        public GetQRResponseContent Content { get; set; }
    }
}

namespace PaymentSystems.PayXClient.Responses
{
    using System.Runtime.Serialization;

    [DataContract]
    internal class ResponseBase
    {
        [DataMember(Name = "success")]
        public int Success { get; set; }

        [DataMember(Name = "respmess")]
        public string ErrorMessage { get; set; }

        /// <summary>
        /// Computed rather than deserialized: only a success value of exactly 1 counts. A 0 or 2 is
        /// a failure, and a missing field leaves the default 0.
        /// </summary>
        public bool IsSucceeded => Success == 1;
    }
}

namespace PaymentSystems.PayXClient.ResponseContents
{
    using System.Runtime.Serialization;

    [DataContract]
    public class AddTransferResponseContent
    {
        /// <summary>
        /// Stays 0 when the reply carries no status field.
        /// </summary>
        [DataMember(Name = "status")]
        public int Status { get; set; }
    }
}
