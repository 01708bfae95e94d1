/*
 * Holds the names and GUID strings of a taxonomy field's term store, group and term set as public
 * fields, unparsed and unvalidated.
 */
using System;

/*
 * Holds information about a taxonomy field
 **/
namespace Core.Restore
{
    public class TaxonomyDetails
    {
        public String TermStoreName;
        public String TermSetName;
        public String TermSetGUID;

        public String TaxonomyGroupName;
        public String TaxonomyGroupGUID;

        public String TermStoreGUID;

        /// <summary>
        /// Every field starts as an empty string rather than null.
        /// </summary>
        public TaxonomyDetails()
        {

            this.TermStoreName = String.Empty;
            this.TermSetName = String.Empty;
            this.TermSetGUID = String.Empty;
            this.TaxonomyGroupName = String.Empty;
            this.TaxonomyGroupGUID = String.Empty;
            this.TermStoreGUID = String.Empty;
        }

        /// <summary>
        /// Arguments run store, group, then term set, each name before its identifier; they are
        /// assigned as given, so null passes through.
        /// </summary>
        public TaxonomyDetails(String storeName, String StoreGuid, String taxGroupName, String taxGroupID, String tSetName, String tSetID)
        {
            this.TermStoreName = storeName;
            this.TermStoreGUID = StoreGuid;

            this.TermSetGUID = tSetID;
            this.TermSetName = tSetName;

            this.TaxonomyGroupGUID = taxGroupID;
            this.TaxonomyGroupName = taxGroupName;



        }
    }
}
