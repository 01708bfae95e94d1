/*
 * Persisted usage and allowance record, serialized to XML under a fixed namespace. A new instance
 * starts at version 200, with zero counts and allowance, unlimited off, and the install date set
 * to the current local time.
 */
using System;
using System.Xml.Serialization;

namespace Core
{
	[Serializable()]
	[XmlType("ProductStatistics", Namespace = "http://schemas.pelvera.example/dockitarchiver/productstatistics/")]
	public class ProductStatistics
	{
		public ProductStatistics()
		{
			Version = 200;
			UnlimitedUnitsEnabled = false;
			TotalBytesAllowed = 0;
			TotalBytesConsumed = 0;
			InstalledDate = DateTime.Now;
			TotalFiles = 0;
			TotalFolders = 0;
			TotalBytes = 0;
		}

		[XmlElement()]
		public int Version { get; set; }

		[XmlElement()]
		public bool UnlimitedUnitsEnabled { get; set; }

		[XmlElement()]
		public long TotalBytesConsumed { get; set; }
		[XmlElement()]
		public long TotalBytesAllowed { get; set; }
		[XmlElement()]
		public DateTime InstalledDate { get; set; }
		[XmlElement()]
		public long TotalFiles
		{
			get; set;
		}

		[XmlElement()]
		public long TotalFolders
		{
			get; set;
		}

		[XmlElement()]
		public long TotalBytes
		{
			get; set;
		}
	}
}
