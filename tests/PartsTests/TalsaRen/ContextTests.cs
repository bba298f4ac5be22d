/*
 * Checks that the SQLite cache and store contexts create and migrate their databases in a given
 * folder, keep records across new contexts, stamp creation and change times, and enforce a unique
 * EWSId on GAL contacts. Each test uses its own TempFolder. Reopening a context on the same folder
 * reads back what an earlier context saved.
 */
using System;
using System.Linq;
using System.Threading;
using Microsoft.EntityFrameworkCore;
using TalsaRen.Context;
using TalsaRen.Model;
using Xunit;

namespace PartsTests.TalsaRen
{
    public class ContextTests
    {
        [Fact]
        public void ContextsCreateAndMigrateTheirDatabasesAndKeepRecords()
        {
            using var tmp = new TempFolder();
            using (var cache = new SqliteCacheContext(tmp.Folder))
            using (var store = new SqliteStoreContext(tmp.Folder))
            {
                // A new folder gets every migration, 3 for the cache and 2 for the store, so
                // adding a migration means raising these counts.
                Assert.Equal(3, cache.Database.GetAppliedMigrations().Count());
                Assert.Equal(2, store.Database.GetAppliedMigrations().Count());
                cache.Add(new ContactExternal_GAL { DisplayName = "Alice", EWSId = "a1", PersonaFilled = true });
                cache.SaveChanges();
                store.Add(new CallDetailRecord { CallerName = "Bob", CallLength = TimeSpan.FromMinutes(2) });
                store.Add(new AppTimelineRecord { UserSipAddress = "sip:op@example.test" });
                store.SaveChanges();
            }
            // Fresh contexts read from the database files rather than from the first contexts'
            // tracked entities.
            using (var cache = new SqliteCacheContext(tmp.Folder))
            using (var store = new SqliteStoreContext(tmp.Folder))
            {
                var gal = cache.ContactExternals_GAL.Single();
                Assert.Equal(("Alice", "a1", true), (gal.DisplayName, gal.EWSId, gal.PersonaFilled));
                var cdr = store.CallDetailRecords.Single();
                Assert.Equal(("Bob", TimeSpan.FromMinutes(2)), (cdr.CallerName, cdr.CallLength));
                Assert.Equal("sip:op@example.test", store.AppTimelineRecords.Single().UserSipAddress);
            }
        }

        [Fact]
        public void TrackableStampsCreatedOnInsertAndModifiedOnUpdate()
        {
            // The folder is declared before the store, so the store is disposed first.
            using var tmp = new TempFolder();
            using var store = new SqliteStoreContext(tmp.Folder);
            var before = DateTime.UtcNow;
            var cdr = new CallDetailRecord { CallerName = "Bob" };
            store.Add(cdr);
            store.SaveChanges();
            var created = cdr.CreatedDate;
            // CreatedDate must be set on insert, between the time taken before Add and now, with
            // ModifiedDate set to the same value.
            Assert.InRange(created, before, DateTime.UtcNow);
            Assert.Equal(created, cdr.ModifiedDate);

            // The 20 ms pause lets the clock move on, so the update's ModifiedDate can be strictly
            // later than CreatedDate.
            Thread.Sleep(20);
            cdr.CallerName = "Bobby";
            store.SaveChanges();
            Assert.Equal(created, cdr.CreatedDate);
            Assert.True(cdr.ModifiedDate > created);
        }

        [Fact]
        public void GalEwsIdIsUniqueButNullsAreNot()
        {
            using var tmp = new TempFolder();
            using (var cache = new SqliteCacheContext(tmp.Folder))
            {
                // Two contacts with no EWSId save together, so the uniqueness rule lets nulls
                // repeat.
                cache.AddRange(new ContactExternal_GAL { DisplayName = "A" }, new ContactExternal_GAL { DisplayName = "B" });
                cache.SaveChanges();
                cache.Add(new ContactExternal_GAL { DisplayName = "C", EWSId = "same" });
                cache.SaveChanges();
            }
            using (var cache = new SqliteCacheContext(tmp.Folder))
            {
                // A second context on the same folder adds another "same", and the uniqueness of
                // EWSId makes SaveChanges throw DbUpdateException.
                cache.Add(new ContactExternal_GAL { DisplayName = "D", EWSId = "same" });
                Assert.Throws<DbUpdateException>(() => cache.SaveChanges());
            }
        }
    }
}
