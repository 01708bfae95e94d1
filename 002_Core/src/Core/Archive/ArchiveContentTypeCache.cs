using System;
using System.Linq;
using System.Threading.Tasks;
using System.Xml;
using System.Xml.XPath;
using Microsoft.SharePoint.Client;
using Pelvera.SharePoint.Core;
using Pelvera.SharePoint.Core.Extensions;
using Diagnostics2;

namespace Core.Archive
{
	/// <summary>
	/// Caches the content type.
	/// </summary>
	public class ArchiveContentTypeCache
	{
		public ArchiveWebCache _archiveWeb;

		private interface ILoadable<T> where T : class
		{
			void LoadProperties(T document);
		}

		private abstract class ContentTypeBase
		{
			protected internal ArchiveWebCache WebCache;

			protected internal string Name;
			protected internal string Id;
			protected internal string SchemaXml;
			protected internal string Group;
			protected internal string Description;

			protected internal ArchiveContentTypeCache ParentCache;

			protected ContentTypeBase(ArchiveContentTypeCache c)
			{
				WebCache = c._archiveWeb;
			}

			/// <summary>
			/// Finds the parent by trimming the ID and looking it up in the site's cached content
			/// types. Recurses on the trimmed ID until a match is found or trimming no longer
			/// changes it. Any exception is logged and yields null.
			/// </summary>
			protected internal virtual async Task<ArchiveContentTypeCache> GetParent(string id)
			{
				ArchiveContentTypeCache result = null;

				try
				{
					string parentCTId;

					int childCTIdLength = id.Length;
					// A child ID is its parent's ID plus a 32-character suffix, so removing 32
					// characters gives the parent ID. An ID of 32 characters or fewer gives an
					// empty parent ID, so no parent is found.
					const int offset = 32;
					parentCTId = string.Empty;

					if (childCTIdLength > offset)
					{
						parentCTId = id.Substring(0, childCTIdLength - offset);
					}
					else
					{
						parentCTId = string.Empty;
					}

					var contentTypes = await WebCache.ContentTypeInfoCache;

					result = contentTypes.FirstOrDefault(c => String.Equals(c.ID, parentCTId, StringComparison.InvariantCultureIgnoreCase));

					// When the trimmed ID finds no match and ends in "00", those two characters
					// are dropped and the lookup runs again. For example, with "0x0101" plus "00"
					// plus 32 characters, the first trim gives "0x010100" and the second gives
					// "0x0101".
					if (result == null && parentCTId.EndsWith("00"))
					{
						parentCTId = parentCTId.Substring(0, parentCTId.Length - 2);
					}

					contentTypes = await WebCache.ContentTypeInfoCache;

					result = contentTypes.FirstOrDefault(c => String.Equals(c.ID, parentCTId, StringComparison.InvariantCultureIgnoreCase));

					// Recursion stops once the ID can no longer be shortened. Without this check,
					// an ID of 32 characters or fewer would call GetParent again with the same
					// value forever.
					if (result == null && !String.Equals(parentCTId, id, StringComparison.InvariantCultureIgnoreCase))
					{
						result = await GetParent(parentCTId);
					}

					if (result != null)
					{
						// ParentCache is set only on success, so a failed lookup leaves an earlier
						// parent in place.
						ParentCache = result;
					}
				}
				catch (Exception ex)
				{
					ErrorLogger.GetLog().WriteError(Guid.Empty, "GetParent", "ArchiveContentTypeCache", id, ex.Message);
				}

				return result;
			}
		}

		private sealed class XPathContentTypeLoader : ContentTypeBase, ILoadable<XPathNavigator>
		{
			private XPathNavigator _clone;

			internal XPathContentTypeLoader(ArchiveContentTypeCache c)
				: base(c)
			{
			}

			public void LoadProperties(XPathNavigator document)
			{
				// The clone keeps a separate cursor, so the caller can move its own navigator
				// after loading without affecting it.
				_clone = document.Clone();

				// SelectSingleNode returns null for a missing element, so each of these five
				// elements must exist or loading throws.
				this.Name = document.SelectSingleNode("d:Name", SPClaimsContext.DefaultNamespaces).Value;
				this.Id = document.SelectSingleNode("d:StringId", SPClaimsContext.DefaultNamespaces).Value;
				this.SchemaXml = document.SelectSingleNode("d:SchemaXml", SPClaimsContext.DefaultNamespaces).Value;
				this.Group = document.SelectSingleNode("d:Group", SPClaimsContext.DefaultNamespaces).Value;
				this.Description = document.SelectSingleNode("d:Description", SPClaimsContext.DefaultNamespaces).Value;
			}
		}

