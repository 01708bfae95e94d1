/*
 * Loads one archived team from a Team.json file inside a ".config" folder, and loads its channels,
 * members and owners only when first asked for. CreateCache is the entry point. It checks the
 * folder, parses Team.json into a dynamic JObject and hands that to the private constructor, which
 * copies selected fields into properties. The public constructor only sets up three AsyncLazy
 * loaders, so the channel, member and owner files are read from disk on first access to a loader's
 * Value. Each loader creates its own traversor, logs any exception through ErrorLogger and returns
 * a list or null instead of throwing.
 */
using App.Messaging;
using Core.Archive;
using Core.Archive.Teams;
using Core.FileSystem;
using Core.Utilities;
using Diagnostics2;
using Microsoft.CSharp.RuntimeBinder;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Dynamic;
using System.IO;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Threading.Tasks;

namespace Core.Archive.Teams
{
    /// <summary>
    /// An archive element of type Team. For instances built by CreateCache, ElementFolderPath is
    /// the team's ".config" folder.
    /// </summary>
    public class ArchiveTeamCache : ArchiveElementBase
    {
        private string _teamSchemaJson;
        /// <summary>
        /// Root object parsed from Team.json. Only the private constructor sets it, so it stays
        /// null for instances built with the public constructor alone.
        /// </summary>
        private dynamic _teamSchema;
        private readonly AsyncLazy<List<MessageHolder>> _teamMembersLazy;
        private readonly AsyncLazy<List<MessageHolder>> _teamOwnersLazy;
        private readonly AsyncLazy<List<ArchiveChannelCache>> _allChannels;
        //
        // Summary:
        //     Team unique identifier
        public Guid ID { get; private set; }
        //
        // Summary:
        // The team created date
        private string createdDateTime;
        //
        // Summary:
        // An optional description for the team.
        public string Description { get; private set; }
        //
        // Summary:
        //      Display name
        public string DisplayName { get; private set; }
        //
        // Summary:
        // The ID for the mailbox on which this team's emails will be stored.
        private string Mail;
        //
        // Summary:
        // Whether the team has a mailbox connected or not.
        private bool MailEnabled;
        //
        // Summary:
        // Whether the associated Microsoft 365 group has security enabled or not
        private bool SecurityEnabled;
        //
        // Summary:
        // Specifies the visibility of the group's label.
        private string Visibility;
        //
        // Summary:
        // Returns the collection of channels.
        public Task<List<ArchiveChannelCache>> AllChannels => _allChannels.Value;

        /// <summary>
        /// Reads no schema data. An instance built only through this constructor keeps ID,
        /// DisplayName and the other fields at their defaults.
        /// </summary>
        public ArchiveTeamCache(string elementFolderPath) : base(elementFolderPath, ArchiveElementType.Team)
        {
            // No file is touched here; each loader delegate runs when its Value is first
            // requested, and the PublicationOnly mode is passed to AsyncLazy.
            _teamMembersLazy = new AsyncLazy<List<MessageHolder>>(() => GetTeamMembersAsync(), LazyThreadSafetyMode.PublicationOnly);
            _teamOwnersLazy = new AsyncLazy<List<MessageHolder>>(() => GetTeamOwnersAsync(), LazyThreadSafetyMode.PublicationOnly);
            _allChannels = new AsyncLazy<List<ArchiveChannelCache>>(() => GetChannelsAsync(), LazyThreadSafetyMode.PublicationOnly);
        }

        /// <summary>
        /// Chains to the public constructor first so the lazy loaders exist before SetupData fills
        /// in the team fields.
        /// </summary>
        private ArchiveTeamCache(string elementFolderPath,dynamic teamSchema) : this(elementFolderPath)
        {
            _teamSchema = teamSchema;
            SetupData();
        }

        private void SetupData()
        {
            // Every assignment here converts a dynamic JToken at run time. A missing or
            // non-convertible value, such as an id that is not a Guid, throws. Because this runs
            // inside CreateCache's try block, that exception is logged and CreateCache returns
            // null.
            ID = _teamSchema.id;
            createdDateTime = _teamSchema.createdDateTime;
            Description = _teamSchema.description;
            DisplayName = _teamSchema.displayName;
            Mail = _teamSchema.mail;
            MailEnabled = _teamSchema.mailEnabled;
            SecurityEnabled = _teamSchema.securityEnabled;
            Visibility = _teamSchema.visibility;

        }

