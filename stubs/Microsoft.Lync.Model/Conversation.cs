// Stand-in for the Lync 2013 client SDK (Microsoft.Lync.Model.Conversation): conversations, their participants and modalities.
// Held in memory: the other party answers at once, and each operation changes the states and raises the events the client would.
// Sync calls (AddConversation, AddParticipant, Accept, Reject) raise their events on the caller's thread, Begin calls on a pool
// thread before their callback. AddIncomingConversation is the stand-in's own door for a call that rings in from the host side
// (a delegate call when it rings on behalf of someone).
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using Microsoft.Lync.Model.Conversation.AudioVideo;

namespace Microsoft.Lync.Model.Conversation
{
    public class ConversationManager
    {
        readonly List<Conversation> conversations = new List<Conversation>();
        int orbits;

        internal ConversationManager(LyncClient client) { Client = client; }
        internal LyncClient Client { get; }
        public IList<Conversation> Conversations { get { lock (conversations) return conversations.ToList(); } }
        public event EventHandler<ConversationManagerEventArgs> ConversationAdded;
        public event EventHandler<ConversationManagerEventArgs> ConversationRemoved;

        public Conversation AddConversation() => Add(new Conversation(this));

        public Conversation AddIncomingConversation(string callerUri, string onBehalfOf = null)
        {
            var conversation = new Conversation(this);
            if (onBehalfOf != null) conversation.Properties[ConversationProperty.RepresentationInfo] = new RepresentationInfo { Type = RepresentationType.Delegate, Uri = onBehalfOf };
            conversation.Join(Client.ContactManager.GetContactByUri(callerUri), null);
            Add(conversation);
            conversation.AV.SetState(ModalityState.Notified);
            return conversation;
        }

        Conversation Add(Conversation conversation)
        {
            lock (conversations) conversations.Add(conversation);
            ConversationAdded?.Invoke(this, new ConversationManagerEventArgs(conversation));
            return conversation;
        }

        internal void Remove(Conversation conversation)
        {
            bool removed;
            lock (conversations) removed = conversations.Remove(conversation);
            if (removed) ConversationRemoved?.Invoke(this, new ConversationManagerEventArgs(conversation));
        }

        internal CallParkOrbit NewOrbit()
        {
            var n = Interlocked.Increment(ref orbits);
            return new CallParkOrbit(n.ToString(), "tel:*" + n);
        }

        internal Conversation ParkedAt(string uri)
        {
            lock (conversations)
                return conversations.FirstOrDefault(c => c.State == ConversationState.Parked &&
                    string.Equals((c.Properties[ConversationProperty.CallParkOrbit] as CallParkOrbit)?.SafeRetrieveUri, uri, StringComparison.OrdinalIgnoreCase));
        }
    }

    public class Conversation
    {
        readonly List<Participant> participants = new List<Participant>();
        readonly Bag<ConversationProperty, object> properties = new Bag<ConversationProperty, object>();
        readonly Dictionary<ConversationAction, bool> available = new Dictionary<ConversationAction, bool>();

        internal Conversation(ConversationManager manager)
        {
            Manager = manager;
            var id = Guid.NewGuid().ToString("N");
            properties[ConversationProperty.Id] = id;
            properties[ConversationProperty.ConversationId] = id;
            properties[ConversationProperty.ConferenceEscalationProgress] = ConferenceEscalationProgress.None;
            SelfParticipant = new Participant(this, manager.Client.Self.Contact, true, null);
            participants.Add(SelfParticipant);
            Refresh();
        }

        internal ConversationManager Manager { get; }
        internal AVModality AV => (AVModality)Modalities[ModalityTypes.AudioVideo];
        public ConversationState State { get; private set; } = ConversationState.Inactive;
        public Participant SelfParticipant { get; }
        public IList<Participant> Participants { get { lock (participants) return participants.ToList(); } }
        // The conversation's modalities are those of the signed-in user.
        public IDictionary<ModalityTypes, Modality> Modalities => SelfParticipant.Modalities;
        public IDictionary<ConversationProperty, object> Properties => properties;
        public event EventHandler<ConversationStateChangedEventArgs> StateChanged;
        public event EventHandler<ParticipantCollectionChangedEventArgs> ParticipantAdded;
        public event EventHandler<ParticipantCollectionChangedEventArgs> ParticipantRemoved;
        public event EventHandler<ConversationPropertyChangedEventArgs> PropertyChanged;
        public event EventHandler<ConversationActionAvailabilityEventArgs> ActionAvailabilityChanged;

