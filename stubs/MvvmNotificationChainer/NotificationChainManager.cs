// Stand-in for the MvvmNotificationChainer library (NotificationChainManager): keeps one chain per dependent property,
// listens to the observed objects, and when a property a chain follows changes, calls the default calls for its dependent property.
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;

namespace Com.PhilChuang.Utils.MvvmNotificationChainer
{
    public delegate void NotificationChainCallback(object sender, string notifyingProperty, string dependentProperty);

    public class NotificationChainManager
    {
        private readonly Dictionary<string, NotificationChain> _chains = new Dictionary<string, NotificationChain>();
        private readonly List<NotificationChainCallback> _defaultCalls = new List<NotificationChainCallback>();

        public NotificationChain CreateOrGet(string dependentPropertyName)
        {
            lock (_chains)
            {
                if (!_chains.TryGetValue(dependentPropertyName, out var chain))
                    _chains.Add(dependentPropertyName, chain = new NotificationChain(this, dependentPropertyName));
                return chain;
            }
        }

        public void Clear(string dependentPropertyName)
        {
            NotificationChain chain;
            lock (_chains)
            {
                if (!_chains.TryGetValue(dependentPropertyName, out chain)) return;
                _chains.Remove(dependentPropertyName);
            }
            chain.Detach();
        }

        public void AddDefaultCall(NotificationChainCallback onNotifyingPropertyChanged)
        {
            lock (_defaultCalls) _defaultCalls.Add(onNotifyingPropertyChanged);
        }

        public void Observe(INotifyPropertyChanged notifyingObject)
        {
            notifyingObject.PropertyChanged += OnObservedPropertyChanged;
        }

        private void OnObservedPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            NotificationChain[] chains;
            lock (_chains) chains = _chains.Values.ToArray();
            foreach (var chain in chains)
                if (chain.DependentPropertyName != e.PropertyName && chain.Follows(e.PropertyName))
                    Notify(sender, e.PropertyName, chain.DependentPropertyName);
        }

        internal void Notify(object sender, string notifyingProperty, string dependentProperty)
        {
            NotificationChainCallback[] calls;
            lock (_defaultCalls) calls = _defaultCalls.ToArray();
            foreach (var call in calls) call(sender, notifyingProperty, dependentProperty);
        }
    }
}
