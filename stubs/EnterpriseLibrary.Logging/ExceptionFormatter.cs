// Stand-in for Microsoft.Practices.EnterpriseLibrary.Logging.ExceptionFormatter: writes an
// exception, its inner exceptions and the additional information as plain text.
using System;
using System.Collections.Specialized;
using System.Text;

namespace Microsoft.Practices.EnterpriseLibrary.Logging
{
    public class ExceptionFormatter
    {
        private readonly NameValueCollection _additionalInfo;
        private readonly string _applicationName;

        public ExceptionFormatter(NameValueCollection additionalInfo, string applicationName)
        {
            _additionalInfo = additionalInfo ?? new NameValueCollection();
            _applicationName = applicationName;
        }

        /// <summary>
        /// The additional information first, one value a line, then each exception from the
        /// outermost in: its type, message, source and stack trace.
        /// </summary>
        public string GetMessage(Exception exception)
        {
            var text = new StringBuilder();
            if (!string.IsNullOrEmpty(_applicationName))
                text.AppendLine("Application: " + _applicationName);
            foreach (string key in _additionalInfo.Keys)
                text.AppendLine(_additionalInfo[key]);
            int level = 0;
            for (var e = exception; e != null; e = e.InnerException, level++)
            {
                text.AppendLine();
                text.AppendLine(level == 0 ? "Exception:" : "Inner Exception " + level + ":");
                text.AppendLine("Type: " + e.GetType().FullName);
                text.AppendLine("Message: " + e.Message);
                text.AppendLine("Source: " + e.Source);
                text.AppendLine("Stack Trace: " + e.StackTrace);
            }
            return text.ToString();
        }
    }
}
