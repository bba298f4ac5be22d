/*
 * Declares the operations callers use on two kinds of stored data: external contacts, which are
 * loaded in pages and synced in bulk, and call detail and app timeline records. Contact and
 * call-record operations mostly return Tasks, while timeline operations are synchronous. Query
 * methods take an expression filter that is applied to the stored rows.
 */
using System;
using System.Collections.Generic;
using System.Linq.Expressions;
using System.Threading.Tasks;
using TalsaRen.Model;

namespace TalsaRen.Repo
{
    /// <summary>
    /// The program's calls on the contact cache and the call and timeline store.
    /// </summary>
    public interface IRepository
    {
        Task SyncExtContactsToDb(List<ContactExternal> contacts, bool downloadCompleted);
        /// <summary>
        /// offset and pageSize count rows that are left after the where filter has been applied.
        /// </summary>
        Task<List<T>> LoadDbContactsChunked<T>(int offset, int pageSize, Expression<Func<T, bool>> where) where T : ContactExternal_EWS;
        Task DeleteAllContacts<T>() where T : ContactExternal;
        void UpdateExtContact(ContactExternal_GAL contact, string folderPath);

        void AddDbCallRecord(CallDetailRecord record);
        Task AddRangeOfCallRecordsAsync(IEnumerable<CallDetailRecord> records);
        Task<List<CallDetailRecord>> LoadDbCallRecordsAsync(Expression<Func<CallDetailRecord, bool>> where);
        Task UpdateDbCallRecordAsync(CallDetailRecord record);
        /// <summary>
        /// max caps the result count, and excludeIds lists record ids that are left out of the
        /// result.
        /// </summary>
        Task<List<CallDetailRecord>> LoadLatestNumberOfCallRecordsAsync(int max, List<int> excludeIds);

        List<AppTimelineRecord> LoadAppTimelineRecords();
        void AddAppTimelineRecord(AppTimelineRecord record);
        void UpdateAppTimelineRecord(AppTimelineRecord record);
        void DeleteAppTimelineRecord(AppTimelineRecord record);
    }
}
