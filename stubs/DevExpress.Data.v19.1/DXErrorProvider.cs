// Stand-in for DevExpress.XtraEditors.DXErrorProvider (DevExpress.Data.v19.1): the error info a
// row fills in when it validates itself, as QuataVik.Core, its business objects and its UI call it.
namespace DevExpress.XtraEditors.DXErrorProvider
{
    /// <summary>How serious an error is; Default means no error.</summary>
    public enum ErrorType
    {
        Default,
        Warning,
        Critical
    }

    /// <summary>The error of a row or of one of its properties.</summary>
    public class ErrorInfo
    {
        public string ErrorText { get; set; } = string.Empty;
        public ErrorType ErrorType { get; set; } = ErrorType.Default;
    }

    /// <summary>A data row that reports its own errors, as a whole and per property.</summary>
    public interface IDXDataErrorInfo
    {
        void GetPropertyError(string propertyName, ErrorInfo info);
        void GetError(ErrorInfo info);
    }
}
