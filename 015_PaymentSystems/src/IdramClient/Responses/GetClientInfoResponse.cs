/*
 * Client-info reply whose value is a list of clients, which may be empty or absent.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace PaymentSystems.IdramClient.Responses
{
    [DataContract]
    public class GetClientInfoResponse : ResponseBase
    {
        [DataMember(Name = "value")]
        public List<ClientInfo> Clients { get; set; }
    }
}
