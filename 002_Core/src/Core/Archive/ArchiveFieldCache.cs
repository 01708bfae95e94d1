/*
 * Wraps one list field definition from either of two sources and answers questions about it,
 * chiefly whether it can be mapped. The constructor overload chooses the reader: an XPathNavigator
 * over an entry whose child elements use the "d" prefix, or an XmlNode Field element whose values
 * are attributes. Every public property delegates to that reader and re-reads the cloned XML on
 * each access; only the term set name is computed once and then kept. CanMapFieldAsync combines
 * these properties with the parent list's template, in a fixed order of checks, to return a yes or
 * no answer.
 */
namespace Core.Archive
{
	#region References
	using System;
	using System.Collections.Generic;
	using System.IO;
	using System.Linq;
	using System.Threading.Tasks;
	using System.Xml.XPath;
	using SharePoint.Helpers;
	using Core.FileSystem;
	using Pelvera.SharePoint.Core;
	using Pelvera.SharePoint.Core.Extensions;
	#endregion

	/// <summary>
	/// Represents a Metadata Field cache.
	/// </summary>
	public class ArchiveFieldCache
	{
		#region Constructors
		/// <summary>
		/// The navigator is cloned inside NavigatorFieldSource, so later moves of the caller's
		/// navigator do not change what this field reads.
		/// </summary>
		internal ArchiveFieldCache(ArchiveListCache c, XPathNavigator d)
		{
			this.archiveList = c;
			this.handler = new NavigatorFieldSource(this, d);
		}

		/// <summary>
		/// The node is cloned and cast with "as", so d must be an XmlElement; any other node type
		/// leaves the reader with a null element.
		/// </summary>
		internal ArchiveFieldCache(ArchiveListCache c, System.Xml.XmlNode d)
		{
			this.archiveList = c;
			this.handler = new SharePointFileSystemHandler(this, d);
		}
		#endregion

		#region Properties
		/// <summary>
		/// Gets the parent list associated with this field.
		/// </summary>
		public ArchiveListCache ParentList
		{
			get
			{
				return this.archiveList;
			}
		}

		/// <summary>
		/// Gets the internal name of this field.
		/// </summary>
		public string InternalName
		{
			get
			{
				return this.handler.InternalName;
			}
		}

		/// <summary>
		/// The two readers differ on a missing value: the navigator reader gives 0, while the Field
		/// element reader falls back to 1033 when LCID is absent or not an integer.
		/// </summary>
		public int CurrencyLocaleId
		{
			get
			{
				return this.handler.CurrencyLocaleId;
			}
		}

		/// <summary>
		/// Gets the display name of this field.
		/// </summary>
		public string DisplayName
		{
			get
			{
				return this.handler.DisplayName;
			}
		}

		/// <summary>
		/// Gets the static name of this field.
		/// </summary>
		public string StaticName
		{
			get
			{
				return this.handler.StaticName;
			}
		}

		/// <summary>
		/// Gets the ID of this field.
		/// </summary>
		public string ID
		{
			get
			{
				return this.handler.ID;
			}
		}

		/// <summary>
		/// Gets the field type of this field.
		/// </summary>
		public string FieldType
		{
			get
			{
				return this.handler.FieldType;
			}
		}

		/// <summary>
		/// Gets the field type kind of this field.
		/// </summary>
		public int FieldTypeKind
		{
			// The Field element reader always reports 0 here; only the navigator reader reads a
			// real value.
			get
			{
				return this.handler.FieldTypeKind;
			}
		}

		/// <summary>
		/// Gets whether the field is from a base type.
		/// </summary>
		public bool FromBaseType
		{
			get
			{
				return this.handler.FromBaseType;
			}
		}

		/// <summary>
		/// Gets the schema definition of the field.
		/// </summary>
		public string SchemaXml
		{
			get
			{
				return this.handler.SchemaXml;
			}
		}

		/// <summary>
		/// Gets whether if the field comes from the base types (SharePoint Default Fields).
		/// </summary>
		public bool FromBaseTypeWithSourceID
		{
			// True when the field's SourceID matches the SharePoint v3 schema URI, ignoring case;
			// IsUserDefined and CanMapFieldAsync both depend on this value.
			get
			{
				return this.handler.FromBaseTypeWithSourceID;
			}
		}

