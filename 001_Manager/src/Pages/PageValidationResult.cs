/*
 * Carries one boolean Result flag that callers set and read freely.
 */
namespace Manager.Pages
{
    public class PageValidationResult
    {
        public bool Result { get; set; }
    }
}
