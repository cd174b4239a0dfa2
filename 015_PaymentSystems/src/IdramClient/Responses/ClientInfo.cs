/*
 * One client entry from the client-info reply. GetClientInfo reads the member number of the first
 * entry for later payment requests.
 */
using System;
using System.Runtime.Serialization;
using System.Runtime;

namespace PaymentSystems.IdramClient.Responses
{
    [DataContract]
    public class ClientInfo
    {
        [DataMember(Name = "id")]
        public int Id { get; set; }

        [DataMember(Name = "date")]
        public DateTime ScanDate { get; set; }

        [DataMember(Name = "memberNumber")]
        public string MemeberNumber { get; set; }
    }
}