		/// <summary>
		/// Gets whether the field is read-only.
		/// </summary>
		public bool ReadOnlyField
		{
			get
			{
				return this.handler.ReadOnlyField;
			}
		}

		/// <summary>
		/// Gets whether the field is user defined.
		/// </summary>
		public bool IsUserDefined
		{
			get
			{
				return this.handler.IsUserDefined;
			}
		}

		/// <summary>
		/// Gets the lookup field.
		/// </summary>
		public string LookupField
		{
			get
			{
				return this.handler.LookupField;
			}
		}

		/// <summary>
		/// Gets the lookup list.
		/// </summary>
		public string LookupList
		{
			get
			{
				return this.handler.LookupList;
			}
		}

		/// <summary>
		/// Gets the loolup web id.
		/// </summary>
		public string LookupWebId
		{
			get
			{
				return this.handler.LookupWebId;
			}
		}

		/// <summary>
		/// The navigator reader parses the embedded SchemaXml to find the Format attribute; the
		/// Field element reader reads the attribute directly.
		/// </summary>
		public string Format
		{
			get
			{
				return this.handler.Format;
			}
		}

		public string SourceId
        {
            get
            {
				return this.handler.SourceId;
            }
        }

		/// <summary>
		/// The match on FieldType is exact and case-sensitive, so "lookup" or "Lookup " return
		/// false.
		/// </summary>
		public bool BelongsToLookupFamily
		{
			get
			{
				switch (this.FieldType)
				{
					case "Lookup":
					case "LookupMulti":
					case "LookupWithPicker":
						return true;
				}
				return false;
			}
		}

		public bool Hidden
		{
			get
			{
				return this.handler.Hidden;
			}
		}

		public string TermStoreId
		{
			get
			{
				return this.handler.TermStoreId;
			}
		}

		public string TermSetId
		{
			get
			{
				return this.handler.TermSetId;
			}
		}

		/// <summary>
		/// Computed on first access by loading a term set file and then kept for the lifetime of
		/// the reader, even when that result is empty.
		/// </summary>
		public string TermSetName
		{
			get
			{
				return this.handler.TermSetName;
			}
		}

		/// <summary>
		/// The navigator reader takes this from the TextField element.
		/// </summary>
		public string RelatedFieldId
		{
			get
			{
				return this.handler.RelatedFieldId;
			}
		}

		public string Scope
		{
			get
			{
				return this.handler.Scope;
			}
		}

		/// <summary>
		/// The Field element reader takes this from the text of a child Default element, not from
		/// an attribute.
		/// </summary>
		public string DefaultValue
		{
			get
			{
				return this.handler.DefaultValue;
			}
		}

		public bool Required
		{
			get
			{
				return this.handler.Required;
			}
		}

		public bool AllowMultipleValues
		{
			get
			{
				return this.handler.AllowMultipleValues;
			}
		}

		public string BdcField
        {
			get
			{
				return this.handler.BdcField;
			}
        }

		public string Group
        {
			get
			{
				return this.handler.Group;
			}
        }

		#endregion

