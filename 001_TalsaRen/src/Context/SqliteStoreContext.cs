/*
 * SQLite call and timeline store. The path constructor migrates the file to the latest schema and
 * attaches a logger provider, while the parameterless constructor sets an empty path.
 */
using Microsoft.EntityFrameworkCore;
using Microsoft.EntityFrameworkCore.Infrastructure;
using Microsoft.Extensions.DependencyInjection;

namespace TalsaRen.Context
{
    public sealed class SqliteStoreContext : StoreContextBase
    {
        private readonly string _localPath;

        public SqliteStoreContext()
        {
            _localPath = "";
        }

        public SqliteStoreContext(string localPath)
        {
            _localPath = localPath;
            // Migrate opens the file through OnConfiguring, so _localPath has to be set before
            // this line runs.
            Database.Migrate();
            this.GetInfrastructure().GetService<Microsoft.Extensions.Logging.ILoggerFactory>().AddProvider(new MyLoggerProvider());
        }

        protected override void OnConfiguring(DbContextOptionsBuilder optionsBuilder)
        {
            if (!optionsBuilder.IsConfigured)
                optionsBuilder.UseSqlite($"Filename={_localPath}\\AttendantProDataStore.db");
        }
    }
}
