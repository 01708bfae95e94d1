/*
 * Builds a per-snapshot SQLite full-text index of archive activity records. StartAsync runs the
 * work on the thread pool, CommenceAsync makes sure the repository folder exists, and CreateIndex
 * drives the remaining steps in order. CreateIndexDB creates the database file only when none
 * exists, so an already indexed snapshot is skipped. One connection then creates the FTS4 table,
 * loads rows from each ArchivedItems.csv found in folders ending in .config, and optimizes the
 * index. CreateTablesAsync and InsertRecordsAsync report failure through the shared indexFailed
 * flag, and CreateIndex deletes the file when it is set or when an exception escapes.
 */
using Core.Archive.Models;
using Core.FileSystem;
using Diagnostics2;
using Microsoft.VisualBasic.FileIO;
using System;
using System.Data.Common;
using System.Data.SQLite;
using System.IO;
using System.Linq;
using System.Threading.Tasks;

namespace Core.Activity
{
    public sealed class ArchiveActivityCrawler
    {
        /// <summary>
        /// Repository name from the constructor; it names the subfolder under the product's index
        /// folder.
        /// </summary>
        string ProductName;
        ArchiveSnap repo;
        /// <summary>
        /// Product.ArchiveActivityIndexFolder combined with the repository name; each snapshot gets
        /// its own subfolder below it holding one index file.
        /// </summary>
        private readonly string CrawledArchiveReposFolderPath;
        /// <summary>
        /// New for each crawler instance and passed to the logger to group one crawl's messages;
        /// CommenceAsync and CreateIndexDB log their fatal errors with Guid.Empty instead.
        /// </summary>
        private readonly Guid sessionId;
        private FileSystemHandler fsHanlder;
        /// <summary>
        /// Set by CreateTablesAsync or InsertRecordsAsync when their whole step fails, and read by
        /// CreateIndex to discard the file; no code here clears it, so it stays set for the rest of
        /// this instance's life.
        /// </summary>
        private bool indexFailed;

        public ArchiveActivityCrawler(ArchiveSnap snap, string repoName)
        {
            repo = snap;
            ProductName = repoName;
            sessionId = Guid.NewGuid();
            fsHanlder = FileSystemHandler.CreateHandler();
            CrawledArchiveReposFolderPath = Path.Combine(Product.ArchiveActivityIndexFolder, ProductName);
        }

        /// <summary>
        /// File name of the index database inside each snapshot's folder; its presence alone marks
        /// a snapshot as already indexed.
        /// </summary>
        public static string INDEXDB_FILE_NAME = "100.archiveindex";
        #region Public Methods

        /// <summary>
        /// Starts indexing the specified archive-snap and returns without waiting until the crawl is complete.
        /// </summary>
        public Task StartAsync()
        {
            // Task.Run with an async delegate unwraps the inner task, so the returned Task
            // completes when CommenceAsync finishes, not when it merely starts; callers may await
            // it or ignore it.
            return Task.Run(() =>
            {
                return CommenceAsync();
            });
        }

        #endregion

        #region"Private Methods"

        private async Task CommenceAsync()
        {
            try
            {
                // Creates the repository-level folder first; CreateIndexDB then adds the snapshot
                // subfolder below it.
                fsHanlder.CreateDirectoryIfNotExists(CrawledArchiveReposFolderPath);

                await CreateIndex(repo);

            }
            catch (Exception ex)
            {
                // Swallows every exception, so the task returned by StartAsync does not fault; the
                // error is only logged.
                ErrorLogger.Instance().WriteError(Guid.Empty, "ArchiveActivityCrawler", "CommenceAsync", ex.Message);
            }

        }

        private async Task CreateIndex(ArchiveSnap snap)
        {
            string idxFile = string.Empty;
            try
            {

                // An empty result means the index file already existed or creating it failed; in
                // both cases nothing else runs and no file is deleted.
                idxFile = CreateIndexDB(snap);
                if (string.IsNullOrWhiteSpace(idxFile))
                {
                    return;
                }

                var connectionstring = $"Data Source={idxFile}";

                using (var connection = new SQLiteConnection(connectionstring))
                {
                    await connection.OpenAsync();
                    // The order matters: the table must exist before rows are inserted, and
                    // optimize runs last so it merges what the inserts wrote.
                    await this.CreateTablesAsync(connection);
                    await this.InsertRecordsAsync(connection, snap);
                    await ReconcileIndexAsync(connection);
                    connection.Close();
                }

                // Only a failed table creation or a failed insert step as a whole sets this;
                // single bad rows, unparsable CSV lines and a failed optimize are logged but leave
                // the index in place.
                if (indexFailed)
                {
                    // Runs after the using block has disposed the connection, so this code no
                    // longer holds the file open.
                    File.Delete(idxFile);
                    return;
                }

                ErrorLogger.RunOnUiThread(() =>
                {
                    ErrorLogger.Instance().WriteLine(sessionId, nameof(ArchiveActivityCrawler), nameof(CreateIndex), snap.SnapName, "Indexed");
                });
            }
            catch (Exception ex)
            {
                ErrorLogger.Instance().WriteError(sessionId, nameof(ArchiveActivityCrawler), nameof(CreateIndex), snap.SnapName, ex.Message);
                // idxFile is non-empty only when this run created the file, so an index that
                // existed before the run is never deleted here.
                if (!string.IsNullOrWhiteSpace(idxFile))
                {
                    File.Delete(idxFile);
                }
            }
        }

