// Stand-in for the Dynamics CRM tooling connector (Microsoft.Xrm.Tooling.Connector): CrmServiceClient,
// CrmDataTypeWrapper and CrmFieldType. CRM is a server that is not rebuilt: the client keeps the
// records that Create and CreateAnnotation add in memory, for the life of the process, and runs
// fetch searches over them (entity, attributes and aliases, filters, link-entities, order).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;
using System.Xml.Linq;
using Microsoft.Xrm.Sdk;

namespace Microsoft.Xrm.Tooling.Connector
{
    public enum CrmFieldType { String }

    public class CrmDataTypeWrapper
    {
        public CrmDataTypeWrapper(object data, CrmFieldType CrmFieldType) { Value = data; Type = CrmFieldType; }
        public object Value { get; set; }
        public CrmFieldType Type { get; set; }
    }

    public class CrmServiceClient
    {
        static readonly List<Entity> records = new List<Entity>();
        static readonly Guid myUserId = Guid.NewGuid();

        /// <summary>
        /// Always true in this stub, whereas the real client is ready only after a successful
        /// connection.
        /// </summary>
        public bool IsReady { get; } = true;

        public Guid GetMyCrmUserId() => myUserId;

        /// <summary>
        /// The caller's own Entity object is stored, so changing it afterwards changes the stored
        /// record, unlike the real client, which sends the record to the server.
        /// </summary>
        public Guid Create(Entity entity)
        {
            if (entity.Id == Guid.Empty) entity.Id = Guid.NewGuid();
            entity[entity.LogicalName + "id"] = entity.Id;
            lock (records) records.Add(entity);
            return entity.Id;
        }

        public Guid CreateAnnotation(string targetEntityTypeName, Guid targetEntityId, Dictionary<string, CrmDataTypeWrapper> fieldList, Guid batchId = default(Guid))
        {
            var note = new Entity("annotation");
            note["objectid"] = new EntityReference(targetEntityTypeName, targetEntityId);
            note["objecttypecode"] = targetEntityTypeName;
            foreach (var f in fieldList) note[f.Key] = f.Value.Value;
            return Create(note);
        }

        public bool CloseActivity(string activityEntityType, Guid activityId, string stateCode, string statusCode, Guid batchId = default(Guid))
        {
            Entity act;
            lock (records) act = records.FirstOrDefault(r => r.LogicalName == activityEntityType && r.Id == activityId);
            if (act == null) return false;
            // State and status are kept as the strings passed in, whereas CRM holds them as option
            // set values; Key reduces both to text, so a filter compares them the same way.
            act["statecode"] = stateCode;
            act["statuscode"] = statusCode;
            return true;
        }

        public EntityCollection GetEntityDataByFetchSearchEC(string fetchXml, Guid batchId = default(Guid))
        {
            var main = XElement.Parse(fetchXml).Element("entity");
            List<Entity> all;
            lock (records) all = records.ToList();
            // A row binds each entity element of the query to one record (null for an outer link without a match).
            var rows = Candidates(all, main).Select(r => new Dictionary<XElement, Entity> { { main, r } }).ToList();
            foreach (var link in main.Descendants("link-entity"))
            {
                bool outer = (string)link.Attribute("link-type") == "outer";
                rows = rows.SelectMany(row =>
                {
                    var parent = row[link.Parent];
                    var found = parent == null ? new List<Entity>() : Candidates(all, link).Where(r => Key(Get(r, (string)link.Attribute("from"))) is string k && k == Key(Get(parent, (string)link.Attribute("to")))).ToList();
                    if (found.Count == 0 && outer) found.Add(null);
                    return found.Select(r => new Dictionary<XElement, Entity>(row) { { link, r } });
                }).ToList();
            }
            foreach (var order in main.Elements("order").Reverse())
            {
                string attr = (string)order.Attribute("attribute");
                Func<Dictionary<XElement, Entity>, string> key = row => Key(Get(row[main], attr)) ?? "";
                // Keys compare as text ignoring case, so numbers sort as strings ("10" before "9")
                // where CRM sorts them by value; order elements inside a link-entity, which CRM
                // honours, are not read here.
                rows = ((string)order.Attribute("descending") == "true" ? rows.OrderByDescending(key, StringComparer.OrdinalIgnoreCase) : rows.OrderBy(key, StringComparer.OrdinalIgnoreCase)).ToList();
            }
            var result = new EntityCollection { EntityName = (string)main.Attribute("name") };
            foreach (var row in rows) result.Entities.Add(Output(row, main));
            return result;
        }

