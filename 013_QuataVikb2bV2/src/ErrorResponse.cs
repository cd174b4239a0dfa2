/*
 * The error body HandleError tries to read from a failed response, which B2BException then uses as
 * its source.
 */
using Newtonsoft.Json;

namespace QuataVik.b2b.V2
{
    public class ErrorResponse
    {
        public string UserMessage { get; set; }

        public string InternalMessage { get; set; }

        /// <summary>
        /// The JSON field "UserErrorCode" is read into UserCode.
        /// </summary>
        [JsonProperty("UserErrorCode")]
        public int UserCode { get; set; }

        public int Severity { get; set; }

        /// <summary>
        /// Prefers the user message and falls back to the internal one.
        /// </summary>
        public override string ToString()
        {
            if (!string.IsNullOrEmpty(this.UserMessage))
                return this.UserMessage;
            
            return this.InternalMessage;
        }
    }
}