        public bool CanInvoke(ConversationAction action)
        {
            var live = AV.State == ModalityState.Connected || AV.State == ModalityState.OnHold;
            switch (action)
            {
                case ConversationAction.AddParticipant: return State == ConversationState.Inactive || State == ConversationState.Active;
                case ConversationAction.Park:
                case ConversationAction.ParkCall:
                case ConversationAction.ParkOrbit: return live;
                default: return live && State == ConversationState.Active;
            }
        }

        public Participant AddParticipant(ContactEndpoint contactEndpoint)
        {
            Op.Need(CanInvoke(ConversationAction.AddParticipant), "Adding a participant");
            var participant = Join(Manager.Client.ContactManager.GetContactByUri(contactEndpoint.Uri), contactEndpoint);
            if (AV.State == ModalityState.Connected || AV.State == ModalityState.OnHold) participant.Modalities[ModalityTypes.AudioVideo].SetState(ModalityState.Connected);
            return participant;
        }

        internal Participant Join(Contact contact, ContactEndpoint endpoint)
        {
            var participant = new Participant(this, contact, false, endpoint ?? contact.CreateContactEndpoint(contact.Uri));
            lock (participants) participants.Add(participant);
            ParticipantAdded?.Invoke(this, new ParticipantCollectionChangedEventArgs(participant));
            Refresh();
            return participant;
        }

        void Leave(Participant participant)
        {
            lock (participants) participants.Remove(participant);
            ParticipantRemoved?.Invoke(this, new ParticipantCollectionChangedEventArgs(participant));
        }

        // Joins the other conversation's remote participants into this one; the other conversation then ends.
        public IAsyncResult BeginMerge(Conversation conversation, ModalityTypes modalityTypes, AsyncCallback callback, object state) => Op.Do(() =>
        {
            Op.Need(CanInvoke(ConversationAction.Merge) && conversation != this && conversation.CanInvoke(ConversationAction.Merge), "Merging");
            foreach (var other in conversation.Participants.Where(p => !p.IsSelf))
            {
                conversation.Leave(other);
                AddParticipant(other.Modalities[ModalityTypes.AudioVideo].Endpoint);
            }
            conversation.Drop(ModalityTypes.AudioVideo);
        }, callback, state);
        public void EndMerge(IAsyncResult ar) => Op.End<object>(ar);

        // The call waits on a new orbit; calling the orbit's SafeRetrieveUri (an Automata endpoint) takes it back (see Connect).
        public IAsyncResult BeginPark(AsyncCallback callback, object state) => Op.Do(() =>
        {
            Op.Need(CanInvoke(ConversationAction.Park), "Parking");
            var orbit = Manager.NewOrbit();
            SetProperty(ConversationProperty.CallParkOrbit, orbit);
            SetProperty(ConversationProperty.ParkedCallOrbit, orbit);
            SetState(ConversationState.Parked);
            Drop(ModalityTypes.AudioVideo);
        }, callback, state);
        public void EndPark(IAsyncResult ar) => Op.End<object>(ar);

        internal void SetState(ConversationState state)
        {
            var old = State;
            if (old == state) return;
            State = state;
            StateChanged?.Invoke(this, new ConversationStateChangedEventArgs(old, state));
            Refresh();
        }

        void SetProperty(ConversationProperty property, object value)
        {
            properties[property] = value;
            PropertyChanged?.Invoke(this, new ConversationPropertyChangedEventArgs(property, value));
        }

        internal void Refresh()
        {
            Availability.Update(available, CanInvoke, (a, v) => ActionAvailabilityChanged?.Invoke(this, new ConversationActionAvailabilityEventArgs(a, v)));
            foreach (var modality in Modalities.Values) modality.Refresh();
        }

