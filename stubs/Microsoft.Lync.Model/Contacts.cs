// Stand-in for the Lync 2013 client SDK (Microsoft.Lync.Model): contacts, their endpoints, information, settings and organization
// chart, the contact manager (contacts by URI, groups, search over the contacts the client knows, subscriptions) and the group classes.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Text.RegularExpressions;
using Microsoft.Lync.Model.Group;
using LyncGroup = Microsoft.Lync.Model.Group.Group;
using GroupCollection = Microsoft.Lync.Model.Group.GroupCollection;

namespace Microsoft.Lync.Model
{
    public class ContactEndpoint
    {
        internal ContactEndpoint(string uri, ContactEndpointType type, string displayName) { Uri = uri; Type = type; DisplayName = displayName; }
        public string Uri { get; } public ContactEndpointType Type { get; } public string DisplayName { get; }
    }

    public class Contact
    {
        readonly Dictionary<ContactInformationType, object> information = new Dictionary<ContactInformationType, object>();
        readonly Bag<ContactSetting, object> settings = new Bag<ContactSetting, object>();
        readonly ContactManager manager;

        internal Contact(ContactManager manager, string uri)
        {
            this.manager = manager;
            Uri = uri;
            var phone = uri.StartsWith("tel:", StringComparison.OrdinalIgnoreCase);
            var address = uri.Substring(4);
            var name = phone ? address : address.Split('@')[0];
            UnifiedCommunicationType = phone ? UnifiedCommunicationType.None : UnifiedCommunicationType.Enabled;
            information[ContactInformationType.DisplayName] = name;
            information[ContactInformationType.Availability] = ContactAvailability.None;
            var endpoints = new List<object> { new ContactEndpoint(uri, manager.EndpointType(uri), name) };
            // A user's voice mail is reached at the user's own address with the voice-mail application's parameter.
            if (!phone) endpoints.Add(new ContactEndpoint(uri + ";opaque=app:voicemail", ContactEndpointType.VoiceMail, name));
            information[ContactInformationType.ContactEndpoints] = endpoints;
            // The program builds a contact's endpoint list from its ConferencingUris item, so that item holds the same endpoints.
            information[ContactInformationType.ConferencingUris] = information[ContactInformationType.ContactEndpoints];
            if (!phone)
            {
                information[ContactInformationType.EmailAddresses] = new List<object> { address };
                information[ContactInformationType.PrimaryEmailAddress] = address;
            }
            // Items the program reads by number: 34 reads 1 for every contact, 24 (a SourceNetworkType) reads 1 for the
            // signed-in user's own SIP domain and 2 for any other.
            information[(ContactInformationType)34] = 1;
            information[(ContactInformationType)24] = (SourceNetworkType)(manager.SameDomain(address) ? 1 : 2);
        }

        public string Uri { get; }
        public UnifiedCommunicationType UnifiedCommunicationType { get; }
        public IDictionary<ContactSetting, object> Settings => settings;
        public event EventHandler<ContactInformationChangedEventArgs> ContactInformationChanged;
        public event EventHandler<ContactSettingChangedEventArgs> SettingChanged;

        public object GetContactInformation(ContactInformationType contactInformationType)
        {
            lock (information) return information.TryGetValue(contactInformationType, out var value) ? value : null;
        }

        public IDictionary<ContactInformationType, object> GetContactInformation(IEnumerable<ContactInformationType> contactInformationTypes) =>
            contactInformationTypes.Distinct().ToDictionary(t => t, GetContactInformation);

        internal void SetInformation(IDictionary<ContactInformationType, object> items)
        {
            lock (information) foreach (var item in items) information[item.Key] = item.Value;
            ContactInformationChanged?.Invoke(this, new ContactInformationChangedEventArgs(items.Keys.ToList()));
        }

        public GroupCollection CustomGroups => new GroupCollection(manager.Groups.OfType<CustomGroup>().Where(g => g.Contains(this)).ToList<LyncGroup>());

        public ContactEndpoint CreateContactEndpoint(string uri)
        {
            if (!uri.Contains(":")) uri = "tel:" + Regex.Replace(uri, "[^0-9+*#]", "");
            return new ContactEndpoint(uri, manager.EndpointType(uri), uri.Substring(4));
        }

        public bool CanChangeSetting(ContactSetting contactSetting) => true;

