// Stand-in for DevExpress.Xpf.Editors.Validation (DevExpress.Xpf.Core.v19.1): what an editor does with a value
// its Validate handlers reject.
namespace DevExpress.Xpf.Editors.Validation
{
    public enum InvalidValueBehavior { WaitForValidValue, AllowLeaveEditor }
}