        // A modality connects for every participant and the conversation is Active. Connecting audio to a park orbit
        // takes the parked call back: that parked conversation ends.
        internal void Connect(ModalityTypes type)
        {
            foreach (var participant in Participants) participant.Modalities[type].SetState(ModalityState.Connected);
            SetState(ConversationState.Active);
            if (type != ModalityTypes.AudioVideo) return;
            foreach (var participant in Participants.Where(p => !p.IsSelf)) Manager.ParkedAt(participant.Contact.Uri)?.Unpark();
        }

        void Unpark()
        {
            SetProperty(ConversationProperty.ParkedCallOrbit, null);
            End();
        }

        // A modality ends for every participant; with nothing left connected the conversation ends, unless it is parked.
        internal void Drop(ModalityTypes type)
        {
            foreach (var modality in Participants.Select(p => p.Modalities[type]).Where(m => m.State != ModalityState.Disconnected))
            {
                modality.SetState(ModalityState.Disconnecting);
                modality.SetState(ModalityState.Disconnected);
            }
            if (State != ConversationState.Parked && Modalities.Values.All(m => m.State == ModalityState.Disconnected)) End();
        }

        internal void End()
        {
            if (State == ConversationState.Terminated) return;
            SetState(ConversationState.Inactive);
            SetState(ConversationState.Terminated);
            Manager.Remove(this);
        }
    }

    public class Participant
    {
        readonly Bag<ModalityTypes, Modality> modalities = new Bag<ModalityTypes, Modality>();
        readonly Bag<ParticipantProperty, object> properties = new Bag<ParticipantProperty, object>();

        internal Participant(Conversation conversation, Contact contact, bool isSelf, ContactEndpoint endpoint)
        {
            Contact = contact;
            IsSelf = isSelf;
            properties[ParticipantProperty.Uri] = contact.Uri;
            properties[ParticipantProperty.IsAnonymous] = false;
            properties[ParticipantProperty.IsUsingVM] = false;
            modalities[ModalityTypes.InstantMessage] = new InstantMessageModality(conversation, this, endpoint);
            modalities[ModalityTypes.AudioVideo] = new AVModality(conversation, this, endpoint);
        }

        public Contact Contact { get; }
        public bool IsSelf { get; }
        public bool IsMuted { get; private set; }
        public IDictionary<ModalityTypes, Modality> Modalities => modalities;
        public IDictionary<ParticipantProperty, object> Properties => properties;
        public event EventHandler<MutedChangedEventArgs> IsMutedChanged;
        public event EventHandler<ParticipantPropertyChangedEventArgs> PropertyChanged;

        public IAsyncResult BeginSetMute(bool mute, AsyncCallback callback, object state) => Op.Do(() =>
        {
            if (IsMuted == mute) return;
            IsMuted = mute;
            IsMutedChanged?.Invoke(this, new MutedChangedEventArgs());
        }, callback, state);

        public IAsyncResult BeginSetProperty(ParticipantProperty property, object value, AsyncCallback callback, object state) => Op.Get(() =>
        {
            properties[property] = value;
            PropertyChanged?.Invoke(this, new ParticipantPropertyChangedEventArgs(property, value));
            return property;
        }, callback, state);
        public ParticipantProperty EndSetProperty(IAsyncResult ar) => Op.End<ParticipantProperty>(ar);
    }

    public class Modality
    {
        readonly Dictionary<ModalityAction, bool> available = new Dictionary<ModalityAction, bool>();
        readonly Bag<ModalityProperty, object> properties = new Bag<ModalityProperty, object>();
        readonly Conversation conversation;
        readonly ModalityTypes type;

        internal Modality(Conversation conversation, Participant participant, ContactEndpoint endpoint, ModalityTypes type)
        {
            this.conversation = conversation;
            this.type = type;
            Participant = participant;
            Endpoint = endpoint;
        }

        public ModalityState State { get; private set; } = ModalityState.Disconnected;
        public Participant Participant { get; }
        public ContactEndpoint Endpoint { get; }
        public IDictionary<ModalityProperty, object> Properties => properties;
        public event EventHandler<ModalityStateChangedEventArgs> ModalityStateChanged;
        public event EventHandler<ModalityActionAvailabilityChangedEventArgs> ActionAvailabilityChanged;

