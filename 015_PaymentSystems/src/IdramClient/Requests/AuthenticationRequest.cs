/*
 * Turns the static QR login and password into the two form fields the login call posts, keyed
 * smLogin and Password.
 */
using System.Collections.Generic;

namespace PaymentSystems.IdramClient.Requests
{
    public class AuthenticationRequest : IDictionary
    {
        public string UserName { get; set; }
        public string Password { get; set; }

        public Dictionary<string, string> ToDictionary()
        {
            return new Dictionary<string, string>
            {
                {"smLogin", UserName},
                {"Password", Password}
            };
        }
    }
}
