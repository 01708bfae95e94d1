namespace Core.Archive
{
	using Core.FileSystem;
	using System;

	public sealed class ArchiveFileFoundEventArgs : EventArgs
	{
		/// <summary>
		/// The element type is copied from the element when the event is created, so it reflects
		/// the element's ArchiveType at that moment.
		/// </summary>
		internal ArchiveFileFoundEventArgs(ArchiveElementBase c, FileSystemInfoCache d)
			: base()
		{
			this.Element = c;
			this.ElementType = c.ArchiveType;
			this.ContentDirectory = d;
		}

		/// <summary>
		/// Gets the local file system item that has been discovered.
		/// </summary>
		public FileSystemInfoCache ContentDirectory
		{
			get;
			private set;
		}

		public ArchiveElementBase Element
		{
			get;
			private set;
		}

		public ArchiveElementType ElementType
		{
			get;
			private set;
		}
	}
}
