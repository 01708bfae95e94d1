/*
 * Builds a separate SQLite full-text search index for each snap of an archive repository.
 * StartAsync runs CommenceAsync on the thread pool, and CommenceAsync walks the repository's
 * unlocked snaps one at a time. For each snap, CreateIndex(snap) creates a new index file, adds an
 * FTS4 table, inserts rows for traversed items inside a single transaction, then optimizes the
 * index. Snaps whose index file already exists are left as they are. Steps log their own errors
 * rather than throw; the shared _indexFailed flag, reset for each snap, records a table-creation
 * or whole-traversal failure so the half-built file is deleted afterwards.
 */
using Core.Archive;
using Core.Archive.Models;
using Core.FileSystem;
using System;
using System.Collections.Generic;
using System.Data.SQLite;
using System.IO;
using System.Text;
using System.Threading.Tasks;
using Pelvera.SharePoint.Core;

namespace Core.Search
{
    public sealed class ArchiveRepositoryCrawler
    {
        private readonly ArchiveRepository _repo;
        private readonly string _searchIndexFolderPath;
        private readonly Guid _guid;
        /// <summary>
        /// File name of the index database inside each snap's subfolder of the search index folder.
        /// </summary>
        public static string INDEXDB_FILE_NAME = "100.archiveindex";
        private FileSystemHandler _fileSystem;
        /// <summary>
        /// Set by CreateTablesAsync and by a failure of the whole traversal in
        /// CreateIndex(connection, snap). It is reset at the start of each CreateIndex(snap) and
        /// checked once after all steps; when set, that snap's index file is deleted. Failures of
        /// single records or of the optimize step don't set it.
        /// </summary>
        private bool _indexFailed;

        public ArchiveRepositoryCrawler(ArchiveRepository repo)
        {
            _repo = repo;
            _guid = Guid.NewGuid();
            _fileSystem = FileSystemHandler.CreateHandler();
            // Indexes live in a subfolder named after the repository, so each snap's file ends up
            // at SearchIndexFolder, then repository name, then snap name, then 100.archiveindex.
            _searchIndexFolderPath = Path.Combine(Product.SearchIndexFolder, _repo.ArchiveSettings.Name);
        }

        /// <summary>
        /// Runs the crawl on a thread pool thread; the returned task completes once the snaps have
        /// been processed or the crawl stopped on an error.
        /// </summary>
        public Task StartAsync() => Task.Run(() => CommenceAsync());

        private async Task CreateIndex(SQLiteConnection connection, ArchiveSnap snap)
        {
            try
            {
                FileSystemTraversor traversor = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.ArchiveFolderTraversal);

                using (SQLiteTransaction transaction = connection.BeginTransaction())
                {
                    // One buffer is reused for every item; the finally block clears it after each
                    // callback so a record's metadata holds only that item's values.
                    StringBuilder metadata = new StringBuilder(4096);

                    // Visits files and folders recursively; the callback always returns Continue,
                    // so an error on one item is logged and the walk goes on.
                    await traversor.TraverseAsync(snap.SnapFolderPath,
                        FileSystemTraversalOption.Files | FileSystemTraversalOption.Folders | FileSystemTraversalOption.Recursive,
                        async (info, path, name) => {
                            try
                            {
                                string title = info.Name;
                                string recordPath = info.FullName;
                                Dictionary<string, string> properties = await info.Properties;

                                // Inside a team, rows record the team and channel folders in the
                                // webElement and listElement columns, and directories are not
                                // indexed. Outside a team, both files and folders are indexed
                                // against their web and list folders.
                                if (traversor.CurrentTeam != null)
                                {
                                    if (!info.IsDirectory)
                                    {
                                        MergePropertiesToMetadata(metadata, properties);

                                        await InsertRecordAsync(title,
                                                       recordPath,
                                                       metadata.ToString(),
                                                       info.ParentTeam?.ElementFolderPath ?? string.Empty,
                                                       info.ContainingChannel?.ElementFolderPath ?? string.Empty,
                                                       connection,
                                                       transaction);
                                    }
                                }
                                else
                                {
                                    // Metadata is the item's property values, then attachment
                                    // names for generic lists, then each version's property
                                    // values, each value followed by a tab. For example,
                                    // properties {A: x, B: y} plus one attachment a.txt give
                                    // "x\ty\ta.txt\t".
                                    MergePropertiesToMetadata(metadata, properties);

                                    if (info.ContainingList?.BaseType == SPBaseType.GenericList)
                                    {
                                        List<string> attachments = await info.Attachments;
                                        MergeListAttachmentsToMetadata(metadata, attachments);
                                    }

                                    IList<FileSystemInfoVersion> versions = info.FileVersions;

                                    foreach (FileSystemInfoVersion version in versions)
                                    {
                                        Dictionary<string, string> versionProperties = await version.File.Properties;
                                        MergePropertiesToMetadata(metadata, versionProperties);
                                    }

                                    if (info.IsArchiveEntity)
                                    {
                                        // Archive entities are titled by their entity's name,
                                        // falling back to the item name when the entity is null.
                                        title = info.ArchiveEntity?.Name ?? info.Name;
                                    }
                                    // A non-proxy item is recorded under its associated proxy
                                    // file's path when it has one; proxy files keep their own
                                    // path.
                                    if (!info.IsProxyFile)
                                    {
                                        recordPath = info.AssociatedProxyFile?.FullName ?? info.FullName;
                                    }

                                    await InsertRecordAsync(title,
                                                       recordPath,
                                                       metadata.ToString(),
                                                       info.ParentWeb?.ElementFolderPath ?? string.Empty,
                                                       info.ContainingList?.ElementFolderPath ?? string.Empty,
                                                       connection,
                                                       transaction);
                                }
                            }
                            catch (Exception ex)
                            {
                                // Logged per item; that item's row is lost but the transaction and
                                // traversal continue.
                                ErrorLogger.GetLogger().WriteError(_guid, nameof(ArchiveRepositoryCrawler), nameof(CreateIndex), snap.SnapName, ex.Message);
                            }
                            finally
                            {
                                metadata.Clear();
                            }

                            return FileSystemTraversalCallbackResult.Continue;
                        }, "*.*");

                    // All rows for a snap commit together; if traversal throws before this,
                    // disposing the uncommitted transaction discards every insert.
                    transaction.Commit();
                }
            }
            catch (Exception ex)
            {
                _indexFailed = true;
                ErrorLogger.GetLogger().WriteError(_guid, nameof(ArchiveRepositoryCrawler), nameof(CreateIndex), snap.SnapName, ex.Message);
            }
        }

