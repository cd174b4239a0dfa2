/*
 * Login reply, read by Json.NET from its snake_case fields. IsSucceeded has no DataMember, so it
 * is computed, never read, and is true only for a non-blank access token.
 */
using System.Runtime.Serialization;

namespace PaymentSystems.InecoPayClient.Responses
{
	[DataContract]
	public class AuthenticationResponse
	{
		[DataMember(Name = "access_token")]
		public string AccessToken { get; set; }

		[DataMember(Name = "token_type")]
		public string TokenType { get; set; }

		[DataMember(Name = "refresh_token")]
		public string RefreshToken { get; set; }

		[DataMember(Name = "expires_in")]
		public string ExpiresIn { get; set; }

		[DataMember(Name = "scope")]
		public string Scope { get; set; }

        public bool IsSucceeded => !string.IsNullOrWhiteSpace(AccessToken);
	}
}
