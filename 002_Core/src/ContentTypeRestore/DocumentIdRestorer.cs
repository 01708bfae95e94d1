/*
 * Extracts a document's ID URL from the item's field map during a restore. The constructor copies
 * the item, key and version flag into fields, then picks one of two nested handlers by comparing
 * the item's list and web GUIDs. The GetMetadata property asks that handler for a value. Each
 * handler checks that the key is in the field map, then calls the shared base method that parses
 * it.
 */
using System;
using Diagnostics2;

namespace ContentTypeRestore
{
  internal class DocumentIdRestorer
  {
    /// <summary>
    /// Set once in the constructor and used for every GetMetadata read.
    /// </summary>
    private readonly RestoreHandlerBase mLiteralTypeOperation;
    private bool misLatestVersion;
    private Core.Restore.SPItemRestore mSPItem;
    private string mdocumentIdKey = string.Empty;
    public DocumentIdRestorer(Core.Restore.SPItemRestore spItem, string key, bool isLatestVersion)
    {
      mdocumentIdKey = key;
      misLatestVersion = isLatestVersion;
      mSPItem = spItem;
      // Equal GUIDs select InPlaceRestoreHandler; any other pair selects OutOfPlaceRestoreHandler.
      if (spItem.ListGuid == spItem.WebGuid)
      {
        mLiteralTypeOperation = new InPlaceRestoreHandler(this);
      }
      else
      {
        mLiteralTypeOperation = new OutOfPlaceRestoreHandler(this);
      }
    }

    /// <summary>
    /// Re-runs the handler's parsing on every read; nothing is cached.
    /// </summary>
    internal string GetMetadata
    {
      get { return mLiteralTypeOperation.GetMetadataValue(); }
    }

    private abstract class RestoreHandlerBase
    {
      protected readonly DocumentIdRestorer parentRestorer;
      protected readonly string key;
      protected readonly Core.Restore.SPItemRestore spItem;
      protected readonly bool isLatestVersion;
      protected internal abstract string GetMetadataValue();

      protected readonly string DocIdUrlKey = "_dlc_DocIdUrl";
      protected readonly string DocIdKey = "_dlc_DocId";
      /// <summary>
      /// The handler takes copies of the parent's fields when it is built, so later changes to the
      /// parent are not seen.
      /// </summary>
      protected RestoreHandlerBase(DocumentIdRestorer c)
      {
        parentRestorer = c;
        isLatestVersion = c.misLatestVersion;
        key = c.mdocumentIdKey;
        spItem = c.mSPItem;
      }

      /// <summary>
      /// The result is the "_dlc_DocIdUrl" text with the "_dlc_DocId" value cut off. It is empty
      /// when the ID is absent or does not appear inside the URL text.
      /// </summary>
      protected internal virtual string GetMetadata()
      {
        string value = string.Empty;
        try
        {
          if (spItem.FieldNameMap.ContainsKey(DocIdKey))
          {
            string oldDocIdPropertyValue = spItem.FieldNameMap[DocIdKey];
            string docIdUrl = spItem.FieldNameMap[DocIdUrlKey];
            if (docIdUrl.Contains(oldDocIdPropertyValue))
            {
              // For the latest version the ID must lead the URL text. For example, "D1 u" with ID
              // "D1" gives "u".
              if (isLatestVersion)
              {
                if (docIdUrl.StartsWith(oldDocIdPropertyValue))
                {
                  value = docIdUrl.Substring(oldDocIdPropertyValue.Length, docIdUrl.Length - oldDocIdPropertyValue.Length).TrimStart();
                }
              }
              else
              {
                // For other versions the ID must end the URL text. For example, "u, D1" gives "u,"
                // and the comma is then removed, leaving "u".
                if (docIdUrl.EndsWith(oldDocIdPropertyValue))
                {
                  value = docIdUrl.Substring(0, docIdUrl.LastIndexOf(oldDocIdPropertyValue)).TrimEnd();
                  if (value.EndsWith(","))
                  {
                    // This removes every trailing comma, not just one.
                    value = value.TrimEnd(new[] { ',' });
                  }
                }
              }
            }
          }
        }
        catch (Exception ex)
        {
          // Any exception is logged, and the value built so far, often empty, is returned.
          ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPDocumentIdLiteral", "RestoreHandlerBase", new[] { "GetMetadata", ex.Message });
        }
        return value.TrimEnd().TrimStart();
      }
    }

    private sealed class InPlaceRestoreHandler : RestoreHandlerBase
    {
      internal InPlaceRestoreHandler(DocumentIdRestorer c) : base(c) { }
      protected internal override string GetMetadataValue()
      {
        string value = string.Empty;
        try
        {
          // When the key is absent, the handler returns the empty string without parsing.
          if (spItem.FieldNameMap.ContainsKey(key))
          {
            value = GetMetadata();
          }
        }
        catch (Exception ex)
        {
          ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPDocumentIdLiteral", "InPlaceRestoreHandler", new[] { "GetMetadataValue", ex.Message });
        }
        return value;
      }
    }

    private sealed class OutOfPlaceRestoreHandler : RestoreHandlerBase
    {
      internal OutOfPlaceRestoreHandler(DocumentIdRestorer c) : base(c) { }

      protected internal override string GetMetadataValue()
      {
        string value = string.Empty;
        try
        {
          // Same check as the in-place handler: a missing key gives the empty string.
          if (spItem.FieldNameMap.ContainsKey(key))
          {
            value = GetMetadata();
          }
        }
        catch (Exception ex)
        {
          ErrorLogger.GetInstance().WriteError(Guid.Empty, "SPDocumentIdLiteral", "OutOfPlaceRestoreHandler", new[] { "GetMetadataValue", ex.Message });
        }
        return value;
      }
    }
  }
}
