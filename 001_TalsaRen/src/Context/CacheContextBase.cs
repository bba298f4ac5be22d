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

        /// <summary>
        /// With no options passed in, the derived context supplies the provider in OnConfiguring.
        /// </summary>
        public CacheContextBase()
        {        
        }

        protected CacheContextBase(DbContextOptions options) : base(options)
        { 
        }

        protected override void OnModelCreating(ModelBuilder modelBuilder)
        {
            // Base configuration runs first, before the index and column types below.
            base.OnModelCreating(modelBuilder);
            // Saving a second GAL contact with an existing EWSId fails at SaveChanges, though
            // SQLite still accepts several rows whose EWSId is null.
            modelBuilder.Entity<ContactExternal_GAL>()
                .HasIndex(c => c.EWSId)
                .IsUnique();

            // NOCASE makes SQLite compare and sort these columns without regard to case. It folds
            // only ASCII letters.
            modelBuilder.Entity<ContactExternal_EWS>(e =>
            {
                e.Property(p => p.AssistantName).ForSqliteHasColumnType("TEXT COLLATE NOCASE");
                e.Property(p => p.Company).ForSqliteHasColumnType("TEXT COLLATE NOCASE");
                e.Property(p => p.Department).ForSqliteHasColumnType("TEXT COLLATE NOCASE");
                e.Property(p => p.DisplayName).ForSqliteHasColumnType("TEXT COLLATE NOCASE");
                e.Property(p => p.EmailAddress).ForSqliteHasColumnType("TEXT COLLATE NOCASE");
                e.Property(p => p.FirstName).ForSqliteHasColumnType("TEXT COLLATE NOCASE");
                e.Property(p => p.JobTitle).ForSqliteHasColumnType("TEXT COLLATE NOCASE");
                e.Property(p => p.LastName).ForSqliteHasColumnType("TEXT COLLATE NOCASE");
                e.Property(p => p.Location).ForSqliteHasColumnType("TEXT COLLATE NOCASE");
                e.Property(p => p.MobilePhone).ForSqliteHasColumnType("TEXT COLLATE NOCASE");
                e.Property(p => p.Office).ForSqliteHasColumnType("TEXT COLLATE NOCASE");
                e.Property(p => p.SipAddress).ForSqliteHasColumnType("TEXT COLLATE NOCASE");
                e.Property(p => p.WorkPhone).ForSqliteHasColumnType("TEXT COLLATE NOCASE");
            });
        }
    }
}
