namespace Manager
{
    /// <summary>
    /// Values shared by the program's view models.
    /// </summary>
    public static class Constants
    {
        /// <summary>
        /// Name of the logger the archive views write their console messages to.
        /// </summary>
        public const string ArchiverConsoleLogPrefix = "Archiver";
    }
}
