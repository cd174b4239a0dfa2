/*
 * Exception types used by the core. ASException can carry a field name, a list row number and an
 * icon, and sets RowNum and Icon to -1 when they are not supplied. CancelDataPoviderException
 * carries an icon and a details-expander flag, and DocumentPreviewException carries a document
 * ISN. SuppressErrorWindowException derives from ASException, so handlers that catch ASException
 * also catch it.
 */
using System;
using System.Runtime.Serialization;

namespace QuataVik.Core
{
    public class ASException : Exception
    {
        public ASException()
        {
            Field = null;
            RowNum = -1;
            Icon = -1;
        }

        public ASException(string message) : base(message)
        {
            Field = null;
            RowNum = -1;
            Icon = -1;
        }

        public ASException(string message, int Icon) : base(message)
        {
            Field = null;
            RowNum = -1;
            this.Icon = Icon;
        }

        public ASException(string message, string field) : base(message)
        {
            Field = field;
            RowNum = -1;
            Icon = -1;
        }

        /// <summary>
        /// The list name is stored in Field, next to the row number inside that list.
        /// </summary>
        public ASException(string message, string list, int rowNum) : base(message)
        {
            Field = list;
            RowNum = rowNum;
            Icon = -1;
        }

        /// <summary>
        /// Unlike the constructors above, this one and the serialization constructor leave Field
        /// null, RowNum 0 and Icon 0 instead of -1.
        /// </summary>
        public ASException(string message, Exception innerException): base(message, innerException)
        {
        }

        public ASException(SerializationInfo info, StreamingContext context):base(info, context)
        {
        }

        public string Field { get; set; }

        public int RowNum { get; set; }
        public int Icon { get; set; }
        public int ErrorCode { get; set; }
    }

    public class CancelDataPoviderException : Exception
    {
        public int Icon { get; set; }
        public bool IsDetailsExpanderVisible { get; set; }
        public CancelDataPoviderException()
        {
        }

        public CancelDataPoviderException(string message) : base(message)
        {
        }

        /// <summary>
        /// The details expander is visible by default unless the caller passes false; the other
        /// constructors leave it false and Icon 0.
        /// </summary>
        public CancelDataPoviderException(string message, int Icon, bool mIsDetailsExpanderVisible = true) : base(message)
        {
            this.Icon = Icon;
            IsDetailsExpanderVisible = mIsDetailsExpanderVisible;
        }

        public CancelDataPoviderException(string message, Exception innerException) : base(message, innerException)
        {
        }

        public CancelDataPoviderException(SerializationInfo info, StreamingContext context) : base(info, context)
        {
        }
    }

    public class DocumentPreviewException : Exception
    {
        public Guid ISN { get; set; }

        public DocumentPreviewException()
        {
            ISN = Guid.Empty;
        }

        public DocumentPreviewException(string message) : base(message)
        {
            ISN = Guid.Empty;
        }

        /// <summary>
        /// Keeps the ISN of the related document; the message-only constructors use Guid.Empty.
        /// </summary>
        public DocumentPreviewException(string message, Guid mISN) : base(message)
        {
            ISN = mISN;
        }

        public DocumentPreviewException(string message, Exception innerException) : base(message, innerException)
        {
        }

        public DocumentPreviewException(SerializationInfo info, StreamingContext context) : base(info, context)
        {
        }
    }

    public class EmergencyModeException: Exception
    {
        public EmergencyModeException(string message) : base(message)
        {
        }

        public EmergencyModeException(string message, Exception innerException) : base(message, innerException)
        {
        }
    }

    public class SuppressErrorWindowException : ASException
    {
        public SuppressErrorWindowException()
        {
        }

        public SuppressErrorWindowException(string message) : base(message)
        {
        }

        public SuppressErrorWindowException(string message, string field) : base(message, field)
        {
        }
    }
}
