// Stand-in for Kjs.AppLife.Update.Controller.UpdateController (Kjs.AppLife.Update.Controller): checks for,
// downloads and applies application updates. The vendor's update servers cannot be had, so an update location
// is read as a folder (a local path or a file:// address) holding one package per version, named by the
// version ("7.0.16.0.zip"), with an optional summary beside it ("7.0.16.0.txt"). Any other location ends the
// check with an error. Applying an update unpacks the downloaded package into the "AppPath" folder it is given.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Threading;

namespace Kjs.AppLife.Update.Controller
{
    public enum UpdateElevationType { None, Auto, ElevationService }

    [Flags]
    public enum ApplyUpdateOptions { None = 0, AutoClose = 1, NoUpdateWindow = 2, AutoRestart = 4 }

    /// <summary>One update found at the update location.</summary>
    public class UpdateInformation
    {
        public UpdateInformation(Version version, string packagePath, long fileSize, DateTime postedDate, string summary)
        { Version = version; PackagePath = packagePath; FileSize = fileSize; PostedDate = postedDate; SimpleSummary = summary; }
        public Version Version { get; private set; }
        public string PackagePath { get; private set; }
        public long FileSize { get; private set; }
        public DateTime PostedDate { get; private set; }
        public string SimpleSummary { get; private set; }
    }

    public class CheckForUpdateCompletedEventArgs : AsyncCompletedEventArgs
    {
        readonly bool result;
        public CheckForUpdateCompletedEventArgs(bool result, Exception error, bool cancelled) : base(error, cancelled, null) { this.result = result; }
        /// <summary>True when an update newer than Version was found.</summary>
        public bool Result { get { RaiseExceptionIfNecessary(); return result; } }
    }

    public class DownloadUpdateProgressChangedEventArgs : ProgressChangedEventArgs
    {
        public DownloadUpdateProgressChangedEventArgs(int progressPercentage) : base(progressPercentage, null) { }
    }

    public delegate void CheckForUpdateCompletedEventHandler(object sender, CheckForUpdateCompletedEventArgs e);
    public delegate void DownloadUpdateProgressChangedEventHandler(object sender, DownloadUpdateProgressChangedEventArgs e);

    public class UpdateController : Component
    {
        readonly List<UpdateInformation> updates = new List<UpdateInformation>();
        readonly SynchronizationContext context = SynchronizationContext.Current ?? new SynchronizationContext();
        volatile bool cancel;
        string downloadedPackage;

        public Guid ApplicationId { get; set; }
        /// <summary>
        /// No package is checked against this token, unlike the library, which uses it to verify
        /// the signature of an update package.
        /// </summary>
        public string PublicKeyToken { get; set; }
        public string UpdateLocation { get; set; }
        public bool UseHostAssemblyVersion { get; set; } = true;
        /// <summary>
        /// ElevationType and AutoDetectProxy are not read: nothing runs elevated and no proxy is
        /// looked for.
        /// </summary>
        public UpdateElevationType ElevationType { get; set; }
        public bool AutoDetectProxy { get; set; }
        /// <summary>The installed version; updates newer than it count as available.</summary>
        public Version Version { get; set; } = new Version(0, 0, 0, 0);
        public IList<UpdateInformation> AllUpdates { get { return updates; } }
        public UpdateInformation CurrentUpdate { get; set; }
        public bool IsBusy { get; private set; }
        public bool UpdateDownloaded { get { return downloadedPackage != null; } }

        public event CheckForUpdateCompletedEventHandler CheckForUpdateCompleted;
        public event DownloadUpdateProgressChangedEventHandler DownloadUpdateProgressChanged;
        public event AsyncCompletedEventHandler DownloadUpdateCompleted;

        string Folder()
        {
            if (string.IsNullOrEmpty(UpdateLocation)) throw new InvalidOperationException("No update location is set.");
            Uri uri;
            if (Uri.TryCreate(UpdateLocation, UriKind.Absolute, out uri) && !uri.IsFile)
                throw new IOException("The update location " + UpdateLocation + " cannot be reached.");
            return uri != null ? uri.LocalPath : UpdateLocation;
        }