		/// <summary>
		/// The checks run in order and the first one that decides wins. For example, a field named
		/// "Foo" in group "_Hidden" on an ordinary list is rejected before IsUserDefined is ever
		/// consulted, whereas "ContentType" in that same group goes on to the later checks.
		/// </summary>
		public async Task<bool> CanMapFieldAsync ()
		{
			// The three document ID fields are rejected before anything else, whatever their other
			// properties. This comparison is ordinal and case-sensitive.
			if (this.InternalName == "_dlc_DocId" || this.InternalName == "_dlc_DocIdUrl" || this.InternalName == "_dlc_DocIdPersistId")
			{
				return false;
			}

			// The parent list's template is awaited once here and reused by every template test
			// below.
			var baseTemplate = (await this.ParentList.SPListTemplate).BaseTemplate;
			// On discussion boards these names are accepted at once, before the hidden-group rule,
			// so they map even when they are hidden or read-only.
			if (baseTemplate == SPListTemplateType.DiscussionBoard)
			{
				if (this.InternalName == "DescendantRatingsCount") return true;
				if (this.InternalName == "BestAnswerId") return true;
				if (this.InternalName == "LastReplyBy") return true;
				if (this.InternalName == "AverageRating") return true;
				if (this.InternalName == "DescendantLikesCount") return true;
				if (this.InternalName == "LikesCount") return true;
				if (this.InternalName == "IsFeatured") return true;
				if (this.InternalName == "IsQuestion") return true;
				if (this.InternalName == "RatingCount") return true;
				if (this.InternalName == "Popularity") return true;
				if (this.InternalName == "TopicLastRatedOrLikedBy") return true;
				if (this.InternalName == "Ratings") return true;
				if (this.InternalName == "RatedBy") return true;

			}
			else
			{
				// On every other template, Attachments and MetaInfo are refused outright.
				if (this.InternalName == "Attachments") return false;
				if (this.InternalName == "MetaInfo") return false;
			}
			// When the base template value is 544, only HashTags is refused here and the "_Hidden"
			// group rule is skipped. For all other templates, any field in group "_Hidden" is
			// refused unless it is ContentType.
			if ((int)baseTemplate == 544)
			{
				if (this.InternalName == "HashTags") return false;
			}
			else if (this.Group == "_Hidden" && this.InternalName != "ContentType")
			{
				return false;
			}
			// Any field that passes the exclusions above and counts as user defined is accepted.
			if (this.IsUserDefined) return true;

			// Any field that is both visible and editable is accepted without further checks.
			if (this.Hidden == false && this.ReadOnlyField == false)
				return true;

			// Names on the protected list are accepted even when hidden or read-only. The match
			// ignores case.
			if (ProtectedFields.Any(internalName => string.Equals(internalName, this.InternalName, StringComparison.InvariantCultureIgnoreCase)))
			{
				return true;
			}

			// XML form libraries also accept fields that are visible, read-only and not from a
			// base type.
			if (baseTemplate == SPListTemplateType.XMLForm && this.FromBaseType == false && this.Hidden == false && this.ReadOnlyField == true)
			{
				return true;
			}

			// The following clause allows the mapping of the following fields contained in a calendar
			// A Calendar shares the base list template with events
			if (baseTemplate == SPListTemplateType.Events)
			{
				// Names compared case-insensitively against InternalName; they are accepted only
				// on Events-template lists, which include calendars.
				var calendarFields = new[] {
					"RecurrenceData",
					"RecurrenceID",
					"MasterSeriesItemID",
					"EventCanceled",
					"Workspace",
					"TimeZone",
					"XMLTZone",
					"EventType",
					"Duration",
					"Order",
					"UID"
				};
				if (calendarFields.Any(name => string.Equals(this.InternalName, name, StringComparison.InvariantCultureIgnoreCase)))
				{
					return true;
				}
			}

			// Anything that reaches this point, such as a hidden read-only field that is not on
			// any list above, is not mappable.
			return false;
		}

		/// <summary>
		/// Shared by every instance and read only by CanMapFieldAsync, which compares entries to
		/// InternalName ignoring case.
		/// </summary>
		private static List<string> ProtectedFields = new List<string> {
			"_dlc_DocId",
			"_dlc_DocIdUrl",
			"_dlc_DocIdPersistId",
			"ContentTypeId",
			"CheckoutUser",
			"_CheckinComment",
			"Created",
			"Modified",
			"Author",
			"Editor",
			"_ModerationStatus",
			"_ModerationComments",
			"Categories",
			"Expiration_x0020_Date",
			"ImageCreateDate",
			"Description",
			"Title",
			"j33b1bc20532487296f1bbbdead35a56"
		};

		#region Member Variables
		/// <summary>
		/// Set once by whichever constructor ran and never replaced, so the source kind stays fixed
		/// for this object.
		/// </summary>
		private readonly ArchiveFieldCache.FieldSourceBase handler;

		private readonly ArchiveListCache archiveList;
		#endregion

		/// <summary>
		/// Base for the two readers. Each subclass maps every property onto its own XML shape,
		/// while IsUserDefined and the term set name logic are shared here.
		/// </summary>
		private abstract class FieldSourceBase
		{
			#region Properties
			protected internal abstract string InternalName { get; }

			protected internal abstract int CurrencyLocaleId { get; }

			protected internal abstract string DisplayName { get; }

			protected internal abstract string StaticName { get; }

			protected internal abstract string ID { get; }

			protected internal abstract string FieldType { get; }

			protected internal abstract int FieldTypeKind { get; }

			protected internal abstract bool FromBaseType { get; }

