/*
 * Exercises SqliteRepository against a database in a fresh TempFolder for each test. It covers how
 * external contacts are synced, paged, deleted and updated, and how call records and app timeline
 * records are stored, queried and changed. Contacts are read back through AllContacts, which asks
 * for the ContactExternal_EWS type; the assertions expect it to return GAL, PF and POC contacts
 * alike. Call records come from Cdr, which gives each one a day in January 2024 and sets both
 * written-to-CSV flags unless told otherwise.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using TalsaRen.Model;
using TalsaRen.Repo;
using Xunit;

namespace PartsTests.TalsaRen
{
    public sealed class RepositoryTests : IDisposable
    {
        private readonly TempFolder _tmp = new TempFolder();
        private readonly SqliteRepository _repo;

        public RepositoryTests() => _repo = new SqliteRepository(_tmp.Folder);

        public void Dispose() => _tmp.Dispose();

        private static ContactExternal_GAL Gal(string ewsId, string name) => new ContactExternal_GAL { EWSId = ewsId, DisplayName = name };

        /// <summary>
        /// Offset 0 and page size 100 with an always-true predicate is enough for every contact
        /// these tests add.
        /// </summary>
        private Task<List<ContactExternal_EWS>> AllContacts() => _repo.LoadDbContactsChunked<ContactExternal_EWS>(0, 100, c => true);

        private static CallDetailRecord Cdr(string callId, int day = 1, bool network = true, bool local = true) =>
            new CallDetailRecord { CallIdentification = callId, StartDateTime = new DateTime(2024, 1, day), WrittenToNetworkCsv = network, WrittenToLocalCsv = local };

        [Fact]
        public async Task SyncAddsAndUpdatesByEwsIdAndDeletesMissingOnlyAfterACompletedDownload()
        {
            // Passing true lets a sync delete stored contacts missing from the list, while false
            // only adds and updates by EWSId.
            await _repo.SyncExtContactsToDb(new List<ContactExternal> { Gal("a", "A"), Gal("c", "C"), new ContactExternal_PF { EWSId = "p", DisplayName = "P" } }, true);
            var idA = (await AllContacts()).Single(c => c.EWSId == "a").ContactExternalId;

            await _repo.SyncExtContactsToDb(new List<ContactExternal> { Gal("a", "A2"), Gal("b", "B") }, false);
            // The partial sync (false) removes nothing: A is renamed A2, B is added, and C and P
            // stay.
            Assert.Equal(new[] { "A2", "B", "C", "P" }, (await AllContacts()).Select(c => c.DisplayName).OrderBy(n => n));

            // A completed GAL sync holding only a removes B and C, but P survives because it is a
            // PF contact, and a keeps its original id.
            await _repo.SyncExtContactsToDb(new List<ContactExternal> { Gal("a", "A2") }, true);
            var left = await AllContacts();
            Assert.Equal(new[] { "A2", "P" }, left.Select(c => c.DisplayName).OrderBy(n => n));
            Assert.Equal(idA, left.Single(c => c.EWSId == "a").ContactExternalId);
        }

        [Fact]
        public async Task LoadChunkedFiltersByTypeAndPredicateAndEndsOnAShortPage()
        {
            await _repo.SyncExtContactsToDb(new List<ContactExternal> { Gal("1", "Ann One"), Gal("2", "Bob"), Gal("3", "Ann Two"), Gal("4", "Ann Three") }, true);
            await _repo.SyncExtContactsToDb(new List<ContactExternal> { new ContactExternal_PF { EWSId = "5", DisplayName = "Ann PF" } }, true);

            // Offsets count matching contacts only: the matches are Ann One, Ann Two and Ann Three
            // in insertion order, with Bob and the PF Ann left out. Offset 2 with size 2 therefore
            // leaves just Ann Three, a short page.
            var first = await _repo.LoadDbContactsChunked<ContactExternal_GAL>(0, 2, c => c.DisplayName.StartsWith("Ann"));
            var last = await _repo.LoadDbContactsChunked<ContactExternal_GAL>(2, 2, c => c.DisplayName.StartsWith("Ann"));

            Assert.Equal(new[] { "Ann One", "Ann Two" }, first.Select(c => c.DisplayName));
            Assert.Equal("Ann Three", Assert.Single(last).DisplayName);
        }

        [Fact]
        public async Task DeleteAllContactsRemovesOnlyThatType()
        {
            await _repo.SyncExtContactsToDb(new List<ContactExternal> { Gal("g", "G") }, true);
            await _repo.SyncExtContactsToDb(new List<ContactExternal> { new ContactExternal_PF { EWSId = "p1" }, new ContactExternal_PF { EWSId = "p2" } }, true);
            await _repo.SyncExtContactsToDb(new List<ContactExternal> { new ContactExternal_POC { EWSId = "o" } }, true);

            // Only p1 and p2 are removed; the GAL and POC contacts stay.
            await _repo.DeleteAllContacts<ContactExternal_PF>();

            Assert.Equal(new[] { "g", "o" }, (await AllContacts()).Select(c => c.EWSId).OrderBy(i => i));
        }

        [Fact]
        public async Task UpdateExtContactWritesPersonaOntoTheStoredGalContact()
        {
            await _repo.SyncExtContactsToDb(new List<ContactExternal> { Gal("a", "A") }, true);

            // The update is matched to the stored contact by EWSId a; a single contact afterwards
            // shows it went onto that row instead of adding a new one.
            _repo.UpdateExtContact(new ContactExternal_GAL { EWSId = "a", DisplayName = "A", JobTitle = "Boss", PersonaFilled = true }, _tmp.Folder);

            var gal = (ContactExternal_GAL)Assert.Single(await AllContacts());
            Assert.Equal(("Boss", true), (gal.JobTitle, gal.PersonaFilled));
        }

        [Fact]
        public async Task AddDbCallRecordStoresItAndGivesItsId()
        {
            var cdr = Cdr("x");
            _repo.AddDbCallRecord(cdr);

            // Adding saves at once and writes the generated key back onto the object.
            Assert.True(cdr.CallDetailRecordId > 0);
            Assert.Equal(cdr.CallDetailRecordId, Assert.Single(await _repo.LoadDbCallRecordsAsync(c => true)).CallDetailRecordId);
        }

        [Fact]
        public async Task AddRangeOfCallRecordsStoresAll()
        {
            await _repo.AddRangeOfCallRecordsAsync(new[] { Cdr("x"), Cdr("y"), Cdr("z") });

            Assert.Equal(3, (await _repo.LoadDbCallRecordsAsync(c => true)).Count);
        }

        [Fact]
        public async Task LoadDbCallRecordsAppliesThePredicate()
        {
            await _repo.AddRangeOfCallRecordsAsync(new[] { Cdr("done"), Cdr("net", network: false), Cdr("local", local: false) });

            // Only records not yet written to one of the CSVs qualify: done is excluded, while net
            // and local are returned.
            var unsaved = await _repo.LoadDbCallRecordsAsync(c => c.WrittenToNetworkCsv == false || c.WrittenToLocalCsv == false);

            Assert.Equal(new[] { "local", "net" }, unsaved.Select(c => c.CallIdentification).OrderBy(i => i));
        }

        [Fact]
        public async Task UpdateDbCallRecordSavesTheChange()
        {
            var cdr = Cdr("x", network: false);
            _repo.AddDbCallRecord(cdr);

            cdr.WrittenToNetworkCsv = true;
            await _repo.UpdateDbCallRecordAsync(cdr);

            Assert.True(Assert.Single(await _repo.LoadDbCallRecordsAsync(c => true)).WrittenToNetworkCsv);
        }

        [Fact]
        public async Task LoadLatestCallRecordsLeavesOutGivenIdsAndKeepsTheNewest()
        {
            var records = new[] { Cdr("d1", 1), Cdr("d4", 4), Cdr("d2", 2), Cdr("d3", 3) };
            await _repo.AddRangeOfCallRecordsAsync(records);

            // records[1] is d4, whose id AddRangeOfCallRecordsAsync must have filled in. With it
            // left out, the two newest by StartDateTime are d3 (day 3) and then d2 (day 2).
            var latest = await _repo.LoadLatestNumberOfCallRecordsAsync(2, new List<int> { records[1].CallDetailRecordId });

            Assert.Equal(new[] { "d3", "d2" }, latest.Select(c => c.CallIdentification));
        }

        [Fact]
        public void AppTimelineRecordsAreAddedUpdatedLoadedAndDeleted()
        {
            var record = new AppTimelineRecord { UserSipAddress = "sip:op@example.test", AppStartTime = new DateTime(2024, 1, 1, 8, 0, 0), AppEndTime = new DateTime(2024, 1, 1, 8, 0, 0) };
            _repo.AddAppTimelineRecord(record);
            // The end time moves from 08:00 to 17:00, and the load must return the new value.
            record.AppEndTime = new DateTime(2024, 1, 1, 17, 0, 0);
            _repo.UpdateAppTimelineRecord(record);

            Assert.Equal(record.AppEndTime, Assert.Single(_repo.LoadAppTimelineRecords()).AppEndTime);

            // Deleting the only record leaves none.
            _repo.DeleteAppTimelineRecord(record);
            Assert.Empty(_repo.LoadAppTimelineRecords());
        }
    }
}
