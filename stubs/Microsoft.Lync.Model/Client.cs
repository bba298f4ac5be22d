// Stand-in for the Lync 2013 client SDK (Microsoft.Lync.Model): the client, its signed-in user, delegators, devices and the
// SDK's exceptions. The Lync client itself is a host program that is not rebuilt: this one lives in memory, is signed in from
// the start as the address in LYNC_SIGNIN_ADDRESS (or sip:<user>@<domain> of this machine) and completes every operation itself.
// Tests sign it out and in through BeginSignOut and BeginSignIn, and add and remove delegators' lines.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using Microsoft.Lync.Model.Device;
using Microsoft.Lync.Model.Extensibility;
using ConversationManager = Microsoft.Lync.Model.Conversation.ConversationManager;

namespace Microsoft.Lync.Model
{
    public class LyncClientException : Exception
    {
        public LyncClientException(string message) : base(message) { }
    }
    public class NotReadyException : LyncClientException
    {
        public NotReadyException(string message) : base(message) { }
    }
    public class ItemNotFoundException : LyncClientException
    {
        public ItemNotFoundException(string message) : base(message) { }
    }

    public class Client
    {
        public ContactManager ContactManager { get; internal set; }
        public ConversationManager ConversationManager { get; internal set; }
    }

    public sealed class LyncClient : Client
    {
        static readonly object Gate = new object();
        static LyncClient current;
        static Automation automation;

        LyncClient()
        {
            var address = Environment.GetEnvironmentVariable("LYNC_SIGNIN_ADDRESS");
            if (string.IsNullOrWhiteSpace(address)) address = $"sip:{Environment.UserName}@{Environment.UserDomainName}".ToLowerInvariant();
            ContactManager = new ContactManager(this);
            ConversationManager = new ConversationManager(this);
            Self = new Self(ContactManager.GetContactByUri(address));
        }

        public static LyncClient GetClient()
        {
            lock (Gate) return current ?? (current = new LyncClient());
        }

        public static Automation GetAutomation()
        {
            lock (Gate) return automation ?? (automation = new Automation(GetClient()));
        }

        public ClientState State { get; private set; } = ClientState.SignedIn;
        public event EventHandler<ClientStateChangedEventArgs> StateChanged;

        // Doors for tests (the program never signs the client in or out): the user signs out of the client, or in again as
        // the same user; the state changes and StateChanged is raised on a pool thread, as the client's own threads do.
        public IAsyncResult BeginSignOut(AsyncCallback callback, object state) => Op.Do(() => SetState(ClientState.SignedOut), callback, state);
        public void EndSignOut(IAsyncResult ar) => Op.End<object>(ar);
        public IAsyncResult BeginSignIn(string userUri, string domainAndUser, string password, AsyncCallback callback, object state) =>
            Op.Do(() => SetState(ClientState.SignedIn), callback, state);
        public void EndSignIn(IAsyncResult ar) => Op.End<object>(ar);

        void SetState(ClientState state)
        {
            if (State == state) return;
            State = state;
            StateChanged?.Invoke(this, new ClientStateChangedEventArgs(state));
        }
        public Self Self { get; }
        public DeviceManager DeviceManager { get; } = new DeviceManager();
        public IList<DelegatorClient> DelegatorClients { get { lock (delegators) return delegators.ToList(); } }
        readonly List<DelegatorClient> delegators = new List<DelegatorClient>();
        public event EventHandler<DelegatorClientCollectionEventArgs> DelegatorClientAdded;
        public event EventHandler<DelegatorClientCollectionEventArgs> DelegatorClientRemoved;

        // Doors for tests (the delegators are set in the user's Lync settings): someone makes the user a delegate, and a line of
        // theirs, with a conversation manager of its own, is added; or takes it back, and the line goes.
        public DelegatorClient AddDelegatorClient(string delegatorUri)
        {
            var line = new DelegatorClient(this, delegatorUri);
            lock (delegators) delegators.Add(line);
            DelegatorClientAdded?.Invoke(this, new DelegatorClientCollectionEventArgs(line));
            return line;
        }

        public void RemoveDelegatorClient(DelegatorClient line)
        {
            lock (delegators) if (!delegators.Remove(line)) return;
            DelegatorClientRemoved?.Invoke(this, new DelegatorClientCollectionEventArgs(line));
        }
    }