        internal void SetState(ModalityState state)
        {
            var old = State;
            if (old == state) return;
            State = state;
            ModalityStateChanged?.Invoke(this, new ModalityStateChangedEventArgs(old, state));
            OnStateChanged();
            conversation.Refresh();
        }

        internal virtual void OnStateChanged() { }
        internal virtual void OnPropertyChanged(ModalityProperty property, object value) { }
        internal virtual void Refresh() =>
            Availability.Update(available, CanInvoke, (a, v) => ActionAvailabilityChanged?.Invoke(this, new ModalityActionAvailabilityChangedEventArgs(a, v)));

        public bool CanInvoke(ModalityAction action)
        {
            if (conversation.State == ConversationState.Terminated) return false;
            var s = State;
            var audio = type == ModalityTypes.AudioVideo;
            switch (action)
            {
                case ModalityAction.Connect: return s == ModalityState.Disconnected || s == ModalityState.Notified;
                case ModalityAction.Disconnect: return s != ModalityState.Disconnected && s != ModalityState.Invalid || conversation.State == ConversationState.Parked;
                case ModalityAction.Hold:
                case ModalityAction.HoldCurrentModality: return audio && s == ModalityState.Connected;
                case ModalityAction.Retrieve: return audio && s == ModalityState.OnHold;
                case ModalityAction.AVStartForwardCall: return audio && s == ModalityState.Notified;
                case ModalityAction.InviteParticipants: return audio && (s == ModalityState.Notified || s == ModalityState.Connected || s == ModalityState.OnHold);
                default: return audio && (s == ModalityState.Connected || s == ModalityState.OnHold);
            }
        }

        internal void Open()
        {
            if (State != ModalityState.Notified) SetState(ModalityState.Connecting);
            conversation.Connect(type);
        }

        IAsyncResult Run(ModalityAction action, Action work, AsyncCallback callback, object state) => Op.Do(() =>
        {
            Op.Need(CanInvoke(action), action.ToString());
            work();
        }, callback, state);

        public void Accept()
        {
            Op.Need(State == ModalityState.Notified, "Accept");
            conversation.Connect(type);
        }

        /// <summary>
        /// The reason argument is ignored in this stub. Reject only drops this modality for every
        /// participant, and the conversation then ends unless it is parked or another modality is
        /// still connected.
        /// </summary>
        public void Reject(ModalityDisconnectReason reason)
        {
            Op.Need(State == ModalityState.Notified, "Reject");
            conversation.Drop(type);
        }

        public IAsyncResult BeginConnect(AsyncCallback callback, object state) => Run(ModalityAction.Connect, Open, callback, state);
        public void EndConnect(IAsyncResult ar) => Op.End<object>(ar);

        /// <summary>
        /// The reason argument is ignored here as well. A parked conversation is ended outright
        /// because Drop would leave a parked conversation open.
        /// </summary>
        public IAsyncResult BeginDisconnect(ModalityDisconnectReason reason, AsyncCallback callback, object state) => Run(ModalityAction.Disconnect, () =>
        {
            if (conversation.State == ConversationState.Parked) conversation.End();
            else conversation.Drop(type);
        }, callback, state);
        public void EndDisconnect(IAsyncResult ar) => Op.End<object>(ar);

        public IAsyncResult BeginHold(AsyncCallback callback, object state) => Run(ModalityAction.Hold, () => SetState(ModalityState.OnHold), callback, state);
        public void EndHold(IAsyncResult ar) => Op.End<object>(ar);

        public IAsyncResult BeginRetrieve(AsyncCallback callback, object state) => Run(ModalityAction.Retrieve, () => SetState(ModalityState.Connected), callback, state);
        public void EndRetrieve(IAsyncResult ar) => Op.End<object>(ar);

