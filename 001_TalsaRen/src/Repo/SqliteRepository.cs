using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using System.Threading.Tasks;
using Microsoft.EntityFrameworkCore;
using TalsaRen.Context;
using TalsaRen.Model;

namespace TalsaRen.Repo
{
    /// <summary>
    /// IRepository over the SQLite cache and store in one folder. Each call opens its own context,
    /// so calls from several threads share none. The Task members run EF's synchronous calls on
    /// the thread pool: Microsoft.Data.Sqlite does its work synchronously anyway, and EF 3.1's
    /// async path fails under Mono (two ValueTask types).
    /// </summary>
    public class SqliteRepository : IRepository
    {
        private readonly string _folderPath;

        public SqliteRepository(string folderPath)
        {
            _folderPath = folderPath;
        }

        /// <summary>
        /// Adds new EWS contacts and updates stored ones of the same type and EWSId. Only after a
        /// completed download are stored contacts of that type that the list lacks deleted.
        /// </summary>
        public Task SyncExtContactsToDb(List<ContactExternal> contacts, bool downloadCompleted) => Task.Run(() => Cache(db =>
        {
            var stored = db.ContactExternals_EWS.ToList();
            foreach (var byType in contacts.OfType<ContactExternal_EWS>().GroupBy(c => c.GetType()))
            {
                var ofType = stored.Where(c => c.GetType() == byType.Key).ToList();
                var byId = ofType.Where(c => c.EWSId != null).GroupBy(c => c.EWSId).ToDictionary(g => g.Key, g => g.First());
                var kept = new HashSet<ContactExternal_EWS>();
                foreach (var contact in byType)
                {
                    if (contact.EWSId != null && byId.TryGetValue(contact.EWSId, out var old))
                    {
                        CopyOnto(db, old, contact);
                        kept.Add(old);
                    }
                    else
                        db.Add(contact);
                }
                if (downloadCompleted)
                    db.RemoveRange(ofType.Where(c => !kept.Contains(c)));
            }
            return db.SaveChanges();
        }));

        public Task<List<T>> LoadDbContactsChunked<T>(int offset, int pageSize, Expression<Func<T, bool>> where) where T : ContactExternal_EWS =>
            Task.Run(() => Cache(db => db.Set<T>().AsNoTracking().Where(where).OrderBy(c => c.ContactExternalId).Skip(offset).Take(pageSize).ToList()));

        public Task DeleteAllContacts<T>() where T : ContactExternal => Task.Run(() => Cache(db =>
        {
            db.RemoveRange(db.Set<T>().ToList());
            return db.SaveChanges();
        }));

        public void UpdateExtContact(ContactExternal_GAL contact, string folderPath)
        {
            using var db = new SqliteCacheContext(folderPath);
            var old = db.ContactExternals_GAL.FirstOrDefault(c => c.EWSId == contact.EWSId);
            if (old == null)
                db.Add(contact);
            else
                CopyOnto(db, old, contact);
            db.SaveChanges();
        }

        /// <summary>
        /// Gives the new copy the stored row's key and creation stamp, then writes its values onto the
        /// stored row; only changed columns are updated.
        /// </summary>
        private static void CopyOnto(DbContext db, ContactExternal old, ContactExternal contact)
        {
            contact.ContactExternalId = old.ContactExternalId;
            contact.CreatedDate = old.CreatedDate;
            db.Entry(old).CurrentValues.SetValues(contact);
        }

        public void AddDbCallRecord(CallDetailRecord record) => Store(db => db.Add(record));

        public Task AddRangeOfCallRecordsAsync(IEnumerable<CallDetailRecord> records) => Task.Run(() => Store(db => db.CallDetailRecords.AddRange(records)));

        public Task<List<CallDetailRecord>> LoadDbCallRecordsAsync(Expression<Func<CallDetailRecord, bool>> where) =>
            Task.Run(() => Load(db => db.CallDetailRecords.AsNoTracking().Where(where).ToList()));

        public Task UpdateDbCallRecordAsync(CallDetailRecord record) => Task.Run(() => Store(db => db.Update(record)));

        /// <summary>
        /// The newest records by start time, newest first, leaving out those already shown.
        /// </summary>
        public Task<List<CallDetailRecord>> LoadLatestNumberOfCallRecordsAsync(int max, List<int> excludeIds) =>
            Task.Run(() => Load(db => db.CallDetailRecords.AsNoTracking().Where(c => !excludeIds.Contains(c.CallDetailRecordId))
                .OrderByDescending(c => c.StartDateTime).Take(max).ToList()));

        public List<AppTimelineRecord> LoadAppTimelineRecords() => Load(db => db.AppTimelineRecords.AsNoTracking().ToList());

        public void AddAppTimelineRecord(AppTimelineRecord record) => Store(db => db.Add(record));

        public void UpdateAppTimelineRecord(AppTimelineRecord record) => Store(db => db.Update(record));

        public void DeleteAppTimelineRecord(AppTimelineRecord record) => Store(db => db.Remove(record));

        private T Cache<T>(Func<SqliteCacheContext, T> work)
        {
            using var db = new SqliteCacheContext(_folderPath);
            return work(db);
        }

        private T Load<T>(Func<SqliteStoreContext, T> work)
        {
            using var db = new SqliteStoreContext(_folderPath);
            return work(db);
        }

        private void Store(Action<SqliteStoreContext> change) => Load(db =>
        {
            change(db);
            return db.SaveChanges();
        });
    }
}
