/*
 * Holds the byte codes for document states and turns a code into its localized name.
 */
namespace QuataVik.Core
{
    public static class DocumentStates
    {
        public const byte DraftState = 1;
        public const byte ProcessedState = 2;
        public const byte DeletedState = 99;

        /// <summary>
        /// Decode has no case for this value, so it decodes to "Unknown".
        /// </summary>
        public static byte DraftOrProcessedState
        {
            get { return 0; }
        }

        /// <summary>
        /// Codes other than the three constants give the unlocalized text "Unknown".
        /// </summary>
        public static string Decode(byte DocState)
        {
            switch (DocState)
            {
                case DraftState:
                    return Resources.Draft;
                case ProcessedState:
                    return Resources.Processed;
                case DeletedState:
                    return Resources.DeletedState;
                default:
                    return "Unknown";
            }
        }
    }
}
