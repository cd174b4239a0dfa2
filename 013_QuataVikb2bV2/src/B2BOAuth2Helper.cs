/*
 * Gets access tokens and resolves the website address that belongs to a service address. GetToken
 * trims the base address, builds a TokenRequest, posts it without credentials through
 * B2BClient.CreateRequest, and reads the reply with B2BClient's static response helpers. A
 * TokenRequest built from client and key pulls in a machine fingerprint. The fingerprint is a hash
 * of CPU, BIOS and baseboard values read through WMI and is cached for the process in a static
 * field. Address resolution matches the given address by prefix against fixed tables and throws
 * ArgumentException for anything unknown.
 */
using System;
using System.Management;
using System.Net;
using System.Security.Cryptography;
using System.Text;

namespace QuataVik.b2b.V2
{
    public static class B2BOAuth2Helper
    {
        /// <summary>
        /// Computed once per process by GetFingerPrint. The hex hash is never empty, so after the
        /// first call this value is reused.
        /// </summary>
        private static String fingerPrint = null;

        /// <summary>
        /// A single trailing "/" is removed because the token path is appended with a leading "/".
        /// An empty address makes Substring throw ArgumentOutOfRangeException, since Length - 1 is
        /// -1.
        /// </summary>
        public static TokenResponse GetToken(string client, string key, string baseAddress)
        {
            if (baseAddress.Substring(baseAddress.Length - 1, 1) == "/")
            {
                baseAddress = baseAddress.Substring(0, baseAddress.Length - 1);
            }

            var clientRequest = new TokenRequest(client, key)
            {
                BaseAddress = baseAddress
            };

            return GetToken(clientRequest);
        }

        /// <summary>
        /// Asks for a user-level token. The user name, password and optional actor id travel in the
        /// same JSON body as the client and key.
        /// </summary>
        public static TokenResponse GetToken(string client, string key, string username, string password, string baseAddress, int actorId = 0)
        {
            if (baseAddress.Substring(baseAddress.Length - 1, 1) == "/")
            {
                baseAddress = baseAddress.Substring(0, baseAddress.Length - 1);
            }

            var clientRequest = new TokenRequest(client, key)
            {
                UserName = username,
                Password = password,
                ActorId = actorId,
                BaseAddress = baseAddress
            };

            return GetToken(clientRequest);
        }

        /// <summary>
        /// Posts with an empty token, so no credential header is sent. Error handling matches
        /// B2BClient.Send&lt;T&gt;: failures with no response are rethrown, and other statuses
        /// throw B2BException.
        /// </summary>
        static TokenResponse GetToken(TokenRequest tokenRequest) {
            var uriBuilder = new StringBuilder();
            uriBuilder.Append(tokenRequest.BaseAddress).Append("/api/v1/Account/GetToken");

            // The TokenRequest itself is serialized as the body, including its base address and
            // fingerprint.
            var request = B2BClient.CreateRequest("POST", uriBuilder.ToString(), "", tokenRequest);

            HttpWebResponse response = null;
            try
            {
                response = (HttpWebResponse)request.GetResponse();
            }
            catch (WebException ex)
            {
                if (ex.Response == null)
                    throw;
                B2BClient.HandleError((HttpWebResponse)ex.Response);
            }
            using (response)
            {
                return B2BClient.HandleWebResponse<TokenResponse>(response);
            }
        }

        /// <summary>
        /// Appends the authorize path to the website address, which ends with "/".
        /// </summary>
        public static Uri GetDropBoxRedirectUri(string baseAddress)
        {
            return new Uri(GetWebSiteAddress(baseAddress) + "DropBoxAuthorize");
        }

        /// <summary>
        /// First normalizes the service address with GetBaseAddress and then maps the result to a
        /// website. A normalized address with no website entry throws ArgumentException, even
        /// though GetBaseAddress accepted it.
        /// </summary>
        public static string GetWebSiteAddress(string wcfBaseAddress)
        {
            var providerBaseAddress = GetBaseAddress(wcfBaseAddress);
            if (providerBaseAddress == B2BClient.DefaultBaseAddress())
            {
                return "https://portal.vendor.example/";
            }
            else if (providerBaseAddress == "https://devserver.example:2443/")
            {
                return "https://devserver.example:222/";
            }
            else if (providerBaseAddress == "https://devserver.example:4443/")
            {
                return "https://devserver.example/";
            }
            else if (providerBaseAddress == "https://devserver.example:7443/")
            {
                return "https://devserver.example:444/";
            }
            else throw new ArgumentException(string.Format("{0} invalid address", providerBaseAddress), "baseAddress");
        }

        /// <summary>
        /// Matches by prefix, so any path after a known host and port is ignored. Several service
        /// ports can map to the same base address, and an unknown prefix throws ArgumentException.
        /// </summary>
        public static string GetBaseAddress(string wcfBaseAddress)
        {
            if (wcfBaseAddress.StartsWith("https://services.vendor.example:4443/") || wcfBaseAddress.StartsWith("https://services.vendor.example:4446/"))
            {
                return B2BClient.DefaultBaseAddress();
            }
            else if (wcfBaseAddress.StartsWith("https://devserver.example:2443/"))
            {
                return "https://devserver.example:7443/";
            }
            else if (wcfBaseAddress.StartsWith("https://devserver.example:5443/"))
            {
                return "https://devserver.example:4443/";
            }
            else if (wcfBaseAddress.StartsWith("https://devserver.example:9443/"))
            {
                return "https://devserver.example:7443/";
            }
            else if (wcfBaseAddress.StartsWith("https://localhost:44308/"))
            {
                return "https://localhost:44363/";
            }
            else throw new ArgumentException(string.Format("{0} invalid address", wcfBaseAddress), "wcfBaseAddress");
        }

