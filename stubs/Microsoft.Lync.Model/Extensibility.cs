// Stand-in for the Lync 2013 client SDK (Microsoft.Lync.Model.Extensibility): Automation starts conversations as the client's
// own windows would. No windows are drawn here, so a conversation window has no handle (IntPtr.Zero).
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using Microsoft.Lync.Model.Conversation;
using LyncConversation = Microsoft.Lync.Model.Conversation.Conversation;

namespace Microsoft.Lync.Model.Extensibility
{
    public class Automation
    {
        readonly ConditionalWeakTable<LyncConversation, ConversationWindow> windows = new ConditionalWeakTable<LyncConversation, ConversationWindow>();
        readonly LyncClient client;

        internal Automation(LyncClient client) { this.client = client; }

        public ConversationWindow GetConversationWindow(LyncConversation conversation) => windows.GetValue(conversation, c => new ConversationWindow(c));

        public IAsyncResult BeginStartConversation(AutomationModalities conversationModes, IEnumerable<string> participantUris,
            IEnumerable<KeyValuePair<AutomationModalitySettings, object>> contextData, AsyncCallback callback, object state) => Op.Get(() =>
        {
            var conversation = client.ConversationManager.AddConversation();
            foreach (var uri in participantUris) conversation.AddParticipant(client.ContactManager.GetContactByUri(uri).CreateContactEndpoint(uri));
            object first = null;
            // Settings other than FirstInstantMessage are dropped in this stub, whereas Lync's
            // Automation also applies others, such as the subject.
            foreach (var item in contextData ?? new KeyValuePair<AutomationModalitySettings, object>[0])
                if (item.Key == AutomationModalitySettings.FirstInstantMessage) first = item.Value;
            if ((conversationModes & (AutomationModalities.Audio | AutomationModalities.Video)) != 0) conversation.AV.Open();
            if ((conversationModes & AutomationModalities.Video) != 0) conversation.AV.VideoChannel.BeginStart(null, null);
            var im = (InstantMessageModality)conversation.Modalities[ModalityTypes.InstantMessage];
            if ((conversationModes & AutomationModalities.InstantMessage) != 0)
                if (first != null) im.Send(first.ToString()); else im.Open();
            return GetConversationWindow(conversation);
        }, callback, state);

        // Joins a meeting by its URL: the call connects with no other participant known here.
        public IAsyncResult BeginStartConversation(string conferenceUrl, int parentHWND, AsyncCallback callback, object state) => Op.Get(() =>
        {
            // conferenceUrl and parentHWND go unused here: a new empty conversation opens audio,
            // whereas Lync joins the meeting the URL names.
            var conversation = client.ConversationManager.AddConversation();
            conversation.AV.Open();
            return GetConversationWindow(conversation);
        }, callback, state);
        public ConversationWindow EndStartConversation(IAsyncResult ar) => Op.End<ConversationWindow>(ar);

        public IAsyncResult BeginMeetNow(AsyncCallback callback, object state) => BeginMeetNow(IntPtr.Zero, callback, state);
        /// <summary>
        /// parentHWND is ignored, and instant messaging opens in a plain new conversation, unlike
        /// Lync, which starts an online meeting.
        /// </summary>
        public IAsyncResult BeginMeetNow(IntPtr parentHWND, AsyncCallback callback, object state) => Op.Get(() =>
        {
            var conversation = client.ConversationManager.AddConversation();
            conversation.Modalities[ModalityTypes.InstantMessage].Open();
            return GetConversationWindow(conversation);
        }, callback, state);
        public ConversationWindow EndMeetNow(IAsyncResult ar) => Op.End<ConversationWindow>(ar);
    }

    public class ConversationWindow
    {
        internal ConversationWindow(LyncConversation conversation) { Conversation = conversation; }
        public LyncConversation Conversation { get; }
        public IntPtr Handle => IntPtr.Zero;
    }
}
