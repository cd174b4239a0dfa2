using System.Runtime.InteropServices;

namespace QuataVik.TaxService
{
    /// <summary>
    /// Values of TaxServiceClient.Language, as DeterminateLanguage sets them: 1 Armenian, 2 English.
    /// </summary>
    [ComVisible(false)]
    public static class TaxServiceLanguage
    {
        public const short hy = 1;
        public const short en = 2;
    }
}
