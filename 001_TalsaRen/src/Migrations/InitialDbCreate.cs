/*
 * Entity Framework Core migration that creates the SQLite schema behind SqliteCacheContext for
 * cached contacts. Up creates one ContactExternals table whose columns cover every contact kind,
 * with a Discriminator column telling the kinds apart and a unique index on EWSId. Down reverses
 * this by dropping the table. BuildTargetModel records the entity model this migration matches: a
 * base ContactExternal type, CSV and EWS subtypes, and GAL, PF and POC subtypes built on the EWS
 * one. Up and Down must stay exact inverses so the migration can be applied and rolled back.
 */
using System;
using Microsoft.EntityFrameworkCore;
using Microsoft.EntityFrameworkCore.Infrastructure;
using Microsoft.EntityFrameworkCore.Metadata;
using Microsoft.EntityFrameworkCore.Migrations;
using TalsaRen.Context;

namespace TalsaRen.Migrations
{
    /// <summary>
    /// These attributes bind the migration to SqliteCacheContext and give the identifier EF stores
    /// in its history table once applied; renaming it makes EF treat the migration as new and
    /// unapplied.
    /// </summary>
    [DbContext(typeof(SqliteCacheContext))]
    [Migration("20170803155744_InitialDbCreate")]
    public class InitialDbCreate : Migration
    {
        protected override void Up(MigrationBuilder migrationBuilder)
        {
            // Every contact kind shares this one table, so a column used only by some kinds, such
            // as EWSId, must stay nullable for rows of the other kinds.
            migrationBuilder.CreateTable(
                name: "ContactExternals",
                columns: table => new
                {
                    ContactExternalId = table.Column<long>(nullable: false)
                        .Annotation("Sqlite:Autoincrement", true),
                    AssistantName = table.Column<string>(nullable: true),
                    Company = table.Column<string>(nullable: true),
                    CreatedDate = table.Column<DateTime>(nullable: false),
                    Department = table.Column<string>(nullable: true),
                    Discriminator = table.Column<string>(nullable: false),
                    DisplayName = table.Column<string>(nullable: true),
                    EmailAddress = table.Column<string>(nullable: true),
                    FirstName = table.Column<string>(nullable: true),
                    JobTitle = table.Column<string>(nullable: true),
                    LastName = table.Column<string>(nullable: true),
                    Location = table.Column<string>(nullable: true),
                    MobilePhone = table.Column<string>(nullable: true),
                    ModifiedDate = table.Column<DateTime>(nullable: false),
                    Office = table.Column<string>(nullable: true),
                    SipAddress = table.Column<string>(nullable: true),
                    WorkPhone = table.Column<string>(nullable: true),
                    EWSId = table.Column<string>(nullable: true)
                },
                constraints: table =>
                {
                    table.PrimaryKey("PK_ContactExternals", x => x.ContactExternalId);
                });

            // SQLite counts NULLs as distinct in a unique index, so many CSV rows with no EWSId
            // can coexist, while a second row repeating a non-null EWSId is rejected.
            migrationBuilder.CreateIndex(
                name: "IX_ContactExternals_EWSId",
                table: "ContactExternals",
                column: "EWSId",
                unique: true);
        }

        /// <summary>
        /// Dropping the table also removes its EWSId index, so no separate DropIndex call is
        /// needed.
        /// </summary>
        protected override void Down(MigrationBuilder migrationBuilder)
        {
            migrationBuilder.DropTable(
                name: "ContactExternals");
        }

        protected override void BuildTargetModel(ModelBuilder modelBuilder)
        {
            modelBuilder
                .HasAnnotation("ProductVersion", "1.1.2");

            modelBuilder.Entity("TalsaRen.Model.ContactExternal", b =>
                {
                    // ValueGeneratedOnAdd leaves the key to the database, matching the
                    // autoincrement column created in Up.
                    b.Property<long>("ContactExternalId")
                        .ValueGeneratedOnAdd();

                    b.Property<string>("AssistantName");

                    b.Property<string>("Company");

                    b.Property<DateTime>("CreatedDate");

                    b.Property<string>("Department");

                    b.Property<string>("Discriminator")
                        .IsRequired();

                    b.Property<string>("DisplayName");

                    b.Property<string>("EmailAddress");

                    b.Property<string>("FirstName");

                    b.Property<string>("JobTitle");

                    b.Property<string>("LastName");

                    b.Property<string>("Location");

                    b.Property<string>("MobilePhone");

                    b.Property<DateTime>("ModifiedDate");

                    b.Property<string>("Office");

                    b.Property<string>("SipAddress");

                    b.Property<string>("WorkPhone");

                    b.HasKey("ContactExternalId");

                    b.ToTable("ContactExternals");

                    // Rows saved as the plain base type store "ContactExternal"; each subtype
                    // below sets its own stored value.
                    b.HasDiscriminator<string>("Discriminator").HasValue("ContactExternal");
                });

            modelBuilder.Entity("TalsaRen.Model.ContactExternal_CSV", b =>
                {
                    b.HasBaseType("TalsaRen.Model.ContactExternal");

                    b.ToTable("ContactExternal_CSV");

                    b.HasDiscriminator().HasValue("ContactExternal_CSV");
                });

            // EWSId is declared only here, so GAL, PF and POC inherit it while CSV rows never set
            // it.
            modelBuilder.Entity("TalsaRen.Model.ContactExternal_EWS", b =>
                {
                    b.HasBaseType("TalsaRen.Model.ContactExternal");

                    b.Property<string>("EWSId");

                    b.ToTable("ContactExternal_EWS");

                    b.HasDiscriminator().HasValue("ContactExternal_EWS");
                });

            modelBuilder.Entity("TalsaRen.Model.ContactExternal_GAL", b =>
                {
                    b.HasBaseType("TalsaRen.Model.ContactExternal_EWS");

                    // The unique index is declared on the GAL type, yet it covers the shared EWSId
                    // column, so in the table it constrains rows of every kind.
                    b.HasIndex("EWSId")
                        .IsUnique();

                    b.ToTable("ContactExternal_GAL");

                    b.HasDiscriminator().HasValue("ContactExternal_GAL");
                });

            modelBuilder.Entity("TalsaRen.Model.ContactExternal_PF", b =>
                {
                    b.HasBaseType("TalsaRen.Model.ContactExternal_EWS");

                    b.ToTable("ContactExternal_PF");

                    b.HasDiscriminator().HasValue("ContactExternal_PF");
                });

            modelBuilder.Entity("TalsaRen.Model.ContactExternal_POC", b =>
                {
                    b.HasBaseType("TalsaRen.Model.ContactExternal_EWS");

                    b.ToTable("ContactExternal_POC");

                    b.HasDiscriminator().HasValue("ContactExternal_POC");
                });
        }
    }
}
