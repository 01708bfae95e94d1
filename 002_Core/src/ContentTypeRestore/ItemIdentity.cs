namespace ContentTypeRestore
{
    /// <summary>
    /// Represents a structure to store the identity of an archived SharePoint list item.
    /// </summary>
    internal sealed class ItemIdentity
    {
        /// <summary>
        /// Fields start as empty strings, but the constructor overwrites all three with its
        /// arguments exactly as given, null included.
        /// </summary>
        internal string ArchiveId = string.Empty;
        internal string TargetItemId = string.Empty;
        internal string FeedId = string.Empty;

        /// <summary>
        /// Initializes a new instance of the <see cref="ItemIdentity"/> class.
        /// </summary>
        /// <param name="archiveId">The identifier of the archived item.</param>
        /// <param name="targetItemId">The unique identifier for the target item.</param>
        /// <param name="feedId">The feed identifier.</param>
        public ItemIdentity(string archiveId, string targetItemId, string feedId)
        {
            ArchiveId = archiveId;
            TargetItemId = targetItemId;
            FeedId = feedId;
        }
    }
}