			protected internal abstract bool AllowMultipleValues { get; }

			protected internal abstract string SchemaXml { get; }

			protected internal abstract bool FromBaseTypeWithSourceID { get; }

			protected internal abstract bool ReadOnlyField { get; }

			protected internal abstract string LookupField { get; }

			protected internal abstract string LookupList { get; }

			protected internal abstract string LookupWebId { get; }

			protected internal abstract string Group { get; }

			protected internal abstract string Format { get; }

			protected internal abstract bool Hidden { get; }

			protected internal abstract string TermStoreId { get; }

			protected internal abstract string TermSetId { get; }

			/// <summary>
			/// The default implementation returns the lazily computed value from GetTermSetName.
			/// </summary>
			protected internal virtual string TermSetName
			{
				get
				{
					return this.termSetNameLazy.Value;
				}
			}

			protected internal abstract string RelatedFieldId { get; }

			protected internal abstract string Scope { get; }

			protected internal abstract string BdcField { get; }

			protected internal abstract string DefaultValue { get; }

			protected internal abstract bool Required { get; }

			/// <summary>
			/// The rules are: a SourceID matching the base schema means false; otherwise a
			/// Calculated field or any editable field means true. For example, a read-only
			/// Calculated field with no base SourceID is true, and an editable field carrying the
			/// base SourceID is false.
			/// </summary>
			protected internal bool IsUserDefined
			{
				get
				{   // We start with a special consideration for the field SourceId
					/* The presence of this attribute on a field implies that it comes from one of the following sources:
						*  [MS-OSSHARE]: Data Types - SourceID Content Types
						*  [MS-LISTSSS]: Site Column (Field) Element
						*/
					if (this.FromBaseTypeWithSourceID)
					{
						return false;
					}
					if (this.FieldType == "Calculated" || this.ReadOnlyField == false)
					{
						return true;
					}
					return false;
				}
			}

			protected internal abstract string SourceId { get; }
			#endregion

			#region Constructors
			/// <summary>
			/// Each reader creates its own file system handler. The Lazy uses the default
			/// thread-safe mode, so GetTermSetName runs at most once even when accessed
			/// concurrently.
			/// </summary>
			protected FieldSourceBase(ArchiveFieldCache c)
			{
				this.owner = c;
				this.fileSystemHandler = FileSystemHandler.CreateHandler();
				this.termSetNameLazy = new Lazy<string>(GetTermSetName);
			}
			#endregion


			protected readonly Lazy<string> termSetNameLazy;

			/// <summary>
			/// Builds the path ElementFolderPath\InternalName-TermSetId.xml. For example, field
			/// "Region" with term set id "abc" gives "...\Region-abc.xml". That file is then
			/// searched for the matching term set entry.
			/// </summary>
			private string GetTermSetName()
			{
				try
				{
					var fsTermSetPath = this.owner.ParentList.ElementFolderPath + @"\" + this.InternalName + "-" + this.TermSetId + ".xml";
					using (System.IO.FileStream fs = this.fileSystemHandler.OpenFile(fsTermSetPath))
					{
						using (System.IO.StreamReader reader = new System.IO.StreamReader(fs))
						{
							// The whole file is read into a string; an empty file skips parsing
							// and ends in an empty result.
							var xml = reader.ReadToEnd();
							if (String.IsNullOrEmpty(xml) == false)
							{
								using (System.IO.StringReader sr = new System.IO.StringReader(xml))
								{
									var xpathDoc = new XPathDocument(sr);
									var navigator = xpathDoc.CreateNavigator();
									// Selects TS elements under /Container/TermStore whose a9
									// attribute equals this field's TermSetId, compared by a
									// custom case-insensitive function. The id is inserted into
									// the expression inside double quotes.
									var xpathTest = String.Format(@"/Container/TermStore/TS[fennodex:string-equals-invariant-ignorecase(@a9,""{0}"")]", this.owner.TermSetId);
									// The fennodex prefix must be bound to this context before
									// Compile/SetContext, or string-equals-invariant-ignorecase
									// cannot be resolved.
									var xpCtx = new Pelvera.SharePoint.Core.Utilities.XPathXsltContext();
									xpCtx.AddNamespace("fennodex", "urn:schemas-vyapin-com:xslt");
									var expr = navigator.Compile(xpathTest);
									expr.SetContext(xpCtx);
									var iterator = navigator.Select(expr);
									// Only the first match is used, and its a12 attribute is
									// returned. XPathNavigator.GetAttribute gives an empty string
									// when that attribute is absent.
									if (iterator.Count != 0)
									{
										while (iterator.MoveNext())
										{
											return iterator.Current.GetAttribute("a12", "");
										}
									}
								}
							}
						}
					}
				}
				catch (Exception ex)
				{
					// Any failure is logged with an empty Guid and only the exception message.
					// Execution then falls through to return an empty string, which the Lazy
					// keeps.
					Diagnostics2.ErrorLogger.Create().WriteError(Guid.Empty, "ArchiveFieldCache.HandlerBase", "TermSet Name Initializer", ex.Message);
				}
				// Reached when the file is empty, when no TS element matches, or after a logged
				// error.
				return String.Empty;
			}

