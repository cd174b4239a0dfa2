// Stand-in for the PDFSign library (PDFSign, CertificateRow): the certificates it offers are those
// with a private key in the current user's personal store; signing a PDF is not done here, and
// DigitallySignPDFFile says so with an exception, which its caller reports.
using System;
using System.Collections.Generic;
using System.Security.Cryptography.X509Certificates;

namespace PDFSign
{
    public class CertificateRow
    {
        public string Subject { get; set; }
        public string SerialNumber { get; set; }
    }

    public class PDFSign
    {
        public List<CertificateRow> GetCertificateRows()
        {
            var rows = new List<CertificateRow>();
            var store = new X509Store(StoreName.My, StoreLocation.CurrentUser);
            store.Open(OpenFlags.ReadOnly);
            try
            {
                foreach (var certificate in store.Certificates)
                    if (certificate.HasPrivateKey)
                        rows.Add(new CertificateRow { Subject = certificate.Subject, SerialNumber = certificate.SerialNumber });
            }
            finally
            {
                store.Close();
            }
            return rows;
        }

        public void DigitallySignPDFFile(string unsignedDocument, string signedDocument, string serialNumber, bool isLTV)
        {
            throw new NotSupportedException("PDF signing is not available: this build has no PDF signing library.");
        }
    }
}
