/*
 * Holds list, web and list-item counts as 64-bit values, each property simply reading and writing
 * its own backing field without checks, so zero or negative counts are stored unchanged.
 */
using Newtonsoft.Json;

namespace Manager.ViewModel
{
    public class SPWebInformation
    {
        /// <summary>
        /// These fields are public, so values written here directly are what the matching
        /// properties return.
        /// </summary>
        public long _listCount;
        public long _webCount;
        public long _listItemCount;

        public long ListCount
        {
            get
            {
                return _listCount;
            }
            set
            {
                _listCount = value;
            }
        }

        public long WebCount
        {
            get
            {
                return _webCount;
            }
            set
            {
                _webCount = value;
            }
        }

        public long ListItemCount
        {
            get
            {
                return _listItemCount;
            }
            set
            {
                _listItemCount = value;
            }
        }
    }
}
