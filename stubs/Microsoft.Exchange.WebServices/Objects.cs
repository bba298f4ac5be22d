// Stand-in for the EWS managed API (Microsoft.Exchange.WebServices.Data): folders, items, contacts, ids, property
// definitions and sets, views, search filters and find results, as the program calls them. Each object keeps its
// properties by name, so the search filters and the in-memory store read them the same way.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;

namespace Microsoft.Exchange.WebServices.Data
{
    public enum WellKnownFolderName { Contacts = 1, MsgFolderRoot, PublicFoldersRoot, Root, VoiceMail, Calendar }
    public enum BodyType { HTML, Text }
    public enum ConflictResolutionMode { NeverOverwrite, AutoResolve, AlwaysOverwrite }
    public enum FolderTraversal { Shallow, Deep }
    public enum BasePropertySet { IdOnly, FirstClassProperties }
    public enum LogicalOperator { And, Or }
    public enum MapiPropertyType { Binary, Boolean }
    [Flags] public enum EffectiveRights { None = 0, Read = 1 }
    public enum EmailAddressKey { EmailAddress1 }
    public enum ImAddressKey { ImAddress1 }
    public enum PhoneNumberKey { BusinessPhone, BusinessPhone2, CompanyMainPhone, MobilePhone, OtherTelephone, PrimaryPhone }

    internal interface IPropertyCopy { object Copy(); }

    public abstract class ServiceObject
    {
        internal Dictionary<string, object> Props = new Dictionary<string, object>();
        internal Node Node;
        internal ServiceObject(ExchangeService service) { Service = service; }
        public ExchangeService Service { get; internal set; }

        internal T Get<T>(string name) => Props.TryGetValue(name, out object v) && v != null ? (T)v : default(T);
        internal void Set(string name, object value) => Props[name] = value;
        internal T GetOrAdd<T>(string name) where T : new() => Props.TryGetValue(name, out object v) ? (T)v : (T)(Props[name] = new T());

        internal ServiceObject Copy(ExchangeService service, Node node)
        {
            var o = (ServiceObject)MemberwiseClone();
            o.Props = Props.ToDictionary(p => p.Key, p => p.Value is IPropertyCopy c ? c.Copy() : p.Value);
            o.Service = service;
            o.Node = node;
            return o;
        }

        public bool TryGetProperty<T>(PropertyDefinitionBase propertyDefinition, out T propertyValue)
        {
            if (propertyDefinition.ValueOf(this) is T v) { propertyValue = v; return true; }
            propertyValue = default(T);
            return false;
        }

        /// <summary>
        /// The given property set is ignored and every stored property is reloaded, unlike the EWS
        /// managed API, which loads only the properties the set names.
        /// </summary>
        public void Load(PropertySet propertySet)
        {
            Service.Request(this is Item ? "GetItem" : "GetFolder");
            Store.Reload(this);
        }
    }

    public class Folder : ServiceObject
    {
        public Folder(ExchangeService service) : base(service) { }
        public static Folder Bind(ExchangeService service, FolderId id)
        {
            service.Request("GetFolder");
            return Store.Bind(service, id);
        }
        public static Folder Bind(ExchangeService service, WellKnownFolderName name) => Bind(service, new FolderId(name, null));

        public FolderId Id => Node == null ? null : new FolderId(Node.UniqueId);
        public string DisplayName { get => Get<string>("DisplayName"); set => Set("DisplayName", value); }
        public int TotalCount => Get<int>("TotalCount");
        public int UnreadCount => Get<int>("UnreadCount");
        public EffectiveRights EffectiveRights => Get<EffectiveRights>("EffectiveRights");
        public WellKnownFolderName? WellKnownFolderName => Get<WellKnownFolderName?>("WellKnownFolderName");

        public void Save(FolderId parentFolderId)
        {
            Service.Request("CreateFolder");
            Store.Create(this, parentFolderId);
        }
    }

    public class ContactsFolder : Folder
    {
        public ContactsFolder(ExchangeService service) : base(service) { Set("FolderClass", "IPF.Contact"); }
    }

    public class Item : ServiceObject
    {
        internal Item(ExchangeService service) : base(service) { }
        public ItemId Id => Node == null ? null : new ItemId(Node.UniqueId);
        // The server keeps a text copy of the body, which TextBody reads.
        public MessageBody Body { get => Get<MessageBody>("Body"); set { Set("Body", value); Set("TextBody", value?.Text); } }
        public bool IsRead { get => Get<bool>("IsRead"); set => Set("IsRead", value); }

        public void Save(FolderId parentFolderId)
        {
            Service.Request("CreateItem");
            Store.Create(this, parentFolderId);
        }

