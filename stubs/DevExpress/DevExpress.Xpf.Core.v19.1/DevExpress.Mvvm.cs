// Stand-in for the DevExpress.Mvvm namespace (DevExpress.Mvvm.v19.1): the view-model base with change
// notification, and the notification interface with its results.
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;

namespace DevExpress.Mvvm
{
    public abstract class BindableBase : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;
        protected void RaisePropertyChanged([CallerMemberName] string propertyName = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
    }

    public abstract class ViewModelBase : BindableBase { }

    public enum NotificationResult { Activated, Dropped, TimedOut, UserCanceled }

    public interface INotification
    {
        Task<NotificationResult> ShowAsync();
        void Hide();
    }
}
