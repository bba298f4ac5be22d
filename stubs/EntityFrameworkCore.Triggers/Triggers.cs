// Stand-in for the EntityFrameworkCore.Triggers package: a DbContext that raises Triggers<T>.Inserting
// and Updating for each added or modified entry, for its type and every base type, before the save.
using System;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.EntityFrameworkCore;

namespace EntityFrameworkCore.Triggers
{
    public sealed class TriggerEntry<T> where T : class
    {
        internal TriggerEntry(T entity) { Entity = entity; }
        public T Entity { get; }
    }

    public static class Triggers<T> where T : class
    {
        public static event Action<TriggerEntry<T>> Inserting;
        public static event Action<TriggerEntry<T>> Updating;

        internal static void Raise(bool inserting, object entity) =>
            (inserting ? Inserting : Updating)?.Invoke(new TriggerEntry<T>((T)entity));
    }

    public abstract class DbContextWithTriggers : DbContext
    {
        protected DbContextWithTriggers() { }
        protected DbContextWithTriggers(DbContextOptions options) : base(options) { }

        public override int SaveChanges(bool acceptAllChangesOnSuccess)
        {
            RaiseTriggers();
            return base.SaveChanges(acceptAllChangesOnSuccess);
        }

        public override Task<int> SaveChangesAsync(bool acceptAllChangesOnSuccess, CancellationToken cancellationToken = default)
        {
            RaiseTriggers();
            return base.SaveChangesAsync(acceptAllChangesOnSuccess, cancellationToken);
        }

        /// <summary>
        /// Only Inserting and Updating fire here, for the entity's class and each of its base
        /// classes, and they fire before the save; deleted entries and interfaces raise nothing,
        /// whereas the library also has delete and after-save events and fires triggers declared on
        /// interfaces.
        /// </summary>
        private void RaiseTriggers()
        {
            foreach (var entry in ChangeTracker.Entries().Where(e => e.State == EntityState.Added || e.State == EntityState.Modified).ToList())
                for (var type = entry.Entity.GetType(); type != null; type = type.BaseType)
                    typeof(Triggers<>).MakeGenericType(type).GetMethod("Raise", BindingFlags.NonPublic | BindingFlags.Static)
                        .Invoke(null, new[] { entry.State == EntityState.Added, entry.Entity });
        }
    }
}
