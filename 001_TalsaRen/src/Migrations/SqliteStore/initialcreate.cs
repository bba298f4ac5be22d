/*
 * Creates, and can remove, the single CallDetailRecords table used by the SQLite store context. Up
 * builds the table with an auto-incrementing integer key and columns for the call parties, timing,
 * transfer details and flags showing where each record has been written. Down drops that table,
 * undoing Up. BuildTargetModel describes the same entity shape to Entity Framework Core so later
 * schema steps can be compared against it. Its property list mirrors Up's columns, so changing one
 * without the other leaves the recorded model out of step with the database.
 */
using System;
using Microsoft.EntityFrameworkCore;
using Microsoft.EntityFrameworkCore.Infrastructure;
using Microsoft.EntityFrameworkCore.Migrations;
using TalsaRen.Context;

namespace TalsaRen.Migrations.SqliteStore {
    /// <summary>
    /// The DbContext attribute ties this step to SqliteStoreContext, and the Migration attribute's
    /// identifier sets its place in the ordered history applied to that store.
    /// </summary>
    [DbContext(typeof(SqliteStoreContext))]
    [Migration("20171120204052_initial create")]
    public class initialcreate : Migration {
        protected override void Up(MigrationBuilder migrationBuilder) {
            migrationBuilder.CreateTable(
                name: "CallDetailRecords",
                columns: table => new {
                    CallDetailRecordId = table.Column<int>(nullable: false)
                        .Annotation("Sqlite:Autoincrement", true),
                    ActionTaken = table.Column<string>(nullable: true),
                    ActionTargetUri = table.Column<string>(nullable: true),
                    AttendantUser = table.Column<string>(nullable: true),
                    CallDirection = table.Column<string>(nullable: true),
                    CallIdentification = table.Column<string>(nullable: true),
                    CallLength = table.Column<TimeSpan>(nullable: false),
                    CalleeName = table.Column<string>(nullable: true),
                    CalleeUri = table.Column<string>(nullable: true),
                    CallerName = table.Column<string>(nullable: true),
                    CallerUri = table.Column<string>(nullable: true),
                    Connected = table.Column<bool>(nullable: false),
                    CreatedDate = table.Column<DateTime>(nullable: false),
                    EndDateTime = table.Column<DateTime>(nullable: false),
                    HoldTime = table.Column<TimeSpan>(nullable: false),
                    ModifiedDate = table.Column<DateTime>(nullable: false),
                    RecordingFileName = table.Column<string>(nullable: true),
                    RingTime = table.Column<TimeSpan>(nullable: false),
                    StartDateTime = table.Column<DateTime>(nullable: false),
                    TenantDomain = table.Column<string>(nullable: true),
                    TransferredBy = table.Column<string>(nullable: true),
                    TransferredByType = table.Column<string>(nullable: true),
                    WrittenToDatabase = table.Column<bool>(nullable: false),
                    WrittenToLocalCsv = table.Column<bool>(nullable: false),
                    WrittenToNetworkCsv = table.Column<bool>(nullable: false)
                },
                constraints: table => {
                    table.PrimaryKey("PK_CallDetailRecords", x => x.CallDetailRecordId);
                });
        }

        /// <summary>
        /// Drops the whole table, so every stored call record is lost when this step is reverted.
        /// </summary>
        protected override void Down(MigrationBuilder migrationBuilder) {
            migrationBuilder.DropTable(
                name: "CallDetailRecords");
        }

        protected override void BuildTargetModel(ModelBuilder modelBuilder) {
            modelBuilder
                .HasAnnotation("ProductVersion", "1.1.2");

            // The entity is named by its full type name string rather than by a type reference.
            modelBuilder.Entity("TalsaRen.Model.CallDetailRecord", b => {
                // ValueGeneratedOnAdd here corresponds to the autoincrement annotation in Up.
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

                // The key and table name here must match the primary key and table created in Up,
                // or the recorded model will disagree with the database.
                b.HasKey("CallDetailRecordId");

                b.ToTable("CallDetailRecords");
            });
        }
    }
}
