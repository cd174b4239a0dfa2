// Stand-in for SignLib.Certificates (SignLib): finds a signing certificate with its private key in the current
// user's (or the machine's) personal certificate store.
using System;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;

namespace SignLib.Certificates
{
    public enum DigitalCertificateSearchCriteria { BySerialNumber, BySubjectName, ByThumbprint }

    public static class DigitalCertificate
    {
        /// <summary>The first certificate of the personal store that matches and has a private key.</summary>
        public static X509Certificate2 LoadCertificate(bool useLocalMachineStore, DigitalCertificateSearchCriteria criteria, string value, bool showUserInterface)
        {
            var store = new X509Store(StoreName.My, useLocalMachineStore ? StoreLocation.LocalMachine : StoreLocation.CurrentUser);
            store.Open(OpenFlags.ReadOnly | OpenFlags.OpenExistingOnly);
            try
            {
                var type = criteria == DigitalCertificateSearchCriteria.BySerialNumber ? X509FindType.FindBySerialNumber
                    : criteria == DigitalCertificateSearchCriteria.ByThumbprint ? X509FindType.FindByThumbprint : X509FindType.FindBySubjectName;
                foreach (var cert in store.Certificates.Find(type, (value ?? "").Replace(" ", ""), false))
                    if (cert.HasPrivateKey) return cert;
            }
            finally { store.Close(); }
            throw new CryptographicException("No certificate with a private key matches " + value + ".");
        }
    }
}
