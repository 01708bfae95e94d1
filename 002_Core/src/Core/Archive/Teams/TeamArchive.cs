using System;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using Core.Export.Teams;
using Core.Native;
using Pelvera.SharePoint.Core;
using Pelvera.SharePoint.Core.Teams;

namespace Core.Archive.Teams
{
    ///<summary>
    /// Helps to store SP site archival.
    ///</summary>
    public class TeamArchive : SPObjectArchiveBase
    {
        #region Fields

        /// <summary>
        /// The web info      
        /// </summary>
        private readonly SPWebCache web;

        /// <summary>
        /// The team cache.
        /// </summary>
        private readonly TeamCache teamCache;

        /// <summary>
        /// The client.
        /// </summary>
        private readonly Core.Archive.ArchiveClient client;

        /// <summary>
        /// Archive team folder path.
        /// </summary>
        private readonly string teamFolderPath;

        /// <summary>
        /// The archive teams folder path.
        /// </summary>
        private readonly string teamsFolderPath;

        /// <summary>
        /// The additional team configuration folder path
        /// </summary>
        private readonly string teamConfigFolderPath;        

        #endregion

        #region Constructors             

        /// <summary>
        /// Initializes a new instance of the <see cref="TeamArchive" /> class.
        /// </summary>
        /// <param name="client">The client.</param>
        /// <param name="webCache">The Web cache.</param>
        /// <param name="teamCache">The team cache.</param>
        public TeamArchive(ArchiveClient client, SPWebCache webCache, TeamCache teamCache) : base(client, webCache.ID, webCache.Title)
        {
            this.client = client;
            this.web = webCache;
            this.teamCache = teamCache;
            // The team folder is named by the team ID; its configuration goes in a sibling folder
            // named "<ID>.config" under the same timestamp folder.
            this.teamFolderPath = System.IO.Path.Combine(Product.ArchiveTimestampFolder, this.client.ContentSource.Team.ID);
            this.teamConfigFolderPath = System.IO.Path.Combine(Product.ArchiveTimestampFolder, this.client.ContentSource.Team.ID + ".config");
            // Combine with a single argument returns that path unchanged, so TeamsFolderPath
            // equals ArchiveTimestampFolder.
            this.teamsFolderPath = System.IO.Path.Combine(Product.ArchiveTimestampFolder);
        }

        #endregion

        #region Methods

        /// <summary>
        /// Creates the timestamp, team and config folders, then reports true only if all three
        /// exist and the client can still proceed.
        /// </summary>
        internal Task<bool> PrepareFoldersAsync()
        {
            bool success = true;
            try
            {
                // The parent folder is created first so that the two child folders below have a
                // place to go.
                FileHandler.CreateDirectoryIfNotExists(Product.ArchiveTimestampFolder);
                FileHandler.CreateDirectoryIfNotExists(this.teamFolderPath);
                FileHandler.CreateDirectoryIfNotExists(this.teamConfigFolderPath);
                
            }
            catch (Exception exception)
            {
                // A folder error is logged and returned as false rather than thrown, so the caller
                // skips writing the JSON files.
                success = false;
                Diagnostics2.ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPSiteArchive", "PrepareAsync", new[] { exception.Message });
            }

            return Task.FromResult(client.CanProceed && success);
        }

        /// <summary>
        /// Archives the team asynchronously.
        /// </summary>
        /// <returns>Asnych task.</returns>
        internal async Task ArchiveTeamAsync()
        {
            try
            {
                if (this.client.CanProceed && this.client.HaveLicensedUnits)
                {
                    // This repeats the outer check, so here it is always true and only folder
                    // preparation can turn it false.
                    bool json = client.CanProceed && client.HaveLicensedUnits;
                    if (json)
                    {                        
                        json = await this.PrepareFoldersAsync();
                    }
                        if (json)
                        {                            
                            await this.WriteTextFileAsync(Path.Combine(this.teamConfigFolderPath, "Team.json"), teamCache.TeamSchemaJson);

                            string teammemberJsonPath = Path.Combine(this.teamConfigFolderPath, "TeamMembers.json");   

                            // The member and owner JSON are awaited separately, which means
                            // fetching them can fail after Team.json has already been written.
                            await this.WriteTextFileAsync(teammemberJsonPath, await teamCache.MemberSchemaJson);

                            teammemberJsonPath = Path.Combine(this.teamConfigFolderPath, "TeamOwners.json");

                            await this.WriteTextFileAsync(teammemberJsonPath, await teamCache.OwnerSchemaJson);
                        }
                    

                    // The counter goes up whenever the outer check passes, even if folder
                    // preparation or the JSON writes were skipped. Interlocked keeps it correct
                    // when several teams run at once.
                    Interlocked.Increment(ref this.client.ArchiveStats.teamsExportedCount);

                    // Channels are archived only when the content source type is exactly "Team";
                    // any other value leaves just the configuration JSON.
                    if (this.client.ContentSource.Type == "Team")
                        await this.EnumerateChannelsAsync();
                }

            }
            catch (Exception exception)
            {
                Diagnostics2.ErrorLogger.GetInstance().WriteError(Guid.Empty, "TeamArchive", "ArchiveTeamAsync", new[] { exception.Message });
            }
        }

        #endregion

        #region Properties

        /// <summary>
        /// Gets the web info.      
        /// </summary>
        /// <value>
        /// The Web.
        /// </value>
        internal SPWebCache Web
        {
            get { return web; }
        }

        /// <summary>
        /// Gets the client.
        /// </summary>
        /// <value>
        /// The client.
        /// </value>
        internal ArchiveClient Client
        {
            get { return client; }
        }

        /// <summary>
        /// Gets the team folder path.
        /// </summary>
        /// <value>
        /// The team folder path.
        /// </value>
        internal string TeamFolderPath
        {
            get { return this.teamFolderPath; }
        }

        /// <summary>
        /// Gets the teams folder path.
        /// </summary>
        /// <value>
        /// The teams folder path.
        /// </value>
        internal string TeamsFolderPath
        {
            get { return this.teamsFolderPath; }
        }

        /// <summary>
        /// Gets the team configuration folder path.
        /// </summary>
        /// <value>
        /// The team configuration folder path.
        /// </value>
        internal string TeamConfigFolderPath
        {
            get { return this.teamConfigFolderPath; }
        }

        /// <summary>
        /// Gets the team cache.
        /// </summary>
        /// <value>
        /// The team cache.
        /// </value>
        internal TeamCache TeamCache
        {
            get { return this.teamCache; }
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Enumerates the channels asynchronous.
        /// </summary>
        /// <returns>Async task.</returns>
        private async Task EnumerateChannelsAsync()
        {
            try
            {

                // Re-checked here because this method can be reached after the client's state has
                // changed.
                if (this.client.CanProceed && this.client.HaveLicensedUnits)
                {                    
                    var channels = await this.teamCache.Channels;
                    foreach (var channel in channels)
                    {
                        // Channels are archived one at a time, in the order the cache returns
                        // them. An exception ends the loop and the remaining channels are skipped.
                        await new ChannelArchive(this, channel).ArchiveChannelsAsync();
                    }
                }

            }
            catch (Exception exception)
            {
                Diagnostics2.ErrorLogger.GetInstance().WriteError(Guid.Empty, "TeamArchive", "EnumerateChannelsAsync", new[] { exception.Message });
            }
        }
        #endregion
    }
}