        public IAsyncResult BeginChangeSetting(ContactSetting contactSetting, object value, AsyncCallback callback, object state) => Op.Do(() =>
        {
            settings[contactSetting] = value;
            SettingChanged?.Invoke(this, new ContactSettingChangedEventArgs());
        }, callback, state);
        public void EndChangeSetting(IAsyncResult ar) => Op.End<object>(ar);

        public IAsyncResult BeginMoveToGroup(LyncGroup toGroup, LyncGroup fromGroup, AsyncCallback callback, object state) => Op.Do(() =>
        {
            Op.Need(toGroup.CanInvoke(GroupAction.Add, this), "Moving the contact");
            fromGroup?.Remove(this);
            toGroup.Add(this);
        }, callback, state);
        public void EndMoveToGroup(IAsyncResult ar) => Op.End<object>(ar);

        // Door for tests (the directory behind the client): the contact's manager, or none.
        public void SetManager(Contact manager) => reportsTo = manager;
        Contact reportsTo;

        // The organization chart as the directory gives it from each contact's manager: the managers upward from the direct one,
        // the manager's other direct reports, and the contacts whose manager this one is.
        public IAsyncResult BeginGetOrganizationInformation(OrganizationStructureTypes t, AsyncCallback callback, object state) => Op.Get(() =>
        {
            var managers = new List<Contact>();
            for (var m = reportsTo; m != null && m != this && !managers.Contains(m); m = m.reportsTo) managers.Add(m);
            var known = manager.Known();
            var peers = reportsTo == null ? new List<Contact>() : known.Where(c => c.reportsTo == reportsTo && c != this).ToList();
            var directReports = known.Where(c => c.reportsTo == this).ToList();
            return new[] { managers, peers, directReports }.Select(list => new ContactCollection(list)).ToArray();
        }, callback, state);
        public void EndGetOrganizationInformation(out ContactCollection managers, out ContactCollection peers, out ContactCollection directReports, IAsyncResult ar)
        {
            var chart = Op.End<ContactCollection[]>(ar);
            managers = chart[0];
            peers = chart[1];
            directReports = chart[2];
        }
    }

    public class ContactInformationChangedEventArgs : EventArgs
    {
        internal ContactInformationChangedEventArgs(List<ContactInformationType> changed) { ChangedContactInformation = changed; }
        public IEnumerable<ContactInformationType> ChangedContactInformation { get; }
    }

    public class ContactSettingChangedEventArgs : EventArgs { }

    public class ContactSubscription
    {
        readonly List<Contact> contacts = new List<Contact>();

        internal ContactSubscription() { }
        public IList<Contact> Contacts { get { lock (contacts) return contacts.ToList(); } }
        public void AddContacts(IEnumerable<Contact> contacts)
        {
            lock (this.contacts) this.contacts.AddRange(contacts.Except(this.contacts).ToList());
        }
        public void RemoveContact(Contact contact)
        {
            lock (contacts) contacts.Remove(contact);
        }
        // Presence is held in memory and always current, so there is nothing to refresh on a timer.
        public void Subscribe(ContactSubscriptionRefreshRate rate, IEnumerable<ContactInformationType> types) { }
        public void Unsubscribe() { }
    }

    public class SearchResult { }

    public class SearchResults { internal SearchResults(IList<Contact> contacts) { Contacts = contacts; } public IList<Contact> Contacts { get; } }

    public class ContactManager
    {
        readonly Dictionary<string, Contact> contacts = new Dictionary<string, Contact>(StringComparer.OrdinalIgnoreCase);
        readonly List<LyncGroup> groups = new List<LyncGroup>();
        readonly LyncClient client;

        internal ContactManager(LyncClient client)
        {
            this.client = client;
            Groups = new GroupCollection(groups);
            groups.Add(new CustomGroup("Favorites", GroupType.FavoritesGroup));
            groups.Add(new CustomGroup("Other Contacts", GroupType.PersonalGroup));
        }

        internal bool SameDomain(string address) =>
            client.Self == null || address.EndsWith("@" + client.Self.Contact.Uri.Split('@').Last(), StringComparison.OrdinalIgnoreCase);

        // A park orbit is reached as an Automata endpoint, any other tel: URI as a phone, a sip: URI as a Lync endpoint.
        internal ContactEndpointType EndpointType(string uri) =>
            client.ConversationManager?.ParkedAt(uri) != null ? ContactEndpointType.Automata
            : uri.StartsWith("tel:", StringComparison.OrdinalIgnoreCase) ? ContactEndpointType.OtherPhone : ContactEndpointType.Lync;

