/*
 * Builds an in-memory record of one archived channel from a folder whose name ends in ".config"
 * and which holds a Channel.json file. CreateCache checks the folder, parses the JSON into a
 * dynamic object and hands it to the private constructor. That constructor stores the parent team
 * and copies fields out through LoadProperties, and the read-only properties expose those copies.
 * Failures are logged rather than thrown.
 */
using Core.FileSystem;
using Core.Archive.Teams;
using Diagnostics2;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.IO;
using System.Threading.Tasks;

namespace Core.Archive.Teams
{        
    public class ArchiveChannelCache : ArchiveElementBase
    {        
        public ArchiveChannelCache(string elementFolderPath)
            : base(elementFolderPath, ArchiveElementType.Channel)
        {            
        }

        /// <summary>
        /// Chains to the public constructor so the base receives the folder path and the Channel
        /// type before any JSON fields are read.
        /// </summary>
        private ArchiveChannelCache(ArchiveTeamCache parentCache, string elementFolderPath, dynamic jObject)
            : this(elementFolderPath)
        {
            this.parentTeamCache = parentCache;
            archiveElementJson = jObject;
            LoadProperties();
        }

        dynamic archiveElementJson;

        /// <summary>
        /// Member lookups on the dynamic object are resolved at run time. An exception is logged
        /// and leaves the later fields unset: for example, a failure on description leaves email
        /// and webUrl null.
        /// </summary>
        private void LoadProperties()
        {
            try
            {
                this._channelSchemaJson = archiveElementJson.ToString();
                this.channelId = archiveElementJson.id;
                this.displayName = archiveElementJson.displayName;
                this.description = archiveElementJson.description;
                this.email = archiveElementJson.email;
                this.webUrl = archiveElementJson.webUrl;
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "ChannelCache", "LoadProperties", new string[] { ex.Message });
            }
        }
        /// <summary>
        /// Returns null when the folder is not a directory, its name lacks the ".config" suffix,
        /// Channel.json does not exist, or reading or parsing throws, so callers must check for
        /// null.
        /// </summary>
        public static async Task<ArchiveChannelCache> CreateCache(FileSystemInfoCache channelConfigFolder, ArchiveTeamCache archiveTeamCache)
        {
            try
            {
                if (channelConfigFolder.IsDirectory
                    && channelConfigFolder.Name.EndsWith(".config"))
                {
                    FileSystemTraversor traversor = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.RegularFolderTraversal);

                    string channelConfigFile = Path.Combine(channelConfigFolder.FullName, "Channel.json");
                    var channelConfig = traversor.CreateFileCache(channelConfigFile);
                    if(channelConfig.Exists)
                    {
                        // The using blocks close the stream and readers even when the method
                        // returns from inside them.
                        using (var fileStream = channelConfig.OpenRead())
                        using (var streamReader = new StreamReader(fileStream))
                        using (var jsonReader = new JsonTextReader(streamReader))
                        {
                            // Casting to JObject makes a file whose root is an array or plain
                            // value throw, and the catch below logs that.
                            dynamic jData = (JObject)JToken.ReadFrom(jsonReader);

                            return new ArchiveChannelCache(archiveTeamCache, channelConfigFolder.FullName, jData);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "ArchiveChannelCache", "CreateCache", new string[] { channelConfigFolder.FullName, ex.Message });
            }
            return null;
        }
        string _channelSchemaJson;
        public string ChannelSchemaJson
        {
            get
            {
                return this._channelSchemaJson;
            }
        }
        ArchiveTeamCache parentTeamCache;
        public ArchiveTeamCache ParentTeam
        {
            get
            {
                return parentTeamCache;
            }
        }
        string channelId;
        public string Id
        {
            get
            {
                return channelId;
            }
        }
        string displayName;
        public string Name
        {
            get
            {
                return displayName;
            }
        }
        string description;
        public string Description
        {
            get
            {
                return description;
            }
        }
        /// <summary>
        /// LoadProperties fills email and webUrl, but neither has a public property in this class.
        /// </summary>
        string email;
        string webUrl;
    }
}