        /// <summary>
        /// Only values are appended; the property keys are dropped.
        /// </summary>
        private static void MergePropertiesToMetadata(StringBuilder metadata, Dictionary<string, string> properties)
        {
            foreach (string value in properties.Values)
            {
                metadata.AppendFormat("{0}\t", value);
            }
        }

        private void MergeListAttachmentsToMetadata(StringBuilder metadata, List<string> attachments)
        {
            foreach (string attachment in attachments)
            {
                metadata.AppendFormat("{0}\t", attachment);
            }
        }

        private async Task CreateTablesAsync(SQLiteConnection connection)
        {
            try
            {
                using (SQLiteTransaction transaction = connection.BeginTransaction())
                {
                    // FTS4 virtual table: every column, including the folder paths, is full-text
                    // indexed and can be matched by queries.
                    using (SQLiteCommand command = new SQLiteCommand("CREATE VIRTUAL TABLE repo USING fts4 (title, path, metadata, webElement, listElement)", connection, transaction))
                        await command.ExecuteNonQueryAsync();

                    transaction.Commit();
                }
            }
            catch (Exception ex)
            {
                // Marks the snap failed; CreateIndex(snap) still runs the traversal and optimize
                // on this connection before checking the flag.
                _indexFailed = true;
                ErrorLogger.GetLogger().WriteError(_guid, nameof(ArchiveRepositoryCrawler), nameof(CreateTablesAsync), ex.Message);
            }
        }

        private async Task ReconcileIndexAsync(SQLiteConnection connection)
        {
            try
            {
                using (SQLiteTransaction transaction = connection.BeginTransaction())
                {
                    // FTS4's special 'optimize' command, written as an insert into the column
                    // named after the table, merges the index into a single b-tree to speed later
                    // queries.
                    using (SQLiteCommand command = new SQLiteCommand("INSERT INTO repo(repo) VALUES('optimize')", connection, transaction))
                        await command.ExecuteNonQueryAsync();

                    transaction.Commit();
                }
            }
            catch (Exception ex)
            {
                // A failed optimize is only logged and does not mark the index failed, since the
                // rows are already committed.
                ErrorLogger.GetLogger().WriteError(_guid, nameof(ArchiveRepositoryCrawler), nameof(ReconcileIndexAsync), ex.Message);
            }
        }

