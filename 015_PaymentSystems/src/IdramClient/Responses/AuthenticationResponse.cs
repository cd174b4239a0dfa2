/*
 * Login reply: the value object holds the access token and its expiry as strings. IsSucceeded adds
 * to the base check that the token is present and not blank.
 */
using System.Runtime.Serialization;

namespace PaymentSystems.IdramClient.Responses
{
    [DataContract]
    public class AuthenticationResponse : ResponseBase
    {
        [DataMember(Name = "value")]
        public AuthenticationBaseResponse Authentication { get; set; }

        public override bool IsSucceeded => base.IsSucceeded && Authentication != null && !string.IsNullOrWhiteSpace(Authentication.AccessToken);
    }

    [DataContract]
    public class AuthenticationBaseResponse
    {
        [DataMember(Name = "access_token")]
        public string AccessToken { get; set; }

        [DataMember(Name = "expires_in")]
        public string ExpiresIn { get; set; }
    }
}
