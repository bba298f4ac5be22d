// Part of the test-only PresentationFramework stand-in: System.Windows.Data.CollectionViewSource with its Filter event, no view.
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
        public object Source { get; set; }
        public ICollectionView View => null;
        public event FilterEventHandler Filter;
    }
}
