// Stand-in for the EWS managed API streaming notifications (Microsoft.Exchange.WebServices.Data): subscriptions and
// the connection that, while open, raises OnNotificationEvent for items created in the subscribed folders of the
// in-memory store, and raises OnDisconnect when its lifetime (minutes) runs out. Close does not raise OnDisconnect.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

namespace Microsoft.Exchange.WebServices.Data
{
    public sealed class StreamingSubscription
    {
        internal readonly ExchangeService Service;
        internal readonly HashSet<string> FolderIds;
        internal readonly EventType[] EventTypes;
        internal StreamingSubscription(ExchangeService service, HashSet<string> folderIds, EventType[] eventTypes)
        {
            Service = service; FolderIds = folderIds; EventTypes = eventTypes;
        }
    }

    public abstract class NotificationEvent
    {
        internal NotificationEvent(EventType eventType, FolderId parentFolderId) { EventType = eventType; ParentFolderId = parentFolderId; }
        public EventType EventType { get; }
        public FolderId ParentFolderId { get; }
    }

    public sealed class ItemEvent : NotificationEvent
    {
        internal ItemEvent(EventType eventType, FolderId parentFolderId, ItemId itemId) : base(eventType, parentFolderId) { ItemId = itemId; }
        public ItemId ItemId { get; }
    }

    public sealed class NotificationEventArgs : EventArgs
    {
        internal NotificationEventArgs(StreamingSubscription subscription, IEnumerable<NotificationEvent> events) { Subscription = subscription; Events = events; }
        public StreamingSubscription Subscription { get; }
        public IEnumerable<NotificationEvent> Events { get; }
    }

    public sealed class SubscriptionErrorEventArgs : EventArgs
    {
        internal SubscriptionErrorEventArgs(StreamingSubscription subscription, Exception exception) { Subscription = subscription; Exception = exception; }
        public StreamingSubscription Subscription { get; }
        public Exception Exception { get; }
    }

    public sealed class StreamingSubscriptionConnection
    {
        public delegate void NotificationEventDelegate(object sender, NotificationEventArgs args);
        public delegate void SubscriptionErrorDelegate(object sender, SubscriptionErrorEventArgs args);

        private readonly ExchangeService service;
        private readonly int lifetime;
        private readonly List<StreamingSubscription> subscriptions = new List<StreamingSubscription>();
        private Timer timer;

        public StreamingSubscriptionConnection(ExchangeService service, int lifetime)
        {
            if (lifetime < 1 || lifetime > 30) throw new ArgumentOutOfRangeException(nameof(lifetime));
            this.service = service;
            this.lifetime = lifetime;
        }

        public event NotificationEventDelegate OnNotificationEvent;
        public event SubscriptionErrorDelegate OnDisconnect;
        public bool IsOpen { get; private set; }

        /// <summary>
        /// The EWS managed API throws when a subscription is added to a connection that is already
        /// open, but this stub accepts one at any time, and a subscription added while open is
        /// matched from the next store change on.
        /// </summary>
        public void AddSubscription(StreamingSubscription subscription)
        {
            lock (subscriptions) if (!subscriptions.Contains(subscription)) subscriptions.Add(subscription);
        }

        public void Open()
        {
            lock (subscriptions)
            {
                if (IsOpen) throw new ServiceLocalException("The connection is already open.");
                if (subscriptions.Count == 0) throw new ServiceLocalException("You must add at least one subscription to this connection before it can be opened.");
                service.Request("GetStreamingEvents");
                IsOpen = true;
                Store.Changed += OnChanged;
                timer = new Timer(_ => { if (Shut()) OnDisconnect?.Invoke(this, new SubscriptionErrorEventArgs(null, null)); }, null, TimeSpan.FromMinutes(lifetime), Timeout.InfiniteTimeSpan);
            }
        }

        public void Close()
        {
            if (!Shut()) throw new ServiceLocalException("The connection is already closed.");
        }

        private bool Shut()
        {
            lock (subscriptions)
            {
                if (!IsOpen) return false;
                IsOpen = false;
                Store.Changed -= OnChanged;
                timer.Dispose();
                return true;
            }
        }

        private void OnChanged(Node folder, Node item, EventType eventType)
        {
            List<StreamingSubscription> hits;
            lock (subscriptions) hits = subscriptions.Where(s => s.FolderIds.Contains(folder.UniqueId) && s.EventTypes.Contains(eventType)).ToList();
            foreach (var s in hits)
            {
                var args = new NotificationEventArgs(s, new NotificationEvent[] { new ItemEvent(eventType, new FolderId(folder.UniqueId), new ItemId(item.UniqueId)) });
                // Each matching subscription gets its own args holding a single event, raised on
                // its own pool task, so handlers may run at the same time and in any order,
                // whereas the EWS managed API raises them from its connection's reading thread.
                Task.Run(() => OnNotificationEvent?.Invoke(this, args));
            }
        }
    }
}
