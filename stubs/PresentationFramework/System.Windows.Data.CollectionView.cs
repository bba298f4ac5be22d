// Part of the test-only PresentationFramework stand-in: System.Windows.Data.CollectionView, a CollectionViewSource's view: the
// source's items its filter accepts, in source order, read afresh on each enumeration; a change of the source is passed on: an
// item added or removed as such when the filter accepts it, any other change as a reset.
// No current item, grouping or sorting.
using System.Collections;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Globalization;
using System.Linq;

namespace System.Windows.Data
{
    public class CollectionView : ICollectionView
    {
        readonly Func<object, bool> accepts;

        internal CollectionView(IEnumerable source, Func<object, bool> accepts)
        {
            SourceCollection = source;
            this.accepts = accepts;
            if (source is INotifyCollectionChanged changing) changing.CollectionChanged += (s, e) => OnSourceChanged(e);
        }

        void OnSourceChanged(NotifyCollectionChangedEventArgs e)
        {
            var items = e.Action == NotifyCollectionChangedAction.Add ? e.NewItems : e.Action == NotifyCollectionChangedAction.Remove ? e.OldItems : null;
            if (items == null) { Refresh(); return; }
            foreach (var item in items.Cast<object>().Where(accepts).ToList())
                CollectionChanged?.Invoke(this, new NotifyCollectionChangedEventArgs(e.Action, item));
        }

        public IEnumerable SourceCollection { get; }
        public event NotifyCollectionChangedEventHandler CollectionChanged;
        public IEnumerator GetEnumerator() => SourceCollection.Cast<object>().ToList().Where(accepts).GetEnumerator();
        public void Refresh() => CollectionChanged?.Invoke(this, new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset));
        public bool IsEmpty => !GetEnumerator().MoveNext();
        public bool Contains(object item) => this.Cast<object>().Contains(item);

        // The rest of WPF's interface, which the program's logic does not use.
        public bool CanFilter => false;
        public bool CanGroup => false;
        public bool CanSort => false;
        public CultureInfo Culture { get; set; }
        public object CurrentItem => null;
        public int CurrentPosition => -1;
        public IDisposable DeferRefresh() => throw new NotSupportedException();
        public Predicate<object> Filter { get; set; }
        public ObservableCollection<GroupDescription> GroupDescriptions => null;
        public ReadOnlyObservableCollection<object> Groups => null;
        public bool IsCurrentAfterLast => false;
        public bool IsCurrentBeforeFirst => true;
        public SortDescriptionCollection SortDescriptions => null;
        public bool MoveCurrentTo(object item) => false;
        public bool MoveCurrentToFirst() => false;
        public bool MoveCurrentToLast() => false;
        public bool MoveCurrentToNext() => false;
        public bool MoveCurrentToPosition(int position) => false;
        public bool MoveCurrentToPrevious() => false;
        public event EventHandler CurrentChanged { add { } remove { } }
        public event CurrentChangingEventHandler CurrentChanging { add { } remove { } }
    }
}
