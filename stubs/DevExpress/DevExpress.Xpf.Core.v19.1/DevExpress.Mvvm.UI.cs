// Stand-in for the DevExpress.Mvvm.UI namespace (DevExpress.Xpf.Core.v19.1): the toast notification service.
// No desktop shows toasts here: a notification is recorded as shown and ends as timed out, never clicked.
using System.Collections.Generic;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Markup;
using DevExpress.Mvvm;

[assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/mvvm", "DevExpress.Mvvm.UI")]

namespace DevExpress.Mvvm.UI
{
    public enum NotificationTemplate { LongText, ShortHeaderAndLongText, ShortHeaderAndTwoTextFields, ShortHeaderAndLongTextWithImage }
    public enum PredefinedNotificationDuration { Default, Long }
    public enum NotificationPosition { BottomRight, TopRight }

    public class NotificationService : FrameworkElement
    {
        readonly List<object> shown = new List<object>();
        public NotificationTemplate PredefinedNotificationTemplate { get; set; }
        public PredefinedNotificationDuration PredefinedNotificationDuration { get; set; }
        public NotificationPosition CustomNotificationPosition { get; set; }
        public DataTemplate CustomNotificationTemplate { get; set; }
        public bool UseWin8NotificationsIfAvailable { get; set; }
        /// <summary>The view models of the notifications shown so far.</summary>
        public IList<object> ShownNotifications { get { return shown; } }

        public INotification CreateCustomNotification(object viewModel) { return new Notification(this, viewModel); }

        sealed class Notification : INotification
        {
            readonly NotificationService owner; readonly object model;
            public Notification(NotificationService owner, object model) { this.owner = owner; this.model = model; }
            public Task<NotificationResult> ShowAsync()
            {
                owner.shown.Add(model);
                return Task.FromResult(NotificationResult.TimedOut);
            }
            public void Hide() { }
        }
    }
}