        /// <summary>
        /// Initialize the team cache asynchronously
        /// </summary>
        public static async Task<ArchiveTeamCache> CreateCache(FileSystemInfoCache teamConfigFolder)
        {
            try
            {
                // Only a directory whose name ends in ".config" is accepted. Any other input falls
                // through to return null without a log entry.
                if (teamConfigFolder.IsDirectory && teamConfigFolder.Name.EndsWith(".config"))
                {
                    FileSystemTraversor traversor = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.RegularFolderTraversal);

                    string teamJsonFilePath = Path.Combine(teamConfigFolder.FullName, "Team.json");

                    FileSystemInfoCache teamJsonFile = traversor.CreateFileCache(teamJsonFilePath);

                    // A ".config" folder without Team.json also gives null and logs nothing.
                    if (teamJsonFile.Exists)
                    {
                        using (var fs = teamJsonFile.OpenRead())
                        using (var sr = new StreamReader(fs))
                        using (var jrdr = new JsonTextReader(sr))
                        {
                            // The cast requires the root of Team.json to be an object; an array
                            // root throws InvalidCastException, which is logged and gives null.
                            dynamic jobj = (JObject)JToken.ReadFrom(jrdr);
                            return new ArchiveTeamCache(teamConfigFolder.FullName, jobj);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Any exception is logged with the folder path, and the method then returns null,
                // so callers must check for null.
                ErrorLogger.GetLogger().WriteError(Guid.Empty, nameof(ArchiveTeamCache), nameof(CreateCache), teamConfigFolder.FullName, ex.Message);
            }

            return (null);
        }

        /// <summary>
        /// Returns the cached list of channels
        /// </summary>
        private async Task<List<ArchiveChannelCache>> GetChannelsAsync()
        {
            var channels = new List<ArchiveChannelCache>();

            try
            {
                FileSystemTraversor traversor = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.RegularFolderTraversal);

                // Strips everything from the last "." in the path. For example, ".../Sales.config"
                // becomes ".../Sales", the folder searched for channel folders. A path with no "."
                // makes LastIndexOf return -1, Substring throws, and the catch block logs the
                // error and returns an empty list.
                var folderPath = ElementFolderPath.Substring(0, ElementFolderPath.LastIndexOf("."));

                // Each "*.config" subfolder is a candidate channel. Subfolders without
                // Channel.json are skipped before any parsing.
                foreach (var channelCollectionFolder in traversor.EnumerateDirectories(folderPath, "*.config"))
                {
                    string channelJsonFilePath = Path.Combine(channelCollectionFolder.FullName, "Channel.json");

                    FileSystemInfoCache channelJsonFile = traversor.CreateFileCache(channelJsonFilePath);

                    if (channelJsonFile.Exists == false)
                        continue;

                    // Passes this team as the channel's owner. A null result means the channel
                    // could not be loaded and is left out of the list.
                    var channelCache = await ArchiveChannelCache.CreateCache(channelCollectionFolder, this);

                    if (channelCache != null)
                        channels.Add(channelCache);
                }
            }
            catch(Exception ex)
            {
                // An exception stops the enumeration, but channels already added are still
                // returned, so the list can be partial.
                ErrorLogger.GetLogger().WriteError(Guid.Empty,nameof(ArchiveTeamCache), nameof(GetChannelsAsync), ex.Message);
            }

            return (channels);
        }

        /// <summary>
        /// Returns the cached list of team members
        /// </summary>
        private async Task<List<MessageHolder>> GetTeamMembersAsync()
        {
            // TeamMembers.json is read from the ".config" folder itself, not from the stripped
            // folder used for channels.
            var folder = ElementFolderPath;

            // The method has no await, so the whole file read runs synchronously when the lazy
            // value is first requested.
            try
            {
                var members = new List<MessageHolder>();
                FileSystemTraversor traversor = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.RegularFolderTraversal);

                var file = Path.Combine(folder, "TeamMembers.json");

                FileSystemInfoCache teamMembersFile = traversor.CreateFileCache(file);

                if (teamMembersFile.Exists)
                {
                    using (var fs = teamMembersFile.OpenRead())
                    using (var sr = new StreamReader(fs))
                    using (var jrdr = new JsonTextReader(sr))
                    {
                        // The root of TeamMembers.json must be an object. Each top-level entry it
                        // yields becomes one MessageHolder.
                        dynamic jobj = (JObject)JToken.ReadFrom(jrdr);

                        foreach (var member in jobj)
                        {
                            MessageHolder m = new MessageHolder(member);

                            members.Add(m);
                        }

                        // An empty root object gives an empty list. Null, from the return at the
                        // end, means the file was missing or reading failed.
                        return (members);
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty,nameof(ArchiveTeamCache), nameof(GetTeamMembersAsync), ex.Message);
            }

            return (null);
        }

        /// <summary>
        /// Returns the cached list of team owners
        /// </summary>
        private async Task<List<MessageHolder>> GetTeamOwnersAsync()
        {
            // Same steps as GetTeamMembersAsync, but it reads TeamOwners.json from the same
            // ".config" folder.
            var folder = ElementFolderPath;

            try
            {
                var owners = new List<MessageHolder>();

                FileSystemTraversor traversor = FileSystemTraversorFactory.CreateTraversor(FileSystemFolderTraversalType.RegularFolderTraversal);

                var file = Path.Combine(folder, "TeamOwners.json");

                FileSystemInfoCache teamMembersFile = traversor.CreateFileCache(file);

                if (teamMembersFile.Exists)
                {
                    using (var fs = teamMembersFile.OpenRead())
                    using (var sr = new StreamReader(fs))
                    using (var jrdr = new JsonTextReader(sr))
                    {
                        // As with members, a non-object root throws InvalidCastException, which is
                        // logged and gives null.
                        dynamic jobj = (JObject)JToken.ReadFrom(jrdr);

                        foreach (var member in jobj)
                        {
                            MessageHolder m = new MessageHolder(member);

                            owners.Add(m);
                        }

                        // Returns the parsed owners, possibly empty. A missing TeamOwners.json
                        // falls through to the null return below.
                        return (owners);
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, nameof(ArchiveTeamCache), nameof(GetTeamOwnersAsync), ex.Message);
            }

            return (null);
        }
    }
}
