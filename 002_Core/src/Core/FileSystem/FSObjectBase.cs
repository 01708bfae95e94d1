/*
 * Base for objects that export files from a source list to a target location: it reads JSON state
 * files, copies file content, and writes each file's list metadata to a spreadsheet. Metadata goes
 * either to a shared writer passed into the constructor or to a per-file xlsx writer built by
 * CreateMetadataInstance and CreateDocument. The per-file path has a fixed order: create the
 * instance, create the document, write columns and rows, then call MoveMetadataFile. That last
 * step moves the temporary xlsx to the path held in the static DestinationFilePath. Most methods
 * log exceptions instead of rethrowing, so callers get null or silently skipped work on failure.
 */
using Core.Archive;
using Core.Export;
using Core.FileWriter;
using Diagnostics2;
using IdSequence;
using Microsoft.SharePoint.Client;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace Core.FileSystem
{
    /// <summary>
    /// The FSObjectBase is a base class for Source file system objects
    /// </summary>
    public abstract class FSObjectBase
    {
        //Object
        protected readonly FileSystemHandler FileHandler = null;

        /// <summary>
        /// Source of the containing list's fields and content types and of the export settings;
        /// every metadata export reads it.
        /// </summary>
        private readonly ExportClient client = null;
        /// <summary>
        /// Shared metadata writer, set only by the two-argument constructor; it is used when each
        /// file does not get its own metadata file.
        /// </summary>
        private MetadataFileWriter MetadataFile = null;
        /// <summary>
        /// Per-file metadata writer, replaced on each CreateMetadataInstance call;
        /// ExportMetadataFileAsync and MoveMetadataFile need it to have been created first.
        /// </summary>
        private MetadataFileWriter MetadataFile1 = null;
        /// <summary>
        /// Spreadsheet behind MetadataFile1; MoveMetadataFile saves and closes it before the
        /// temporary file is moved.
        /// </summary>
        private XlsxFile DocumentFile = null;
        /// <summary>
        /// Static, so it is shared by every instance and the last CreateDocument call wins; it is
        /// set there and read by MoveMetadataFile, so those two calls must pair up without another
        /// object's export in between.
        /// </summary>
        internal static string DestinationFilePath = string.Empty;
        #region Constructors
        /// <summary>
        /// Constructor
        /// </summary>
        public FSObjectBase(ExportClient client)
        {
            // With this constructor MetadataFile stays null, so the shared-file branch of
            // ExportMetadataFileAsync cannot be used.
            FileHandler = FileSystemHandler.CreateHandler();
            this.client = client;
        }
        /// <summary>
        /// Constructor
        /// </summary>
        public FSObjectBase(ExportClient client, MetadataFileWriter metadataFileWriter)
        {
            FileHandler = FileSystemHandler.CreateHandler();
            this.client = client;
            this.MetadataFile = metadataFileWriter;
        }
        #endregion
        /// <summary> 
        /// Read local files and localMachine files data 
        /// </summary> 
        /// <param name="file"></param> 
        /// <returns></returns> 
        internal async Task<object> ReadJsonObjectAsync(FileSystemInfoCache file)
        {
            // Stays null when the file does not exist, cannot be parsed, or holds a root that is
            // not a JSON object (the cast throws and the error is logged).
            object result = null;
            try
            {
                if (file.Exists)
                {
                    //Open the File above file path
                    using (var readStream = file.OpenRead())
                    {
                        using (var objStreamReader = new System.IO.StreamReader(readStream))
                        {
                            using (var jsonReader = new JsonTextReader(objStreamReader))
                            {
                                //Get the Jobject data from file
                                result = (JObject)JToken.ReadFrom(jsonReader);
                            }
                        }
                    }
                }
            }
            catch (Exception ee)
            {
                // Errors are logged and swallowed, so a null result is the only sign of failure.
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "FSChannelExport", "GetJsonObjectsAsync", ee.Message);
            }
            return result;
        }

        /// <summary> 
        /// Read a json array from the file 
        /// </summary> 
        /// <param name="file"></param> 
        /// <returns></returns> 
        internal JArray ReadJsonArray(FileSystemInfoCache file)
        {
            // Returns the parsed array, or null if the file is missing, unreadable, or its root is
            // not a JSON array.
            try
            {
                if (file.Exists)
                {
                    using (var readStream = file.OpenRead())
                    {
                        using (var objStreamReader = new System.IO.StreamReader(readStream))
                        {
                            using (var jsonReader = new JsonTextReader(objStreamReader))
                            {
                                return (JArray)JToken.ReadFrom(jsonReader);
                            }
                        }
                    }
                }
            }
            catch (Exception ee)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "FSChannelExport", "GetJsonArray", ee.Message);
            }
            return null;
        }

        /// <summary> 
        /// Export File from Source to Target location 
        /// </summary> 
        /// <param name="sourceFilePath"></param> 
        /// <param name="targetFilePath"></param> 
        /// <returns></returns> 
        internal async Task CopyFileAsync(string sourceFilePath, string targetFilePath)
        {
            try
            {
                // Both streams are disposed by the using blocks even when the copy throws; the
                // explicit Flush and Close calls only end them earlier.
                using (var from = this.FileHandler.OpenFile(sourceFilePath))
                {
                    using (var to = this.FileHandler.CreateFile(targetFilePath))
                    {
                        await from.CopyToAsync(to);
                        await to.FlushAsync();
                        to.Close();
                    }
                    await from.FlushAsync();
                    from.Close();
                }
            }
            catch (Exception e)
            {
                // A failed copy is logged but not rethrown, so the caller cannot tell it from
                // success.
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFileExport", "ExportFileAsync", e.Message);
            }
        }
        /// <summary> 
        /// Export file metadata to metadata file  
        /// </summary> 
        /// <param name="properties"></param> 
        /// <param name="sourcePath"></param> 
        /// <param name="destinationFilePath"></param> 
        /// <returns></returns> 
        internal async Task ExportMetadataFileAsync(Dictionary<string, string> properties, string sourcePath, string destinationFilePath)
        {
            try
            {
                // Holds a single row keyed "1.0" mapping to the file's properties, which is the
                // shape WriteMetadata takes.
                var dicJsonArray = new Dictionary<string, Dictionary<string, string>>();
                //Getting the all SharePoint List Fields
                List<ArchiveFieldCache> lstFields = await this.client.Traversor.ContainingList.Fields;
                // Internal field names become the column keys after the two path columns, in list
                // order.
                List<string> fields = lstFields.Select(c => c.InternalName).ToList();
                //Getting the all SharePoint List content types
                List<ArchiveContentTypeCache> contentType = await this.client.Traversor.ContainingList.ContentTypes;

                //Getting the content type Name through Content type id 
                string _contentType = (from contentTypes in contentType
                                       where contentTypes.ID == properties.Where(contenttypeid => contenttypeid.Key == "ContentTypeId").Select(c => c.Value).FirstOrDefault()
                                       select contentTypes.Name).FirstOrDefault();

                // A ContentTypeId with no matching content type, or no ContentTypeId at all,
                // leaves the name null; it becomes an empty string so the dictionary value is
                // never null.
                if (string.IsNullOrEmpty(_contentType))
                    _contentType = string.Empty;

                // Column keys start with the two path entries so they line up with the values
                // added to properties below.
                var _fields = new List<string>();
                _fields.Add("Source Path");
                _fields.Add("Destination Path");
                _fields.AddRange(fields);

                //Replacing Source Path & Destination Path & ContentType In Properties
                properties.Add("Source Path", sourcePath);
                // Dictionary.Add throws if the caller's properties already contain either path
                // key; the whole export is then logged and skipped. The caller's dictionary is
                // changed in place.
                properties.Add("Destination Path", destinationFilePath);
                // Remove before Add so an existing "ContentType" value is replaced rather than
                // causing a duplicate-key exception.
                properties.Remove("ContentType");
                properties.Add("ContentType", _contentType);

                //Get author name in proper format
                string _author = properties.Where(fileAuthor => fileAuthor.Key == "Author").Select(aut => aut.Value).FirstOrDefault();
                // Lookup values such as "12;#Name" keep only the text after the last '#':
                // Substring from LastIndexOf gives "#Name" and Replace drops the '#', giving
                // "Name".
                if (!string.IsNullOrWhiteSpace(_author) && _author.Contains("#"))
                {
                    _author = _author.Substring(_author.LastIndexOf('#')).Replace("#", "");
                    properties.Remove("Author");
                    properties.Add("Author", _author);
                }

                //Get Editor name in proper format
                string _editor = properties.Where(fileEditor => fileEditor.Key == "Editor").Select(edi => edi.Value).FirstOrDefault();
                // Same reduction as for Author, applied to the Editor lookup value.
                if (!string.IsNullOrWhiteSpace(_editor) && _editor.Contains("#"))
                {
                    _editor = _editor.Substring(_editor.LastIndexOf('#')).Replace("#", "");
                    properties.Remove("Editor");
                    properties.Add("Editor", _editor);
                }

                dicJsonArray.Add("1.0", properties);
                //write metadata file based on configuration settings
                if (this.client.Handler.ExportSettings.CreateMetadataForEachFile)
                {
                    // Per-file mode writes into the writer built by CreateMetadataInstance, which
                    // must have run before this call or the null reference is logged.
                    this.MetadataFile1.WriteMetadata(dicJsonArray, _fields);
                }
                else
                {
                    this.MetadataFile.WriteMetadata(dicJsonArray, _fields);
                }
                dicJsonArray = null;
                fields = null;
            }
            catch (Exception e)
            {
                // Any failure, including duplicate keys or a missing writer, is logged and the row
                // is not written.
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "FSObjectBase", "ExportMetadataFileAsync", e.Message);
            }
        }

        /// <summary> 
        /// Export file metadata to a metadata file of its own  
        /// </summary> 
        /// <param name="properties"></param> 
        /// <param name="sourcePath"></param> 
        /// <param name="fileName"></param> 
        /// <param name="filePath"></param> 
        /// <returns></returns> 
        internal async Task ExportMetadataForEachFileAsync(Dictionary<string, string> properties, string sourcePath, string fileName, string filePath)
        {
            try
            {
                var dicJsonArray = new Dictionary<string, Dictionary<string, string>>();
                //Getting the all SharePoint List Fields
                List<ArchiveFieldCache> lstFields = await this.client.Traversor.ContainingList.Fields;
                // Display names become the spreadsheet headers while internal names are the lookup
                // keys; both lists come from the same field list, so header i labels key i.
                List<string> metadataExcelHeader = lstFields.Select(c => c.DisplayName).ToList();
                List<string> metadataJsonKeys = lstFields.Select(c => c.InternalName).ToList();
                //Getting the all SharePoint List content types
                List<ArchiveContentTypeCache> contentType = await this.client.Traversor.ContainingList.ContentTypes;

                //Getting the content type Name through Content type id 
                string _contentType = (from contentTypes in contentType
                                       where contentTypes.ID == properties.Where(contentTypeId => contentTypeId.Key == "ContentTypeId").Select(c => c.Value).FirstOrDefault()
                                       select contentTypes.Name).FirstOrDefault();
                if (string.IsNullOrEmpty(_contentType))
                    _contentType = string.Empty;

                // The two path entries are put at the front of both lists so headers and keys stay
                // aligned.
                var _metadataExcelHeader = new List<string>();
                var _metadataJsonKeys = new List<string>();
                _metadataExcelHeader.Add("Source Path");
                _metadataExcelHeader.Add("Destination Path");
                _metadataExcelHeader.AddRange(metadataExcelHeader);

                _metadataJsonKeys.Add("Source Path");
                _metadataJsonKeys.Add("Destination Path");
                _metadataJsonKeys.AddRange(metadataJsonKeys);

                //Adding Source Path & Destination Path & ContentType In Properties
                properties.Add("Source Path", sourcePath);
                // Throws on a duplicate key, like the shared-file variant, which aborts the whole
                // per-file export.
                properties.Add("Destination Path", filePath);
                // Remove before Add so an existing "ContentType" value is replaced.
                properties.Remove("ContentType");
                properties.Add("ContentType", _contentType);

                //Convert File Created Time to local time
                string _fileCreatedTime = properties.Where(fileCreatedTime => fileCreatedTime.Key == "Created").Select(cre => cre.Value).FirstOrDefault();
                // If the value is missing or cannot be parsed, TryParse leaves the default
                // DateTime, so that default, converted to local time, is written instead of an
                // error.
                var _dateParseFileCreatedTime = new DateTime();
                DateTime.TryParse(_fileCreatedTime, out _dateParseFileCreatedTime);
                properties.Remove("Created");
                // ToString uses the current culture, so the written text format depends on the
                // machine running the export.
                properties.Add("Created", _dateParseFileCreatedTime.ToLocalTime().ToString());

                //Convert File Modified Time to local time
                string _fileModifiedTime = properties.Where(fileModifiedTime => fileModifiedTime.Key == "Modified").Select(mod => mod.Value).FirstOrDefault();
                // Same handling as Created: an unparseable Modified value becomes the default
                // DateTime.
                var _dateParseFileModifiedTime = new DateTime();
                DateTime.TryParse(_fileModifiedTime, out _dateParseFileModifiedTime);
                properties.Remove("Modified");
                properties.Add("Modified", _dateParseFileModifiedTime.ToLocalTime().ToString());

                // The single row is keyed "1.0" to match the shape used in
                // ExportMetadataFileAsync.
                dicJsonArray.Add("1.0", properties);

                //Get the document file path 
                this.CreateMetadataInstance(fileName);
                //Create MetadataFile file for every Documentfile
                this.CreateDocument(filePath);
                // The order matters: the writer and document must exist before OnBeforeSave, the
                // columns must be written before the rows, and MoveMetadataFile must be called
                // afterwards to finish and place the file.
                this.MetadataFile1.OnBeforeSave();
                //Create headers for metadata excel  
                this.MetadataFile1.WriteColumns(_metadataExcelHeader);

                //write data to metadata file
                this.MetadataFile1.WriteMetadata(dicJsonArray, _metadataJsonKeys);
                dicJsonArray = null;
                metadataExcelHeader = null;
                metadataJsonKeys = null;
            }
            catch (Exception e)
            {
                // Errors are logged here, and CreateDocument also logs its own error before
                // rethrowing, so one failure can appear twice in the log.
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFileExport", "ExportMetadataForEachFileAsync", e.Message);
            }
        }
        /// <summary> 
        /// Move temporary metadata file to target destination 
        /// </summary> 
        /// <returns></returns> 
        internal void MoveMetadataFile()
        {
            // Requires CreateMetadataInstance and CreateDocument to have run for this object;
            // otherwise the null writer or empty destination path makes the move fail and the
            // error is logged.
            try
            {
                if (this.MetadataFile1 != null)
                {
                    // The writer is finalized and its document saved and closed before the move,
                    // so the file is complete and no longer held open.
                    this.MetadataFile1.FinalizeDocument();
                }
                if (this.DocumentFile != null)
                {
                    this.DocumentFile.SaveAndClose();
                }
                // File.Move does not overwrite, so an existing metadata file at the destination is
                // deleted first.
                if (System.IO.File.Exists(DestinationFilePath))
                {
                    System.IO.File.Delete(DestinationFilePath);
                }

                // Both paths are trimmed, so leading or trailing spaces in either path do not
                // reach File.Move.
                System.IO.File.Move(this.MetadataFile1.FilePath.Trim(), DestinationFilePath.Trim());
            }
            catch (Exception e)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFileExport", "MoveMetadataFile", e.Message);
            }
        }

        /// <summary>
        /// Create metadata document for the destination file
        /// </summary>
        /// <param name="destinationFilePath"></param>
        private void CreateDocument(string destinationFilePath)
        {
            try
            {
                // The writer's extension is appended to the exported file's full path, so
                // "Docs/a.pdf" gets a metadata file "Docs/a.pdf.xlsx" once moved.
                DestinationFilePath = destinationFilePath + this.MetadataFile1.FileExtension;
                this.MetadataFile1.CreateDocument();
            }
            catch (Exception e)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFileExport", "CreateDocument", e.Message);
                // The error is rethrown so ExportMetadataForEachFileAsync stops before writing
                // columns into a document that was never created.
                throw;
            }
        }

        /// <summary>
        /// Create instance for metadata file
        /// </summary>
        /// <param name="fileName"></param>
        internal void CreateMetadataInstance(string fileName)
        {
            try
            {
                // The generated id gives each temporary spreadsheet its own file name, so repeated
                // calls do not overwrite each other's work in the temp folder.
                var sourcePath = System.IO.Path.Combine(Product.TempFolder, IdGenerator.NextId() + ".xlsx");
                this.DocumentFile = new XlsxFile(sourcePath);
                // The cleaned file name is passed to the writer; on failure the catch only logs,
                // so MetadataFile1 keeps its earlier value, or null.
                this.MetadataFile1 = MetadataFileWriter.CreateInstance(sourcePath, ".xlsx", this.DocumentFile, GetValidName(fileName));
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFileExport", "CreateMetadataInstance", ex.Message);
            }
        }

        /// <summary>
        /// Get the valid file name
        /// </summary>
        /// <param name="fileName"></param>
        /// <returns></returns>
        internal static string GetValidName(string fileName)
        {
            // Strips characters that cannot appear in a file name, for example "a:b?c" becomes
            // "ab?c" and then "abc".
            string resultName = string.Empty;
            try
            {
                char[] invalidChars = { '\"', '&', '*', ':', '<', '>', '?', '/', '|', '\\' };
                // Each pass removes only the first invalid character, so the loop runs once per
                // invalid character in the name.
                while (fileName.IndexOfAny(invalidChars) != -1)
                {
                    int position = -1;
                    position = fileName.IndexOfAny(invalidChars);
                    if (position != -1)
                    {
                        fileName = fileName.Remove(position, 1);
                    }
                }
                resultName = fileName;
            }
            catch (Exception ex)
            {
                // A null fileName makes IndexOfAny throw, so null is returned after the error is
                // logged.
                resultName = fileName;
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPFileExport", "GetValidName", fileName, ex.Message);
            }
            return resultName;
        }

        /// <summary>
        /// Get or default metadata names and default value when not available
        /// </summary>
        /// <param name="functor"></param>
        /// <param name="name"></param>
        /// <param name="value"></param>
        /// <returns></returns>
        public static T GetOrDefault<T>(Func<T> functor, string name = "", T value = default(T))
        {
            try
            {
                // Any exception from the functor is logged under the given name and the fallback
                // value is returned, for example an empty string when a property read fails.
                return functor();
            }
            catch (Exception ex)
            {
                ErrorLogger.GetInstance().WriteError(Guid.Empty, "FSObjectBase", "GetOrDefault", name, ex.Message);
            }
            return value;
        }
    }

}
