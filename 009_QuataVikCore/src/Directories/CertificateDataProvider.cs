/*
 * Lists the certificates reported by PDFSign as rows of subject and serial number, and matches
 * rows by subject.
 */
namespace QuataVik.Core.Directories
{
    public class CertificateDataProvider : UpdatableDataProviderBase<CertificateDataProvider.CertificateRow, BusinessObjectsServerBase>
    {
        public CertificateDataProvider(BusinessObjectsServerBase bos) : base(bos)
        {
            Columns.Add("Subject", Resources.Name);
            Columns.Add("SerialNumber", Resources.CompressedSize);
        }

        /// <summary>
        /// Creates a new PDFSign instance on each fill and adds one row per certificate it reports,
        /// in the order reported.
        /// </summary>
        protected override void FillData(RowProcessedCallback callback, ref byte[] TS)
        {

            CertificateRow Row = null;
            PDFSign.PDFSign pdfSign = new PDFSign.PDFSign();
            foreach (PDFSign.CertificateRow cer in pdfSign.GetCertificateRows())
            {
                Row = new CertificateRow
                {
                    Subject = cer.Subject,
                    SerialNumber = cer.SerialNumber
                };
                AddRow(Row);
            }

        }

        public override bool IsSSQLBased => false;

        public class CertificateRow : IMatchedUpdateKey
        {
            public string Subject { get; set; }

            public string SerialNumber { get; set; }

            /// <summary>
            /// Compares the key with Subject exactly and case-sensitively; a key that is not a
            /// string makes the cast throw.
            /// </summary>
            public bool Matched(object key)
            {
                string szKey = (string)key;
                return szKey == Subject;
            }


            public CertificateRow()
            {
                Subject = "";
                SerialNumber = "";
            }
        }
    };
}