        /// <summary>
        /// Runs synchronously and returns a path rather than a task. Returns the path of a newly
        /// created empty database, or an empty string when the file already exists or creation
        /// fails; the caller treats an empty string as nothing to do.
        /// </summary>
        private string CreateOrOpenIndexDBAsync(ArchiveSnap snap)
        {
            try
            {
                FileSystemTraversor traversor = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.ArchiveFolderTraversal);
                var snapIndexFolderPath = Path.Combine(_searchIndexFolderPath, snap.SnapName);
                var searchIndexFilePath = Path.Combine(snapIndexFolderPath, INDEXDB_FILE_NAME);

                _fileSystem.CreateDirectoryIfNotExists(snapIndexFolderPath);

                // An existing file means the snap is not reindexed at all; its index is kept as
                // is.
                if (traversor.IsFile(searchIndexFilePath))
                {
                    ErrorLogger.GetLogger().WriteLine(_guid, "SQLiteRegistryService", "CreateIndexDB", "Registry Store File already created", "No further action required", searchIndexFilePath);
                    return string.Empty;
                }

                // CreateFile creates an empty database file. The schema is added later by
                // CreateTablesAsync; if a later step fails, CreateIndex deletes the file so a later
                // run can rebuild it.
                SQLiteConnection.CreateFile(searchIndexFilePath);
                ErrorLogger.GetLogger().WriteLine(_guid, "SQLiteRegistryService", "CreateIndexDB", "Registry Store File Created", searchIndexFilePath);

                return searchIndexFilePath;
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(_guid, "ArchiveRepositoryCrawler", "CreateOrOpenIndexDBAsync", ex.Message);
            }

            return string.Empty;
        }

        private async Task CommenceAsync()
        {
            try
            {
                _fileSystem.CreateDirectoryIfNotExists(_searchIndexFolderPath);
                // Snaps are indexed one after another; an exception here, or one escaping a snap,
                // ends the loop for the remaining snaps.
                List<ArchiveSnap> snaps = await _repo.Snaps;

                foreach (ArchiveSnap snap in snaps)
                {
                    // Locked snaps are skipped on this run.
                    if (snap.IsLocked())
                    {
                        continue;
                    }

                    await CreateIndex(snap);
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(_guid, "ArchiveRepositoryCrawler", "CommenceAsync", ex.Message);
            }
        }

        private async Task CreateIndex(ArchiveSnap snap)
        {
            string indexFilePath = string.Empty;
            // Reset here because the flag is shared across snaps; without this, one failed snap
            // would cause every later snap's index to be deleted.
            _indexFailed = false;
            try
            {
                indexFilePath = CreateOrOpenIndexDBAsync(snap);

                if (string.IsNullOrWhiteSpace(indexFilePath))
                {
                    return;
                }

                string connectionString = string.Format("Data Source={0}", indexFilePath);

                using (SQLiteConnection connection = new SQLiteConnection(connectionString))
                {
                    // Order matters: the table must exist before the inserts, and optimize runs
                    // only after the rows are committed.
                    await connection.OpenAsync();
                    await CreateTablesAsync(connection);
                    await CreateIndex(connection, snap);
                    await ReconcileIndexAsync(connection);

                    // The connection is closed before the file may be deleted below.
                    connection.Close();
                }

                // For a failed build the file is removed and the Indexed line is not logged.
                if (_indexFailed)
                {
                    File.Delete(indexFilePath);
                    return;
                }

                ErrorLogger.GetLogger().WriteLine(_guid, "ArchiveRepositoryCrawler", "CommenceAsync", snap.SnapName, "Indexed");
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(_guid, "ArchiveRepositoryCrawler", "CreateIndex", snap.SnapName, ex.Message);
                // indexFilePath is non-empty only once a new file was created, so an existing
                // index from an earlier run is never deleted here.
                if (!string.IsNullOrWhiteSpace(indexFilePath))
                {
                    File.Delete(indexFilePath);
                }
            }
        }

        private async Task InsertRecordAsync(string title, string path, string metadata, string webElementFolderPath, string listElementFolderPath, SQLiteConnection connection, SQLiteTransaction transaction)
        {
            try
            {
                // Values go in as parameters, so quotes and tabs in titles, paths or metadata need
                // no escaping.
                string commandString = "INSERT INTO repo (title, path, metadata, webElement, listElement) VALUES (@title, @path, @metadata, @webElement, @listElement)";

                using (SQLiteCommand command = new SQLiteCommand(commandString, connection, transaction))
                {
                    command.Parameters.AddWithValue("@title", title);
                    command.Parameters.AddWithValue("@path", path);
                    command.Parameters.AddWithValue("@metadata", metadata);
                    command.Parameters.AddWithValue("@webElement", webElementFolderPath);
                    command.Parameters.AddWithValue("@listElement", listElementFolderPath);
                    // Runs inside the caller's traversal transaction; a failed insert is logged
                    // and swallowed, so neither the traversal nor _indexFailed notices it.
                    await command.ExecuteNonQueryAsync();
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(_guid, nameof(ArchiveRepositoryCrawler), "InsertRecordAsync", ex.Message);
            }
        }
    }
}
