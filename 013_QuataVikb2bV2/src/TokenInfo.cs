/*
 * The details a token was issued for, read from TokenResponse.Info with camelCase JSON names. It
 * repeats TokenRequest's fields apart from the credentials and adds the resolved user id.
 */
using System.Runtime.Remoting;
using Newtonsoft.Json;

namespace QuataVik.b2b.V2
{
    public class TokenInfo
    {
        [JsonProperty(PropertyName = "clientApp")]
        public string ClientApp { get; set; }

        [JsonProperty(PropertyName = "appKey")]
        public string AppKey { get; set; }

        [JsonProperty(PropertyName = "fingerPrint")]
        public string FingerPrint { get; set; }

        [JsonProperty(PropertyName = "baseAddress")]
        public string BaseAddress { get; set; }

        [JsonProperty(PropertyName = "userId")]
        public int UserId { get; set; }

        [JsonProperty(PropertyName = "actorId")]
        public int ActorId { get; set; }
    }
}
