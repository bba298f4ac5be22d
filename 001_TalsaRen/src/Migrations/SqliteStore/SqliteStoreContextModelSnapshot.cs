/*
 * Holds the model that Entity Framework Core tooling takes the store database to have after all
 * migrations. The tooling compares the current StoreContextBase model against this snapshot to
 * build the next migration, so it should match the latest migration's target model.
 */
using TalsaRen.Context;
using Microsoft.EntityFrameworkCore;
using Microsoft.EntityFrameworkCore.Infrastructure;
using System;

namespace TalsaRen.Migrations.SqliteStore
{
    [DbContext(typeof(SqliteStoreContext))]
    internal class SqliteStoreContextModelSnapshot : ModelSnapshot
    {
        protected override void BuildModel(ModelBuilder modelBuilder)
        {
            // Records which tooling version wrote this snapshot.
            modelBuilder
                .HasAnnotation("ProductVersion", "1.1.2");

            modelBuilder.Entity("TalsaRen.Model.AppTimelineRecord", b =>
                {
                    // With ValueGeneratedOnAdd, SQLite assigns the key on insert. A new entity
                    // whose Id is still the default 0 is treated as having no key yet.
                    b.Property<int>("Id")
                        .ValueGeneratedOnAdd();

                    b.Property<DateTime>("AppEndTime");

                    b.Property<DateTime>("AppStartTime");

                    b.Property<string>("UserSipAddress");

                    // Id is the primary key by convention.
                    b.HasKey("Id");

                    // The table takes the DbSet property's name, AppTimelineRecords, matching the
                    // name used in CreateTable.
                    b.ToTable("AppTimelineRecords");
                });

            modelBuilder.Entity("TalsaRen.Model.CallDetailRecord", b =>
                {
                    b.Property<int>("CallDetailRecordId")
                        .ValueGeneratedOnAdd();

                    b.Property<string>("ActionTaken");

                    b.Property<string>("ActionTargetUri");

                    b.Property<string>("AttendantUser");

                    b.Property<string>("CallDirection");

                    b.Property<string>("CallIdentification");

                    b.Property<TimeSpan>("CallLength");

                    b.Property<string>("CalleeName");

                    b.Property<string>("CalleeUri");

                    b.Property<string>("CallerName");

                    b.Property<string>("CallerUri");

                    b.Property<bool>("Connected");

                    b.Property<DateTime>("CreatedDate");

                    b.Property<DateTime>("EndDateTime");

                    b.Property<TimeSpan>("HoldTime");

                    b.Property<DateTime>("ModifiedDate");

                    b.Property<string>("RecordingFileName");

                    b.Property<TimeSpan>("RingTime");

                    b.Property<DateTime>("StartDateTime");

                    b.Property<string>("TenantDomain");

                    b.Property<string>("TransferredBy");

                    b.Property<string>("TransferredByType");

                    b.Property<bool>("WrittenToDatabase");

                    b.Property<bool>("WrittenToLocalCsv");

                    b.Property<bool>("WrittenToNetworkCsv");

                    // CallDetailRecordId also qualifies as a key by convention, because it is the
                    // type name followed by Id.
                    b.HasKey("CallDetailRecordId");

                    b.ToTable("CallDetailRecords");
                });
        }
    }
}