        static IEnumerable<Entity> Candidates(List<Entity> all, XElement entityEl) =>
            all.Where(r => r.LogicalName == (string)entityEl.Attribute("name") && entityEl.Elements("filter").All(f => Matches(f, r)));

        static Entity Output(Dictionary<XElement, Entity> row, XElement main)
        {
            var rec = row[main];
            var e = new Entity(rec.LogicalName) { Id = rec.Id };
            foreach (var b in row.Where(b => b.Value != null))
            {
                bool isMain = b.Key == main;
                string prefix = (string)b.Key.Attribute("alias") ?? (string)b.Key.Attribute("name");
                var names = b.Key.Element("all-attributes") != null
                    ? b.Value.Attributes.Keys.Select(n => new XElement("attribute", new XAttribute("name", n)))
                    : b.Key.Elements("attribute");
                foreach (var a in names)
                {
                    string name = (string)a.Attribute("name"), alias = (string)a.Attribute("alias");
                    if (!b.Value.Attributes.Contains(name)) continue;
                    object v = b.Value[name];
                    if (isMain && alias == null) e[name] = v;
                    else e[alias ?? prefix + "." + name] = new AliasedValue(b.Value.LogicalName, name, v);
                }
            }
            return e;
        }

        static bool Matches(XElement filter, Entity r)
        {
            var parts = filter.Elements().Where(x => x.Name == "condition" || x.Name == "filter")
                .Select(x => x.Name == "filter" ? Matches(x, r) : Condition(x, r));
            return (string)filter.Attribute("type") == "or" ? parts.Any(p => p) : parts.All(p => p);
        }

        static bool Condition(XElement c, Entity r)
        {
            string op = (string)c.Attribute("operator"), want = (string)c.Attribute("value");
            string have = Key(Get(r, (string)c.Attribute("attribute")));
            switch (op)
            {
                case "null": return have == null;
                case "not-null": return have != null;
                case "eq": return have != null && string.Equals(have, want, StringComparison.OrdinalIgnoreCase);
                case "ne": return !string.Equals(have, want, StringComparison.OrdinalIgnoreCase);
                case "like": return have != null && Like(have, want);
                case "not-like": return have == null || !Like(have, want);
                // Operators CRM accepts beyond these six, such as in, gt or lt, throw in this
                // stub.
                default: throw new NotSupportedException("Fetch condition operator " + op);
            }
        }

        static bool Like(string s, string pattern) =>
            Regex.IsMatch(s, "^" + Regex.Escape(pattern).Replace("%", ".*").Replace("_", ".") + "$", RegexOptions.IgnoreCase | RegexOptions.Singleline);

        static object Get(Entity r, string attribute) => r.Attributes.Contains(attribute) ? r[attribute] : null;

        // The value as the query compares it: references by their ID, option sets and money by their value.
        static string Key(object v)
        {
            switch (v)
            {
                case null: return null;
                case EntityReference er: return er.Id.ToString();
                case OptionSetValue o: return o.Value.ToString(CultureInfo.InvariantCulture);
                case Money m: return m.Value.ToString(CultureInfo.InvariantCulture);
                case bool b: return b ? "1" : "0";
                default: return Convert.ToString(v, CultureInfo.InvariantCulture);
            }
        }
    }
}
