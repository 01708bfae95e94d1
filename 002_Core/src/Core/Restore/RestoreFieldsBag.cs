/*
 * Groups the field caches a restore works with: mapped fields and fall-back archive fields, each
 * kept in a list that starts empty.
 */
using System.Collections.Generic;
using Core.Archive;

namespace Core.Restore
{
    public class RestoreFieldsBag
    {
        private List<MappedFieldCache> m_allMappedFields = new List<MappedFieldCache>();
        private List<ArchiveFieldCache> m_fallBackFields = new List<ArchiveFieldCache>();

        public RestoreFieldsBag()
        {
        }

        public List<MappedFieldCache> AllMappedFields{
            get { return m_allMappedFields; }
            // Replaces the whole list reference, so null may be stored.
            set { m_allMappedFields = value; }
        }

        public List<ArchiveFieldCache> FallBackFields
        {
            get { return m_fallBackFields; }
            set { m_fallBackFields = value; }
        }
    }
}