			protected readonly ArchiveFieldCache owner;

			protected readonly SPClaimsContext claimsContext;

			protected readonly FileSystemHandler fileSystemHandler;
		}

		/// <summary>
		/// Reads each value from a child element in the "d" namespace defined by
		/// SPClaimsContext.DefaultNamespaces. Every property runs a fresh query against the cloned
		/// navigator.
		/// </summary>
		private sealed class NavigatorFieldSource : FieldSourceBase
		{
			#region Member Variables
			private readonly XPathNavigator xpathNavigator;
			#endregion

			#region Constructors
			internal NavigatorFieldSource(ArchiveFieldCache cache, XPathNavigator xpathNavigator) : base(cache)
			{
				this.xpathNavigator = xpathNavigator.Clone();
			}
			#endregion

			#region Properties
			/// <summary>
			/// Parses the SchemaXml text into a new XmlDocument on each call. It returns the
			/// SourceID of the first SchemaXml node, or empty when that node or attribute is
			/// missing; malformed schema text makes LoadXml throw.
			/// </summary>
			protected internal override string SourceId
			{
				get
				{
					var nav = this.xpathNavigator.Select("d:SchemaXml", SPClaimsContext.DefaultNamespaces);
					while (nav.MoveNext())
					{
						var schemaDocument = new System.Xml.XmlDocument();
						schemaDocument.LoadXml(nav.Current.Value);
						var schema = schemaDocument.DocumentElement;
						string sourceId = string.Empty;
						if (schema.HasAttribute("SourceID"))
						{
							sourceId = schema.Attributes["SourceID"].Value;
						}
						return sourceId;
					}
					return string.Empty;
				}
			}

			protected internal override string InternalName
			{
				get
				{
					return this.xpathNavigator.SelectSingleNode("d:InternalName", SPClaimsContext.DefaultNamespaces).EnsureAvailability("InternalName").GetNodeValueOrEmpty();
				}
			}

			/// <summary>
			/// Returns 0 when the CurrencyLocaleId element is absent; otherwise the same node is
			/// selected a second time and read as an integer.
			/// </summary>
			protected internal override int CurrencyLocaleId
			{
				get
				{
					int localeId = 0;
					if (this.xpathNavigator.SelectSingleNode("d:CurrencyLocaleId", SPClaimsContext.DefaultNamespaces) != null)
					{
						localeId = this.xpathNavigator.SelectSingleNode("d:CurrencyLocaleId", SPClaimsContext.DefaultNamespaces).EnsureAvailability("CurrencyLocaleId").ValueAsInt;
					}
					return localeId;
				}
			}

			protected internal override string DisplayName
			{
				get
				{
					return this.xpathNavigator.SelectSingleNode("d:Title", SPClaimsContext.DefaultNamespaces).EnsureAvailability("Title").GetNodeValueOrEmpty();
				}
			}

			protected internal override string StaticName
			{
				get
				{
					return this.xpathNavigator.SelectSingleNode("d:StaticName", SPClaimsContext.DefaultNamespaces).EnsureAvailability("StaticName").GetNodeValueOrEmpty();
				}
			}

			protected internal override string ID
			{
				get
				{
					return this.xpathNavigator.SelectSingleNode("d:Id", SPClaimsContext.DefaultNamespaces).EnsureAvailability("Id").Value;
				}
			}