        public GroupCollection Groups { get; }
        public event EventHandler<GroupCollectionChangedEventArgs> GroupAdded;
        public event EventHandler<GroupCollectionChangedEventArgs> GroupRemoved;

        // Any sip: or tel: URI gives a contact, and so does a phone number as typed (its tel: URI); the same URI always gives the
        // same Contact object.
        public Contact GetContactByUri(string contactUri)
        {
            var uri = contactUri?.Trim() ?? "";
            if (IsPhoneNumber(uri)) uri = "tel:" + Regex.Replace(uri, "[^0-9+*#]", "");
            if (!Regex.IsMatch(uri, "^(sip|tel):.+", RegexOptions.IgnoreCase)) throw new ItemNotFoundException($"No contact has the URI '{contactUri}'.");
            lock (contacts)
            {
                if (!contacts.TryGetValue(uri, out var contact)) contacts.Add(uri, contact = new Contact(this, uri));
                return contact;
            }
        }

        internal List<Contact> Known() { lock (contacts) return contacts.Values.ToList(); }

        static bool IsPhoneNumber(string text) => Regex.IsMatch(text, @"^\+?[0-9][0-9 ()./-]*$");

        public ContactSubscription CreateSubscription() => new ContactSubscription();

        // Searches the contacts this client knows, by URI and display name, and by digits for a phone number; a phone number
        // finds its own tel: contact first.
        public IAsyncResult BeginSearch(string searchString, SearchProviders providers, SearchFields searchFields, SearchOptions searchOptions, uint maxResults,
            AsyncCallback callback, object state) => Op.Get(() =>
        {
            // The providers, search fields and options are ignored in this stub, unlike the Lync
            // SDK, which uses them to choose where and on which fields to search.
            var text = (searchString ?? "").Trim();
            var digits = Regex.Replace(text, "[^0-9]", "");
            var number = IsPhoneNumber(text) ? GetContactByUri(text) : null;
            var known = Known().Where(c => c != number).ToList();
            bool Has(string s, string part) => part.Length > 0 && s != null && s.IndexOf(part, StringComparison.OrdinalIgnoreCase) >= 0;
            return new SearchResults(known.Where(c => Has(c.Uri, text) || Has(c.GetContactInformation(ContactInformationType.DisplayName) as string, text)
                    || digits.Length >= 3 && Has(Regex.Replace(c.Uri, "[^0-9]", ""), digits))
                .Prepend(number).Where(c => c != null).Take((int)Math.Min(maxResults, int.MaxValue)).ToList());
        }, callback, state);
        public SearchResults EndSearch(IAsyncResult ar) => Op.End<SearchResults>(ar);

        public IAsyncResult BeginAddGroup(string groupName, AsyncCallback callback, object state) => Op.Do(() =>
        {
            var group = new CustomGroup(groupName, GroupType.PersonalGroup);
            lock (groups)
            {
                Op.Need(!groups.Any(g => g.Name == groupName), "Adding a group of an existing name");
                groups.Add(group);
            }
            GroupAdded?.Invoke(this, new GroupCollectionChangedEventArgs(group));
        }, callback, state);
        public void EndAddGroup(IAsyncResult ar) => Op.End<object>(ar);

        public IAsyncResult BeginRemoveGroup(LyncGroup group, AsyncCallback callback, object state) => Op.Do(() =>
        {
            Op.Need(group.CanInvoke(GroupAction.RemoveGroup), "Removing the group");
            lock (groups) groups.Remove(group);
            GroupRemoved?.Invoke(this, new GroupCollectionChangedEventArgs(group));
        }, callback, state);
        public void EndRemoveGroup(IAsyncResult ar) => Op.End<object>(ar);

        public IAsyncResult BeginRemoveContactFromAllGroups(Contact contact, AsyncCallback callback, object state) => Op.Do(() =>
        {
            foreach (var group in Groups.Where(g => g.CanInvoke(GroupAction.Remove, contact)).ToList()) group.Remove(contact);
        }, callback, state);
        public void EndRemoveContactFromAllGroups(IAsyncResult ar) => Op.End<object>(ar);
    }
}

namespace Microsoft.Lync.Model.Group
{
    public class ContactCollection : ReadOnlyCollection<Contact>
    {
        internal ContactCollection(IList<Contact> list) : base(list) { }
    }

