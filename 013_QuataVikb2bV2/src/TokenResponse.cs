/*
 * The token service's reply. Token is the value to pass to B2BClient, whose CreateRequest picks
 * the header from its first character.
 */
using Newtonsoft.Json;

namespace QuataVik.b2b.V2
{
    public class TokenResponse
    {
        [JsonProperty(PropertyName = "token")]
        public string Token { get; set; }

        [JsonProperty(PropertyName = "info")]
        public TokenInfo Info { get; set; }
    }
}