			protected internal override string FieldType
			{
				get
				{
					return this.xpathNavigator.SelectSingleNode("d:TypeAsString", SPClaimsContext.DefaultNamespaces).EnsureAvailability("TypeAsString").GetNodeValueOrEmpty();
				}
			}

			protected internal override int FieldTypeKind
			{
				get
				{
					return this.xpathNavigator.SelectSingleNode("d:FieldTypeKind", SPClaimsContext.DefaultNamespaces).EnsureAvailability("FieldTypeKind").ValueAsInt;
				}
			}

			protected internal override bool FromBaseType
			{
				get
				{
					return this.xpathNavigator.SelectSingleNode("d:FromBaseType", SPClaimsContext.DefaultNamespaces).EnsureAvailability("FromBaseType").ValueAsBoolean;
				}
			}

			protected internal override bool AllowMultipleValues
			{
				get
				{
					return this.xpathNavigator.SelectSingleNode("d:AllowMultipleValues", SPClaimsContext.DefaultNamespaces).EnsureAvailability("d:AllowMultipleValues").ValueAsBoolean;
				}
			}

			protected internal override string SchemaXml
			{
				get
				{
					return this.xpathNavigator.SelectSingleNode("d:SchemaXml", SPClaimsContext.DefaultNamespaces).EnsureAvailability("SchemaXml").Value;
				}
			}

			/// <summary>
			/// Each SchemaXml node overwrites the result, so the last node decides. The result is
			/// false when there is no node or no SourceID attribute.
			/// </summary>
			protected internal override bool FromBaseTypeWithSourceID
			{
				get
				{   // The presence of this attribute on a field implies that it comes from one of the following sources:
					/* [MS-OSSHARE]: Data Types - SourceID Content Types
					   [MS-LISTSSS]: Site Column (Field) Element
					*/
					bool fromBaseTypeWithSourceID = false;
					var nav = this.xpathNavigator.Select("d:SchemaXml", SPClaimsContext.DefaultNamespaces);
					while (nav.MoveNext())
					{
						var schemaDocument = new System.Xml.XmlDocument();
						schemaDocument.LoadXml(nav.Current.Value);
						var schema = schemaDocument.DocumentElement;
						string sourceId = string.Empty;
						if (schema.HasAttribute("SourceID"))
						{
							sourceId = schema.Attributes["SourceID"].Value;
						}
						fromBaseTypeWithSourceID = string.Equals(sourceId, "http://schemas.microsoft.com/sharepoint/v3", StringComparison.InvariantCultureIgnoreCase);
					}
					return fromBaseTypeWithSourceID;
				}
			}

			/// <summary>
			/// Gets whether the field is read-only.
			/// </summary>
			protected internal override bool ReadOnlyField
			{
				get
				{   // The ReadOnly attribute specifies if the value of this column isn't editable.
					return this.xpathNavigator.SelectSingleNode("d:ReadOnlyField", SPClaimsContext.DefaultNamespaces).EnsureAvailability("ReadOnlyField").ValueAsBoolean;
				}
			}

			protected internal override string LookupField
			{
				get
				{
					return this.xpathNavigator.SelectSingleNode("d:LookupField", SPClaimsContext.DefaultNamespaces).EnsureAvailability("LookupField").GetNodeValueOrEmpty();
				}
			}

			protected internal override string LookupList
			{
				get
				{
					return this.xpathNavigator.SelectSingleNode("d:LookupList", SPClaimsContext.DefaultNamespaces).EnsureAvailability("LookupList").GetNodeValueOrEmpty();
				}
			}

			protected internal override string LookupWebId
			{
				get
				{
					return this.xpathNavigator.SelectSingleNode("d:LookupWebId", SPClaimsContext.DefaultNamespaces).EnsureAvailability("LookupWebId").GetNodeValueOrEmpty();
				}
			}

			/// <summary>
			/// The last SchemaXml node that has a Format attribute decides the value. A later node
			/// without the attribute leaves the earlier value in place, and the value is empty when
			/// none has it.
			/// </summary>
			protected internal override string Format
			{
				get
				{
					var value = String.Empty;
					var nav = this.xpathNavigator.Select("d:SchemaXml", SPClaimsContext.DefaultNamespaces);
					while (nav.MoveNext())
					{
						var schemaDocument = new System.Xml.XmlDocument();
						schemaDocument.LoadXml(nav.Current.Value);
						var schema = schemaDocument.DocumentElement;
						if (schema.HasAttribute("Format"))
						{
							value = schema.Attributes["Format"].Value;
						}
					}
					return value;
				}
			}

