// Stand-in for the Lync 2013 client SDK (Microsoft.Lync.Model.Conversation.AudioVideo): the audio/video modality and its channels.
// The audio channel sends and receives while the call is connected and is inactive while it is held; video starts, pauses,
// resumes and stops on request.
using System;
using System.Collections.Generic;

namespace Microsoft.Lync.Model.Conversation.AudioVideo
{
    public class AVModality : Modality
    {
        internal AVModality(Conversation conversation, Participant participant, ContactEndpoint endpoint)
            : base(conversation, participant, endpoint, ModalityTypes.AudioVideo)
        {
            AudioChannel = new AudioChannel(this);
            VideoChannel = new VideoChannel(this);
        }

        public AudioChannel AudioChannel { get; }
        public VideoChannel VideoChannel { get; }
        public event EventHandler<ModalityPropertyChangedEventArgs> AVModalityPropertyChanged;

        internal override void OnPropertyChanged(ModalityProperty property, object value) =>
            AVModalityPropertyChanged?.Invoke(this, new ModalityPropertyChangedEventArgs(property, value));

        internal override void OnStateChanged()
        {
            AudioChannel.SetState(State == ModalityState.Connected ? ChannelState.SendReceive : State == ModalityState.OnHold ? ChannelState.Inactive
                : State == ModalityState.Notified ? ChannelState.Notified : ChannelState.None);
            if (State != ModalityState.Connected) VideoChannel.SetState(ChannelState.None);
        }

        internal override void Refresh()
        {
            base.Refresh();
            AudioChannel.Refresh();
            VideoChannel.Refresh();
        }
    }

    public class Channel
    {
        readonly Dictionary<ChannelAction, bool> available = new Dictionary<ChannelAction, bool>();

        internal Channel(AVModality modality) { Modality = modality; }
        internal AVModality Modality { get; }
        public ChannelState State { get; private set; }
        public event EventHandler<ChannelStateChangedEventArgs> StateChanged;
        public event EventHandler<ChannelActionAvailabilityEventArgs> ActionAvailabilityChanged;

        public virtual bool CanInvoke(ChannelAction action) => false;

        internal void SetState(ChannelState state)
        {
            var old = State;
            if (old == state) return;
            State = state;
            StateChanged?.Invoke(this, new ChannelStateChangedEventArgs(old, state));
        }

        internal void Refresh() =>
            Availability.Update(available, CanInvoke, (a, v) => ActionAvailabilityChanged?.Invoke(this, new ChannelActionAvailabilityEventArgs(a, v)));

        /// <summary>
        /// No media flows in this stub: an action only moves State to the given value and raises
        /// the availability changes, while the Lync SDK starts, pauses, resumes or stops the actual
        /// audio or video stream.
        /// </summary>
        IAsyncResult Run(ChannelAction action, ChannelState next, AsyncCallback callback, object state) => Op.Do(() =>
        {
            Op.Need(CanInvoke(action), action.ToString());
            SetState(next);
            Refresh();
        }, callback, state);

        public IAsyncResult BeginStart(AsyncCallback callback, object state) => Run(ChannelAction.Start, ChannelState.SendReceive, callback, state);
        public void EndStart(IAsyncResult ar) => Op.End<object>(ar);
        public IAsyncResult BeginStop(AsyncCallback callback, object state) => Run(ChannelAction.Stop, ChannelState.None, callback, state);
        public void EndStop(IAsyncResult ar) => Op.End<object>(ar);
        public IAsyncResult BeginPause(AsyncCallback callback, object state) => Run(ChannelAction.Pause, ChannelState.Receive, callback, state);
        public void EndPause(IAsyncResult ar) => Op.End<object>(ar);
        public IAsyncResult BeginResume(AsyncCallback callback, object state) => Run(ChannelAction.Resume, ChannelState.SendReceive, callback, state);
        public void EndResume(IAsyncResult ar) => Op.End<object>(ar);
    }

    public class AudioChannel : Channel
    {
        internal AudioChannel(AVModality modality) : base(modality) { }

        public override bool CanInvoke(ChannelAction action) => action == ChannelAction.BeginSendDtmf && Modality.State == ModalityState.Connected;

        /// <summary>
        /// The tones argument is ignored in this stub, which only checks that sending is available,
        /// unlike the Lync SDK, which sends the tones as DTMF on the call.
        /// </summary>
        public IAsyncResult BeginSendDtmf(string tones, AsyncCallback callback, object state) =>
            Op.Do(() => Op.Need(CanInvoke(ChannelAction.BeginSendDtmf), "Sending tones"), callback, state);
    }

    public class VideoChannel : Channel
    {
        internal VideoChannel(AVModality modality) : base(modality) { }

        public override bool CanInvoke(ChannelAction action)
        {
            if (Modality.State != ModalityState.Connected) return false;
            switch (action)
            {
                case ChannelAction.Start: return State == ChannelState.None;
                case ChannelAction.Stop: return State != ChannelState.None;
                case ChannelAction.Pause: return State == ChannelState.SendReceive || State == ChannelState.Send;
                case ChannelAction.Resume: return State == ChannelState.Receive;
                default: return false;
            }
        }
    }

    public class CallParkOrbit
    {
        internal CallParkOrbit(string friendlyOrbit, string safeRetrieveUri) { FriendlyOrbit = friendlyOrbit; SafeRetrieveUri = safeRetrieveUri; }
        public string FriendlyOrbit { get; } public string SafeRetrieveUri { get; }
    }

    public class ChannelStateChangedEventArgs : EventArgs
    {
        internal ChannelStateChangedEventArgs(ChannelState oldState, ChannelState newState) { OldState = oldState; NewState = newState; }
        public ChannelState OldState { get; } public ChannelState NewState { get; }
    }

    public class ChannelActionAvailabilityEventArgs : EventArgs
    {
        internal ChannelActionAvailabilityEventArgs(ChannelAction action, bool isAvailable)
        {
            Action = action;
            IsAvailable = isAvailable;
        }
        public ChannelAction Action { get; }
        public bool IsAvailable { get; }
    }

    public class IsContributingChangedEventArgs : EventArgs { public bool IsContributing { get; internal set; } }

    public class StreamStateChangedEventArgs : EventArgs
    {
        public object Channel { get; internal set; } public object Direction { get; internal set; }
        public bool IsActive { get; internal set; }
    }
}
