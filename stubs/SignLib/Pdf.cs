// Stand-in for SignLib.Pdf (SignLib): signs a PDF document. The signature is added as an incremental update
// (the original bytes are kept, so earlier signatures stay valid): a signature dictionary whose /Contents holds
// a detached CMS signature (SHA-256) of the bytes outside it, an invisible signature field, and the document
// catalog with an AcroForm listing the old fields and the new one. The catalog and an existing AcroForm must
// be plain objects of the file (not packed in an object stream). No time-stamp authority can be reached here,
// so an LTV level other than None is refused.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Security.Cryptography.Pkcs;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Text.RegularExpressions;

namespace SignLib.Pdf
{
    public enum PadesLtvLevel { None, LtvTimestamp, Ltv }

    public class PdfSignature
    {
        const int ContentsSize = 16384;
        static readonly Encoding Latin1 = Encoding.GetEncoding(28591);
        byte[] document;

        public PdfSignature(string serialNumber) { SerialNumber = serialNumber; }

        public string SerialNumber { get; private set; }
        public bool VisibleSignature { get; set; }
        public bool AppendSignature { get; set; }
        public PadesLtvLevel PadesLtvLevel { get; set; }
        public X509Certificate2 DigitalSignatureCertificate { get; set; }
        public string SigningReason { get; set; }
        public string SigningLocation { get; set; }

        public void LoadPdfDocument(string fileName) { LoadPdfDocument(File.ReadAllBytes(fileName)); }
        public void LoadPdfDocument(byte[] pdf)
        {
            if (pdf == null || pdf.Length < 8 || Latin1.GetString(pdf, 0, 5) != "%PDF-") throw new InvalidDataException("Not a PDF document.");
            document = pdf;
        }

        /// <summary>The signed document.</summary>
        public byte[] ApplyDigitalSignature()
        {
            if (document == null) throw new InvalidOperationException("No PDF document is loaded.");
            if (DigitalSignatureCertificate == null) throw new InvalidOperationException("No signing certificate is set.");
            if (PadesLtvLevel != PadesLtvLevel.None) throw new NotSupportedException("No time-stamp authority can be reached for LTV signatures.");

            string pdf = Latin1.GetString(document);
            int prevXref = int.Parse(Last(pdf, @"startxref\s+(\d+)").Groups[1].Value, CultureInfo.InvariantCulture);
            var root = Last(pdf, @"/Root\s+(\d+)\s+(\d+)\s+R");
            int size = int.Parse(Last(pdf, @"/Size\s+(\d+)").Groups[1].Value, CultureInfo.InvariantCulture);
            string rootRef = root.Groups[1].Value + " " + root.Groups[2].Value;
            string catalog = Dictionary(ObjectBody(pdf, rootRef));

            // The AcroForm: the fields already there, plus the new one.
            var fields = new List<string>();
            var acro = Regex.Match(catalog, @"/AcroForm\s*(\d+\s+\d+)\s+R");
            string acroDict = acro.Success ? Dictionary(ObjectBody(pdf, acro.Groups[1].Value)) : null;
            if (!acro.Success)
            {
                int i = catalog.IndexOf("/AcroForm", StringComparison.Ordinal);
                if (i >= 0) acroDict = Dictionary(catalog.Substring(i + 9));
            }
            if (acroDict != null)
            {
                var f = Regex.Match(acroDict, @"/Fields\s*\[([^\]]*)\]");
                if (f.Success) fields.AddRange(Regex.Matches(f.Groups[1].Value, @"\d+\s+\d+\s+R").Cast<Match>().Select(m => m.Value));
            }
            int sigObj = size, fieldObj = size + 1, acroObj = size + 2;
            fields.Add(fieldObj + " 0 R");
            string newCatalog = RemoveKey(catalog, "/AcroForm");
            newCatalog = newCatalog.Substring(0, newCatalog.LastIndexOf(">>", StringComparison.Ordinal)) + "/AcroForm " + acroObj + " 0 R>>";

            string byteRangePlaceholder = "/ByteRange [0 0000000000 0000000000 0000000000]";
            string contentsPlaceholder = "<" + new string('0', ContentsSize * 2) + ">";
            string reason = string.IsNullOrEmpty(SigningReason) ? "" : "/Reason (" + Escape(SigningReason) + ")";
            string location = string.IsNullOrEmpty(SigningLocation) ? "" : "/Location (" + Escape(SigningLocation) + ")";
            var objects = new List<KeyValuePair<string, string>>
            {
                new KeyValuePair<string, string>(sigObj + " 0", "<</Type /Sig /Filter /Adobe.PPKLite /SubFilter /ETSI.CAdES.detached " + byteRangePlaceholder +
                    " /Contents " + contentsPlaceholder + " /M (D:" + DateTime.UtcNow.ToString("yyyyMMddHHmmss", CultureInfo.InvariantCulture) + "Z)" + reason + location + ">>"),
                new KeyValuePair<string, string>(fieldObj + " 0", "<</FT /Sig /T (Signature" + fields.Count + ") /V " + sigObj + " 0 R /Type /Annot /Subtype /Widget /Rect [0 0 0 0] /F 132>>"),
                new KeyValuePair<string, string>(acroObj + " 0", "<</Fields [" + string.Join(" ", fields) + "] /SigFlags 3>>"),
                new KeyValuePair<string, string>(rootRef, newCatalog),
            };

            var update = new StringBuilder();
            if (document[document.Length - 1] != '\n') update.Append('\n');
            var offsets = new SortedDictionary<int, Tuple<int, int>>();
            foreach (var o in objects)
            {
                var parts = o.Key.Split(' ');
                offsets[int.Parse(parts[0], CultureInfo.InvariantCulture)] = Tuple.Create(document.Length + update.Length, int.Parse(parts[1], CultureInfo.InvariantCulture));
                update.Append(o.Key).Append(" obj\n").Append(o.Value).Append("\nendobj\n");
            }
            int xref = document.Length + update.Length;
            update.Append("xref\n");
            foreach (var e in offsets)
                update.Append(e.Key).Append(" 1\n").Append(e.Value.Item1.ToString("D10")).Append(' ').Append(e.Value.Item2.ToString("D5")).Append(" n \n");
            update.Append("trailer\n<</Size ").Append(acroObj + 1).Append(" /Root ").Append(rootRef).Append(" R /Prev ").Append(prevXref)
                  .Append(">>\nstartxref\n").Append(xref).Append("\n%%EOF\n");

            byte[] signedBytes = document.Concat(Latin1.GetBytes(update.ToString())).ToArray();
            string all = Latin1.GetString(signedBytes);
            int contentsStart = all.IndexOf(contentsPlaceholder, document.Length, StringComparison.Ordinal);
            int contentsEnd = contentsStart + contentsPlaceholder.Length;
            string byteRange = string.Format(CultureInfo.InvariantCulture, "/ByteRange [0 {0} {1} {2}]", contentsStart, contentsEnd, signedBytes.Length - contentsEnd);
            byteRange = byteRange.PadRight(byteRangePlaceholder.Length);
            int byteRangeAt = all.IndexOf(byteRangePlaceholder, document.Length, StringComparison.Ordinal);
            Latin1.GetBytes(byteRange).CopyTo(signedBytes, byteRangeAt);

            // The signature covers everything but the /Contents value.
            var signedData = new byte[contentsStart + signedBytes.Length - contentsEnd];
            Buffer.BlockCopy(signedBytes, 0, signedData, 0, contentsStart);
            Buffer.BlockCopy(signedBytes, contentsEnd, signedData, contentsStart, signedBytes.Length - contentsEnd);
            var cms = new SignedCms(new ContentInfo(signedData), true);
            var signer = new CmsSigner(SubjectIdentifierType.IssuerAndSerialNumber, DigitalSignatureCertificate) { DigestAlgorithm = new Oid("2.16.840.1.101.3.4.2.1"), IncludeOption = X509IncludeOption.WholeChain };
            signer.SignedAttributes.Add(new Pkcs9SigningTime(DateTime.UtcNow));
            cms.ComputeSignature(signer, true);
            string hex = BitConverter.ToString(cms.Encode()).Replace("-", "");
            if (hex.Length > ContentsSize * 2) throw new CryptographicException("The signature is larger than the space kept for it.");
            Latin1.GetBytes(hex).CopyTo(signedBytes, contentsStart + 1);
            return signedBytes;
        }