        /// <summary>Lists the updates at the location, oldest first, and picks the newest one newer than Version.</summary>
        public bool CheckForUpdate()
        {
            updates.Clear();
            CurrentUpdate = null;
            var dir = new DirectoryInfo(Folder());
            foreach (var f in dir.GetFiles("*.zip"))
            {
                Version v;
                if (!Version.TryParse(Path.GetFileNameWithoutExtension(f.Name), out v)) continue;
                var note = Path.ChangeExtension(f.FullName, ".txt");
                updates.Add(new UpdateInformation(v, f.FullName, f.Length, f.LastWriteTime, File.Exists(note) ? File.ReadAllText(note) : ""));
            }
            updates.Sort((a, b) => a.Version.CompareTo(b.Version));
            CurrentUpdate = updates.LastOrDefault(u => u.Version > Version);
            return CurrentUpdate != null;
        }

        public void CheckForUpdateAsync()
        {
            Start(() =>
            {
                bool found = false; Exception error = null;
                try { found = CheckForUpdate(); } catch (Exception ex) { error = ex; }
                Complete(() => CheckForUpdateCompleted?.Invoke(this, new CheckForUpdateCompletedEventArgs(found, error, cancel)));
            });
        }

        /// <summary>Copies the current update's package to a temporary folder, reporting progress.</summary>
        public void DownloadUpdateAsync()
        {
            Start(() =>
            {
                Exception error = null;
                try
                {
                    if (CurrentUpdate == null) throw new InvalidOperationException("No update is selected.");
                    string target = Path.Combine(Path.GetTempPath(), "AppLifeUpdate", ApplicationId.ToString(), Path.GetFileName(CurrentUpdate.PackagePath));
                    Directory.CreateDirectory(Path.GetDirectoryName(target));
                    using (var src = File.OpenRead(CurrentUpdate.PackagePath))
                    using (var dst = File.Create(target))
                    {
                        var buf = new byte[81920]; long done = 0; int n, last = -1;
                        while ((n = src.Read(buf, 0, buf.Length)) > 0)
                        {
                            if (cancel) break;
                            dst.Write(buf, 0, n); done += n;
                            int pct = src.Length == 0 ? 100 : (int)(done * 100 / src.Length);
                            if (pct != last) { last = pct; Post(() => DownloadUpdateProgressChanged?.Invoke(this, new DownloadUpdateProgressChangedEventArgs(pct))); }
                        }
                    }
                    if (!cancel) downloadedPackage = target;
                }
                catch (Exception ex) { error = ex; }
                Complete(() => DownloadUpdateCompleted?.Invoke(this, new AsyncCompletedEventArgs(error, cancel, null)));
            });
        }

        public void CancelAsync() { cancel = true; }

        /// <summary>Unpacks the downloaded package over the folder given as "AppPath" (or the program's folder).</summary>
        public void ApplyUpdate(ApplyUpdateOptions options, IDictionary<string, string> sharedProperties)
        {
            // The options are not read: no update window is shown, and the program is not closed
            // or restarted as the library does for AutoClose and AutoRestart; the files are
            // written by this process itself.
            if (downloadedPackage == null) throw new InvalidOperationException("No update has been downloaded.");
            string appPath;
            if (sharedProperties == null || !sharedProperties.TryGetValue("AppPath", out appPath)) appPath = AppDomain.CurrentDomain.BaseDirectory;
            using (var zip = ZipFile.OpenRead(downloadedPackage))
                foreach (var entry in zip.Entries)
                {
                    string path = Path.GetFullPath(Path.Combine(appPath, entry.FullName));
                    if (!path.StartsWith(Path.GetFullPath(appPath), StringComparison.OrdinalIgnoreCase)) continue;
                    if (entry.Name.Length == 0) { Directory.CreateDirectory(path); continue; }
                    Directory.CreateDirectory(Path.GetDirectoryName(path));
                    entry.ExtractToFile(path, true);
                }
            Version = CurrentUpdate.Version;
        }

        public void ApplyUpdate(ApplyUpdateOptions options) { ApplyUpdate(options, null); }

        void Start(Action work)
        {
            if (IsBusy) throw new InvalidOperationException("The controller is busy.");
            IsBusy = true; cancel = false;
            ThreadPool.QueueUserWorkItem(_ => { try { work(); } finally { IsBusy = false; } });
        }

        void Post(Action a) { context.Post(_ => a(), null); }
        void Complete(Action a) { IsBusy = false; Post(a); }
    }
}