    public class DelegatorClient : Client
    {
        internal DelegatorClient(LyncClient client, string uri)
        {
            Uri = uri;
            ContactManager = client.ContactManager;
            ConversationManager = new ConversationManager(client);
        }
        public string Uri { get; internal set; }
    }

    public class ClientStateChangedEventArgs : EventArgs
    {
        internal ClientStateChangedEventArgs(ClientState newState) { NewState = newState; }
        public ClientState NewState { get; }
    }

    public class DelegatorClientCollectionEventArgs : EventArgs
    {
        internal DelegatorClientCollectionEventArgs(DelegatorClient client) { DelegatorClient = client; }
        public DelegatorClient DelegatorClient { get; }
    }

    public class Self
    {
        internal Self(Contact contact)
        {
            Contact = contact;
            TestCallEndpoint = new ContactEndpoint(contact.Uri, ContactEndpointType.Automata, "Test Call");
        }
        public Contact Contact { get; }
        public ContactEndpoint TestCallEndpoint { get; }

        // Each item is stored under the contact information of the same name, and the change is announced on Self.Contact.
        public IAsyncResult BeginPublishContactInformation(IDictionary<PublishableContactInformationType, object> items, AsyncCallback callback, object state) =>
            Op.Do(() => Contact.SetInformation(items.Select(i => (Enum.TryParse(i.Key.ToString(), out ContactInformationType t), t, i.Value))
                .Where(i => i.Item1).ToDictionary(i => i.t, i => i.Value)), callback, state);
        public void EndPublishContactInformation(IAsyncResult ar) => Op.End<object>(ar);
    }

    // The IAsyncResult of every Begin call: the work runs on a pool thread, then the result completes and the callback runs,
    // as the client's own threads do. End waits for completion and rethrows a failure.
    internal sealed class Op : IAsyncResult
    {
        readonly ManualResetEvent done = new ManualResetEvent(false);
        object result;
        Exception error;

        Op(object state) { AsyncState = state; }
        public object AsyncState { get; }
        public WaitHandle AsyncWaitHandle => done;
        public bool CompletedSynchronously => false;
        public bool IsCompleted { get; private set; }

        internal static IAsyncResult Get(Func<object> work, AsyncCallback callback, object state)
        {
            var op = new Op(state);
            ThreadPool.QueueUserWorkItem(_ =>
            {
                try { op.result = work(); } catch (Exception e) { op.error = e; }
                op.IsCompleted = true;
                op.done.Set();
                try { callback?.Invoke(op); } catch { }
            });
            return op;
        }

        internal static IAsyncResult Do(Action work, AsyncCallback callback, object state) => Get(() => { work(); return null; }, callback, state);

        internal static T End<T>(IAsyncResult ar)
        {
            if (!(ar is Op op)) throw new ArgumentException("The IAsyncResult does not come from this client.", nameof(ar));
            op.done.WaitOne();
            if (op.error != null) throw op.error;
            return (T)op.result;
        }

        internal static void Need(bool available, string what)
        {
            if (!available) throw new LyncClientException(what + " is not available in the current state.");
        }
    }

    // Property bags of the SDK objects: an item never set reads as null instead of throwing.
    internal sealed class Bag<TKey, TValue> : Dictionary<TKey, TValue>, IDictionary<TKey, TValue>
    {
        TValue IDictionary<TKey, TValue>.this[TKey key]
        {
            get => TryGetValue(key, out var v) ? v : default;
            set => this[key] = value;
        }
    }

    // Raises an action-availability event for each action whose CanInvoke answer changed since the last look.
    internal static class Availability
    {
        internal static void Update<T>(Dictionary<T, bool> last, Func<T, bool> can, Action<T, bool> raise)
        {
            foreach (T action in Enum.GetValues(typeof(T)))
            {
                bool now = can(action);
                bool known = last.TryGetValue(action, out var before);
                last[action] = now;
                if (known && before != now) raise(action, now);
            }
        }
    }
}

namespace Microsoft.Lync.Model.Device
{
    public class Device { public string Name { get; internal set; } }
    public class AudioDevice : Device { }
    // No sound hardware is simulated: no devices and no active one.
    public class DeviceManager { public AudioDevice ActiveAudioDevice { get; internal set; }
        public IList<Device> AudioDevices { get; } = new List<Device>(); }
}
