/*
 * Holds an archive element's folder path and type; a path ending in ".config" (any case) also
 * yields a content folder path with that suffix removed.
 */
using System;

namespace Core.Archive
{
    public abstract class ArchiveElementBase
    {
        protected string elementFolderPath;

        protected string contentFolderPath;

        protected ArchiveElementType elementType;

        #region Constructor
        protected ArchiveElementBase(string elementFolderPath, ArchiveElementType archiveType)
        {
            this.elementFolderPath = elementFolderPath;

            if (this.elementFolderPath.EndsWith(".config", StringComparison.InvariantCultureIgnoreCase))
            {
                // Seven is the length of ".config", so "Lists.config" becomes "Lists".
                this.contentFolderPath = this.elementFolderPath.Substring(0, this.elementFolderPath.Length - 7);
            }

            this.elementType = archiveType;
        }
        #endregion

        public string ElementFolderPath
        {
            get
            {
                return this.elementFolderPath;
            }
        }

        /// <summary>
        /// Null when the element folder path does not end in ".config".
        /// </summary>
        public string ElementContentFolderPath
        {
            get
            {
                return this.contentFolderPath;
            }
        }

        internal ArchiveElementType ArchiveType
        {
            get
            {
                return this.elementType;
            }
        }
    }
}
