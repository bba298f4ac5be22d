// Stand-in for the MvvmNotificationChainer library (NotificationChain): the property names one dependent property follows,
// by name or by lambda; a two-lambda form also follows properties of the object the first property holds.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq.Expressions;
using Nito.AsyncEx;

namespace Com.PhilChuang.Utils.MvvmNotificationChainer
{
    public class NotificationChain
    {
        private readonly NotificationChainManager _manager;
        private readonly HashSet<string> _names = new HashSet<string>();
        private readonly List<Link> _links = new List<Link>();

        internal NotificationChain(NotificationChainManager manager, string dependentPropertyName)
        {
            _manager = manager;
            DependentPropertyName = dependentPropertyName;
        }

        public string DependentPropertyName { get; }

        public bool IsFinished { get; private set; }

        public NotificationChain Configure(Action<NotificationChain> configAction)
        {
            if (!IsFinished) configAction(this);
            return this;
        }

        public void Finish() => IsFinished = true;

        public void Finish(bool b) => Finish();

        public NotificationChain On(string propertyName)
        {
            if (!IsFinished) lock (_names) _names.Add(propertyName);
            return this;
        }

        public NotificationChain AddToChain(string propertyName) => On(propertyName);

        public NotificationChain On<T>(Expression<Func<T>> propGetter) => On(MemberName(propGetter.Body));

        // The second function is a plain delegate (callers pass ?. lambdas, which expression trees can't hold):
        // a change of the held object counts when the function's result on it changes.
        public NotificationChain On<T>(Expression<Func<T>> propGetter, Func<T, object> subValueGetter) =>
            OnSub(propGetter, null, o => subValueGetter((T)o));

        public NotificationChain On<T1, T2>(Expression<Func<T1>> propGetter, Expression<Func<T1, T2>> subPropGetter)
        {
            var subNames = new HashSet<string>();
            new SubMemberCollector(subPropGetter.Parameters[0], subNames).Visit(subPropGetter.Body);
            return OnSub(propGetter, subNames.Count == 0 ? null : subNames, null);
        }

        public NotificationChain AddDependentTaskMonitor<T>(string propertyName, INotifyTaskCompletion<T> task) => Monitor(propertyName, task);

        public NotificationChain AddDependentTaskMonitor<T>(string propertyName, T value) => Monitor(propertyName, value);

        public NotificationChain AddDependentPropertyMonitor<T>(string propertyName, T value) => Monitor(propertyName, value);

        // Follows the property by name and, when its current value notifies (a task wrapper does when it ends), every change of that value.
        private NotificationChain Monitor(string propertyName, object value)
        {
            if (IsFinished) return this;
            On(propertyName);
            if (value is INotifyPropertyChanged source) AddLink(new Link(this, propertyName, () => source, null, null));
            return this;
        }

        private NotificationChain OnSub<T1>(Expression<Func<T1>> propGetter, HashSet<string> subNames, Func<object, object> subValueGetter)
        {
            if (IsFinished) return this;
            var name = MemberName(propGetter.Body);
            if (name != null) On(name);
            var getter = propGetter.Compile();
            AddLink(new Link(this, name, () => getter(), subNames, subValueGetter));
            return this;
        }

        private void AddLink(Link link)
        {
            lock (_links) _links.Add(link);
            link.Hook();
        }

        // True when this chain follows the property; a link on that property moves to the property's new value.
        internal bool Follows(string propertyName)
        {
            Link[] links;
            lock (_links) links = _links.ToArray();
            foreach (var link in links)
                if (link.PropertyName == propertyName) link.Hook();
            lock (_names) return _names.Contains(propertyName);
        }

        internal void Detach()
        {
            lock (_links) foreach (var link in _links) link.Unhook();
        }

        private static string MemberName(Expression body)
        {
            while (body is UnaryExpression u) body = u.Operand;
            return (body as MemberExpression)?.Member.Name;
        }

        private sealed class SubMemberCollector : ExpressionVisitor
        {
            private readonly ParameterExpression _parameter;
            private readonly HashSet<string> _names;

            public SubMemberCollector(ParameterExpression parameter, HashSet<string> names)
            {
                _parameter = parameter;
                _names = names;
            }

            protected override Expression VisitMember(MemberExpression node)
            {
                if (node.Expression == _parameter) _names.Add(node.Member.Name);
                return base.VisitMember(node);
            }
        }

        // Listens to the object a followed property holds: for the given sub-property names, for a change of
        // the value function's result, or else for any change.
        private sealed class Link
        {
            private readonly NotificationChain _chain;
            private readonly Func<object> _getter;
            private readonly HashSet<string> _subNames;
            private readonly Func<object, object> _valueOf;
            private INotifyPropertyChanged _source;
            private object _lastValue;

            public Link(NotificationChain chain, string propertyName, Func<object> getter, HashSet<string> subNames, Func<object, object> valueOf)
            {
                _chain = chain;
                PropertyName = propertyName;
                _getter = getter;
                _subNames = subNames;
                _valueOf = valueOf;
            }

            public string PropertyName { get; }

            public void Hook()
            {
                INotifyPropertyChanged source;
                try { source = _getter() as INotifyPropertyChanged; }
                catch (Exception) { source = null; }
                lock (this)
                {
                    if (ReferenceEquals(source, _source)) return;
                    if (_source != null) _source.PropertyChanged -= OnSourcePropertyChanged;
                    _source = source;
                    if (_source != null) _source.PropertyChanged += OnSourcePropertyChanged;
                    _lastValue = ValueOf(source);
                }
            }

            public void Unhook()
            {
                lock (this)
                {
                    if (_source != null) _source.PropertyChanged -= OnSourcePropertyChanged;
                    _source = null;
                }
            }

            private object ValueOf(object source)
            {
                if (_valueOf == null || source == null) return null;
                try { return _valueOf(source); }
                catch (Exception) { return null; }
            }

            private void OnSourcePropertyChanged(object sender, PropertyChangedEventArgs e)
            {
                if (_subNames != null && !_subNames.Contains(e.PropertyName)) return;
                if (_valueOf != null)
                {
                    var value = ValueOf(sender);
                    lock (this)
                    {
                        if (Equals(value, _lastValue)) return;
                        _lastValue = value;
                    }
                }
                _chain._manager.Notify(sender, e.PropertyName, _chain.DependentPropertyName);
            }
        }
    }
}