        /// <summary>
        /// The conflict resolution mode is ignored and the stored copy is simply replaced, whereas
        /// in the EWS managed API it decides whether conflicting server-side changes are
        /// overwritten, resolved automatically or make the update fail.
        /// </summary>
        public void Update(ConflictResolutionMode conflictResolutionMode)
        {
            Service.Request("UpdateItem");
            Store.Update(this);
        }
    }

    public class Contact : Item
    {
        public Contact(ExchangeService service) : base(service) { }
        public static Contact Bind(ExchangeService service, ItemId id)
        {
            service.Request("GetItem");
            return Store.BindItem<Contact>(service, id);
        }
        public string DisplayName { get => Get<string>("DisplayName"); set => Set("DisplayName", value); }
        public string GivenName { get => Get<string>("GivenName"); set => Set("GivenName", value); }
        public string Surname { get => Get<string>("Surname"); set => Set("Surname", value); }
        public string JobTitle { get => Get<string>("JobTitle"); set => Set("JobTitle", value); }
        public string CompanyName { get => Get<string>("CompanyName"); set => Set("CompanyName", value); }
        public string Department { get => Get<string>("Department"); set => Set("Department", value); }
        public string OfficeLocation { get => Get<string>("OfficeLocation"); set => Set("OfficeLocation", value); }
        public string AssistantName { get => Get<string>("AssistantName"); set => Set("AssistantName", value); }
        public EmailAddressDictionary EmailAddresses => GetOrAdd<EmailAddressDictionary>("EmailAddresses");
        public ImAddressDictionary ImAddresses => GetOrAdd<ImAddressDictionary>("ImAddresses");
        public PhoneNumberDictionary PhoneNumbers => GetOrAdd<PhoneNumberDictionary>("PhoneNumbers");
        public TextBody TextBody => new TextBody(Get<string>("TextBody") ?? "");
    }

    public class Appointment : Item
    {
        public Appointment(ExchangeService service) : base(service) { }
        public DateTime Start { get => Get<DateTime>("Start"); set => Set("Start", value); }
        public DateTime End { get => Get<DateTime>("End"); set => Set("End", value); }
        public string Subject { get => Get<string>("Subject"); set => Set("Subject", value); }
        public LegacyFreeBusyStatus LegacyFreeBusyStatus { get => Get<LegacyFreeBusyStatus>("LegacyFreeBusyStatus"); set => Set("LegacyFreeBusyStatus", value); }
    }

    public sealed class MessageBody
    {
        public MessageBody(BodyType bodyType, string text) { BodyType = bodyType; Text = text; }
        public BodyType BodyType { get; }
        public string Text { get; }
        public override string ToString() => Text;
    }

    public sealed class TextBody
    {
        private readonly string text;
        internal TextBody(string text) { this.text = text; }
        public override string ToString() => text;
    }

    public sealed class EmailAddress
    {
        public EmailAddress(string address) { Address = address; }
        public string Address { get; }
    }

    public abstract class DictionaryProperty<TKey, TValue> : IPropertyCopy
    {
        private Dictionary<TKey, TValue> entries = new Dictionary<TKey, TValue>();
        public TValue this[TKey key] { get => entries[key]; set => entries[key] = value; }
        public bool TryGetValue(TKey key, out TValue value) => entries.TryGetValue(key, out value);
        object IPropertyCopy.Copy()
        {
            var c = (DictionaryProperty<TKey, TValue>)MemberwiseClone();
            c.entries = new Dictionary<TKey, TValue>(entries);
            return c;
        }
    }
    public sealed class EmailAddressDictionary : DictionaryProperty<EmailAddressKey, EmailAddress> { }
    public sealed class ImAddressDictionary : DictionaryProperty<ImAddressKey, string> { }
    public sealed class PhoneNumberDictionary : DictionaryProperty<PhoneNumberKey, string> { }

    public sealed class FolderId
    {
        internal readonly WellKnownFolderName? FolderName;
        internal readonly string Mailbox;
        public FolderId(string uniqueId) { UniqueId = uniqueId; }
        public FolderId(WellKnownFolderName folderName, string mailbox) { FolderName = folderName; Mailbox = mailbox; }
        public string UniqueId { get; }
        public override bool Equals(object obj) => obj is FolderId f && f.UniqueId == UniqueId && f.FolderName == FolderName && string.Equals(f.Mailbox, Mailbox, StringComparison.OrdinalIgnoreCase);
        public override int GetHashCode() => (UniqueId ?? FolderName.ToString()).GetHashCode();
    }

    public sealed class ItemId
    {
        public ItemId(string uniqueId) { UniqueId = uniqueId; }
        public string UniqueId { get; }
    }

    public abstract class PropertyDefinitionBase
    {
        internal abstract object ValueOf(ServiceObject o);
    }

    public sealed class PropertyDefinition : PropertyDefinitionBase
    {
        private readonly string name;
        internal PropertyDefinition(string name) { this.name = name; }
        internal override object ValueOf(ServiceObject o) => o.Get<object>(name);
    }

