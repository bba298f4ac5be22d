using TalsaRen.Context;
using Microsoft.EntityFrameworkCore;
using Microsoft.EntityFrameworkCore.Infrastructure;
using Microsoft.EntityFrameworkCore.Metadata;
using Microsoft.EntityFrameworkCore.Migrations;
using System;

namespace TalsaRen.Migrations.SqliteStore
{
    [DbContext(typeof(SqliteStoreContext))]
    [Migration("20180814200312_Add app timeline table")]
    public class Addapptimelinetable : Migration
    {
        protected override void Up(MigrationBuilder migrationBuilder)
        {
            migrationBuilder.CreateTable(
                name: "AppTimelineRecords",
                columns: table => new
                {
                    Id = table.Column<int>(nullable: false)
                        .Annotation("Sqlite:Autoincrement", true),
                    AppEndTime = table.Column<DateTime>(nullable: false),
                    AppStartTime = table.Column<DateTime>(nullable: false),
                    UserSipAddress = table.Column<string>(nullable: true)
                },
                constraints: table =>
                {
                    table.PrimaryKey("PK_AppTimelineRecords", x => x.Id);
                });
        }

        protected override void Down(MigrationBuilder migrationBuilder)
        {
            migrationBuilder.DropTable(
                name: "AppTimelineRecords");
        }

        protected override void BuildTargetModel(ModelBuilder modelBuilder)
        {
            modelBuilder
                .HasAnnotation("ProductVersion", "1.1.2");

            modelBuilder.Entity("TalsaRen.Model.AppTimelineRecord", b =>
                {
                    b.Property<int>("Id")
                        .ValueGeneratedOnAdd();

                    b.Property<DateTime>("AppEndTime");

                    b.Property<DateTime>("AppStartTime");

                    b.Property<string>("UserSipAddress");

                    b.HasKey("Id");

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

                    b.HasKey("CallDetailRecordId");

                    b.ToTable("CallDetailRecords");
                });
        }
    }
}
