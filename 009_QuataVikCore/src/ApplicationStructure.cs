/*
 * Stores and reads per-key license data in the APPKEYTOKENS table through a SqlConnection supplied
 * by the caller, and builds and checks the signed JWTs used for licensing. A key row holds a token
 * string and, optionally, a PKCS#12 certificate blob. CreateCertificate generates a self-signed
 * RSA certificate and saves it, and Certificate loads it back with the same p12pwd password.
 * CreateApplicationTokenRequest signs a request with that certificate's private key, or with an
 * embedded demo certificate when no key is given. DecodeToken verifies a returned token against an
 * embedded public certificate, and the static expiration helpers compare a token's exp claim with
 * the current UTC time.
 */
using QuataVik.Core.MetaData;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Text;

namespace QuataVik.Core
{
    public class AppKeyTokensManager
    {
        /// <summary>
        /// Shared by every command created here; no method opens or closes it, so it must already
        /// be open when any method runs.
        /// </summary>
        private SqlConnection Connection;

        public AppKeyTokensManager(SqlConnection Connection)
        {
            this.Connection = Connection;
        }

        /// <summary>
        /// Returns the stored token for keyCode, or an empty string when no row exists, so callers
        /// cannot tell a missing row from an empty token.
        /// </summary>
        public string Token(string keyCode)
        {
            bool existsRow;
            return GetToken(keyCode, out existsRow);
        }

