/*
 * Defines an exception that carries a service error code and value alongside its message. The
 * constructors fill both from their arguments or from a Native.Status, and default to empty
 * strings. The serialization constructor and GetObjectData round-trip both under the keys "Code"
 * and "Value".
 */
using System;
using System.Text;
using System.Runtime.InteropServices;
using System.Runtime.Serialization;
using System.Security.Permissions;

namespace QuataVik.TaxService
{
    /// <summary>
    /// Public TaxServiceException class
    /// </summary>
    [ComVisible(true)]
    [Guid("BA6EA6CC-D413-4E7E-A717-F090A2362F6F")]
    [ClassInterface(ClassInterfaceType.AutoDual)]

    // Establish public members of the TaxServiceException
    public class TaxServiceException : Exception
    {
        /// <summary>

        /// TaxServiceException Error code

        /// </summary>
        public string Code { get; set; }

        /// <summary>
        /// TaxServiceException message

        /// </summary>
        public string Value { get; set; }

        /// <summary>
        /// Public constructor for user defined class
        /// </summary>
        public TaxServiceException() : base()
        {
            // Empty strings rather than null, so Code and Value never read as null after these
            // constructors.
            Code = String.Empty;
            Value = String.Empty;
        }

        public TaxServiceException(string message) : base(message)
        {
            Code = String.Empty;
            Value = String.Empty;
        }

        public TaxServiceException(string message, string code) : base(message)
        {
            Code = code;
            Value = String.Empty;
        }

        public TaxServiceException(string message, string code, string value) : base(message)
        {
            Code = code;
            Value = value;
        }

        /// <summary>
        /// A null status throws NullReferenceException while evaluating the base argument, before
        /// Code and Value are set.
        /// </summary>
        public TaxServiceException(Native.Status status) : base(status.Message)
        {
            Code = status.Code;
            Value = status.Value;
        }

        // This constructor is needed for serialization.
        public TaxServiceException(SerializationInfo info,
            StreamingContext context)
            : base(info, context)
        {
            // Keys must match those written in GetObjectData; a missing key makes GetString throw
            // SerializationException.
            Code = info.GetString("Code");
            Value = info.GetString("Value");
        }

        [ComVisible(false)]
        [SecurityPermission(SecurityAction.Demand, SerializationFormatter = true)]
        public override void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            if (info == null)
                throw new ArgumentNullException(nameof(info));

            info.AddValue("Code", Code);
            info.AddValue("Value", Value);

            // The base call adds the standard Exception fields that the base serialization
            // constructor restores.
            base.GetObjectData(info, context);
        }
    }
}