        // Forwarding a ringing call, or transferring a live one, hands it on: it leaves this client.
        public IAsyncResult BeginForward(Contact contact, AsyncCallback callback, object state) =>
            Run(ModalityAction.AVStartForwardCall, () => conversation.Drop(type), callback, state);
        /// <summary>
        /// The endpoint is ignored, as the contact is in the overload above. The SDK offers the
        /// call to that target, but this stub reaches no one and only drops the call from this
        /// client.
        /// </summary>
        public IAsyncResult BeginForward(ContactEndpoint endpoint, AsyncCallback callback, object state) =>
            Run(ModalityAction.AVStartForwardCall, () => conversation.Drop(type), callback, state);
        public void EndForward(IAsyncResult ar) => Op.End<object>(ar);

        /// <summary>
        /// The target contact and the transfer options are ignored in this stub. No one receives
        /// the call; it is simply dropped here, whereas the SDK hands the call to the given
        /// contact.
        /// </summary>
        public IAsyncResult BeginTransfer(Contact contact, TransferOptions options, AsyncCallback callback, object state) =>
            Run(ModalityAction.Transfer, () => conversation.Drop(type), callback, state);
        public IAsyncResult BeginTransfer(ContactEndpoint contactEndpoint, TransferOptions options, AsyncCallback callback, object state) =>
            Run(ModalityAction.Transfer, () => conversation.Drop(type), callback, state);

        // The caller is joined to the consulted party: both calls leave this client.
        public IAsyncResult BeginConsultativeTransfer(Conversation conversation, TransferOptions options, AsyncCallback callback, object state) =>
            Run(ModalityAction.ConsultativeTransfer, () =>
            {
                Op.Need(conversation != null && conversation != this.conversation, "ConsultativeTransfer");
                conversation.Drop(ModalityTypes.AudioVideo);
                this.conversation.Drop(type);
            }, callback, state);

        public void EndTransfer(out ModalityState modalityState, out IList<string> properties, IAsyncResult ar)
        {
            Op.End<object>(ar);
            modalityState = State;
            properties = new List<string>();
        }

        public IAsyncResult BeginSetProperty(ModalityProperty property, object value, AsyncCallback callback, object state) => Op.Get(() =>
        {
            properties[property] = value;
            OnPropertyChanged(property, value);
            return property;
        }, callback, state);
        public ModalityProperty EndSetProperty(IAsyncResult ar) => Op.End<ModalityProperty>(ar);
    }

    public class InstantMessageModality : Modality
    {
        internal InstantMessageModality(Conversation conversation, Participant participant, ContactEndpoint endpoint)
            : base(conversation, participant, endpoint, ModalityTypes.InstantMessage) { }

        public event EventHandler<MessageSentEventArgs> InstantMessageReceived;
        public event EventHandler<IsTypingChangedEventArgs> IsTypingChanged;
        public event EventHandler<ModalityPropertyChangedEventArgs> InstantMessagePropertyChanged;

        internal override void OnPropertyChanged(ModalityProperty property, object value) =>
            InstantMessagePropertyChanged?.Invoke(this, new ModalityPropertyChangedEventArgs(property, value));

        // A message sent connects IM when needed and is reported on the sender's own modality, as the client does.
        internal void Send(string text)
        {
            Op.Need(Participant.IsSelf, "Sending for another participant");
            Deliver(text);
        }

        // Door for tests: the other participant whose modality this is sends a message into the conversation.
        public void ReceiveFromParticipant(string text)
        {
            Op.Need(!Participant.IsSelf, "Receiving from the signed-in user");
            Deliver(text);
        }

        void Deliver(string text)
        {
            if (State != ModalityState.Connected) Open();
            InstantMessageReceived?.Invoke(this, new MessageSentEventArgs(text));
        }

        public IAsyncResult BeginSendMessage(string message, AsyncCallback callback, object state) => Op.Do(() => Send(message), callback, state);
        /// <summary>
        /// Only one text is delivered: the plain-text entry if there is one, otherwise the first
        /// value. The SDK sends the message in the formats the dictionary holds, so an HTML-only
        /// message arrives here as raw markup, and an empty dictionary sends null.
        /// </summary>
        public IAsyncResult BeginSendMessage(IDictionary<InstantMessageContentType, string> contents, AsyncCallback callback, object state) =>
            Op.Do(() => Send(contents.TryGetValue(InstantMessageContentType.PlainText, out var text) ? text : contents.Values.FirstOrDefault()), callback, state);
        public void EndSendMessage(IAsyncResult ar) => Op.End<object>(ar);

