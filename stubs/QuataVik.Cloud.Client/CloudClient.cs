// Stand-in for QuataVik.Cloud.Client (CloudClient, RESTClient, RESTException): the client of the
// vendor's cloud. It is a licence service: here it refuses every licence and token request, answers
// that no update is available, and cannot reach the product catalogue.
using System;
using System.Security.Cryptography;
using System.Text;

namespace QuataVik.Cloud.Client
{
    public class CloudClient : IDisposable
    {
        public CloudClient(string token, string baseAddress)
        {
            AS7X = new AS7X.AS7XClient();
            Directories = new Directories.DirectoriesClient(baseAddress);
        }

        public AS7X.AS7XClient AS7X { get; }

        public Directories.DirectoriesClient Directories { get; }

        public void Dispose() { }
    }

    /// <summary>An error answer of the cloud service, with its HTTP status code.</summary>
    public class RESTException : Exception
    {
        public RESTException(int statusCode, string message) : base(message)
        {
            StatusCode = statusCode;
        }

        public int StatusCode { get; }
    }

    public static class RESTClient
    {
        /// <summary>The fingerprint of this machine: a SHA-256 hash, in hex, of what identifies it.</summary>
        public static string GetFingerPrint()
        {
            var identity = string.Join("|", Environment.MachineName, Environment.OSVersion.Platform,
                Environment.ProcessorCount, Environment.Is64BitOperatingSystem);
            using (var sha = SHA256.Create())
            {
                var hash = sha.ComputeHash(Encoding.UTF8.GetBytes(identity));
                return BitConverter.ToString(hash).Replace("-", "");
            }
        }
    }
}
