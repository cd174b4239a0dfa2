/*
 * Status reply content; IsPaid is computed, not read, and holds only when the numeric status
 * equals 2.
 */
using System.Runtime.Serialization;

namespace PaymentSystems.PayXClient.ResponseContents
{
    [DataContract]
    public class CheckStatusResponseContent
    {
        [DataMember(Name = "status")]
        public int Status { get; set; }

        public bool IsPaid => Status == 2;
    }
}
