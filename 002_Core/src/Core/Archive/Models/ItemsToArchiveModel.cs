/*
 * Settable record describing one item queued for archiving: its index, source and target paths,
 * object type, contents and ID.
 */
using System;

namespace Core.Archive.Models
{
	public class ItemsToArchiveModel
	{
		public int SourceIndex { get; set; }

		public string SourcePath { get; set; }

		public string TargetPath { get; set; }

		public string SharePointObjectType { get; set; }

		public string Contains { get; set; }

		public Guid ID { get; set; }
	}
}
