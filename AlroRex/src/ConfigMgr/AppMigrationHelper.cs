using System.Threading;
using System.Threading.Tasks;
using velveren.Logger;
using velveren.Logger.Extensions;
using AlroRex.Factories;

namespace AlroRex.ConfigMgr
{
    /// <summary>
    /// Work on the local store of applications under migration that a full resync needs: every
    /// stored application is marked as not yet migrated, so the next delta upload sends them all.
    /// </summary>
    public class AppMigrationHelper
    {
        private readonly AppMigrationDbHelper _appMigrationDbHelper;
        private readonly VelverenLogger _migrationLogger;

        public AppMigrationHelper(AppMigrationDbHelper appMigrationDbHelper, ILoggerFactory loggerFactory)
        {
            _appMigrationDbHelper = appMigrationDbHelper;
            _migrationLogger = loggerFactory.CreateInstance("AppMigrationService");
        }

        /// <summary>
        /// Clears the migrated revision and flag of every stored application; returns how many were
        /// marked.
        /// </summary>
        public async Task<int> MarkAllForResyncAsync(CancellationToken cancellationToken)
        {
            var applications = await _appMigrationDbHelper.GetAllApplicationsAsync(cancellationToken).ConfigureAwait(false);
            foreach (var application in applications)
            {
                cancellationToken.ThrowIfCancellationRequested();
                application.IsMetaDataMigrated = false;
                application.LastMigratedRevision = 0;
                await _appMigrationDbHelper.UpdateApplicationAsync(application, cancellationToken).ConfigureAwait(false);
            }

            _migrationLogger.LogInformation($"Marked {applications.Count} application(s) for a full migration resync.");
            return applications.Count;
        }
    }
}
