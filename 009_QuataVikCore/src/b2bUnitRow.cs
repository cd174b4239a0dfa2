/*
 * Grid row for a measurement unit, holding an id, a name, default and fraction flags, and its
 * barcodes in three forms. Validation runs the base row's checks first, then sets a Critical error
 * naming the MeasureUnit field when Name is blank.
 */
using System.Collections.Generic;

namespace QuataVik.Core
{
    public class b2bUnitRow : DocumentGridRow
    {
        public short Id { get; set; }
        public string Name { get; set; }
        public bool IsDefault { get; set; }
        public bool HasFraction { get; set; }
        public List<string> BarCodesList { get; set; }
        public string[] BarCodes { get; set; }
        public string BarCodesString { get; set; }
        public b2bUnitRow()
        {
            // Only the list form of the barcodes starts non-null; BarCodes and BarCodesString stay
            // null until they are assigned.
            BarCodesList = new List<string>();
        }
        protected override void OnValidate(DevExpress.XtraEditors.DXErrorProvider.ErrorInfo info)
        {
            base.OnValidate(info);
            if (string.IsNullOrWhiteSpace(Name))
            {
                info.ErrorType = DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical;
                info.ErrorText = string.Format(Resources.FieldIsEmpty, Resources.MeasureUnit);
            }
        }
    }
}
