/*
 * Describes the Entity Framework Core model for the contact cache, with one set per contact source
 * type, on a context base from EntityFrameworkCore.Triggers. Derived contexts choose the provider
 * and the database file, and this class only shapes the tables. The COLLATE clauses are SQLite
 * syntax, so the model fits the SQLite subclass.
 */
using TalsaRen.Model;
using EntityFrameworkCore.Triggers;
using Microsoft.EntityFrameworkCore;

namespace TalsaRen.Context
{
    public class CacheContextBase: DbContextWithTriggers
    {
        public DbSet<ContactExternal> ContactExternals { get; set; }
        public DbSet<ContactExternal_EWS> ContactExternals_EWS { get; set; }
        public DbSet<ContactExternal_GAL> ContactExternals_GAL { get; set; }
        public DbSet<ContactExternal_CSV> ContactExternals_CSV { get; set; }
        public DbSet<ContactExternal_PF> ContactExternals_PF { get; set; }
        public DbSet<ContactExternal_POC> ContactExternals_POC { get; set; }

        public CacheContextBase()
        {        
        }

        /// <summary>
        /// Lets a subclass pass ready-made options. When those options already set a provider, the
        /// IsConfigured check in SqliteCacheContext.OnConfiguring skips its own file path.
        /// </summary>
        protected CacheContextBase(DbContextOptions options) : base(options)
        { 
        }

        protected override void OnModelCreating(ModelBuilder modelBuilder)
        {
            base.OnModelCreating(modelBuilder);
            // No two GAL rows may share an EWSId, so saving a duplicate fails at the database.
            modelBuilder.Entity<ContactExternal_GAL>()
                .HasIndex(c => c.EWSId)
                .IsUnique();

            // NOCASE makes SQLite ignore ASCII letter case when comparing and sorting these
            // columns, so a filter on 'smith' matches 'Smith'.
            modelBuilder.Entity<ContactExternal_EWS>(e =>
            {
                e.Property(p => p.AssistantName).HasColumnType("TEXT COLLATE NOCASE");
                e.Property(p => p.Company).HasColumnType("TEXT COLLATE NOCASE");
                e.Property(p => p.Department).HasColumnType("TEXT COLLATE NOCASE");
                e.Property(p => p.DisplayName).HasColumnType("TEXT COLLATE NOCASE");
                e.Property(p => p.EmailAddress).HasColumnType("TEXT COLLATE NOCASE");
                e.Property(p => p.FirstName).HasColumnType("TEXT COLLATE NOCASE");
                e.Property(p => p.JobTitle).HasColumnType("TEXT COLLATE NOCASE");
                e.Property(p => p.LastName).HasColumnType("TEXT COLLATE NOCASE");
                e.Property(p => p.Location).HasColumnType("TEXT COLLATE NOCASE");
                e.Property(p => p.MobilePhone).HasColumnType("TEXT COLLATE NOCASE");
                e.Property(p => p.Office).HasColumnType("TEXT COLLATE NOCASE");
                e.Property(p => p.SipAddress).HasColumnType("TEXT COLLATE NOCASE");
                e.Property(p => p.WorkPhone).HasColumnType("TEXT COLLATE NOCASE");
            });
        }
    }
}
