using TalsaRen.Context;
using TalsaRen.Model;
using Microsoft.EntityFrameworkCore;
using Microsoft.EntityFrameworkCore.Infrastructure;
using Microsoft.EntityFrameworkCore.Metadata;
using Microsoft.EntityFrameworkCore.Migrations;
using System;

namespace TalsaRen.Migrations
{
    [DbContext(typeof(SqliteCacheContext))]
    [Migration("20181023204835_add persona filled")]
    partial class addpersonafilled
    {
        protected override void BuildTargetModel(ModelBuilder modelBuilder)
        {
            modelBuilder
                .HasAnnotation("ProductVersion", "1.1.2");

            modelBuilder.Entity("TalsaRen.Model.ContactExternal", b =>
                {
                    b.Property<long>("ContactExternalId")
                        .ValueGeneratedOnAdd();

                    b.Property<string>("AssistantName")
                        .HasAnnotation("Sqlite:ColumnType", "TEXT COLLATE NOCASE");

                    b.Property<string>("Company")
                        .HasAnnotation("Sqlite:ColumnType", "TEXT COLLATE NOCASE");

                    b.Property<DateTime>("CreatedDate");

                    b.Property<string>("Department")
                        .HasAnnotation("Sqlite:ColumnType", "TEXT COLLATE NOCASE");

                    b.Property<string>("Discriminator")
                        .IsRequired();

                    b.Property<string>("DisplayName")
                        .HasAnnotation("Sqlite:ColumnType", "TEXT COLLATE NOCASE");

                    b.Property<string>("EmailAddress")
                        .HasAnnotation("Sqlite:ColumnType", "TEXT COLLATE NOCASE");

                    b.Property<string>("FirstName")
                        .HasAnnotation("Sqlite:ColumnType", "TEXT COLLATE NOCASE");

                    b.Property<string>("JobTitle")
                        .HasAnnotation("Sqlite:ColumnType", "TEXT COLLATE NOCASE");

                    b.Property<string>("LastName")
                        .HasAnnotation("Sqlite:ColumnType", "TEXT COLLATE NOCASE");

                    b.Property<string>("Location")
                        .HasAnnotation("Sqlite:ColumnType", "TEXT COLLATE NOCASE");

                    b.Property<string>("MobilePhone")
                        .HasAnnotation("Sqlite:ColumnType", "TEXT COLLATE NOCASE");

                    b.Property<DateTime>("ModifiedDate");

                    b.Property<string>("Office")
                        .HasAnnotation("Sqlite:ColumnType", "TEXT COLLATE NOCASE");

                    b.Property<string>("SipAddress")
                        .HasAnnotation("Sqlite:ColumnType", "TEXT COLLATE NOCASE");

                    b.Property<string>("WorkPhone")
                        .HasAnnotation("Sqlite:ColumnType", "TEXT COLLATE NOCASE");

                    b.HasKey("ContactExternalId");

                    b.ToTable("ContactExternals");

                    b.HasDiscriminator<string>("Discriminator").HasValue("ContactExternal");
                });

            modelBuilder.Entity("TalsaRen.Model.ContactExternal_CSV", b =>
                {
                    b.HasBaseType("TalsaRen.Model.ContactExternal");

                    b.ToTable("ContactExternal_CSV");

                    b.HasDiscriminator().HasValue("ContactExternal_CSV");
                });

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

                    b.Property<bool?>("PersonaFilled");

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