        /// <summary>
        /// The body is empty: no typing state goes anywhere and IsTypingChanged is never raised by
        /// this stub. In the SDK, this call tells the other participants whether the user is
        /// composing.
        /// </summary>
        public IAsyncResult BeginSetComposing(bool composing, AsyncCallback callback, object state) => Op.Do(() => { }, callback, state);
        public void EndSetComposing(IAsyncResult ar) => Op.End<object>(ar);
    }

    public class RepresentationInfo { public RepresentationType Type { get; internal set; } public string Uri { get; internal set; } }

    public class ConversationManagerEventArgs : EventArgs
    {
        internal ConversationManagerEventArgs(Conversation conversation) { Conversation = conversation; } public Conversation Conversation { get; }
    }

    public class ConversationStateChangedEventArgs : EventArgs
    {
        internal ConversationStateChangedEventArgs(ConversationState oldState, ConversationState newState) { OldState = oldState; NewState = newState; }
        public ConversationState OldState { get; } public ConversationState NewState { get; }
        public IDictionary<ConversationStateChangeProperty, object> Properties { get; } = new Bag<ConversationStateChangeProperty, object>();
        /// <summary>
        /// This is always 0 in this stub, so handlers never see a status code explaining the
        /// change, as they can with the SDK. The same holds for the StatusCode properties of the
        /// participant and modality event args below.
        /// </summary>
        public int StatusCode => 0;
    }

    public class ConversationPropertyChangedEventArgs : EventArgs
    {
        internal ConversationPropertyChangedEventArgs(ConversationProperty property, object value) { Property = property; Value = value; }
        public ConversationProperty Property { get; } public object Value { get; }
    }

    public class ConversationActionAvailabilityEventArgs : EventArgs
    {
        internal ConversationActionAvailabilityEventArgs(ConversationAction action, bool isAvailable)
        {
            Action = action;
            IsAvailable = isAvailable;
        }
        public ConversationAction Action { get; }
        public bool IsAvailable { get; }
    }

    public class ParticipantCollectionChangedEventArgs : EventArgs
    {
        internal ParticipantCollectionChangedEventArgs(Participant participant) { Participant = participant; } public Participant Participant { get; }
        public int StatusCode => 0;
    }

    public class ParticipantPropertyChangedEventArgs : EventArgs
    {
        internal ParticipantPropertyChangedEventArgs(ParticipantProperty property, object value) { Property = property; Value = value; }
        public ParticipantProperty Property { get; } public object Value { get; }
    }

    public class ParticipantActionAvailabilityChangedEventArgs : EventArgs
    {
        public object Action { get; internal set; }
        public bool IsAvailable { get; internal set; }
    }

    public class MutedChangedEventArgs : EventArgs { }

    public class ModalityStateChangedEventArgs : EventArgs
    {
        internal ModalityStateChangedEventArgs(ModalityState oldState, ModalityState newState) { OldState = oldState; NewState = newState; }
        public ModalityState OldState { get; } public ModalityState NewState { get; } public int StatusCode => 0;
    }

    public class ModalityActionAvailabilityChangedEventArgs : EventArgs
    {
        internal ModalityActionAvailabilityChangedEventArgs(ModalityAction action, bool isAvailable)
        {
            Action = action;
            IsAvailable = isAvailable;
        }
        public ModalityAction Action { get; }
        public bool IsAvailable { get; }
    }

    public class ModalityPropertyChangedEventArgs : EventArgs
    {
        internal ModalityPropertyChangedEventArgs(ModalityProperty property, object value) { Property = property; Value = value; }
        public ModalityProperty Property { get; } public object Value { get; }
    }

    public class MessageSentEventArgs : EventArgs { internal MessageSentEventArgs(string text) { Text = text; } public string Text { get; } }

    public class IsTypingChangedEventArgs : EventArgs { public bool IsTyping { get; internal set; } }
}
