// Stand-in for QuataVik.Cloud.Client.AS7X: the licence, token and update calls of the vendor's
// cloud client. Every token, certificate and key registration request is refused (no licence token is held
// for any key); the update check never answers, which its callers read as no update found.
using System;

namespace QuataVik.Cloud.Client.AS7X
{
    public class AS7XClient
    {
        internal AS7XClient() { }

        /// <summary>Always refused: no application token is issued.</summary>
        public string GetApplicationToken(string tokenRequest)
        {
            throw new RESTException(403, "The licence service refused the application token request.");
        }

        /// <summary>No answer (null): the callers then report that no updates are found.</summary>
        public UpdateResponse CheckApplicationUpdate(UpdateRequest request)
        {
            return null;
        }

        /// <summary>Always refused: no certificate is accepted.</summary>
        public void UploadApplicationClientCertificate(UploadCertificateRequest request)
        {
            throw new RESTException(403, "The licence service refused the certificate upload.");
        }

        /// <summary>No licence token is held for any key: the answer is always empty.</summary>
        public string GetAppLicenseToken(string keySerialNumber)
        {
            return string.Empty;
        }

        /// <summary>Always refused: no key is registered.</summary>
        public void RegisterKey(KeyRegistrationRequest request)
        {
            throw new RESTException(403, "The licence service refused the key registration.");
        }
    }

    public class KeyRegistrationRequest
    {
        public string KeySerialNumber { get; set; }
        public string KeyInfo { get; set; }
        public int Application { get; set; }
        public int Localization { get; set; }
    }

    public class UpdateRequest
    {
        public int Application { get; set; }
        public int Localization { get; set; }
        public string ApplicationVersion { get; set; }
        public string KeySerialNumber { get; set; }
        public string KeyInfo { get; set; }
        public string CertificateSerialNumber { get; set; }
        public DBInfo DB { get; set; }
        public SQLServerInfo SQLServer { get; set; }
        public InstanceInfo Instance { get; set; }
    }

    public class DBInfo
    {
        public Guid Id { get; set; }
        public string Name { get; set; }
        public string CompanyName { get; set; }
        public string TaxCode { get; set; }
        public int ActorId { get; set; }
    }

    public class SQLServerInfo
    {
        public Guid msdbId { get; set; }
        public string Name { get; set; }
        public string Edition { get; set; }
        public string ServerVersion { get; set; }
        public string ObjectVersion { get; set; }
    }

    public class InstanceInfo
    {
        public Guid ComputerId { get; set; }
        public string ComputerName { get; set; }
        public string BaseDirectory { get; set; }
        public string OSVersion { get; set; }
        public string DotNetVersion { get; set; }
        public string Fingerprint { get; set; }
    }

    public class UpdateResponse
    {
        public bool isAvailalble { get; set; }
        public bool forcedKeyUpdate { get; set; }
        public bool InSupport { get; set; }
        public bool? IsOldUpdater { get; set; }
        public string Message { get; set; }
        public string RecommendVesion { get; set; }
        public string Token { get; set; }
        public bool GenerateCertificate { get; set; }
        public bool UploadCertificate { get; set; }
        public Guid CertificateUploadId { get; set; }
    }

    public class UploadCertificateRequest
    {
        public int Application { get; set; }
        public int Localization { get; set; }
        public string ApplicationVersion { get; set; }
        public string KeySerialNumber { get; set; }
        public string ServerName { get; set; }
        public Guid msdbId { get; set; }
        public byte[] Certificate { get; set; }
        public Guid CertificateUploadId { get; set; }
    }
}