			protected internal override bool Hidden
			{
				get
				{
					return this.xpathNavigator.SelectSingleNode("d:Hidden", SPClaimsContext.DefaultNamespaces).EnsureAvailability("Hidden").ValueAsBoolean;
				}
			}

			protected internal override string TermStoreId
			{
				get
				{
					// The term store id is read from the SspId element.
					return this.xpathNavigator.SelectSingleNode("d:SspId", SPClaimsContext.DefaultNamespaces).EnsureAvailability("SspId").GetNodeValueOrEmpty();
				}
			}

			protected internal override string TermSetId
			{
				get
				{
					return this.xpathNavigator.SelectSingleNode("d:TermSetId", SPClaimsContext.DefaultNamespaces).EnsureAvailability("TermSetId").GetNodeValueOrEmpty();
				}
			}

			protected internal override string RelatedFieldId
			{
				get
				{
					return this.xpathNavigator.SelectSingleNode("d:TextField", SPClaimsContext.DefaultNamespaces).EnsureAvailability("TextField").GetNodeValueOrEmpty();
				}
			}

			protected internal override string Scope
			{
				get
				{
					return this.xpathNavigator.SelectSingleNode("d:Scope", SPClaimsContext.DefaultNamespaces).EnsureAvailability("Scope").GetNodeValueOrEmpty();
				}
			}

			protected internal override string BdcField
			{
				get
				{
					return this.xpathNavigator.SelectSingleNode("d:BdcField", SPClaimsContext.DefaultNamespaces).EnsureAvailability("d:BdcField").GetNodeValueOrEmpty();
				}
			}

			protected internal override string Group
			{
				get
				{
					return this.xpathNavigator.SelectSingleNode("d:Group", SPClaimsContext.DefaultNamespaces).EnsureAvailability("d:Group").GetNodeValueOrEmpty();
				}
			}

			protected internal override string DefaultValue
			{
				get
				{
					return this.xpathNavigator.SelectSingleNode("d:DefaultValue", SPClaimsContext.DefaultNamespaces).EnsureAvailability("d:DefaultValue").GetNodeValueOrEmpty();
				}
			}

			protected internal override bool Required
			{
				get
				{
					return this.xpathNavigator.SelectSingleNode("d:Required", SPClaimsContext.DefaultNamespaces).EnsureAvailability("d:Required").ValueAsBoolean;
				}
			}
			#endregion
		}

		/// <summary>
		/// Reads values from the attributes of a Field element. Text values come through
		/// GetAttributeValueOrEmpty, and booleans come through ReadBoolean.
		/// </summary>
		private sealed class SharePointFileSystemHandler : FieldSourceBase
		{
			#region Member Variables
			private readonly System.Xml.XmlElement xmlElement;

			private string termStoreId = string.Empty;

			private string termSetId = string.Empty;

			private string relatedFieldId = string.Empty;
			#endregion

			#region Constructors
			internal SharePointFileSystemHandler(ArchiveFieldCache c, System.Xml.XmlNode d) : base(c)
			{
				// Cloning detaches this reader from later edits to the source document; a node
				// that is not an element leaves xmlElement null.
				this.xmlElement = d.Clone() as System.Xml.XmlElement;
			}
			#endregion

			#region Properties

			protected internal override string InternalName
			{
				get
				{
					return this.xmlElement.GetAttributeValueOrEmpty("Name");
				}
			}

			protected internal override string Format
            {
				get
				{
					return this.xmlElement.GetAttributeValueOrEmpty("Format");
				}
			}
			protected internal override int CurrencyLocaleId
			{
				get
				{
					int localeId = 0;
					// An LCID of "1036" gives 1036, while a missing or non-numeric LCID gives
					// 1033.
					if (int.TryParse(this.xmlElement.GetAttributeValueOrEmpty("LCID"), out localeId))
					{
						return localeId;
					}
					return 1033;
				}
			}

			protected internal override string DisplayName
			{
				get
				{
					return this.xmlElement.GetAttributeValueOrEmpty("DisplayName");
				}
			}

			protected internal override string StaticName
			{
				get
				{
					return this.xmlElement.GetAttributeValueOrEmpty("StaticName");
				}
			}

