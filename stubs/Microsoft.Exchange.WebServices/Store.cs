// Stand-in for the Exchange server the EWS managed API talks to: an in-memory store shared by every ExchangeService.
// Each mailbox (the signed-in one has no address, others are named by SMTP address) gets Root, MsgFolderRoot,
// Contacts and VoiceMail on first use; public folders form one tree under PublicFoldersRoot. Callers get copies,
// so what they hold changes only on Load.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Microsoft.Exchange.WebServices.Data
{
    /// <summary>
    /// Holds folders and items in memory in place of an Exchange server. Each Node keeps a master
    /// object plus its child folders and items, and callers only ever receive copies made by
    /// Snapshot. Changes to items raise Changed once the lock is released.
    /// </summary>
    internal sealed class Node
    {
        internal string UniqueId, Mailbox;
        internal ServiceObject Master;
        internal readonly List<Node> Folders = new List<Node>(), Items = new List<Node>();
    }

    internal static class Store
    {
        private static readonly object gate = new object();
        private static readonly Dictionary<string, Node> ids = new Dictionary<string, Node>();
        private static readonly Dictionary<string, Node[]> mailboxes = new Dictionary<string, Node[]>(StringComparer.OrdinalIgnoreCase);
        private static Node publicRoot;
        internal static readonly ExchangeServerInfo ServerInfo = new ExchangeServerInfo(15, "15.00.0000.000");
        // Raised outside the lock with the folder, the item and what happened to it.
        internal static event Action<Node, Node, EventType> Changed;

        private static Node Add(Node parent, ServiceObject master, string mailbox)
        {
            var n = new Node { UniqueId = Guid.NewGuid().ToString("N"), Mailbox = mailbox, Master = master };
            master.Node = n;
            ids[n.UniqueId] = n;
            if (parent != null) (master is Item ? parent.Items : parent.Folders).Add(n);
            return n;
        }

        private static Node WellKnown(Node parent, Folder f, WellKnownFolderName name, string mailbox)
        {
            f.Set("DisplayName", name.ToString());
            f.Set("WellKnownFolderName", name);
            // Folders here report only Read rights, even in the signed-in user's own mailbox,
            // where Exchange gives the owner full rights.
            f.Set("EffectiveRights", EffectiveRights.Read);
            return Add(parent, f, mailbox);
        }

        private static Node Resolve(FolderId id)
        {
            if (id.UniqueId != null)
                return ids.TryGetValue(id.UniqueId, out Node n) && n.Master is Folder ? n : throw NotFound();
            if (id.FolderName == WellKnownFolderName.PublicFoldersRoot)
                return publicRoot ?? (publicRoot = WellKnown(null, new Folder(null), WellKnownFolderName.PublicFoldersRoot, null));
            string mailbox = id.Mailbox ?? "";
            if (!mailboxes.TryGetValue(mailbox, out Node[] m))
            {
                Node root = WellKnown(null, new Folder(null), WellKnownFolderName.Root, mailbox);
                Node top = WellKnown(root, new Folder(null), WellKnownFolderName.MsgFolderRoot, mailbox);
                mailboxes[mailbox] = m = new[] { root, top, WellKnown(top, new ContactsFolder(null), WellKnownFolderName.Contacts, mailbox),
                                                 WellKnown(root, new Folder(null), WellKnownFolderName.VoiceMail, mailbox),
                                                 WellKnown(top, new Folder(null), WellKnownFolderName.Calendar, mailbox) };
            }
            // A mailbox has just these five folders. Asking for any other well-known folder, such
            // as Inbox, makes First throw InvalidOperationException, where Exchange has that
            // folder in every mailbox.
            return m.First(n => ((Folder)n.Master).WellKnownFolderName == id.FolderName);
        }

        private static ServiceResponseException NotFound() => new ServiceResponseException("The specified object was not found in the store.");

        private static T Snapshot<T>(Node n, ExchangeService service) where T : ServiceObject
        {
            var o = n.Master.Copy(service, n);
            if (o is Folder)
            {
                o.Set("TotalCount", n.Items.Count);
                o.Set("UnreadCount", n.Items.Count(i => !i.Master.Get<bool>("IsRead")));
            }
            return (T)o;
        }

        private static IEnumerable<Node> Descendants(Node n) => n.Folders.SelectMany(f => new[] { f }.Concat(Descendants(f)));

        internal static Folder Bind(ExchangeService service, FolderId id)
        {
            lock (gate) return Snapshot<Folder>(Resolve(id), service);
        }

        internal static List<T> Find<T>(ExchangeService service, FolderId parentId, SearchFilter filter, int offset, int pageSize, bool deep, bool items, out bool moreAvailable) where T : ServiceObject
        {
            lock (gate)
            {
                Node parent = Resolve(parentId);
                var found = (items ? parent.Items : deep ? Descendants(parent) : parent.Folders)
                    .Select(n => Snapshot<T>(n, service)).Where(o => filter == null || filter.Matches(o)).ToList();
                var page = found.Skip(offset).Take(pageSize).ToList();
                moreAvailable = offset + page.Count < found.Count;
                return page;
            }
        }

        internal static void Create(ServiceObject o, FolderId parentId)
        {
            Node parent, n;
            lock (gate)
            {
                if (o.Node != null) throw new ServiceLocalException("This object has already been saved.");
                parent = Resolve(parentId);
                n = Add(parent, o.Copy(null, null), parent.Mailbox);
                if (o is Folder) n.Master.Set("EffectiveRights", EffectiveRights.Read);
                o.Node = n;
            }
            if (o is Item) Changed?.Invoke(parent, n, EventType.Created);
        }

        internal static T BindItem<T>(ExchangeService service, ItemId id) where T : Item
        {
            lock (gate)
                return id?.UniqueId != null && ids.TryGetValue(id.UniqueId, out Node n) && n.Master is T ? Snapshot<T>(n, service) : throw NotFound();
        }

        internal static void Update(ServiceObject o)
        {
            Node parent;
            lock (gate)
            {
                if (o.Node == null || !ids.ContainsKey(o.Node.UniqueId)) throw NotFound();
                o.Node.Master.Props = o.Copy(null, null).Props;
                parent = ids.Values.First(f => f.Items.Contains(o.Node));
            }
            Changed?.Invoke(parent, o.Node, EventType.Modified);
        }

        // Appointments of the mailbox's calendar that overlap the window.
        internal static List<Appointment> Calendar(string mailbox, DateTime start, DateTime end)
        {
            lock (gate)
                return Resolve(new FolderId(WellKnownFolderName.Calendar, mailbox)).Items.Select(n => n.Master).OfType<Appointment>()
                    .Where(a => a.Start < end && a.End > start).OrderBy(a => a.Start).ToList();
        }

        internal static void Reload(ServiceObject o)
        {
            lock (gate)
            {
                if (o.Node == null || !ids.ContainsKey(o.Node.UniqueId)) throw NotFound();
                o.Props = Snapshot<ServiceObject>(o.Node, o.Service).Props;
            }
        }

        internal static HashSet<string> FolderUniqueIds(IEnumerable<FolderId> folderIds)
        {
            lock (gate) return new HashSet<string>(folderIds.Select(f => Resolve(f).UniqueId));
        }
    }
}