    public sealed class ExtendedPropertyDefinition : PropertyDefinitionBase
    {
        private readonly string key;
        private readonly MapiPropertyType type;
        public ExtendedPropertyDefinition(int tag, MapiPropertyType type) { key = "Tag" + tag; this.type = type; }
        // A Boolean property nobody has set reads as False.
        internal override object ValueOf(ServiceObject o) => o.Get<object>(key) ?? (type == MapiPropertyType.Boolean ? (object)false : null);
    }

    public static class FolderSchema
    {
        public static readonly PropertyDefinition Id = new PropertyDefinition("Id");
        public static readonly PropertyDefinition DisplayName = new PropertyDefinition("DisplayName");
        public static readonly PropertyDefinition FolderClass = new PropertyDefinition("FolderClass");
        public static readonly PropertyDefinition TotalCount = new PropertyDefinition("TotalCount");
        public static readonly PropertyDefinition EffectiveRights = new PropertyDefinition("EffectiveRights");
        public static readonly PropertyDefinition WellKnownFolderName = new PropertyDefinition("WellKnownFolderName");
    }

    public static class ItemSchema
    {
        public static readonly PropertyDefinition Body = new PropertyDefinition("Body");
        public static readonly PropertyDefinition TextBody = new PropertyDefinition("TextBody");
    }

    public static class ContactSchema
    {
        public static readonly PropertyDefinition DisplayName = new PropertyDefinition("DisplayName");
        public static readonly PropertyDefinition AssistantName = new PropertyDefinition("AssistantName");
    }

    // The in-memory server always returns every property, so the set is only kept.
    public sealed class PropertySet
    {
        internal readonly BasePropertySet BasePropertySet;
        internal readonly PropertyDefinitionBase[] AdditionalProperties;
        public PropertySet(params PropertyDefinitionBase[] additionalProperties) : this(BasePropertySet.IdOnly, additionalProperties) { }
        public PropertySet(BasePropertySet basePropertySet, params PropertyDefinitionBase[] additionalProperties)
        {
            BasePropertySet = basePropertySet;
            AdditionalProperties = additionalProperties;
        }
    }

    public sealed class FolderView
    {
        internal readonly int PageSize;
        public FolderView(int pageSize) { PageSize = pageSize; }
        public PropertySet PropertySet { get; set; }
        public FolderTraversal Traversal { get; set; }
    }

    public sealed class ItemView
    {
        internal readonly int PageSize;
        public ItemView(int pageSize) { PageSize = pageSize; }
        public PropertySet PropertySet { get; set; }
        public int Offset { get; set; }
    }

    public sealed class FindFoldersResults : IEnumerable<Folder>
    {
        internal FindFoldersResults(IList<Folder> folders) { Folders = new Collection<Folder>(folders); }
        public Collection<Folder> Folders { get; }
        public IEnumerator<Folder> GetEnumerator() => Folders.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public sealed class FindItemsResults<T> : IEnumerable<T> where T : Item
    {
        internal FindItemsResults(IList<T> items, bool moreAvailable) { Items = new Collection<T>(items); MoreAvailable = moreAvailable; }
        public Collection<T> Items { get; }
        public bool MoreAvailable { get; }
        public IEnumerator<T> GetEnumerator() => Items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public abstract class SearchFilter
    {
        internal abstract bool Matches(ServiceObject o);

        public sealed class IsEqualTo : SearchFilter
        {
            private readonly PropertyDefinitionBase property;
            private readonly object value;
            public IsEqualTo(PropertyDefinitionBase propertyDefinition, object value) { property = propertyDefinition; this.value = value; }
            internal override bool Matches(ServiceObject o)
            {
                object v = property.ValueOf(o);
                return v is string s && value is string t ? string.Equals(s, t, StringComparison.OrdinalIgnoreCase) : Equals(v, value);
            }
        }

        public sealed class ContainsSubstring : SearchFilter
        {
            private readonly PropertyDefinitionBase property;
            private readonly string value;
            public ContainsSubstring(PropertyDefinitionBase propertyDefinition, string value) { property = propertyDefinition; this.value = value; }
            internal override bool Matches(ServiceObject o) => property.ValueOf(o) is string s && s.IndexOf(value ?? "", StringComparison.OrdinalIgnoreCase) >= 0;
        }

        public sealed class SearchFilterCollection : SearchFilter
        {
            private readonly LogicalOperator logicalOperator;
            private readonly SearchFilter[] filters;
            public SearchFilterCollection(LogicalOperator logicalOperator, params SearchFilter[] searchFilters) { this.logicalOperator = logicalOperator; filters = searchFilters; }
            internal override bool Matches(ServiceObject o) => logicalOperator == LogicalOperator.And ? filters.All(f => f.Matches(o)) : filters.Any(f => f.Matches(o));
        }
    }
}
