/*
 * Static checks for item names and URLs: a name fails if it contains any of the listed characters,
 * and a URL fails when its percent-decoded form is longer than MaxPathLength.
 */
namespace Core.Utilities
{
    using System.Web;

    public class SPItemNameValidator
    {
        #region Properties

        public static char[] InvalidCharacters => "\"*:<>?/\\|".ToCharArray();
        public static string InvalidCharacterMessage = "The file or folder name contains invalid characters. Please use a different name. Common invalid characters include the following: \" # % * : < > ? / \\ |";
        public static int MaxFileNameLength = 400;
        public static int MaxFolderNameLength = 400;
        public static int MaxPathLength = 400;

        #endregion Properties

        #region Methods

        public static bool IsValidName(string name)
        {
            return (name.IndexOfAny(InvalidCharacters)) < 0;
        }

        public static bool IsUrlLengthExceeded(string absoluteUrl)
        {
            // Decoding first makes "%20" count as one character; the test is strictly greater, so
            // a URL of exactly 400 characters passes.
            return (HttpUtility.UrlDecode(absoluteUrl).Length > MaxPathLength);
        }

        public static bool IsUrlLengthExceeded(System.Uri absoluteUrl)
        {
            return IsUrlLengthExceeded(absoluteUrl.AbsoluteUri);
        }

        #endregion Methods
    }
}