        /// <summary>
        /// Reads at most the first matching row; existsRow is what lets Store choose between UPDATE
        /// and INSERT.
        /// </summary>
        private string GetToken(string keyCode, out bool existsRow)
        {
            string result = null;

            using (var cmd = new SqlCommand())
            {
                cmd.Connection = Connection;
                cmd.CommandText = "SELECT fTOKEN FROM APPKEYTOKENS WHERE fKEY = @KEY";

                cmd.Parameters.Add("@KEY", System.Data.SqlDbType.NVarChar, 8).Value = keyCode;

                using (var dataReader = cmd.ExecuteReader())
                {
                    if (dataReader.Read())
                    {
                        // Rows created by CreateCertificate get an empty fTOKEN rather than NULL,
                        // so GetString can read them too.
                        result = dataReader.GetString(dataReader.GetOrdinal("fTOKEN"));
                        existsRow = true;
                    }
                    else
                    {
                        result = "";
                        existsRow = false;
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// Upserts the token: it skips the write when the row already holds the same value,
        /// otherwise it UPDATEs the existing row or INSERTs a new one with fCERT not supplied.
        /// </summary>
        public void Store(string keyCode, string Token)
        {
            string SavedToken;
            bool existsRow;

            SavedToken = GetToken(keyCode, out existsRow);

            if (existsRow && SavedToken == Token)
                return;

            using (var cmd = new SqlCommand())
            {
                cmd.Connection = Connection;
                cmd.Parameters.Add("@KEY", System.Data.SqlDbType.NVarChar, 8).Value = keyCode;
                // No size is given, so SqlClient infers the parameter length from the value.
                cmd.Parameters.Add("@TOKEN", System.Data.SqlDbType.NVarChar).Value = Token;

                if (existsRow)
                    cmd.CommandText = "UPDATE APPKEYTOKENS SET fTOKEN = @TOKEN WHERE fKEY = @KEY";
                else
                    cmd.CommandText = "INSERT INTO APPKEYTOKENS(fKEY, fTOKEN) VALUES(@KEY, @TOKEN)";

                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Returns the certificate stored for keyCode, or null when the row is missing or fCERT is
        /// NULL or empty.
        /// </summary>
        public System.Security.Cryptography.X509Certificates.X509Certificate2 Certificate(string keyCode)
        {
            bool existsRow;
            return Certificate(keyCode, out existsRow);
        }

        private System.Security.Cryptography.X509Certificates.X509Certificate2 Certificate(string keyCode, out bool existsRow)
        {
            System.Security.Cryptography.X509Certificates.X509Certificate2 result = null;
            existsRow = false;

            using (var cmd = new SqlCommand())
            {
                cmd.Connection = Connection;
                // The CASE makes a NULL blob report size 0, and reading Size first lets the exact
                // byte buffer be allocated before fCERT is read.
                cmd.CommandText = "SELECT case when fCERT is NULL then 0 else cast(DATALENGTH(fCERT) as int) end as Size, fCERT FROM APPKEYTOKENS WHERE fKEY = @KEY";

                cmd.Parameters.Add("@KEY", System.Data.SqlDbType.NVarChar, 8).Value = keyCode;

                // SequentialAccess requires columns to be read in order, so Size in column 0 must
                // be read before the blob in column 1.
                using (var dataReader = cmd.ExecuteReader(System.Data.CommandBehavior.SequentialAccess))
                {
                    if (dataReader.Read())
                    {
                        existsRow = true;
                        int size = dataReader.GetInt32(0);

                        if (size > 0)
                        {
                            byte[] buffer = new byte[size];
                            dataReader.GetBytes(1, 0, buffer, 0, size);
                            // The blob is a PKCS#12 archive that GenerateCertificate protected
                            // with the same p12pwd.
                            result = new System.Security.Cryptography.X509Certificates.X509Certificate2(buffer, p12pwd);
                        }
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// Generates a new self-signed certificate for keyCode and stores it, replacing any
        /// existing fCERT. The Certificate call is used only for existsRow, and the certificate it
        /// loads is discarded.
        /// </summary>
        public void CreateCertificate(string keyCode)
        {
            bool existsRow;
            Certificate(keyCode, out existsRow);

            var cert = GenerateCertificate(keyCode);

            using (var cmd = new SqlCommand())
            {
                cmd.Connection = Connection;
                cmd.Parameters.Add("@KEY", System.Data.SqlDbType.NVarChar, 8).Value = keyCode;
                // VarBinary sized to the exact length of the PKCS#12 bytes.
                cmd.Parameters.Add("@CERT", System.Data.SqlDbType.VarBinary, cert.Length).Value = cert;

                // A new row gets an empty token rather than NULL, so Token and Store can read it
                // later.
                if (existsRow)
                    cmd.CommandText = "UPDATE APPKEYTOKENS SET fCERT = @CERT WHERE fKEY = @KEY";
                else
                    cmd.CommandText = "INSERT INTO APPKEYTOKENS(fKEY, fTOKEN, fCERT) VALUES(@KEY, '', @CERT)";

                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Password for every PKCS#12 blob this class writes and reads; changing it leaves
        /// previously stored certificates unreadable by Certificate.
        /// </summary>
        private const string p12pwd = "<p12-password>";

        /// <summary>
        /// Builds a version-3 certificate whose subject and issuer are both "CN=Key " plus keyCode,
        /// marked as a CA, and signed with SHA1 by a new 2048-bit RSA key. Returns the certificate
        /// together with that private key as PKCS#12 bytes.
        /// </summary>
        private static byte[] GenerateCertificate(string keyCode)
        {
            Mono.Security.X509.X509CertificateBuilder builder = new Mono.Security.X509.X509CertificateBuilder();
            string subject = "CN=Key " + keyCode;
            // A new GUID supplies a random 16-byte serial number.
            byte[] serial = Guid.NewGuid().ToByteArray();
            string subjectName = subject;
            string issuerName = subject;
            // Validity starts one day back, so the certificate is already valid on machines whose
            // clocks run slightly behind.
            DateTime notBefore = System.DateTime.Now.AddDays(-1);
            // NotAfter is a fixed tick value, the same for every generated certificate.
            DateTime notAfter = new DateTime(643445675990000000);
            System.Security.Cryptography.RSA rsa = new System.Security.Cryptography.RSACryptoServiceProvider(2048);
            // rsa2 is the same object as rsa, so the certificate is signed with the key it
            // certifies, which makes it self-signed.
            System.Security.Cryptography.RSA rsa2 = rsa;
            string hashName = "SHA1";
            Mono.Security.X509.Extensions.BasicConstraintsExtension constraints = new Mono.Security.X509.Extensions.BasicConstraintsExtension();
            constraints.PathLenConstraint = -1;
            constraints.CertificateAuthority = true;
            Mono.Security.X509.Extensions.ExtendedKeyUsageExtension ekey = null;
            Mono.Security.X509.Extensions.SubjectAltNameExtension subjectAltName = null;

            // signature MUST be a positive number
            // so drop (highest) bit to ensure it stays zero after padding out the MPInteger for Mono.Math
            if ((serial[0] & 0x80) == 0x80)
            {
                // Example: a first byte of 0x9C becomes 0x1C.
                serial[0] = (byte)(serial[0] - 0x80);
            }

            if (subjectName == null)
            {
                throw new Exception("Missing Subject Name");
            }

            builder.Version = 3;
            builder.SerialNumber = serial;
            builder.IssuerName = issuerName;
            builder.NotBefore = notBefore;
            builder.NotAfter = notAfter;
            builder.SubjectName = subjectName;
            builder.SubjectPublicKey = rsa;

            // ekey and subjectAltName are always null here, so only the basic-constraints
            // extension is added.
            if (constraints != null)
            {
                builder.Extensions.Add(constraints);
            }
            if (ekey != null)
            {
                builder.Extensions.Add(ekey);
            }
            if (subjectAltName != null)
            {
                builder.Extensions.Add(subjectAltName);
            }

            builder.Hash = hashName;
            byte[] rawcert = builder.Sign(rsa2);

            Mono.Security.X509.PKCS12 p12 = new Mono.Security.X509.PKCS12();
            p12.Password = p12pwd;

            ArrayList list = new ArrayList();
            list.Add(new byte[4] { 0x01, 0x00, 0x00, 0x00 });

            Hashtable keyAttributes = new Hashtable();
            // The certificate bag and the key bag share this localKeyId attribute, which pairs the
            // certificate with its private key inside the PKCS#12.
            keyAttributes.Add(Mono.Security.X509.PKCS9.localKeyId, list);

            p12.AddCertificate(new Mono.Security.X509.X509Certificate(rawcert), keyAttributes);
            // The private key is stored in a shrouded (encrypted) bag under p12pwd, so
            // GetRSAPrivateKey can later use the loaded certificate.
            p12.AddPkcs8ShroudedKeyBag(rsa, keyAttributes);

            return p12.GetBytes();
        }

        /// <summary>
        /// Verifies an RS512 JWT against the public key of the embedded AppKeyCert.cer resource and
        /// returns its claims. A decode or signature failure, a serialNum other than keyCode, or a
        /// missing license claim each raise ASException with InvalidLicense.
        /// </summary>
        public static Dictionary<string, string> DecodeToken(string keyCode, string Token)
        {
            Dictionary<string, string> result = null;
            byte[] certBytes;

            using (var certStream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("QuataVik.Core.AppKeyCert.cer"))
            {
                int size = (int)certStream.Length;
                certBytes = new byte[size];
                certStream.Read(certBytes, 0, size);
            }

            // Only the public key of the embedded certificate is used, so verification needs no
            // private key.
            var RSAPublicKey = System.Security.Cryptography.X509Certificates.RSACertificateExtensions.GetRSAPublicKey(new System.Security.Cryptography.X509Certificates.X509Certificate2(certBytes));

            try
            {
                // JWT.Decode checks the signature and returns the JSON payload, which must be a
                // flat string-to-string object to deserialize.
                result = Newtonsoft.Json.JsonConvert.DeserializeObject<Dictionary<string, string>>(Jose.JWT.Decode(Token, RSAPublicKey, Jose.JwsAlgorithm.RS512));
            }
            catch (Exception)
            {
                throw new ASException(Resources.InvalidLicense);
            }

            // Ties the license to this key, so a token issued for another serial is rejected.
            if (result["serialNum"] != keyCode)
                throw new ASException(Resources.InvalidLicense);

            if (!result.ContainsKey("license"))
                throw new ASException(Resources.InvalidLicense);

            return result;
        }

        /// <summary>
        /// Builds an RS512-signed JWT describing this installation. A null or empty keyCode uses
        /// the embedded demo certificate; otherwise the certificate stored for keyCode must exist,
        /// or ASException is thrown.
        /// </summary>
        public string CreateApplicationTokenRequest(string keyCode, string database, string user)
        {
            System.Security.Cryptography.X509Certificates.X509Certificate2 cert = null;

            if (string.IsNullOrEmpty(keyCode))
            {
                cert = LoadDemoCertificate();
            }
            else
            {
                bool existsRow;
                cert = Certificate(keyCode, out existsRow);

                // A missing row and a row with a NULL or empty fCERT are both reported with the
                // same CertificateDoseNotExist message.
                if (!existsRow || cert == null)
                    throw new ASException(string.Format(Resources.CertificateDoseNotExist, keyCode));
            }

            var RSAPrivateKey = System.Security.Cryptography.X509Certificates.RSACertificateExtensions.GetRSAPrivateKey(cert);

            // SalesManagement systems always report Armenian localization, whatever the configured
            // setting.
            var localization = SettingsHelper.SystemType == SystemTypes.SalesManagement ? Localizations.Armenia : SettingsHelper.Localization;
            var FP = Cloud.Client.RESTClient.GetFingerPrint();
            // The server identity is the id that GetDatabaseId returns for msdb on this
            // connection.
            var serverId = CommonServicesBase.GetDatabaseId(Connection, "msdb").ToString();


            // Enums are sent as their short numeric values, and a null keyCode or user becomes an
            // empty string; the certificate's serial number lets the receiver match the signing
            // key.
            var Token = Jose.JWT.Encode(new Dictionary<string, string>()
            {
                { "Application", ((short)SettingsHelper.SystemType).ToString() },
                { "Localization", ((short)localization).ToString() },
                { "Key", keyCode ?? "" },
                { "Server", serverId },
                { "Certificate", cert.SerialNumber },
                { "Database", database },
                { "Fingerprint", FP },
                { "User", user ?? "" },
                { "Version", SettingsHelper.AppVesion },
                { "Timestamp", DateTime.UtcNow.ToString("s")},
            }, RSAPrivateKey, Jose.JwsAlgorithm.RS512);
            return Token;
        }

        private static System.Security.Cryptography.X509Certificates.X509Certificate2 LoadDemoCertificate()
        {
            byte[] certBytes;

            using (var certStream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("QuataVik.Core.demoVersion.pfx"))
            {
                int size = (int)certStream.Length;
                certBytes = new byte[size];
                certStream.Read(certBytes, 0, size);
            }

            return new System.Security.Cryptography.X509Certificates.X509Certificate2(certBytes, "<demo-certificate-password>");
        }

        /// <summary>
        /// True while the token's exp claim is still in the future, with no clock offset.
        /// </summary>
        public static bool CheckTokenExpiration(string token)
        {
            return CheckExpiration(GetTokenExpiration(token), new TimeSpan(0, 0, 0));
        }

        /// <summary>
        /// Reads the exp claim without verifying the signature; the claim must be present and parse
        /// as an Int32 count of seconds.
        /// </summary>
        public static int GetTokenExpiration(string token)
        {
            var result = Jose.JWT.Payload<Dictionary<string, string>>(token);
            return Convert.ToInt32(result["exp"]);
        }

        /// <summary>
        /// Compares exp, in Unix seconds, with the current UTC time shifted by offset, so a
        /// positive offset makes tokens count as expired sooner. Example: exp 1000 with a current
        /// time of 990 seconds and an offset of 20 seconds gives 1010, so the method returns false.
        /// </summary>
        public static bool CheckExpiration(int exp, TimeSpan offset)
        {
            DateTime refDate = new DateTime(1970, 1, 1);
            TimeSpan serverTime;

            DateTime currentDate = DateTime.UtcNow;
            currentDate = currentDate.Add(offset);

            serverTime = new TimeSpan(currentDate.Ticks - refDate.Ticks);
            // The elapsed ticks since refDate are converted to seconds, and the cast drops the
            // fraction.
            int serverTimeSeconds = (int)serverTime.TotalSeconds;


            return exp > serverTimeSeconds;
        }
    }

    /// <summary>
    /// Node of a navigation tree that holds a command id, captions, an image, display flags and an
    /// ordered child list filled through AddChild.
    /// </summary>
    public class AsNavigationTreeNode
    {
        public short Command { get; set; }
        public string Header { get; set; }
        public string Image { get; set; }
        public bool IsExpanded { get; set; } 
        public bool IsViewChangeable { get; set; }
        public bool IsOperChangeable { get; set; }
        public string FullHeader { get; set; }
        public AWPCommandType CommandType { get; set; }
        public string CommandTag { get; set; }
        public bool IsInFirstColumnInHomePage { get; set; }
        
        private List<AsNavigationTreeNode> Children;
        public AsNavigationTreeNode(short Command, string Header, string Image = "", bool IsViewChangeable = true, bool IsOperChangeable = true, bool IsExpanded = true, string FullHeader = "", AWPCommandType CommandType = AWPCommandType.SystemCall, string CommandTag = "", bool IsInFirstColumnInHomePage = false)
        {
            Children = new List<AsNavigationTreeNode>();
            this.Command = Command;
            this.Header = Header;
            this.Image = Image;
            this.IsExpanded = IsExpanded;
            this.IsViewChangeable = IsViewChangeable;
            this.IsOperChangeable = IsOperChangeable;
            // FullHeader falls back to Header when it is empty or whitespace.
            if (string.IsNullOrWhiteSpace(FullHeader))
                this.FullHeader = this.Header;
            else
                this.FullHeader = FullHeader;
            this.CommandType = CommandType;
            this.CommandTag = CommandTag;
            this.IsInFirstColumnInHomePage = IsInFirstColumnInHomePage;
        }
        /// <summary>
        /// Returns the added node, so callers can go on adding grandchildren to it.
        /// </summary>
        public AsNavigationTreeNode AddChild(AsNavigationTreeNode Node)
        {
            Children.Add(Node);
            return Node;
        }

        /// <summary>
        /// Exposes the node's own list rather than a copy, so changes made through it affect the
        /// node.
        /// </summary>
        public List<AsNavigationTreeNode> ChildrenList => Children;
    }
}
