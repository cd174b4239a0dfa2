// Stand-in for Gibraltar.Agent.Log (Gibraltar.Agent): the application's session log. The reporting service
// cannot be had here, so a session and its messages and exceptions are written to a text file in the user's
// local application data folder (Gibraltar/<process>.log); nothing is sent anywhere.
using System;
using System.IO;
using System.Text;
using System.Windows.Forms;

namespace Gibraltar.Agent
{
    public enum LogMessageSeverity { Critical = 1, Error = 2, Warning = 4, Information = 8, Verbose = 16 }

    public delegate void LogInitializingEventHandler(object sender, LogInitializingEventArgs e);

    public static class Log
    {
        static readonly object sync = new object();
        static AgentConfiguration configuration;

        /// <summary>Raised once, before the session starts, so the program can set the configuration.</summary>
        public static event LogInitializingEventHandler Initializing;

        public static bool IsSessionStarted { get; private set; }
        public static bool SendSessionsOnExit { get; set; }
        public static AgentConfiguration Configuration { get { return configuration; } }

        /// <summary>The file the session writes to.</summary>
        public static string LogFile
        {
            get
            {
                string dir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Gibraltar");
                return Path.Combine(dir, Path.GetFileNameWithoutExtension(AppDomain.CurrentDomain.FriendlyName) + ".log");
            }
        }

        public static void StartSession() { StartSession("Session started"); }
        public static void StartSession(string reason)
        {
            if (IsSessionStarted) return;
            configuration = new AgentConfiguration();
            var e = new LogInitializingEventArgs(configuration);
            Initializing?.Invoke(null, e);
            if (e.Cancel) return;
            IsSessionStarted = true;
            Write("Information", "Gibraltar.Session", reason, "Environment: " + configuration.Publisher.EnvironmentName + ", promotion: " + configuration.Publisher.PromotionLevelName);
        }

        public static void EndSession() { EndSession("Session ended"); }
        public static void EndSession(string reason)
        {
            if (!IsSessionStarted) return;
            Write("Information", "Gibraltar.Session", reason, null);
            IsSessionStarted = false;
        }

        public static void Information(string category, string caption, string description, params object[] args) { Write("Information", category, caption, Format(description, args)); }
        public static void Warning(string category, string caption, string description, params object[] args) { Write("Warning", category, caption, Format(description, args)); }
        public static void Error(string category, string caption, string description, params object[] args) { Write("Error", category, caption, Format(description, args)); }
        public static void Verbose(string category, string caption, string description, params object[] args) { Write("Verbose", category, caption, Format(description, args)); }

        public static void Write(LogMessageSeverity severity, string category, string caption, string description, params object[] args) { Write(severity.ToString(), category, caption, Format(description, args)); }

        /// <summary>Records an exception with its stack trace.</summary>
        public static void RecordException(Exception exception, string category, bool canContinue)
        {
            Write(canContinue ? "Error" : "Critical", category, exception == null ? "" : exception.GetType().FullName + ": " + exception.Message, exception == null ? null : exception.ToString());
        }

        /// <summary>Records the exception; there is no report dialog here, so the answer is OK when the program can go on, else Abort.</summary>
        public static DialogResult ReportException(Exception exception, string category, bool canContinue, bool blocking)
        {
            RecordException(exception, category, canContinue);
            return canContinue ? DialogResult.OK : DialogResult.Abort;
        }

        static string Format(string description, object[] args)
        {
            if (description == null || args == null || args.Length == 0) return description;
            try { return string.Format(description, args); } catch (FormatException) { return description; }
        }

        static void Write(string severity, string category, string caption, string description)
        {
            // A message written before StartSession is dropped in this stub. The Gibraltar agent
            // instead starts the session itself the first time Log is used, and raises
            // Initializing at that point.
            if (!IsSessionStarted) return;
            var sb = new StringBuilder();
            sb.Append(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff")).Append('\t').Append(severity).Append('\t').Append(category).Append('\t').Append(caption);
            if (!string.IsNullOrEmpty(description)) sb.Append('\t').Append(description.Replace(Environment.NewLine, " | "));
            lock (sync)
            {
                try
                {
                    Directory.CreateDirectory(Path.GetDirectoryName(LogFile));
                    File.AppendAllText(LogFile, sb.ToString() + Environment.NewLine);
                }
                catch (IOException) { }
                catch (UnauthorizedAccessException) { }
            }
        }
    }
}
