/*
 * Process-wide static store for values shared between windows: a key, a display name, numeric
 * flags, flag-list strings, a progress counter and a drag-file marker. Each public property only
 * reads or writes a private static backing member, with no validation, locking or change
 * notification. Any caller therefore sees the last value written by any other. The two
 * job-scheduler strings are constants returned on every read.
 */
using System.Windows;
using System.Windows.Controls;
using System.Security.Principal;


namespace Manager
{
    /// <summary>
    /// All members are static, so values last for the life of the process and start as null, 0 or
    /// false until some window sets them.
    /// </summary>
    internal class SessionState
    {
        /// <summary>
        /// Private auto-property used only as backing storage. The public Key property below passes
        /// straight through to it, and the same pairing repeats for the other members.
        /// </summary>
        private static string _key
        {
            get;
            set;
        }
        public static string Key
        {
            get
            {
                return _key;
            }
            set
            {
                _key = value;
            }
        }

        public static string JobSchedulerProgID
        {
            get { return "SPArchiverScheduleMgr.JobScheduler"; }
        }

        public static string JobSchedulerHandle
        {
            get { return "SPArchiverScheduleMgrLIB_1286"; }
        }

        #region "save button or not"
        /// <summary>
        /// Starts at 0. The int has no range checks, so the meaning of each value is set by the
        /// code that writes and reads it.
        /// </summary>
        private static int _spchange
        {
            get;
            set;
        }
        public static int Spchange
        {
            get
            {
                return _spchange;
            }
            set
            {
                _spchange = value;
            }
        }
        #endregion

        private static string _spDisplayName
        {
            get;
            set;
        }

        public static string SPDisplayName
        {
            get
            {
                return _spDisplayName;
            }
            set
            {
                _spDisplayName = value;
            }
        }

        private static int _flag
        {
            get;
            set;
        }
        public static int Flag
        {
            get
            {
                return _flag;
            }
            set
            {
                _flag = value;
            }
        }
        private static string _flagList
        {
            get;
            set;
        }
        public static string FlagList
        {
            get
            {
                return _flagList;
            }
            set
            {
                _flagList = value;
            }
        }
        private static string _flagListSelected
        {
            get;
            set;
        }
        public static string FlagListSelected
        {
            get
            {
                return _flagListSelected;
            }
            set
            {
                _flagListSelected = value;
            }
        }
        private static string _flagListSelectedCompare
        {
            get;
            set;
        }
        public static string FlagListSelectedCompare
        {
            get
            {
                return _flagListSelectedCompare;
            }
            set
            {
                _flagListSelectedCompare = value;
            }
        }


        private static int _inProgress
        {
            get;
            set;
        }
        public static int InProgress
        {
            get
            {
                return _inProgress;
            }
            set
            {
                _inProgress = value;
            }
        }

        /// <summary>
        /// Unlike the other members this is a plain field rather than a private auto-property, but
        /// the public wrapper behaves the same way.
        /// </summary>
        private static bool _isDragFile;

        public static bool IsDragFile
        {
            get
            {
                return _isDragFile;
            }
            set
            {
                _isDragFile = value;
            }
        }
    }
}
