// Part of the test-only WindowsBase stand-in: Point, SplashScreen (closing only), the XAML type helper base, and the
// collection view interface with its sort descriptions.
using System.Collections;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Globalization;
using System.Reflection;

namespace System.Windows
{
    public struct Point
    {
        public Point(double x, double y) { X = x; Y = y; }
        public double X { get; set; }
        public double Y { get; set; }
    }

    public sealed class SplashScreen
    {
        /// <summary>
        /// Empty here; WPF's Close fades the splash window out over the given duration and then
        /// closes it.
        /// </summary>
        public void Close(TimeSpan fadeoutDuration) { }
    }
}

namespace System.Windows.Markup
{
    public abstract class InternalTypeHelper
    {
        protected internal abstract object CreateInstance(Type type, CultureInfo culture);
        protected internal abstract object GetPropertyValue(PropertyInfo propertyInfo, object target, CultureInfo culture);
        protected internal abstract void SetPropertyValue(PropertyInfo propertyInfo, object target, object value, CultureInfo culture);
        protected internal abstract Delegate CreateDelegate(Type delegateType, object target, string handler);
        protected internal abstract void AddEventHandler(EventInfo eventInfo, object target, Delegate handler);
    }
}

namespace System.ComponentModel
{
    /// <summary>
    /// WPF's interface also has Filter, SortDescriptions and more; only Refresh is declared here.
    /// </summary>
    public interface ICollectionView : IEnumerable, INotifyCollectionChanged
    {
        void Refresh();
    }

    public struct SortDescription
    {
        public SortDescription(string propertyName, ListSortDirection direction) { PropertyName = propertyName; Direction = direction; }
        public string PropertyName { get; }
        public ListSortDirection Direction { get; }
    }

    public class SortDescriptionCollection : Collection<SortDescription> { }
}
