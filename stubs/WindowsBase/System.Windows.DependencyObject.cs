// Part of the test-only WindowsBase stand-in: dependency properties as plain per-object values with metadata defaults,
// coercion and change callbacks.
using System.Collections.Generic;
using System.Windows.Threading;

namespace System.Windows
{
    public delegate void PropertyChangedCallback(DependencyObject d, DependencyPropertyChangedEventArgs e);
    public delegate object CoerceValueCallback(DependencyObject d, object baseValue);
    public delegate void DependencyPropertyChangedEventHandler(object sender, DependencyPropertyChangedEventArgs e);

    public struct DependencyPropertyChangedEventArgs
    {
        public DependencyPropertyChangedEventArgs(DependencyProperty property, object oldValue, object newValue)
        { Property = property; OldValue = oldValue; NewValue = newValue; }
        public DependencyProperty Property { get; }
        public object OldValue { get; }
        public object NewValue { get; }
    }

    public class PropertyMetadata
    {
        public PropertyMetadata() { }
        public PropertyMetadata(object defaultValue) { DefaultValue = defaultValue; }
        public PropertyMetadata(PropertyChangedCallback propertyChangedCallback) { PropertyChangedCallback = propertyChangedCallback; }
        public PropertyMetadata(object defaultValue, PropertyChangedCallback propertyChangedCallback) : this(defaultValue)
        { PropertyChangedCallback = propertyChangedCallback; }
        public PropertyMetadata(object defaultValue, PropertyChangedCallback propertyChangedCallback, CoerceValueCallback coerceValueCallback)
            : this(defaultValue, propertyChangedCallback) { CoerceValueCallback = coerceValueCallback; }
        public object DefaultValue { get; set; }
        public PropertyChangedCallback PropertyChangedCallback { get; set; }
        public CoerceValueCallback CoerceValueCallback { get; set; }
    }

    public sealed class DependencyProperty
    {
        public static readonly object UnsetValue = new object();
        readonly Dictionary<Type, PropertyMetadata> metadata = new Dictionary<Type, PropertyMetadata>();
        readonly PropertyMetadata defaultMetadata;

        DependencyProperty(string name, Type propertyType, Type ownerType, PropertyMetadata typeMetadata)
        {
            Name = name; PropertyType = propertyType; OwnerType = ownerType;
            defaultMetadata = typeMetadata ?? new PropertyMetadata();
            if (defaultMetadata.DefaultValue == null && propertyType.IsValueType) defaultMetadata.DefaultValue = Activator.CreateInstance(propertyType);
        }
        public string Name { get; }
        public Type PropertyType { get; }
        public Type OwnerType { get; }

        public static DependencyProperty Register(string name, Type propertyType, Type ownerType) => Register(name, propertyType, ownerType, null);
        /// <summary>
        /// WPF throws on a second registration of the same name for the same owner, and on a
        /// default value of the wrong type; this stub checks neither.
        /// </summary>
        public static DependencyProperty Register(string name, Type propertyType, Type ownerType, PropertyMetadata typeMetadata) =>
            new DependencyProperty(name, propertyType, ownerType, typeMetadata);
        public static DependencyProperty RegisterAttached(string name, Type propertyType, Type ownerType) => Register(name, propertyType, ownerType, null);
        public static DependencyProperty RegisterAttached(string name, Type propertyType, Type ownerType, PropertyMetadata defaultMetadata) =>
            new DependencyProperty(name, propertyType, ownerType, defaultMetadata);

        /// <summary>
        /// The given metadata wholly replaces what a base type has, and a second call for the same
        /// type overwrites it. WPF merges it with the base metadata, so both change callbacks run,
        /// and throws on a repeat.
        /// </summary>
        public void OverrideMetadata(Type forType, PropertyMetadata typeMetadata) { metadata[forType] = typeMetadata; }

        public PropertyMetadata GetMetadata(Type forType)
        {
            for (var t = forType; t != null; t = t.BaseType)
                if (metadata.TryGetValue(t, out var m)) return m;
            return defaultMetadata;
        }
    }

    public class DependencyObject : DispatcherObject
    {
        readonly Dictionary<DependencyProperty, object> values = new Dictionary<DependencyProperty, object>();

        public object GetValue(DependencyProperty dp) =>
            values.TryGetValue(dp, out var v) ? v : dp.GetMetadata(GetType()).DefaultValue;

        /// <summary>
        /// This stub makes no thread-access or value-type check and stores UnsetValue as a value,
        /// whereas WPF clears the local value when it is given UnsetValue.
        /// </summary>
        public void SetValue(DependencyProperty dp, object value)
        {
            var meta = dp.GetMetadata(GetType());
            if (meta.CoerceValueCallback != null) value = meta.CoerceValueCallback(this, value);
            var old = GetValue(dp);
            values[dp] = value;
            if (!Equals(old, value)) meta.PropertyChangedCallback?.Invoke(this, new DependencyPropertyChangedEventArgs(dp, old, value));
        }
    }

    public abstract class Freezable : DependencyObject
    {
        protected abstract Freezable CreateInstanceCore();
    }

    [AttributeUsage(AttributeTargets.Method, AllowMultiple = true)]
    public sealed class AttachedPropertyBrowsableForTypeAttribute : Attribute
    {
        public AttachedPropertyBrowsableForTypeAttribute(Type targetType) { TargetType = targetType; }
        public Type TargetType { get; }
    }
}