    public class GroupCollection : ReadOnlyCollection<Group>
    {
        internal GroupCollection(IList<Group> list) : base(list) { }
    }

    public class Group : ContactCollection
    {
        internal Group(string name, GroupType type) : base(new List<Contact>())
        {
            Name = name;
            Type = type;
        }

        public string Name { get; internal set; }
        public GroupType Type { get; }
        public event EventHandler<GroupMemberChangedEventArgs> ContactAdded;
        public event EventHandler<GroupMemberChangedEventArgs> ContactRemoved;
        public event EventHandler<GroupNameChangedEventArgs> NameChanged;

        public bool CanInvoke(GroupAction action)
        {
            if (action == GroupAction.RenameGroup || action == GroupAction.RemoveGroup) return Type == GroupType.PersonalGroup;
            return Type == GroupType.PersonalGroup || Type == GroupType.FavoritesGroup;
        }

        public bool CanInvoke(GroupAction action, Contact contact) =>
            CanInvoke(action) && (action == GroupAction.Add ? !Contains(contact) : action != GroupAction.Remove || Contains(contact));

        internal void Add(Contact contact)
        {
            lock (Items) if (Items.Contains(contact)) return; else Items.Add(contact);
            ContactAdded?.Invoke(this, new GroupMemberChangedEventArgs(contact));
        }

        internal void Remove(Contact contact)
        {
            lock (Items) if (!Items.Remove(contact)) return;
            ContactRemoved?.Invoke(this, new GroupMemberChangedEventArgs(contact));
        }

        internal void Rename(string newName)
        {
            Name = newName;
            NameChanged?.Invoke(this, new GroupNameChangedEventArgs(newName));
        }

        public IAsyncResult BeginAddContact(Contact contact, AsyncCallback callback, object state) => Op.Do(() =>
        {
            Op.Need(CanInvoke(GroupAction.Add, contact), "Adding the contact");
            Add(contact);
        }, callback, state);
        public void EndAddContact(IAsyncResult ar) => Op.End<object>(ar);

        public IAsyncResult BeginRemoveContact(Contact contact, AsyncCallback callback, object state) => Op.Do(() =>
        {
            Op.Need(CanInvoke(GroupAction.Remove, contact), "Removing the contact");
            Remove(contact);
        }, callback, state);
        public void EndRemoveContact(IAsyncResult ar) => Op.End<object>(ar);
    }

    public class CustomGroup : Group
    {
        internal CustomGroup(string name, GroupType type) : base(name, type) { }

        public IAsyncResult BeginRename(string newName, AsyncCallback callback, object state) => Op.Do(() =>
        {
            Op.Need(CanInvoke(GroupAction.RenameGroup), "Renaming the group");
            Rename(newName);
        }, callback, state);
        public void EndRename(IAsyncResult ar) => Op.End<object>(ar);
    }

    public class DistributionGroup : Group
    {
        internal DistributionGroup(string name) : base(name, GroupType.DistributionGroup) { }

        public bool IsExpanded { get; private set; }
        /// <summary>
        /// Expanding only sets IsExpanded in this stub and fetches no members, so the group keeps
        /// the contacts it already held, unlike the Lync SDK, which loads the distribution group's
        /// members from the directory.
        /// </summary>
        public IAsyncResult BeginExpand(AsyncCallback callback, object state) => Op.Do(() => IsExpanded = true, callback, state);
        public void EndExpand(IAsyncResult ar) => Op.End<object>(ar);
        public IAsyncResult BeginGetAllMembers(AsyncCallback callback, object state) => Op.Get(() => new ContactCollection(this.ToList()), callback, state);
        public ContactCollection EndGetAllMembers(IAsyncResult ar) => Op.End<ContactCollection>(ar);
    }

    public class GroupCollectionChangedEventArgs : EventArgs
    {
        internal GroupCollectionChangedEventArgs(Group group) { Group = group; }
        public Group Group { get; }
    }

    public class GroupMemberChangedEventArgs : EventArgs
    {
        internal GroupMemberChangedEventArgs(Contact contact) { Contact = contact; }
        public Contact Contact { get; }
    }

    public class GroupNameChangedEventArgs : EventArgs
    {
        internal GroupNameChangedEventArgs(string newName) { NewName = newName; }
        public string NewName { get; }
    }
}
