/*
 * Holds a fixed major and minor version with a label supplied by the caller. Its weight is
 * major*512+minor, the same formula FileSystemArchiveEntity uses, so 1.5 weighs 517.
 */
namespace Core.FileSystem.Providers
{
    internal class ArchiveVersion
    {
        private long _majorVersion;

        private long _minorVersion;

        private long _weightage;

        private string _label;

        public ArchiveVersion(long majorVersion, long minorVersion, string label)
        {
            _majorVersion = majorVersion;
            _minorVersion = minorVersion;
            // The label is stored as given and is not derived from the numbers.
            _label = label;
            _weightage = (_majorVersion*512) + _minorVersion;
        }

        public long MajorVersion
        {
            get { return _majorVersion; }
        }

        public long MinorVersion
        {
            get { return _minorVersion; }
        }

        public long Weightage
        {
            get { return _weightage; }
        }

        public string Label
        {
            get { return _label; }
        }
    }
}
