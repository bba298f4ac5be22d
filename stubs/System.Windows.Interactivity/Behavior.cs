// Stand-in for the Blend SDK's System.Windows.Interactivity (Behavior and Behavior(Of T)): a piece of behaviour that
// is attached to one element, which it sees as AssociatedObject, with OnAttached and OnDetaching for its own set-up.
using System.Windows.Media.Animation;

namespace System.Windows.Interactivity
{
    public abstract class Behavior : Animatable
    {
        internal DependencyObject Associated;

        public void Attach(DependencyObject dependencyObject)
        {
            if (ReferenceEquals(dependencyObject, Associated)) return;
            if (Associated != null) throw new InvalidOperationException("The behavior is already attached to another object.");
            Associated = dependencyObject;
            OnAttached();
        }

        public void Detach()
        {
            if (Associated == null) return;
            OnDetaching();
            Associated = null;
        }

        protected virtual void OnAttached()
        {
        }

        protected virtual void OnDetaching()
        {
        }
    }

    public abstract class Behavior<T> : Behavior where T : DependencyObject
    {
        protected T AssociatedObject => (T)Associated;

        protected override Freezable CreateInstanceCore() => (Freezable)Activator.CreateInstance(GetType());
    }
}
