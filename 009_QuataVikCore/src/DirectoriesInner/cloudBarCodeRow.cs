/*
 * Plain data row for a barcode lookup: the barcode, the mt-prefixed code, captions and
 * description, the quantity unit and its caption, a CPA code and a VAT flag. The constructor sets
 * every string to empty and the flag to false, so a new instance has no null strings.
 */
using Newtonsoft.Json;

namespace QuataVik.Core.DirectoriesInner
{
    public class cloudBarCodeRow
    {
        public string barCode { get; set; }
        public string mtCode { get; set; }
        public string mtCaption { get; set; }
        public string mtFullCaption { get; set; }
        public string mtDescription { get; set; }
        public string qntUnit { get; set; }
        public string qntUnitCaption { get; set; }
        public string CPACode { get; set; }
        public bool vatOption { get; set; }

        public cloudBarCodeRow()
        {
            barCode = string.Empty;
            mtCode = string.Empty;
            mtCaption = string.Empty;
            mtFullCaption = string.Empty;
            mtDescription = string.Empty;
            qntUnit = string.Empty;
            qntUnitCaption = string.Empty;
            CPACode = string.Empty;
            vatOption = false;
        }
    }
}