        /// <summary>
        /// The first call queries WMI three times and hashes the labeled, newline-separated values.
        /// Later calls return the cached string.
        /// </summary>
        public static string GetFingerPrint()
        {
            if (String.IsNullOrWhiteSpace(B2BOAuth2Helper.fingerPrint))
            {
                B2BOAuth2Helper.fingerPrint = GetHash("CPU >> " + CPUId() + "\nBIOS >> " + BIOSId() + "\nBASE >> " + BaseId());
            }
            return B2BOAuth2Helper.fingerPrint;
        }

        /// <summary>
        /// ASCIIEncoding turns any non-ASCII character into '?' before MD5 produces a 16-byte hash.
        /// </summary>
        private static string GetHash(string s)
        {
            MD5 sec = new MD5CryptoServiceProvider();
            ASCIIEncoding enc = new ASCIIEncoding();
            byte[] bt = enc.GetBytes(s);
            return GetHexString(sec.ComputeHash(bt));
        }

        /// <summary>
        /// Writes upper-case hex with the high nibble first and puts a dash after every second byte
        /// except the last. For example, bytes 0x1A, 0x2B, 0x3C give "1A2B-3C", and a 16-byte hash
        /// gives eight groups of four.
        /// </summary>
        private static string GetHexString(byte[] bt)
        {
            string s = string.Empty;
            for (int i = 0; i < bt.Length; i++)
            {
                byte b = bt[i];
                int n, n1, n2;
                n = (int)b;
                n1 = n & 15;
                n2 = (n >> 4) & 15;
                if (n2 > 9)
                    s += ((char)(n2 - 10 + (int)'A')).ToString();
                else
                    s += n2.ToString();
                if (n1 > 9)
                    s += ((char)(n1 - 10 + (int)'A')).ToString();
                else
                    s += n1.ToString();
                if ((i + 1) != bt.Length && (i + 1) % 2 == 0) s += "-";
            }
            return s;
        }

        /// <summary>
        /// Returns the property from the first instance whose wmiMustBeTrue property reads "true"
        /// in any letter case. It returns "" if the query fails or no instance qualifies.
        /// </summary>
        private static string Identifier(string wmiClass, string wmiProperty, string wmiMustBeTrue)
        {
            string result = "";
            System.Management.ManagementClass mc = new System.Management.ManagementClass(wmiClass);
            System.Management.ManagementObjectCollection moc = null;
            try
            {
                moc = mc.GetInstances();
            }
            catch
            {
                return result;
            }
            foreach (System.Management.ManagementObject mo in moc)
            {
                if (mo[wmiMustBeTrue].ToString().ToLower() == "true")
                    if (result == "")
                        try
                        {
                            result = mo[wmiProperty].ToString();
                            break;
                        }
                        catch
                        {
                        }
            }
            return result;
        }

        /// <summary>
        /// Returns the property of the first instance that can be read. An unreadable or null value
        /// throws inside the try and moves on to the next instance, and "" means nothing was found
        /// or the query failed.
        /// </summary>
        private static string Identifier(string wmiClass, string wmiProperty)
        {
            string result = "";
            ManagementClass mc = new ManagementClass(wmiClass);
            ManagementObjectCollection moc = null;
            try
            {
                moc = mc.GetInstances();
            }
            catch
            {
                return result;
            }

            foreach (ManagementObject mo in moc)
            {
                if (result == "")
                    try
                    {
                        result = mo[wmiProperty].ToString();
                        break;
                    }
                    catch
                    {
                    }
            }
            return result;
        }

        /// <summary>
        /// Falls back from UniqueId to ProcessorId. If both are empty, it uses Name (or
        /// Manufacturer when Name is empty) with MaxClockSpeed appended, giving for example the
        /// name followed directly by the speed digits.
        /// </summary>
        private static string CPUId()
        {
            string ret = Identifier("Win32_Processor", "UniqueId");
            if (ret == "")
            {
                ret = Identifier("Win32_Processor", "ProcessorId");
                if (ret == "")
                {
                    ret = Identifier("Win32_Processor", "Name");
                    if (ret == "")
                    {
                        ret = Identifier("Win32_Processor", "Manufacturer");
                    }
                    ret += Identifier("Win32_Processor", "MaxClockSpeed");
                }
            }
            return ret;
        }

        /// <summary>
        /// Joins six BIOS values with no separator, and any missing value adds "".
        /// </summary>
        private static string BIOSId()
        {
            return
            Identifier("Win32_BIOS", "Manufacturer")
            + Identifier("Win32_BIOS", "SMBIOSBIOSVersion")
            + Identifier("Win32_BIOS", "IdentificationCode")
            + Identifier("Win32_BIOS", "SerialNumber")
            + Identifier("Win32_BIOS", "ReleaseDate")
            + Identifier("Win32_BIOS", "Version");
        }

        /// <summary>
        /// Joins four baseboard values with no separator, and any missing value adds "".
        /// </summary>
        private static string BaseId()
        {
            return
            Identifier("Win32_BaseBoard", "Model")
            + Identifier("Win32_BaseBoard", "Manufacturer")
            + Identifier("Win32_BaseBoard", "Name")
            + Identifier("Win32_BaseBoard", "SerialNumber");
        }
    }
}