			protected internal override string ID
			{
				get
				{
					return this.xmlElement.GetAttributeValueOrEmpty("ID");
				}
			}

			protected internal override string FieldType
			{
				get
				{
					return this.xmlElement.GetAttributeValueOrEmpty("Type");
				}
			}

			protected internal override bool FromBaseType
			{
				get
				{
					return this.ReadBoolean("FromBaseType");
				}
			}

			protected internal override string SchemaXml
			{
				get
				{
					// Returns the whole cloned Field element as markup, rather than an embedded
					// schema string as the navigator reader does.
					return this.xmlElement.OuterXml;
				}
			}

			/// <summary>
			/// Compares the SourceID attribute to the base schema URI, ignoring case; a missing
			/// attribute gives false.
			/// </summary>
			protected internal override bool FromBaseTypeWithSourceID
			{
				get
				{   // The presence of this attribute on a field implies that it comes from one of the following sources:
					/* [MS-OSSHARE]: Data Types - SourceID Content Types
					   [MS-LISTSSS]: Site Column (Field) Element
					*/
					return string.Equals(this.SourceId, "http://schemas.microsoft.com/sharepoint/v3", StringComparison.InvariantCultureIgnoreCase);
				}
			}

			protected internal override bool ReadOnlyField
			{
				get
				{
					return this.ReadBoolean("ReadOnly");
				}
			}

			protected internal override string LookupField
			{
				get
				{
					return this.xmlElement.GetAttributeValueOrEmpty("ShowField");
				}
			}

			protected internal override string LookupList
			{
				get
				{
					return this.xmlElement.GetAttributeValueOrEmpty("List");
				}
			}

			protected internal override string LookupWebId
			{
				get
				{
					return this.xmlElement.GetAttributeValueOrEmpty("WebId");
				}
			}

			protected internal override bool Hidden
			{
				get
				{
					return this.ReadBoolean("Hidden");
				}
			}

			/// <summary>
			/// Returns a private field that starts as an empty string; TermSetId and RelatedFieldId
			/// below work the same way.
			/// </summary>
			protected internal override string TermStoreId
			{
				get
				{
					return this.termStoreId;
				}
			}

			protected internal override string TermSetId
			{
				get
				{
					return this.termSetId;
				}
			}

			protected internal override string RelatedFieldId
			{
				get
				{
					return this.relatedFieldId;
				}
			}

			/// <summary>
			/// The Field element reader has no scope value and always returns an empty string.
			/// </summary>
			protected internal override string Scope
			{
				get
				{
					return string.Empty;
				}
			}

			protected internal override string DefaultValue
			{
				get
				{
					// The indexer returns the first child element named Default. InnerText joins
					// all the text inside it, and an empty string is returned when the child is
					// missing.
					var defNode = this.xmlElement["Default"];
					if (defNode != null && defNode.Name == "Default")
                    {
						return defNode.InnerText;
                    }
					return string.Empty;
				}
			}

			protected internal override bool Required
			{
				get
				{
					return this.ReadBoolean("Required");
				}
			}

			protected internal override bool AllowMultipleValues
			{
				get
				{
					return this.ReadBoolean("Mult");
				}
			}

			protected internal override string BdcField
			{
				get
				{
					return this.xmlElement.GetAttributeValueOrEmpty("BdcField");
				}
			}

			protected internal override string Group
			{
				get
				{
					return this.xmlElement.GetAttributeValueOrEmpty("Group");
				}
			}

			/// <summary>
			/// Always 0 for this source.
			/// </summary>
			protected internal override int FieldTypeKind
			{
				get
				{
					return 0;
				}
			}

			protected internal override string SourceId
			{
				get
				{
					return this.xmlElement.GetAttributeValueOrEmpty("SourceID");
				}
			}
			#endregion

			#region Member Functions
			/// <summary>
			/// bool.TryParse ignores case and surrounding whitespace, so "TRUE" and " true " give
			/// true. Values such as "1", "yes" or a missing attribute give false.
			/// </summary>
			private bool ReadBoolean(string key)
			{
				bool readValue = false;
				if (bool.TryParse(this.xmlElement.GetAttributeValueOrEmpty(key), out readValue))
				{
					return readValue;
				}
				return false;
			}
			#endregion

		}
	}
}
