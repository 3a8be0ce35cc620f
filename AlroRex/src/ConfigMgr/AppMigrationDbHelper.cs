/*
 * Stores migration records for applications in a LiteDB file under the install directory's
 * Database folder, and finds them by ModelName. Each public method is a sync call or a Task.Run
 * wrapper over a private Internal method. Each Internal method opens its own shared-mode
 * connection, works on the CMApplications collection and then disposes it. Add, Delete, Get,
 * GetAll, Count and Update run under one per-instance lock; ClearAll and the JSON export do not
 * take it. Deletion only sets a flag, so GetAll and Count skip deleted records while Get still
 * returns them.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.Json;
using System.Text.Json.Serialization;
using System.Threading;
using System.Threading.Tasks;
using LiteDB;
using Microsoft.ConfigurationManagement.ManagementProvider;
using velveren.Logger;
using velveren.Logger.Extensions;
using AlroRex.Factories;
using TordeNia.ConfigMgr;

namespace AlroRex.ConfigMgr
{
    public class AppMigrationDbHelper
    {
        /// <summary>
        /// Set once in the constructor. If the registry lookup yields an empty string, this becomes
        /// the relative path Database\AppMigration.db, resolved against the process's current
        /// directory.
        /// </summary>
        private readonly string _dbFilePath;
        private readonly VelverenLogger _migrationLogger;
        /// <summary>
        /// A BSON document larger than 16,000,000 bytes makes Add and Update strip installer
        /// contents before saving.
        /// </summary>
        private const long MAX_DOCUMENT_SIZE = 16_000_000; // 16MB limit
        /// <summary>
        /// Serializes database work within this instance only; other instances and processes open
        /// the same file through the shared connection mode.
        /// </summary>
        private readonly object _lockObject = new object();

        public AppMigrationDbHelper(ILoggerFactory loggerFactory)
        {
            // The logger must be assigned before GetInstallDirectory runs, because that method
            // logs through it when the registry read fails.
            _migrationLogger = loggerFactory.CreateInstance("AppMigrationService");
            var installDir = GetInstallDirectory();
            _dbFilePath = Path.Combine(installDir, "Database", "AppMigration.db");
        }

        public async Task AddApplicationAsync(CMApplication application, CancellationToken cancellationToken = default)
        {
            // The token is checked when Task.Run schedules the work and again when the work
            // starts. Once the Internal call is running, it cannot be cancelled.
            await Task.Run(() =>
            {
                cancellationToken.ThrowIfCancellationRequested();
                AddApplicationInternal(application);
            }, cancellationToken);
        }

        /// <summary>
        /// Returns an open connection that the caller owns and must dispose. It does not take the
        /// lock.
        /// </summary>
        public async Task<LiteDatabase> ConnectToDatabaseAsync(CancellationToken cancellationToken = default)
        {
            var result = await Task.Run(() =>
            {
                cancellationToken.ThrowIfCancellationRequested();
                return CreateDatabaseConnection();
            }, cancellationToken);

            return result;
        }

        public async Task DeleteApplicationAsync(CMApplication application, CancellationToken cancellationToken = default)
        {
            await Task.Run(() =>
            {
                cancellationToken.ThrowIfCancellationRequested();
                DeleteApplicationInternal(application);
            }, cancellationToken);
        }

        public async Task ExportAppsToJsonAsync(List<CMApplication> existingApps, CancellationToken cancellationToken = default)
        {
            await Task.Run(() =>
            {
                cancellationToken.ThrowIfCancellationRequested();
                ExportAppsToJsonInternal(existingApps);
            }, cancellationToken);
        }

        /// <summary>
        /// Runs synchronously on the calling thread, with the same lock and filtering as the async
        /// version.
        /// </summary>
        public List<CMApplication> GetAllApplications()
        {
            return GetAllApplicationsInternal();
        }

        public async Task<List<CMApplication>> GetAllApplicationsAsync(CancellationToken cancellationToken = default)
        {
            var result = await Task.Run(() =>
            {
                cancellationToken.ThrowIfCancellationRequested();
                return GetAllApplicationsInternal();
            }, cancellationToken);

            return result;
        }

        public async Task<int> GetApplicationCountAsync(CancellationToken cancellationToken = default)
        {
            var result = await Task.Run(() =>
            {
                cancellationToken.ThrowIfCancellationRequested();
                return GetApplicationCountInternal();
            }, cancellationToken);

            return result;
        }

        /// <summary>
        /// Returns null when no document has this ModelName, and also when a failure other than a
        /// LiteException occurs. It does not filter out soft-deleted records.
        /// </summary>
        public CMApplication GetApplication(string modelName)
        {
            return GetApplicationInternal(modelName);
        }

        public async Task<CMApplication> GetApplicationAsync(string modelName, CancellationToken cancellationToken = default)
        {
            var result = await Task.Run(() =>
            {
                cancellationToken.ThrowIfCancellationRequested();
                return GetApplicationInternal(modelName);
            }, cancellationToken);

            return result;
        }

        public void UpdateApplication(CMApplication application)
        {
            UpdateApplicationInternal(application);
        }

        public async Task UpdateApplicationAsync(CMApplication application, CancellationToken cancellationToken = default)
        {
            await Task.Run(() =>
            {
                cancellationToken.ThrowIfCancellationRequested();
                UpdateApplicationInternal(application);
            }, cancellationToken);
        }
        /// <summary>
        /// Removes every document, including soft-deleted ones, without taking the lock.
        /// </summary>
        internal async Task ClearAllApplicationsAsync(CancellationToken cancellationToken)
        {
            await Task.Run(() =>
            {
                cancellationToken.ThrowIfCancellationRequested();
                ClearAllApplicationsInternal();
            }, cancellationToken);
        }

        private void AddApplicationInternal(CMApplication application)
        {
            // The size check, the lookup and the insert all run under the lock, so two Add calls
            // in this instance cannot both insert the same ModelName.
            lock (_lockObject)
            {
                try
                {
                    // Check document size before adding
                    var documentSize = CalculateDocumentSize(application);

                    // CalculateDocumentSize returns -1 when serialization fails, so that case
                    // skips shrinking and goes straight to the insert. For example, a
                    // 20,000,000-byte document enters this branch.
                    if (documentSize > MAX_DOCUMENT_SIZE)
                    {
                        _migrationLogger.LogWarning($"Document size ({documentSize:N0} bytes) exceeds 16MB limit for application {application.ModelName}. Attempting to reduce size.");

                        // Instead of removing all deployment types, here we will remove content only as it is most likely the cause.
                        var deploymentTypes = application.DeploymentTypes;
                        // Mutates the caller's object. Every deployment type that has an installer
                        // loses its Contents, is recorded as non-migratable with a reason, and
                        // marks the whole application non-migratable.
                        if (deploymentTypes != null)
                        {
                            // Remove large content from deployment types to reduce size
                            foreach (var dt in deploymentTypes.Where(dt => dt?.Installer != null))
                            {
                                _migrationLogger.LogInformation("Reducing size of deployment type " + dt.Title + " for application " + application.ModelName + " by removing contents.");
                                dt.Installer.Contents = null;
                                application.IsMigratable = false;
                                dt.NonMigratableReason.Add(ApplicationExternalErrorType.InvalidPackageDocument, "Contents were removed to reduce document size.");
                            }
                        }

                        // The size is measured again for the log only. The insert below goes ahead
                        // even if the document is still over the limit.
                        documentSize = CalculateDocumentSize(application);
                        _migrationLogger.LogInformation($"Reduced document size to {documentSize:N0} bytes for application {application.ModelName}");
                    }

                    using (var db = CreateDatabaseConnection())
                    {
                        var collection = db.GetCollection<CMApplication>("CMApplications");

                        // ModelName is the identity. If a record with this name already exists,
                        // even a soft-deleted one, nothing is inserted and the stored record stays
                        // as it is.
                        var existingApp = collection.FindOne(x => x.ModelName == application.ModelName);

                        if (existingApp == null)
                        {
                            _migrationLogger.LogInformation("Application with ModelName: " + application.ModelName + " does not already exist in Migration database, Adding it.");
                            collection.Insert(application);
                        }
                    }
                }
                catch (LiteException lex)
                {
                    _migrationLogger.LogException("while adding the application with ModelName: " + application.ModelName + " to the database", lex);
                    // Each failure is logged here and then rethrown to the caller. A failure to
                    // connect has already been logged by CreateDatabaseConnection as well.
                    throw;
                }
                catch (Exception ex)
                {
                    _migrationLogger.LogException("while adding the application with ModelName: " + application.ModelName + " to the database", ex);
                    throw;
                }
            }
        }

        /// <summary>
        /// Measures the exact BSON byte length that LiteDB would store for this application, by
        /// mapping it with the global mapper and serializing it.
        /// </summary>
        private long CalculateDocumentSize(CMApplication application)
        {
            try
            {
                // Serialize to BSON to calculate actual document size
                var mapper = BsonMapper.Global;
                var doc = mapper.ToDocument(application);

                // Get the byte size without writing
                using (var stream = new MemoryStream())
                {
                    // The length of the serialized byte array is the size of the document.
                    var bytes = BsonSerializer.Serialize(doc);
                    return bytes.Length;
                }
            }
            catch (Exception ex)
            {
                // On failure the caller gets -1. That value is never above the limit, so the
                // document is saved without being shrunk.
                _migrationLogger.LogException("while calculating document size for application " + application.ModelName, ex);
                // Return -1 if serialization fails
                return -1;
            }
        }

        /// <summary>
        /// Deletes all documents in one call and does not log.
        /// </summary>
        private void ClearAllApplicationsInternal()
        {
            using (var db = CreateDatabaseConnection())
            {
                var collection = db.GetCollection<CMApplication>("CMApplications");
                collection.DeleteAll();
            }
        }

        /// <summary>
        /// Creates the database folder if it is missing, then opens the file in Shared connection
        /// mode so that separate connections can use it. An IOException is retried with a backoff
        /// that doubles.
        /// </summary>
        private LiteDatabase CreateDatabaseConnection()
        {
            try
            {
                var directory = Path.GetDirectoryName(_dbFilePath);
                if (!Directory.Exists(directory))
                {
                    Directory.CreateDirectory(directory);
                }

                // Up to 5 attempts are made. After failed attempts 1 to 4 the method waits 1000,
                // 2000, 4000 and then 8000 ms, about 15 seconds in all.
                const int maxRetries = 5;
                var delayMilliseconds = 1000;

                for (var attempt = 0; attempt < maxRetries; attempt++)
                {
                    try
                    {
                        _migrationLogger.LogDebug("Creating new connection to Migration database: " + _dbFilePath);
                        var db = new LiteDatabase("Filename=" + _dbFilePath + ";Connection=Shared");
                        return db;
                    }
                    catch (IOException ioEx) when (attempt < maxRetries - 1)
                    {
                        // This catch applies only while attempt < 4. An IOException on the fifth
                        // attempt falls through to the general catch below and is rethrown.
                        _migrationLogger.LogWarning($"Retrying connection to Migration database: {_dbFilePath} (attempt {attempt + 1}/{maxRetries})");
                        _migrationLogger.LogException("An error occurred while connecting to the Migration database: " + ioEx.Message + " " + ioEx.GetType().FullName, ioEx);
                        // Thread.Sleep blocks the calling thread. A sync caller or a thread-pool
                        // thread waits here, and so does the lock if a locked method is the
                        // caller.
                        Thread.Sleep(delayMilliseconds);
                        // Increase the delay for the next attempt
                        delayMilliseconds *= 2;
                    }
                    catch (LiteException liteEx)
                    {
                        // A LiteException is never retried; it is logged and rethrown at once.
                        _migrationLogger.LogException("while connecting to the Migration database.", liteEx);
                        throw;
                    }
                    catch (Exception ex)
                    {
                        // Exceptions other than an IOException allowed to retry, and other than a
                        // LiteException, are rethrown after logging.
                        _migrationLogger.LogException("while connecting to the database: " + ex.Message + " " + ex.GetType().FullName, ex);
                        throw;
                    }
                }

                throw new IOException("Failed to connect to the Migration database after multiple attempts.");
            }
            catch (Exception ex)
            {
                // Every failure from this method is logged a second time here before it reaches
                // the caller.
                _migrationLogger.LogException("while creating database connection: " + ex.Message, ex);
                throw;
            }
        }

        private void DeleteApplicationInternal(CMApplication application)
        {
            // A null application returns before the lock is taken, so nothing is logged as an
            // error and nothing is thrown.
            if (application == null)
            {
                _migrationLogger.LogInformation("No application to delete, continuing.");
                return;
            }
            // Deletion only sets a flag. The record stays in the collection, its deployment types
            // are cleared, and it is marked deleted and non-migratable.
            lock (_lockObject)
            {
                // Look for existing application, set as deleted, and remove deployment types. No local migration required.
                try
                {
                    using (var db = CreateDatabaseConnection())
                    {
                        var collection = db.GetCollection<CMApplication>("CMApplications");
                        // The lookup uses the stored record, not the caller's object, so only the
                        // flags and deployment types change on the saved document.
                        var existingApp = collection.FindOne(x => x.ModelName == application.ModelName);
                        if (existingApp != null)
                        {
                            _migrationLogger.LogInformation("Removing application with ModelName: " + existingApp.ModelName + " from Migration database");
                            existingApp.DeploymentTypes = null;
                            existingApp.IsDeleted = true;
                            existingApp.IsMigratable = false;
                            // The ModelName is passed as the document id for Update. If no record
                            // matches, nothing changes and no error is raised.
                            collection.Update(existingApp.ModelName, existingApp);
                        }
                    }
                }
                catch (LiteException lex)
                {
                    _migrationLogger.LogException("while marking the application with ModelName: " + application.ModelName + " as deleted", lex);
                    throw;
                }
                catch (Exception ex)
                {
                    _migrationLogger.LogException("while deleting the application with ModelName: " + application.ModelName + " from the database", ex);
                    throw;
                }
            }
        }

        /// <summary>
        /// OPTIONAL OPERATION: Exports the apps from the Migration Database to a JSON file.
        /// Useful for debugging purposes.
        /// </summary>
        private void ExportAppsToJsonInternal(List<CMApplication> existingApps)
        {
            try
            {
                // The export sits next to the database file and overwrites any earlier export. It
                // writes the list the caller passed in, not what is in the database.
                var dbPathJson = Path.Combine(GetInstallDirectory(), "Database", "existingApps.json");
                // The options indent the output and leave out null properties. The relaxed encoder
                // writes characters such as <, > and & and non-ASCII text without escaping them.
                var jsonOptions = new JsonSerializerOptions
                {
                    WriteIndented = true,
                    DefaultIgnoreCondition = JsonIgnoreCondition.WhenWritingNull,
                    Encoder = System.Text.Encodings.Web.JavaScriptEncoder.UnsafeRelaxedJsonEscaping
                };
                var jsonString = System.Text.Json.JsonSerializer.Serialize(existingApps, jsonOptions);
                File.WriteAllText(dbPathJson, jsonString);
            }
            catch (Exception ex)
            {
                // Export errors are logged and swallowed, so a failed export never interrupts the
                // caller.
                _migrationLogger.LogException("while exporting apps to JSON", ex);
            }
        }

        private List<CMApplication> GetAllApplicationsInternal()
        {
            lock (_lockObject)
            {
                try
                {
                    using (var db = CreateDatabaseConnection())
                    {
                        _migrationLogger.LogDebug("Getting all applications from Migration database");
                        var collection = db.GetCollection<CMApplication>("CMApplications");
                        // Only records whose IsDeleted is false are materialized. The list is
                        // built before the connection is disposed.
                        var apps = collection.Query().Where(app => app.IsDeleted == false).ToList();
                        _migrationLogger.LogDebug($"Retrieved {apps.Count} applications from Migration database");
                        return apps;
                    }
                }
                catch (LiteException lex)
                {
                    _migrationLogger.LogException("while retrieving all applications:", lex);
                    throw;
                }
                catch (Exception ex)
                {
                    _migrationLogger.LogException("while retrieving all applications:", ex);
                    throw;
                }
            }
        }

        private int GetApplicationCountInternal()
        {
            lock (_lockObject)
            {
                try
                {
                    using (var db = CreateDatabaseConnection())
                    {
                        var collection = db.GetCollection<CMApplication>("CMApplications");
                        // Counts with the same filter as GetAllApplications, so soft-deleted
                        // records are excluded.
                        var count = collection.Count(app => app.IsDeleted == false);
                        _migrationLogger.LogDebug($"Counted {count} non-deleted applications in Migration database");
                        return count;
                    }
                }
                catch (LiteException lex)
                {
                    _migrationLogger.LogException("while counting applications:", lex);
                    throw;
                }
                catch (Exception ex)
                {
                    _migrationLogger.LogException("while counting applications:", ex);
                    throw;
                }
            }
        }

        private CMApplication GetApplicationInternal(string modelName)
        {
            lock (_lockObject)
            {
                try
                {
                    using (var db = CreateDatabaseConnection())
                    {
                        var collection = db.GetCollection<CMApplication>("CMApplications");
                        // Returns the first match or null. A record flagged as deleted is still
                        // returned.
                        return collection.FindOne(x => x.ModelName == modelName);
                    }
                }
                catch (LiteException lex)
                {
                    _migrationLogger.LogException("while getting application with ModelName: " + modelName + " from the Migration database", lex);
                    throw;
                }
                catch (Exception ex)
                {
                    // Unlike the other Internal methods, a non-LiteDB failure here, such as an
                    // IOException while connecting, is turned into a null result instead of being
                    // rethrown.
                    _migrationLogger.LogException("while retrieving the application with ModelName: " + modelName + " from the database:", ex);
                    return null;
                }
            }
        }

        private string GetInstallDirectory()
        {
            var installDir = string.Empty;
            try
            {
                // Reads the Path value from an HKLM SOFTWARE subkey.
                using (var localMachine = Microsoft.Win32.Registry.LocalMachine)
                using (var software = localMachine.OpenSubKey("SOFTWARE\\RallaTix Publishing Service"))
                {
                    if (software != null)
                    {
                        // If the subkey or the value is missing, the result is an empty string.
                        installDir = software.GetValue("Path", string.Empty).ToString();
                    }
                }
            }
            catch (Exception ex)
            {
                // Registry errors are logged and an empty string is returned, which makes the
                // database and export paths relative.
                _migrationLogger.LogException("while getting the RallaTix Publisher installation directory: " + ex.Message + " " + ex.GetType().FullName, ex);
            }

            return installDir;
        }

        private void UpdateApplicationInternal(CMApplication application)
        {
            lock (_lockObject)
            {
                try
                {
                    // Check document size before updating
                    var documentSize = CalculateDocumentSize(application);

                    // The shrink here goes in two steps. First, installer contents are removed
                    // without marking anything as non-migratable. Only if the document is still
                    // over the limit are the deployment types dropped.
                    if (documentSize > MAX_DOCUMENT_SIZE)
                    {
                        _migrationLogger.LogWarning($"Document size ({documentSize:N0} bytes) exceeds 16MB limit for application {application.ModelName}. Attempting to reduce size.");

                        // Instead of removing all deployment types, here we will remove content
                        var deploymentTypes = application.DeploymentTypes;
                        if (deploymentTypes != null)
                        {
                            // Remove large content from deployment types to reduce size
                            foreach (var dt in deploymentTypes.Where(dt => dt?.Installer != null))
                            {
                                // This changes the caller's application in place, and no
                                // non-migratable reason is recorded for the deployment type.
                                dt.Installer.Contents = null;
                            }
                        }

                        documentSize = CalculateDocumentSize(application);
                        _migrationLogger.LogInformation($"Reduced document size to {documentSize:N0} bytes for application {application.ModelName}");

                        // Check if still too large
                        if (documentSize > MAX_DOCUMENT_SIZE)
                        {
                            // For example, if a 20,000,000-byte document is still 17,000,000 bytes
                            // after the contents are removed, it is stored without deployment
                            // types and marked non-migratable. At 12,000,000 bytes it would keep
                            // them.
                            application.IsMigratable = false;
                            application.DeploymentTypes = null;
                            _migrationLogger.LogWarning("Application " + application.ModelName + " still exceeds size limit. Marked as non-migratable and cleared deployment types.");
                        }
                    }

                    using (var db = CreateDatabaseConnection())
                    {
                        var collection = db.GetCollection<CMApplication>("CMApplications");
                        var modelName = application.ModelName;
                        // The document whose ModelName equals this value is the one replaced.
                        // The replacement is stored under the found document's ModelName.
                        var existingApp = collection.FindOne(x => x.ModelName == modelName);

                        // If no record has this ModelName, nothing is stored and nothing is
                        // thrown, because Update never inserts a new record.
                        if (existingApp != null)
                        {
                            _migrationLogger.LogInformation("Updating application " + existingApp.Name + " with ModelName: " + existingApp.ModelName + " in Migration database");
                            // The whole stored document is replaced by the caller's object, under
                            // the found record's ModelName. Any IsDeleted value on the caller's
                            // object overwrites the stored one.
                            collection.Update(existingApp.ModelName, application);
                        }
                    }
                }
                catch (LiteException lex)
                {
                    _migrationLogger.LogException("while updating the application " + application.Name + " with ModelName: " + application.ModelName + " in the database:", lex);
                    throw;
                }
                catch (Exception ex)
                {
                    _migrationLogger.LogException("while updating the application " + application.Name + " with ModelName: " + application.ModelName + " in the database:", ex);
                    throw;
                }
            }
        }
    }
}
