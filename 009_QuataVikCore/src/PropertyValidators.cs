/*
 * Static checks that report a failed rule on a DevExpress ErrorInfo, using the caption to fill the
 * resource message. Each method only writes a Critical type and text when the value fails and
 * never clears info, so an earlier error on the same info stays when a later check passes.
 */
using DevExpress.XtraEditors.DXErrorProvider;

namespace QuataVik.Core
{
    internal struct PropertyValidatorCache
    {
        internal ErrorType ErrorType { get; set; }

        internal string Message { get; set; }

        internal bool ForceValidation { get; set; }
    }

    public static class PropertyValidators
    {
        public static void EmptyStringValidate(string value, ErrorInfo info, string caption)
        {
            if (string.IsNullOrWhiteSpace(value))
            {
                info.ErrorType = ErrorType.Critical;
                info.ErrorText = string.Format(Resources.FieldIsEmpty, caption);
            }
        }

        /// <summary>
        /// Zero is reported as an empty field and returns before the sign check. For example, 0
        /// gives FieldIsEmpty, -5 gives ValueIsNegativeWithName and 3 leaves info unchanged.
        /// </summary>
        public static void PositiveValidate(decimal value, ErrorInfo info, string caption)
        {
            if (value == 0)
            {
                info.ErrorType = ErrorType.Critical;
                info.ErrorText = string.Format(Resources.FieldIsEmpty, caption);
                return;
            }

            if (value < 0)
            {
                info.ErrorType = ErrorType.Critical;
                info.ErrorText = string.Format(Resources.ValueIsNegativeWithName, caption);
            }
        }

        public static void NonNegativeValidate(decimal value, ErrorInfo info, string caption)
        {
            if (value < 0)
            {
                info.ErrorType = ErrorType.Critical;
                info.ErrorText = string.Format(Resources.ValueIsNegativeWithName, caption);
            }
        }

        /// <summary>
        /// Negative values pass here; only exactly zero fails.
        /// </summary>
        public static void NonZeroValidate(decimal value, ErrorInfo info, string caption)
        {
            if (value == 0)
            {
                info.ErrorType = ErrorType.Critical;
                info.ErrorText = string.Format(Resources.FieldIsEmpty, caption);
            }
        }
    }
}
