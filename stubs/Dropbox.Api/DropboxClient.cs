// Stand-in for Dropbox.Api (DropboxClient, DropboxOAuth2Helper): the client of the Dropbox service.
// No connection to the service can be had here, so every call to it fails with the exception an
// unconnected client gives; the OAuth2 address and the token fragment are worked out for real.
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Threading.Tasks;

namespace Dropbox.Api
{
    public class DropboxClient : IDisposable
    {
        public DropboxClient(string oauth2AccessToken)
        {
            if (string.IsNullOrEmpty(oauth2AccessToken))
                throw new ArgumentNullException(nameof(oauth2AccessToken));
            Files = new Files.FilesRoutes();
            Users = new Users.UsersRoutes();
        }

        public Files.FilesRoutes Files { get; }

        public Users.UsersRoutes Users { get; }

        public void Dispose() { }

        /// <summary>The task of a call to the service: it fails, as there is no connection.</summary>
        internal static Task<T> Call<T>()
        {
            var task = new TaskCompletionSource<T>();
            task.SetException(new HttpRequestException("No connection to the Dropbox service could be made."));
            return task.Task;
        }
    }

    public enum OAuthResponseType
    {
        Code,
        Token
    }

    public class OAuth2Response
    {
        internal OAuth2Response(string accessToken, string uid, string state)
        {
            AccessToken = accessToken;
            Uid = uid;
            State = state;
        }

        public string AccessToken { get; }
        public string Uid { get; }
        public string State { get; }
    }

    public static class DropboxOAuth2Helper
    {
        /// <summary>The address of the service's page where the user allows the application.</summary>
        public static Uri GetAuthorizeUri(OAuthResponseType oauthResponseType, string clientId, Uri redirectUri, string state)
        {
            var query = "response_type=" + (oauthResponseType == OAuthResponseType.Token ? "token" : "code")
                + "&client_id=" + Uri.EscapeDataString(clientId ?? "");
            if (redirectUri != null)
                query += "&redirect_uri=" + Uri.EscapeDataString(redirectUri.ToString());
            if (!string.IsNullOrEmpty(state))
                query += "&state=" + Uri.EscapeDataString(state);
            return new Uri("https://www.dropbox.com/oauth2/authorize?" + query);
        }

        /// <summary>Reads access_token, uid and state from the fragment of the redirect address.</summary>
        public static OAuth2Response ParseTokenFragment(Uri redirectedUri)
        {
            var values = new Dictionary<string, string>();
            foreach (var pair in redirectedUri.Fragment.TrimStart('#').Split('&'))
            {
                var parts = pair.Split(new[] { '=' }, 2);
                if (parts.Length == 2)
                    values[Uri.UnescapeDataString(parts[0])] = Uri.UnescapeDataString(parts[1].Replace('+', ' '));
            }
            if (!values.TryGetValue("access_token", out var token) || !values.TryGetValue("uid", out var uid))
                throw new ArgumentException("The redirect address holds no access token.", nameof(redirectedUri));
            values.TryGetValue("state", out var state);
            return new OAuth2Response(token, uid, state);
        }
    }
}