        private async Task InsertRecordsAsync(SQLiteConnection connection, ArchiveSnap snap)
        {
            try
            {
                var traversor = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.RegularFolderTraversal);
                var callBackResultTask = Task.FromResult(FileSystemTraversalCallbackResult.Continue);

                // One transaction covers every insert from every CSV file, so rows become visible
                // only at the commit after the traversal; if the traversal throws, the transaction
                // is disposed uncommitted and all inserted rows roll back.
                using (var transaction = connection.BeginTransaction())
                {
                    await traversor.TraverseAsync(snap.SnapFolderPath, FileSystemTraversalOption.Folders | FileSystemTraversalOption.Recursive, async (cache, path, name) =>
                    {
                        try
                        {
                            // Only directories whose full path ends in .config are read; every
                            // other entry falls through and the traversal continues.
                            if (cache.IsDirectory && cache.FullName.EndsWith(".config", StringComparison.InvariantCultureIgnoreCase))
                            {
                                // The records are looked for under this fixed file name; a .config
                                // folder without it is skipped.
                                string file = Path.Combine(cache.FullName, @"ArchivedItems.csv");
                                if (traversor.IsFile(file))
                                {
                                    using (StreamReader sr = new StreamReader(file))
                                    {
                                        while (!sr.EndOfStream)
                                        {
                                            // ReadToEnd consumes the whole stream, so the
                                            // surrounding while loop runs once per file.
                                            var strCSVdContent = sr.ReadToEnd().ToString();
                                            string[] tmpArr = strCSVdContent.Split('\n');
                                            // Every element after the split is parsed; the empty
                                            // remainder after a trailing newline yields no fields.
                                            // Each line is parsed on its own,
                                            // so a quoted field that spans lines is split into
                                            // separate, partial rows.
                                            for (int j = 0; j < tmpArr.Count(); j++)
                                            {
                                                using (TextFieldParser tfp = new TextFieldParser(new StringReader(tmpArr[j].ToString())))
                                                {
                                                    try
                                                    {
                                                        tfp.TextFieldType = FieldType.Delimited;
                                                        tfp.SetDelimiters(",");
                                                        while (!tfp.EndOfData)
                                                        {
                                                            string[] rowValues = tfp.ReadFields();
                                                            if (j != 0)
                                                                await InsertRowAsync(rowValues, connection, transaction);
                                                        }
                                                    }
                                                    catch (Exception ex)
                                                    {
                                                        // A parse error loses only the current line; the
                                                        // next line gets a fresh parser.
                                                        ErrorLogger.Instance().WriteError(sessionId, $"{nameof(ArchiveActivityCrawler)}-TextFieldParser", nameof(CreateIndex), snap.SnapName, ex.Message);
                                                    }
                                                }
                                            }
                                        }
                                    }

                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            // Errors while opening or reading one folder's file are logged and the
                            // walk moves on; they do not set indexFailed.
                            ErrorLogger.Instance().WriteError(sessionId, $"{nameof(ArchiveActivityCrawler)}-Inner", nameof(CreateIndex), snap.SnapName, ex.Message);
                        }
                        // Always Continue, so no folder or failure ends the walk early.
                        return await callBackResultTask;

                    }, ".config");

                    transaction.Commit();
                }
            }
            catch (Exception ex)
            {
                // Reached only when the traversal itself or the commit throws, since per-folder
                // errors are caught inside the callback.
                indexFailed = true;
                ErrorLogger.Instance().WriteError(sessionId, nameof(ArchiveActivityCrawler), nameof(CreateIndex), snap.SnapName, ex.Message);
            }
        }

        /// <summary>
        /// Maps the first nine fields of a row by position to the nine columns; a row with fewer
        /// fields throws IndexOutOfRangeException, which is logged and the row skipped, while extra
        /// fields are ignored. Values are bound as parameters, so commas, quotes or SQL text in a
        /// field are stored as they are.
        /// </summary>
        private async Task InsertRowAsync(string[] rowValues, SQLiteConnection connection, SQLiteTransaction transaction)
        {
            try
            {
                var sql = "INSERT INTO archive_activity " +
                        "(" +
                        "ItemID, Source, Target, Version, Size, Modified, ActionResult, Remarks, Status" +
                        ") VALUES (" +
                        "@ItemID, @Source, @Target, @Version, @Size, @Modified, @ActionResult, @Remarks, @Status" +
                        ")";

                // Passing the caller's transaction enlists each insert in the single transaction
                // opened by InsertRecordsAsync.
                using (var command = new SQLiteCommand(sql, connection, transaction))
                {
                    command.Parameters.AddWithValue("@ItemID", rowValues[0]);
                    command.Parameters.AddWithValue("@Source", rowValues[1]);
                    command.Parameters.AddWithValue("@Target", rowValues[2]);
                    command.Parameters.AddWithValue("@Version", rowValues[3]);
                    command.Parameters.AddWithValue("@Size", rowValues[4]);
                    command.Parameters.AddWithValue("@Modified", rowValues[5]);
                    command.Parameters.AddWithValue("@ActionResult", rowValues[6]);
                    command.Parameters.AddWithValue("@Remarks", rowValues[7]);
                    command.Parameters.AddWithValue("@Status", rowValues[8]);
                    await command.ExecuteNonQueryAsync();
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.Instance().WriteError(sessionId, nameof(ArchiveActivityCrawler), nameof(InsertRecordsAsync), ex.Message);
            }
        }

        private async Task CreateTablesAsync(SQLiteConnection connection)
        {
            try
            {
                using (var transaction = connection.BeginTransaction())
                {
                    // Without IF NOT EXISTS this fails on a database that already holds the table;
                    // the error is logged, indexing still proceeds and CreateIndex then deletes the
                    // file. FTS4 stores every column as text, so Size and Modified are compared as
                    // strings in queries.
                    using (var command = new SQLiteCommand($"CREATE VIRTUAL TABLE archive_activity USING fts4 (ItemID, Source, Target, Version, Size, Modified, ActionResult, Remarks, Status)", connection, transaction))
                    {
                        await command.ExecuteNonQueryAsync();
                    }
                    transaction.Commit();
                }
            }
            catch (Exception ex)
            {
                indexFailed = true;
                ErrorLogger.Instance().WriteError(sessionId, nameof(ArchiveActivityCrawler), nameof(CreateTablesAsync), ex.Message);
            }
        }

        private async Task ReconcileIndexAsync(SQLiteConnection connection)
        {
            try
            {
                using (var transaction = connection.BeginTransaction())
                {
                    // Inserting the table's own name with the value 'optimize' is the FTS4 command
                    // that merges the index's internal segments into one to speed later full-text
                    // queries; it adds no row.
                    using (var command = new SQLiteCommand("INSERT INTO archive_activity(archive_activity) VALUES('optimize')", connection, transaction))
                    {
                        await command.ExecuteNonQueryAsync();
                    }
                    transaction.Commit();
                }
            }
            catch (Exception ex)
            {
                // A failed optimize leaves a usable but unmerged index, so indexFailed is not set
                // and the file is kept.
                ErrorLogger.Instance().WriteError(sessionId, nameof(ArchiveActivityCrawler), nameof(ReconcileIndexAsync), ex.Message);
            }
        }

        private string CreateIndexDB(ArchiveSnap snap)
        {
            try
            {
                var traversor = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.ArchiveFolderTraversal);
                // For example, with repository name R and snapshot S the file becomes
                // ArchiveActivityIndexFolder/R/S/100.archiveindex.
                var repoIndexFolderPath = Path.Combine(CrawledArchiveReposFolderPath, snap.SnapName);
                var searchIndexFilePath = Path.Combine(repoIndexFolderPath, INDEXDB_FILE_NAME);

                fsHanlder.CreateDirectoryIfNotExists(repoIndexFolderPath);

                // An existing file counts as done whatever its contents; returning empty makes
                // CreateIndex stop without touching it.
                if (traversor.IsFile(searchIndexFilePath))
                {
                    ErrorLogger.RunOnUiThread(() =>
                    {
                        ErrorLogger.Instance().WriteLine(sessionId, nameof(ArchiveActivityCrawler), nameof(CreateIndexDB), "Registry Store File already created", "No further action required", searchIndexFilePath);
                    });
                    return string.Empty;
                }
                else
                {
                    // The file is created before tables and rows exist; if a later step fails
                    // CreateIndex deletes it so a future run can rebuild this snapshot.
                    SQLiteConnection.CreateFile(searchIndexFilePath);

                    ErrorLogger.RunOnUiThread(() =>
                    {
                        ErrorLogger.Instance().WriteLine(sessionId, nameof(ArchiveActivityCrawler), nameof(CreateIndexDB), "Registry Store File Created", searchIndexFilePath);
                    });
                }

                return searchIndexFilePath;
            }
            catch (Exception ex)
            {
                // The empty return below makes CreateIndex skip this snapshot entirely.
                ErrorLogger.Instance().WriteError(Guid.Empty, nameof(ArchiveActivityCrawler), "CommenceAsync", ex.Message);
            }
            return string.Empty;
        }

        #endregion
    }
}
