/*
 * Carries a failed call's HTTP status plus the service's error code and severity, built either
 * from plain text or from a parsed ErrorResponse.
 */
using System;
using System.Net;

namespace QuataVik.b2b.V2
{
    public class B2BException : Exception
    {
        public int StatusCode { get; private set; }
        public int UserCode { get; private set; }
        public int Severity { get; private set; }

        /// <summary>
        /// Used for transport and parsing failures, so UserCode and Severity stay 0.
        /// </summary>
        public B2BException(string message, HttpStatusCode statusCode, Exception innerException)
             : base(message, innerException)
        {
            this.StatusCode = (int)statusCode;
            this.UserCode = 0;
            this.Severity = 0;
        }

        /// <summary>
        /// The message is UserMessage when present, otherwise InternalMessage. When both exist,
        /// InternalMessage is kept as the message of the inner exception.
        /// </summary>
        public B2BException(ErrorResponse error, HttpStatusCode statusCode)
            : base(string.IsNullOrEmpty(error.UserMessage) ? error.InternalMessage : error.UserMessage, !string.IsNullOrEmpty(error.UserMessage) ? new Exception(error.InternalMessage) : null)
        {
            this.StatusCode = (int)statusCode;
            this.UserCode = error.UserCode;
            this.Severity = error.Severity;
        }
    }
}