		private sealed class ArchiveContentTypePropertiesFromXmlElement : ContentTypeBase, ILoadable<XmlElement>
		{
			internal ArchiveContentTypePropertiesFromXmlElement(ArchiveContentTypeCache c)
				: base(c)
			{
			}

			/// <summary>
			/// Here a missing attribute gives an empty string instead of throwing. SchemaXml is
			/// never set from this source, so it stays null.
			/// </summary>
			public void LoadProperties(XmlElement document)
			{
				this.Id = document.GetAttributeValueOrEmpty("ID");
				this.Name = document.GetAttributeValueOrEmpty("Name");
				this.Group = document.GetAttributeValueOrEmpty("Group");
				this.Description = document.GetAttributeValueOrEmpty("Description");
			}
		}

		#region Constructors
		/// <summary>
		/// Initializes a new instance of the ArchiveContentTypeCache class.
		/// </summary>
		internal ArchiveContentTypeCache(ArchiveListCache c, XPathNavigator d)
		{
			_archiveWeb = c.ParentWeb;
			// The loader reads _archiveWeb in its constructor, so _archiveWeb must be assigned
			// before this line.
			_contentTypeProperty = new XPathContentTypeLoader(this);
			((ILoadable<XPathNavigator>)_contentTypeProperty).LoadProperties(d);
		}

		/// <summary>
		/// Initializes a new instance of the ArchiveContentTypeCache class.
		/// </summary>
		internal ArchiveContentTypeCache(ArchiveListCache c, XmlElement d)
		{
			_archiveWeb = c.ParentWeb;
			_contentTypeProperty = new ArchiveContentTypePropertiesFromXmlElement(this);
			((ILoadable<XmlElement>)_contentTypeProperty).LoadProperties(d);
		}

		/// <summary>
		/// Initializes a new instance of the ArchiveContentTypeCache class.
		/// </summary>
		internal ArchiveContentTypeCache(ArchiveWebCache c, XPathNavigator d)
		{
			_archiveWeb = c;
			_contentTypeProperty = new XPathContentTypeLoader(this);
			((ILoadable<XPathNavigator>)_contentTypeProperty).LoadProperties(d);
		}

		/// <summary>
		/// Initializes a new instance of the ArchiveContentTypeCache class.
		/// </summary>
		internal ArchiveContentTypeCache(ArchiveWebCache c, XmlElement d)
		{
			_archiveWeb = c;
			_contentTypeProperty = new ArchiveContentTypePropertiesFromXmlElement(this);
			((ILoadable<XmlElement>)_contentTypeProperty).LoadProperties(d);
		}
		#endregion

		#region Properties

		private readonly ContentTypeBase _contentTypeProperty;

		/// <summary>
		/// Gets the name of the content type.
		/// </summary>
		public string Name
		{
			get { return _contentTypeProperty.Name; }
		}

		/// <summary>
		/// Gets the ID of the content type.
		/// </summary>
		public string ID
		{
			get { return _contentTypeProperty.Id; }
		}

		/// <summary>
		/// Gets the schema Xml associated with the content type.
		/// </summary>
		public string SchemaXml
		{
			get { return _contentTypeProperty.SchemaXml; }
		}

		/// <summary>
		/// Gets the group associated with the content type.
		/// </summary>
		public string Group
		{
			get { return _contentTypeProperty.Group; }
		}

		/// <summary>
		/// Gets the description associated with the content type.
		/// </summary>
		public string Description
		{
			get { return _contentTypeProperty.Description; }
		}

		/// <summary>
		/// Gets the parent content type.
		/// </summary>
		public Task<ArchiveContentTypeCache> Parent
		{
			// Each read starts a new lookup and returns a new task; the result is not cached here.
			get { return _contentTypeProperty.GetParent(ID); }
		}

		#endregion
	}
}
