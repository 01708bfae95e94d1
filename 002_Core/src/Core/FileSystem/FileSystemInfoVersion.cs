/*
 * Models archived versions. FileSystemArchiveEntity takes a name, an entity type and major and
 * minor numbers, and at construction derives a sort weight, a major flag and metadata file names
 * from them. FileSystemInfoVersion pairs one such entity with a FileSystemInfoCache and forwards
 * the entity's label and weight. Neither type can be changed after construction.
 */
namespace Core.FileSystem
{
    public sealed class FileSystemInfoVersion
    {
        /// <summary>
        /// Label and weight are read through this entity on every access, so a null passed to the
        /// constructor fails only on the first read.
        /// </summary>
        private FileSystemArchiveEntity _containingVersionHive;

        private FileSystemInfoCache _file;

        internal FileSystemInfoVersion(FileSystemArchiveEntity containingHive, FileSystemInfoCache file)
        {
            this._containingVersionHive = containingHive;
            this._file = file;
        }

        public string VersionLabel
        {
            get
            {
                return this._containingVersionHive.VersionLabel;
            }
        }

        public long Weightage
        {
            get
            {
                return this._containingVersionHive.Weightage;
            }
        }

        public FileSystemArchiveEntity ContainingVersionHive
        {
            get
            {
                return _containingVersionHive;
            }
        }

        public FileSystemInfoCache File
        {
            get { return _file; }
        }
    }

    public sealed class FileSystemArchiveEntity
    {
        private readonly string _name;

        private readonly long _majorVersion;

        private readonly long _weightage;

        private readonly long _minorVersion;

        private readonly bool _isMajorVersion;

        private readonly ArchiveEntityType _entityType;

        private readonly string _metadataFileName;

        private readonly string _versionMetadataFileName;

        public FileSystemArchiveEntity(string name, ArchiveEntityType entityType, long majorVersion, long minorVersion)
        {
            _name = name;
            _entityType = entityType;
            _majorVersion = majorVersion;
            _minorVersion = minorVersion;
            // Weight orders versions major first: 2.3 gives 2*512+3 = 1027, which is above every
            // 1.x as long as minor numbers stay below 512.
            _weightage = (_majorVersion*512) + _minorVersion;
            // Any x.0 version counts as major.
            _isMajorVersion = _minorVersion == 0;
            if (_entityType == ArchiveEntityType.Folder)
            {
                // Folders get a .folder infix, so "docs" gives "docs.folder.metadata" and
                // "docs.folder.versions.metadata".
                _metadataFileName = _name + ".folder.metadata";
                _versionMetadataFileName = _name + ".folder.versions.metadata";
            }
            else
            {
                // Every ".metadata" in the name is removed before the suffix is added, so "a.txt"
                // and "a.txt.metadata" both give "a.txt.metadata".
                _metadataFileName = _name.Replace(".metadata", "") + ".metadata";
                _versionMetadataFileName = _name.Replace(".metadata", "") + ".versions.metadata";
            }
        }

        public string Name
        {
            get { return _name; }
        }
        public string MetadataFileName
        {
            get { return _metadataFileName; }
        }

        public string VersionMetadataFileName
        {
            get { return _versionMetadataFileName; }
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

        public string VersionLabel
        {
            // Built from the stored numbers on each read, so 2 and 0 give "2.0".
            get { return string.Format("{0}.{1}", _majorVersion, _minorVersion); }
        }

        public bool IsMajorVersion
        {
            get { return _isMajorVersion; }
        }

        public ArchiveEntityType EntityType
        {
            get { return _entityType; }
        }
    }
}
