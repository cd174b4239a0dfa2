// Stand-in for DevExpress.Mvvm.Native (DevExpress.Mvvm.v19.1): the observable collection the suite uses for cell borders.
using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace DevExpress.Mvvm.Native
{
    public class ObservableCollectionCore<T> : ObservableCollection<T>
    {
        public ObservableCollectionCore() { }
        public ObservableCollectionCore(IEnumerable<T> items) : base(items) { }
    }
}
