/*
 * Pairs a list of cached attachments with a single path string.
 */
namespace App.Messaging
{
    internal class AttachmentBundle
    {
        public System.Collections.Generic.List<Pelvera.SharePoint.Core.Teams.AttachmentCache> Attachments { get; set; }
        public string Path { get; set; }
    }
}
