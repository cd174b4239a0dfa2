/*
 * Current-date reply; the date sits in the nested entity object, read into CurrentDate.
 */
using System.Runtime.Serialization;

namespace PaymentSystems.InecoPayClient.Responses
{
    [DataContract]
    public class GetCurrentDateResponse : ResponseBase
    {
        [DataMember(Name = "entity")]
        public CurrentDate DateObject { get; set; }
    }
}
