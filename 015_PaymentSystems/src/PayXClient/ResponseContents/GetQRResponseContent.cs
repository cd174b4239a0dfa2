/*
 * QR lookup reply; here the image URL arrives under qrUrl, not url as in the generation reply.
 */
using System.Runtime.Serialization;

namespace PaymentSystems.PayXClient.ResponseContents
{
    [DataContract]
    public class GetQRResponseContent
    {
        [DataMember(Name = "qrUrl")]
        public string QRImageUrl { get; set; }
    }
}
