// Part of the test-only PresentationFramework stand-in: System.Windows.Data.CollectionViewSource with its Filter event and a view
// over its source (sort requests are kept, not applied).
using System.Collections;
using System.ComponentModel;

namespace System.Windows.Data
{
    public class FilterEventArgs : EventArgs
    {
        public FilterEventArgs(object item) { Item = item; Accepted = true; }
        public object Item { get; }
        public bool Accepted { get; set; }
    }

    public delegate void FilterEventHandler(object sender, FilterEventArgs e);

    public class CollectionViewSource : DependencyObject
    {
        CollectionView view;
        public object Source { get; set; }
        public ICollectionView View =>
            !(Source is IEnumerable items) ? null : view?.SourceCollection == items ? view : view = new CollectionView(items, Accepts);
        public event FilterEventHandler Filter;
        public bool IsLiveSortingRequested { get; set; }
        public SortDescriptionCollection SortDescriptions { get; } = new SortDescriptionCollection();

        bool Accepts(object item)
        {
            var e = new FilterEventArgs(item);
            Filter?.Invoke(this, e);
            return e.Accepted;
        }
    }
}
