/*
 * Exposes call detail and app timeline records and adds no model configuration, so their columns
 * follow Entity Framework conventions.
 */
using TalsaRen.Model;
using EntityFrameworkCore.Triggers;
using Microsoft.EntityFrameworkCore;

namespace TalsaRen.Context
{
    public class StoreContextBase : DbContextWithTriggers
    {
        public DbSet<CallDetailRecord> CallDetailRecords { get; set; }
        public DbSet<AppTimelineRecord> AppTimelineRecords { get; set; }

        public StoreContextBase()
        {        
        }

        protected StoreContextBase(DbContextOptions options) : base(options)
        { 
        }
    }
}
