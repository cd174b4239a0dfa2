/*
 * The JSON body that B2BOAuth2Helper posts to get a token, with camelCase field names. The
 * two-argument constructor computes this machine's fingerprint through WMI, while the
 * three-argument one takes a fingerprint as given. User name and password stay null for
 * client-only requests, and the default serializer settings still write them as null. BaseAddress
 * is set by the caller before sending and is sent in the body too.
 */
using Newtonsoft.Json;

namespace QuataVik.b2b.V2
{
    /// <summary>
    /// This class has no access modifier, so it is internal and only code in this assembly can
    /// build one.
    /// </summary>
    class TokenRequest
    {
        public TokenRequest(string ClientApp, string AppKey)
        {
            this.ClientApp = ClientApp;
            this.AppKey = AppKey;
            this.FingerPrint = B2BOAuth2Helper.GetFingerPrint();
        }

        public TokenRequest(string ClientApp, string key, string fingerPrint)
        {
            this.ClientApp = ClientApp;
            this.AppKey = key;
            this.FingerPrint = fingerPrint;
        }

        [JsonProperty(PropertyName = "clientApp")]
        public string ClientApp { get; set; }

        [JsonProperty(PropertyName = "appKey")]
        public string AppKey { get; set; }

        [JsonProperty(PropertyName = "fingerPrint")]
        public string FingerPrint { get; set; }

        [JsonProperty(PropertyName = "userName")]
        public string UserName { get; set; }
        
        [JsonProperty(PropertyName = "password")]
        public string Password { get; set; }

        [JsonProperty(PropertyName = "actorId")]
        public int ActorId { get; set; }

        [JsonProperty(PropertyName = "baseAddress")]
        public string BaseAddress { get; set; }
    }
}
