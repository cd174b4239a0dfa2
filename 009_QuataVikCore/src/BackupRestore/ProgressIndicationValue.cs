/*
 * Holds one progress report: the current step, a percent value and a UI mode flag.
 */
namespace QuataVik.Core.BackupRestore
{
    public class ProgressIndicationValue
    {
        public ProgressStep ProgressStep { get; set; }
        public short Percent { get; set; }
        public bool UIMode { get; set; }
    }
}
