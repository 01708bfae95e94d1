/*
 * Pairs one RestoreSource with one RestoreTarget; the parameterless constructor leaves both null
 * for later assignment.
 */
namespace Core.Restore.Models
{
    public class RestoreItem
    {
        public RestoreItem() {  }

        public RestoreItem(RestoreSource source, RestoreTarget target)
        {
            Source = source;
            Target = target;
        }

        public RestoreSource Source { get; set; }

        public RestoreTarget Target { get; set; }
    }
}
