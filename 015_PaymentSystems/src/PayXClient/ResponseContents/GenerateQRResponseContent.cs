/*
 * Reply to QR generation: the image url and a transfer_id, the same field name that
 * CheckStatusRequest and GetQRRequest send.
 */
using System.Runtime.Serialization;

namespace PaymentSystems.PayXClient.ResponseContents
{
    [DataContract]
    public class GenerateQRResponseContent
    {
        [DataMember(Name = "url")]
        public string QRImageUrl { get; set; }

        [DataMember(Name = "transfer_id")]
        public string TransferId { get; set; }
    }
}
