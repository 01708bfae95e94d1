/*
 * Builds a full-text search index of a snapshot's restore log. StartAsync runs the work on the
 * thread pool, ProcessAsync makes sure the index root folder exists, and CreateIndex drives the
 * rest. CreateIndexDB creates an empty SQLite file in a subfolder named after the snapshot folder,
 * or returns an empty string if that file already exists or creation fails. On one open connection
 * the FTS4 table is created, each data row of Logs\RestoredItems.csv is inserted in one
 * transaction, and the index is optimized. The shared indexFailed flag makes CreateIndex delete
 * the file afterwards, and errors are logged, not thrown.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using System.Data.SQLite;
using System.IO;
using CSV = Microsoft.VisualBasic.FileIO;

namespace Core.Activity
{
    public class RestoreActivityCrawler
    {
        /// <summary>
        /// File name of the SQLite index inside each snapshot's subfolder; CreateIndexDB takes an
        /// existing file of this name to mean the snapshot was already indexed.
        /// </summary>
        public static string INDEXDB_FILE_NAME = "100.restoreindex";

        private string snapFolderPath;
        /// <summary>
        /// Always Guid.Empty, set once in the constructor, and passed as the correlation id to most
        /// log calls in this class.
        /// </summary>
        private readonly Guid indexingCorrelation;
        private FileSystem.FileSystemHandler fileHandler;
        /// <summary>
        /// Set when table creation or the CSV pass fails; CreateIndex reads it after the connection
        /// is closed and then deletes the index file.
        /// </summary>
        private bool indexFailed;

        public RestoreActivityCrawler(string snapPath)
        {
            snapFolderPath = snapPath;
            indexingCorrelation = Guid.Empty;
            fileHandler = FileSystem.FileSystemHandler.CreateHandler();
        }

        /// <summary>
        ///   Creating the index DB file for fast-restore visibility under snapshot folder
        /// </summary>
        public Task StartAsync()
        {
            // Task.Run with a Task-returning lambda hands back a task that completes when
            // ProcessAsync finishes, not when it first awaits.
            return Task.Run(() =>
            {
                return ProcessAsync();
            });
        }

        private async Task ProcessAsync()
        {
            try
            {
                // Runs before CreateIndex, which adds a per-snapshot subfolder under this root.
                fileHandler.CreateDirectoryIfNotExists(Product.RestoreActivityIndexFolder);

                await CreateIndex();
            }
            catch (Exception runtimeException)
            {
                // CreateIndex logs its own errors, so this mostly catches a failure to create the
                // root folder.
                Diagnostics2.ErrorLogger.CreateLogger().WriteError(Guid.Empty, "RestoreActivityCrawler", "CommenceAsync", runtimeException.Message);
            }
        }

        /// <summary>
        ///   Creating an SQlite Db file for indexing all restore activity information
        /// </summary>
        private string CreateIndexDB()
        {
            try
            {
                // Takes the last path segment, e.g. "D:\Snaps\Snap01" gives "Snap01".
                string indexFile = Path.GetFileName(snapFolderPath);

                FileSystem.FileSystemTraversor traversor = FileSystem.FileSystemTraversorFactory.CreateTraversor(FileSystem.FileSystemFolderTraversalType.ArchiveFolderTraversal);
                // Example: snapPath D:\Snaps\Snap01 gives
                // RestoreActivityIndexFolder\Snap01\100.restoreindex.
                string searchIndexFolder = Path.Combine(Product.RestoreActivityIndexFolder, indexFile);
                string searchIndexFilePath = Path.Combine(searchIndexFolder, INDEXDB_FILE_NAME);

                fileHandler.CreateDirectoryIfNotExists(searchIndexFolder);
                // An existing file means this snapshot was indexed before; the empty return makes
                // CreateIndex stop without opening or deleting it.
                if (traversor.IsFile(searchIndexFilePath))
                {
                    // Logging runs fire-and-forget so the caller does not wait on it.
                    Task.Run(() =>
                    {
                        Diagnostics2.ErrorLogger.CreateLogger().WriteLine(this.indexingCorrelation, "RestoreActivityCrawler", "CreateIndexDB",
                            "Registry Store File already created",
                            "No further action required",
                            searchIndexFilePath);
                    });
                    return string.Empty;
                }
                // The file is created before any table exists; if a later step fails, CreateIndex
                // deletes it so a later run can rebuild it.
                SQLiteConnection.CreateFile(searchIndexFilePath);
                Task.Run(() =>
                {

                    Diagnostics2.ErrorLogger.CreateLogger().WriteLine(this.indexingCorrelation, "RestoreActivityCrawler", "CreateIndexDB",
                            "Registry Store File Created",
                            searchIndexFilePath);
                });
                return searchIndexFilePath;
            }
            catch (Exception runtimeException)
            {
                Diagnostics2.ErrorLogger.CreateLogger().WriteError(Guid.Empty, "RestoreActivityCrawler", "CommenceAsync", runtimeException.Message);
            }
            // Any failure also yields an empty string, which CreateIndex handles the same way as
            // an existing file.
            return string.Empty;
        }

        private void LogIndexed()
        {
            Diagnostics2.ErrorLogger.CreateLogger().WriteLine(this.indexingCorrelation, "RestoreActivityCrawler", "CreateIndex", "Indexed");
        }

        private async Task CreateIndex()
        {
            // Stays empty until a file has been created, so the catch below deletes only a file
            // this run made.
            string indexFilePath = string.Empty;
            try
            {
                indexFilePath = CreateIndexDB();
                if (string.IsNullOrWhiteSpace(indexFilePath))
                {
                    return;
                }

                string connectionString = string.Format("Data Source={0}", indexFilePath);
                // Order matters: the table must exist before rows are inserted, and optimize runs
                // after all inserts.
                using (SQLiteConnection connection = new SQLiteConnection(connectionString))
                {
                    await connection.OpenAsync();
                    await CreateTablesAsync(connection);
                    await CreateIndex(connection);
                    await ReconcileIndexAsync(connection);
                    connection.Close();
                }

                // Checked after the using block so the connection is closed before the delete; a
                // failed build leaves no file, so the next run rebuilds instead of skipping.
                if (indexFailed)
                {
                    File.Delete(indexFilePath);
                    return;
                }

                Task.Run(() => LogIndexed());
            }
            catch (Exception runtimeException)
            {
                // Exceptions the helpers do not catch also remove the partial index file.
                Diagnostics2.ErrorLogger.CreateLogger().WriteError(this.indexingCorrelation,
                    "RestoreActivityCrawler", "CreateIndex", runtimeException.Message);
                if (!string.IsNullOrWhiteSpace(indexFilePath))
                {
                    File.Delete(indexFilePath);
                }
            }
        }

        private async Task CreateIndex(SQLiteConnection connection)
        {
            try
            {
                string sSearchDB = string.Empty;
                // A missing CSV makes StreamReader throw; the outer catch sets indexFailed, the
                // transaction is never committed, and CreateIndex deletes the index file.
                sSearchDB = System.IO.Path.Combine(snapFolderPath, "Logs", "RestoredItems.csv");

                // All rows go through this one transaction, committed once at the end.
                using (SQLiteTransaction tran = connection.BeginTransaction())
                {
                    using (StreamReader sr = new StreamReader(sSearchDB))
                    {
                        while (sr.EndOfStream != true)
                        {
                            // ReadToEnd consumes the whole stream, so the while loop body runs
                            // only once.
                            var _t = sr.ReadToEnd().ToString();
                            var _splited = _t.Split('\n');
                            // Every element after splitting on '\n' is parsed; with a trailing
                            // newline the last one is the empty remainder and yields no fields.
                            for (int i = 0; i < _splited.Count(); i++)
                            {
                                // Each line gets its own parser, so a malformed line is logged by
                                // the inner catch and skipped without stopping the others.
                                using (CSV.TextFieldParser parser = new CSV.TextFieldParser(new StringReader(_splited[i].ToString())))
                                {
                                    try
                                    {
                                        parser.TextFieldType = CSV.FieldType.Delimited;
                                        parser.SetDelimiters(",");
                                        while (parser.EndOfData != true)
                                        {
                                            string[] row = parser.ReadFields();
                                            // Index 0 is the CSV header; its fields are still read
                                            // so the parser advances and the while loop can end.
                                            if (i == 0) continue;
                         
                                            // Example: for "h\nA,B,C,D,E,F,G,H\n" the split yields
                                            // the header, one data row and an empty tail, and only
                                            // the data row is inserted.
                                            await InsertRecordsAsync(row, connection, tran);
                                        }
                                    }
                                    catch (Exception fileParseException)
                                    {
                                        Diagnostics2.ErrorLogger.CreateLogger().WriteError(this.indexingCorrelation,
                                            "RestoreActivityCrawler-TextFieldParser", "CreateIndex", fileParseException.Message);
                                    }
                                }
                            }
                        }
                    }
                    tran.Commit();
                }
            }
            catch (Exception runtimeException)
            {
                // Reached when opening the file, starting the transaction or committing fails.
                indexFailed = true;
                Diagnostics2.ErrorLogger.CreateLogger().WriteError(this.indexingCorrelation,
                    "RestoreActivityCrawler", "CreateIndex", runtimeException.Message);
            }
        }

        private async Task CreateTablesAsync(SQLiteConnection connection)
        {
            try
            {
                // FTS4 stores all eight columns as searchable text, matching the eight CSV fields
                // InsertRecordsAsync binds.
                using (SQLiteTransaction tran = connection.BeginTransaction())
                {
                    // Creating the table a second time fails; the failure is logged and the index
                    // file deleted.
                    using (SQLiteCommand cmd = new SQLiteCommand("CREATE VIRTUAL TABLE restore_activity USING fts4 (Source, Target, Version, Size, Modified, ActionResult, Remarks, Status)", connection, tran))
                    {
                        await cmd.ExecuteNonQueryAsync();
                    }
                    tran.Commit();
                }
            }
            catch (Exception runtimeException)
            {
                // Marks the build failed, so the file is deleted afterwards even though the CSV
                // pass and optimize still run.
                indexFailed = true;
                Diagnostics2.ErrorLogger.CreateLogger().WriteError(this.indexingCorrelation, "RestoreActivityCrawler", "CreateTablesAsync", runtimeException.Message);
            }
        }

        private async Task InsertRecordsAsync(string[] rowValues, SQLiteConnection connection, SQLiteTransaction transaction)
        {
            try
            {
                // Fields bind by position, from CSV column 0 as Source to column 7 as Status; any
                // extra fields are ignored.
                string insertData = "INSERT INTO restore_activity (Source, Target, Version, Size, Modified, ActionResult, Remarks, Status) VALUES " +
                       "(@Source, @Target, @Version, @Size, @Modified, @ActionResult, @Remarks, @Status)";

                using (SQLiteCommand cmd = new SQLiteCommand(insertData, connection, transaction))
                {
                    cmd.Parameters.AddWithValue("@Source", rowValues[0]);
                    cmd.Parameters.AddWithValue("@Target", rowValues[1]);
                    cmd.Parameters.AddWithValue("@Version", rowValues[2]);
                    cmd.Parameters.AddWithValue("@Size", rowValues[3]);
                    cmd.Parameters.AddWithValue("@Modified", rowValues[4]);
                    cmd.Parameters.AddWithValue("@ActionResult", rowValues[5]);
                    cmd.Parameters.AddWithValue("@Remarks", rowValues[6]);
                    cmd.Parameters.AddWithValue("@Status", rowValues[7]);
                    await cmd.ExecuteNonQueryAsync();
                }
            }
            catch (Exception runtimeException)
            {
                // A row with fewer than eight fields throws IndexOutOfRangeException above; it is
                // logged and skipped while the shared transaction continues.
                Diagnostics2.ErrorLogger.CreateLogger().WriteError(this.indexingCorrelation,
                   "RestoreActivityCrawler", "InsertRecordsAsync", runtimeException.Message);
            }
        }

        private async Task ReconcileIndexAsync(SQLiteConnection connection)
        {
            // Inserting 'optimize' into the table's hidden column of the same name makes FTS4
            // merge its index segments into one.
            string indexAll = "INSERT INTO restore_activity(restore_activity) VALUES('optimize')";

            try
            {
                using (SQLiteTransaction tran = connection.BeginTransaction())
                {
                    using (SQLiteCommand cmd = new SQLiteCommand(indexAll, connection, tran))
                    {
                        await cmd.ExecuteNonQueryAsync();
                    }
                    tran.Commit();
                }
            }
            catch (Exception runtimeException)
            {
                // A failed optimize is only logged and does not set indexFailed, so the index file
                // is kept.
                Diagnostics2.ErrorLogger.CreateLogger().WriteError(this.indexingCorrelation,
                    "RestoreActivityCrawler", "ReconcileIndexAsync", runtimeException.Message);
            }
        }
    }
}