        static Match Last(string text, string pattern)
        {
            var m = Regex.Matches(text, pattern).Cast<Match>().LastOrDefault();
            if (m == null) throw new InvalidDataException("The PDF has no " + pattern.Split('\\')[0] + " entry.");
            return m;
        }

        /// <summary>The text after "n g obj" of the object's last definition in the file.</summary>
        static string ObjectBody(string pdf, string reference)
        {
            var m = Regex.Matches(pdf, @"(?<![0-9])" + reference.Replace(" ", @"\s+") + @"\s+obj").Cast<Match>().LastOrDefault();
            if (m == null) throw new InvalidDataException("Object " + reference + " is not a plain object of the PDF (an object stream is not read here).");
            return pdf.Substring(m.Index + m.Length);
        }

        /// <summary>The first dictionary of the text, brackets balanced.</summary>
        static string Dictionary(string text)
        {
            int start = text.IndexOf("<<", StringComparison.Ordinal), depth = 0;
            if (start < 0) throw new InvalidDataException("A dictionary was expected in the PDF.");
            for (int i = start; i < text.Length - 1; i++)
            {
                if (text[i] == '<' && text[i + 1] == '<') { depth++; i++; }
                else if (text[i] == '>' && text[i + 1] == '>') { depth--; i++; if (depth == 0) return text.Substring(start, i - start + 1); }
            }
            throw new InvalidDataException("A dictionary of the PDF is not closed.");
        }

        /// <summary>The dictionary without the key and its value (a reference or a dictionary).</summary>
        static string RemoveKey(string dict, string key)
        {
            int i = dict.IndexOf(key, StringComparison.Ordinal);
            if (i < 0) return dict;
            string rest = dict.Substring(i + key.Length);
            var r = Regex.Match(rest, @"^\s*\d+\s+\d+\s+R");
            int len = r.Success ? r.Length : rest.IndexOf(Dictionary(rest), StringComparison.Ordinal) + Dictionary(rest).Length;
            return dict.Substring(0, i) + rest.Substring(len);
        }

        static string Escape(string s) { return s.Replace("\\", "\\\\").Replace("(", "\\(").Replace(")", "\\)"); }
    }
}
