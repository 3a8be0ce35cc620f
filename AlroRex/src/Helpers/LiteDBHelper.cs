using System;
using System.IO;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using LiteDB;
using AlroRex.Factories;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace AlroRex.Helpers
{
    /// <summary>
    /// Opens LiteDB files with retry on IOException and guards inserts and updates with a size
    /// limit.
    /// </summary>
    public class LiteDBHelper
    {
        // Maximum document size in bytes for LiteDB (16,000,000 bytes)
        private const long MAX_DOCUMENT_SIZE = 16000000L;
        private const int retryCount = 5; // Number of retry attempts
        private const int initialDelay = 1000; // Initial delay in milliseconds
        private readonly VelverenLogger _liteDbLogger;
        private readonly string _databaseName;

        /// <summary>
        /// The connection name is used both as logger name and as the database label in log
        /// messages.
        /// </summary>
        public LiteDBHelper(string liteDbConnectionName, ILoggerFactory loggerFactory)
        {
            _liteDbLogger = loggerFactory.CreateInstance(liteDbConnectionName);
            _databaseName = liteDbConnectionName;
        }

        /// <summary>
        /// Connects to the LiteDB database at the specified path with robust retry logic.
        /// Creates the database if it doesn't exist.
        /// Connection string uses Shared mode to allow concurrent access.
        /// </summary>
        public async Task<LiteDatabase> ConnectToDatabaseAsync(string dbPath, CancellationToken cancellationToken = default(CancellationToken))
        {
            // Cancellation is only checked before opening starts; retry sleeps inside
            // CreateDatabaseConnection are not interrupted.
            var database = await Task.Run(() =>
            {
                cancellationToken.ThrowIfCancellationRequested();
                return CreateDatabaseConnection(dbPath);
            }, cancellationToken);

            return database;
        }

        /// <summary>
        /// Opens an existing LiteDB database synchronously.
        /// Useful for cleanup scenarios where async/await context is not available.
        /// </summary>
        /// <param name="dbPath">The path to the database file</param>
        /// <returns>An open LiteDatabase connection</returns>
        public LiteDatabase OpenDatabase(string dbPath)
        {
            return CreateDatabaseConnection(dbPath);
        }

        /// <summary>
        /// Creates a database connection with retry logic.
        /// </summary>
        private LiteDatabase CreateDatabaseConnection(string dbPath)
        {
            var dbDirectory = Path.GetDirectoryName(dbPath);
            if (!string.IsNullOrEmpty(dbDirectory))
            {
                // Creating the folder first avoids the file open failing when a tenant directory
                // does not exist yet.
                Directory.CreateDirectory(dbDirectory);
            }

            var delay = initialDelay;
            Exception lastException = null;

            // With five attempts and doubling delay the waits are 1000, 2000, 4000 and 8000 ms,
            // about 15 seconds before giving up.
            for (int attempt = 0; attempt < retryCount; attempt++)
            {
                try
                {
                    _liteDbLogger.LogDebug($"Creating new connection to {_databaseName} database: {dbPath}");
                    // Use Shared mode for concurrent access with automatic read/write locking
                    return new LiteDatabase($"Filename={dbPath};Connection=Shared");
                }
                catch (IOException ex)
                {
                    lastException = ex;
                    // No sleep after the final attempt, so the loop ends straight away and the
                    // wrapped IOException is thrown.
                    if (attempt < retryCount - 1)
                    {
                        _liteDbLogger.LogWarning($"Retrying connection to {_databaseName} database: {dbPath} (attempt {attempt + 1}/{retryCount})");
                        _liteDbLogger.LogException($"An error occurred while connecting to the {_databaseName} database: {ex.Message} {ex.GetType().FullName}", ex, "");
                        Thread.Sleep(delay);
                        delay *= 2; // Exponential backoff
                    }
                    // Don't sleep on the last attempt
                }
                catch (LiteException ex)
                {
                    // LiteDB errors such as a corrupt file or bad connection string are not
                    // retried, since repeating would fail the same way.
                    _liteDbLogger.LogException($"An error occurred while connecting to the {_databaseName} database: {ex.Message} {ex.GetType().FullName}", ex, "");
                    throw;
                }
                catch (Exception ex)
                {
                    _liteDbLogger.LogException($"while connecting to the database: {ex.Message} {ex.GetType().FullName}", ex, "");
                    throw;
                }
            }

            // If we exhausted all retries, throw the last exception with context
            var finalException = new IOException($"Failed to connect to the {_databaseName} database after {retryCount} attempts.", lastException);
            _liteDbLogger.LogException($"Fatal error creating database connection: {finalException.Message}", finalException, "");
            throw finalException;
        }

        /// <summary>
        /// Gets a typed collection from the LiteDB database.
        /// </summary>
        public ILiteCollection<T> GetCollection<T>(LiteDatabase database, string collectionName)
        {
            // Documents without an id get a generated ObjectId on insert.
            return database.GetCollection<T>(collectionName, BsonAutoId.ObjectId);
        }

        /// <summary>
        /// Inserts a document into the specified collection.
        /// Throws if document bytes are over 16,000,000 bytes. LiteDB max document size is 16MB.
        /// </summary>
        public void InsertDocument<T>(ILiteCollection<T> collection, T document)
        {
            if (document == null)
            {
                throw new ArgumentNullException(nameof(document), "Document cannot be null.");
            }

            // The size is measured from ToString(), not from the serialised BSON, so the check
            // only holds if ToString reflects the stored content.
            var documentSize = Encoding.UTF8.GetByteCount(document.ToString());
            if (documentSize > MAX_DOCUMENT_SIZE)
            {
                throw new InvalidOperationException($"Document size exceeds the maximum allowed size of {MAX_DOCUMENT_SIZE} bytes.");
            }

            collection.Insert(document);
        }

        /// <summary>
        /// Finds a document by its ID in the specified collection.
        /// </summary>
        public T FindDocumentById<T>(ILiteCollection<T> collection, BsonValue id)
        {
            return collection.FindById(id);
        }

        /// <summary>
        /// Updates a document in the specified collection.
        /// Throws if document bytes are over 16,000,000 bytes. LiteDB max document size is 16MB.
        /// </summary>
        public void UpdateDocument<T>(ILiteCollection<T> collection, T document)
        {
            if (document == null)
            {
                throw new ArgumentNullException(nameof(document), "Document cannot be null.");
            }

            // Same estimate as on insert; an update that grows a document past the limit is
            // rejected before reaching LiteDB.
            var documentSize = Encoding.UTF8.GetByteCount(document.ToString());
            if (documentSize > MAX_DOCUMENT_SIZE)
            {
                throw new InvalidOperationException($"Document size exceeds the maximum allowed size of {MAX_DOCUMENT_SIZE} bytes.");
            }

            collection.Update(document);
        }

        /// <summary>
        /// Deletes a document from the specified collection.
        /// </summary>
        public void DeleteDocument<T>(ILiteCollection<T> collection, BsonValue id)
        {
            collection.Delete(id);
        }
    }
}
