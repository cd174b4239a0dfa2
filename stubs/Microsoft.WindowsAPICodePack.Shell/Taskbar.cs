// Stand-in for Microsoft.WindowsAPICodePack.Taskbar (Microsoft.WindowsAPICodePack.Shell): the taskbar manager.
// There is no Windows taskbar here: the application id given to the process or to a window is kept, so that
// windows with their own id group apart, and can be read back.
using System;
using System.Runtime.CompilerServices;
using System.Windows;

namespace Microsoft.WindowsAPICodePack.Taskbar
{
    public class TaskbarManager
    {
        static readonly TaskbarManager instance = new TaskbarManager();
        readonly ConditionalWeakTable<Window, string> windowIds = new ConditionalWeakTable<Window, string>();

        TaskbarManager() { }

        public static TaskbarManager Instance { get { return instance; } }
        public static bool IsPlatformSupported { get { return false; } }

        /// <summary>The application id of the process's windows.</summary>
        public string ApplicationId { get; set; }

        public void SetApplicationIdForSpecificWindow(Window window, string appId)
        {
            if (window == null) throw new ArgumentNullException("window");
            windowIds.Remove(window);
            windowIds.Add(window, appId);
        }

        /// <summary>The id given to the window, or the process's id when it has none of its own.</summary>
        public string GetApplicationIdForSpecificWindow(Window window)
        {
            string id;
            return window != null && windowIds.TryGetValue(window, out id) ? id : ApplicationId;
        }
    }
}
