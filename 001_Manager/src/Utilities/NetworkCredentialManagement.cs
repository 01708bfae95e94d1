/*
 * Checks whether a remote server accepts a user name and password by querying its workstation info
 * through netapi32. When the first query is refused, it opens an authenticated IPC$ connection
 * through mpr.dll and then queries again. The interop enums and structs mirror the Win32
 * definitions, so their values and field order must match them exactly. Results and exceptions are
 * logged rather than thrown, and callers only get a true or false answer.
 */
using System;
using System.ComponentModel;
using System.Runtime.InteropServices;
using System.Security.Principal;

namespace Manager.Utilities
{
    public static class NetworkCredentialManagement
    {
        /// <summary>
        /// Shared by the NetWkstaGetInfo and NetApiBufferFree imports so both resolve against the
        /// same library.
        /// </summary>
        internal const string DLLNAME = "netapi32.dll";
        private const int ConnectUpdateProfile = 1;
        private const int ConnectInteractive = 8;
        private const int ConnectPrompt = 16;
        private const int ResourceTypeDisk = 1;

        #region DLL Function Declarations

        /// <summary>
        /// Level 100 asks for a WKSTA_INFO_100 record in a buffer that the API allocates, which
        /// must be released with NetApiBufferFree.
        /// </summary>
        [DllImport(DLLNAME, CharSet = CharSet.Unicode)]
        internal static extern NetResult NetWkstaGetInfo(string serverName, int level, out IntPtr pBuf);
        [DllImport(DLLNAME)]
        private static extern long NetApiBufferFree(IntPtr pBuf); 
        /// <summary>
        /// The password comes before the user name in this call, so arguments must be passed in
        /// that order.
        /// </summary>
        [DllImport("mpr.dll", CharSet = CharSet.Unicode)]
        private static extern int WNetAddConnection3(IntPtr hWin, [MarshalAs(UnmanagedType.Struct)] ref NETRESOURCE pNetRes, string password, string username, int flags);

        /// <summary>
        /// With force set to true, the connection is dropped even if files or jobs are still open
        /// on it.
        /// </summary>
        [DllImport("mpr.dll", CharSet = CharSet.Unicode)]
        private static extern int WNetCancelConnection2(string name, int flags, bool force);

        #endregion

        #region Internal Enums

        /// <summary>
        /// The values are Win32 error codes, which is why a result can be cast to int and handed to
        /// Win32Exception to get its system message.
        /// </summary>
        internal enum NetResult
        {
            Success = 0,
            AccessDenied = 5,
            NotEnoughMemory = 8,
            BadNetworkPath = 53,
            NetworkBusy = 54,
            InvalidParameter = 87,
            InvalidLevel = 124,
            MoreData = 234,
            ExtendedError = 1208,
            NoNetwork = 1222,
            InvalidHandleState = 1609,
            NoBrowserServersFound = 6118
        }

        #endregion
       
        #region Structures

        /// <summary>
        /// Sequential layout with LPWStr strings lets Marshal.PtrToStructure read the unmanaged
        /// level-100 buffer directly, so the field order must not change.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        public struct WKSTA_INFO_100
        {
            public int wki100_platform_id;
            [MarshalAs(UnmanagedType.LPWStr)] public string wki100_computername;
            [MarshalAs(UnmanagedType.LPWStr)] public string wki100_langroup;
            public int wki100_ver_major;
            public int wki100_ver_minor;
        }
        #endregion

        public enum ResourceScope : int
        {
            RESOURCE_CONNECTED = 0x00000001,
            RESOURCE_GLOBALNET = 0x00000002,
            RESOURCE_REMEMBERED = 0x00000003,
            RESOURCE_RECENT = 0x00000004,
            RESOURCE_CONTEXT = 0x00000005
        }

        public enum ResourceType : int
        {
            RESOURCETYPE_ANY = 0x00000000,
            RESOURCETYPE_DISK = 0x00000001,
            RESOURCETYPE_PRINT = 0x00000002,
            RESOURCETYPE_RESERVED = 0x00000003,
        }

        public enum ResourceDisplayType : int
        {
            RESOURCEDISPLAYTYPE_GENERIC = 0x00000000,
            RESOURCEDISPLAYTYPE_DOMAIN = 0x00000001,
            RESOURCEDISPLAYTYPE_SERVER = 0x00000002,
            RESOURCEDISPLAYTYPE_SHARE = 0x00000003,
            RESOURCEDISPLAYTYPE_FILE = 0x00000004,
            RESOURCEDISPLAYTYPE_GROUP = 0x00000005,
            RESOURCEDISPLAYTYPE_NETWORK = 0x00000006,
            RESOURCEDISPLAYTYPE_ROOT = 0x00000007,
            RESOURCEDISPLAYTYPE_SHAREADMIN = 0x00000008,
            RESOURCEDISPLAYTYPE_DIRECTORY = 0x00000009,
            RESOURCEDISPLAYTYPE_TREE = 0x0000000a,
            RESOURCEDISPLAYTYPE_NDSCONTAINER = 0x0000000b
        }

        [Flags]
        public enum ResourceUsage : int
        {
            RESOURCEUSAGE_CONNECTABLE = 0x00000001,
            RESOURCEUSAGE_CONTAINER = 0x00000002,
            RESOURCEUSAGE_NOLOCALDEVICE = 0x00000004,
            RESOURCEUSAGE_SIBLING = 0x00000008,
            RESOURCEUSAGE_ATTACHED = 0x00000010,
            RESOURCEUSAGE_ALL = (RESOURCEUSAGE_CONNECTABLE | RESOURCEUSAGE_CONTAINER | RESOURCEUSAGE_ATTACHED),
        }

        /// <summary>
        /// The field order follows the Win32 NETRESOURCE layout that WNetAddConnection3 reads by
        /// position.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct NETRESOURCE
        {
            public ResourceScope dwScope;
            public ResourceType dwType;
            public ResourceDisplayType dwDisplayType;
            public ResourceUsage dwUsage;

            [MarshalAs(UnmanagedType.LPTStr)]
            public string lpLocalName;
            [MarshalAs(UnmanagedType.LPTStr)]
            public string lpRemoteName;
            [MarshalAs(UnmanagedType.LPTStr)]
            public string lpComment;
            [MarshalAs(UnmanagedType.LPTStr)]
            public string pProvider;
        }

        /// <summary>
        /// Returns true only when a level-100 query succeeds, either at once or after one retry
        /// that follows an AccessDenied result and a credentialed IPC$ session. For example,
        /// AccessDenied, then a session, then Success gives true, while BadNetworkPath gives false
        /// with no retry. Any exception is logged and turns into false.
        /// </summary>
        public static bool CheckNetworkCredential(string ServerName, string userName, string password)
        {
            bool IsConnected = false;
            try
            {
                string ErrorMessage = string.Empty;
                IntPtr BufPtr;
                var Result = NetWkstaGetInfo(ServerName, 100, out BufPtr);
                int testStatus = 0;
                // Only AccessDenied triggers the credential attempt; other errors fall straight
                // through to the failure branch.
                if (Result == NetResult.AccessDenied)
                {
                    EstablishSession(ServerName, userName, password, ref testStatus);
                    Result = NetWkstaGetInfo(ServerName, 100, out BufPtr);
                }
                if (Result != NetResult.Success)
                {
                    // Turns the numeric code into the system's readable error text for the log.
                    ErrorMessage = new Win32Exception((int)Result).Message;
                    ErrorLogger.GetLogger().WriteError(Guid.Empty, "NetworkCredentialManagement", "EstablishSession", ErrorMessage);
                    IsConnected = false;
                }
                else if (Result == NetResult.Success)
                {
                    var Info = (WKSTA_INFO_100)Marshal.PtrToStructure(BufPtr, typeof(WKSTA_INFO_100));
                    IsConnected = true;
                }
                // The buffer is freed whatever the result, because the API may have allocated it
                // even on failure; a zero pointer is skipped.
                if (IntPtr.Zero != BufPtr)
                {
                    NetApiBufferFree(BufPtr);
                }
                BufPtr = default(IntPtr);
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "NetworkCredentialManagement", "CheckNetworkCredential", ex.Message);
                IsConnected = false;
            }
            return IsConnected;
        }

        /// <summary>
        /// Drops the IPC$ connection to the server by force and reports the API's return code
        /// through Status, or -1 if the call throws.
        /// </summary>
        private static void CloseSession(string ServerName, ref int Status)
        {
            int IsSuccess = 0;
            try
            {
                string ErrorMessage = string.Empty;
                IsSuccess = WNetCancelConnection2(@"\\" + ServerName + @"\IPC$", 0, true);
            }
            catch (Exception ex)
            {
                IsSuccess = -1;
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "NetworkCredentialManagement", "RemoveSession", ex.Message);
            }
            Status = IsSuccess;
        }

        /// <summary>
        /// Replaces any existing IPC$ connection to the server with a new one made from the given
        /// credentials. Exceptions are logged and not rethrown.
        /// </summary>
        private static void EstablishSession(string ServerName, string UserName, string Password, ref int Status)
        {
            try
            {
                NETRESOURCE nr = new NETRESOURCE();
                var path = string.Empty;
                path = @"\\" + ServerName + @"\IPC$";
                // Cancelling first keeps an earlier IPC$ connection from being reused in place of
                // the new credentials.
                var ShareStatus = WNetCancelConnection2(path, 0, true);
                nr.dwScope = ResourceScope.RESOURCE_GLOBALNET;
                nr.dwType = ResourceType.RESOURCETYPE_ANY;
                nr.dwDisplayType = ResourceDisplayType.RESOURCEDISPLAYTYPE_SERVER;
                nr.dwUsage = ResourceUsage.RESOURCEUSAGE_CONNECTABLE;
                // A null local name connects without mapping a drive letter, and a null provider
                // lets Windows choose the network provider.
                nr.lpLocalName = null;
                nr.lpRemoteName = path;
                nr.pProvider = null;
                // The flags value 1 matches the ConnectUpdateProfile constant, and the zero window
                // handle gives the connection no owner window.
                WNetAddConnection3(IntPtr.Zero, ref nr, Password, UserName, 1);
            }
            catch (Exception ex)
            {
                ErrorLogger.GetLogger().WriteError(Guid.Empty, "NetworkCredentialManagement", "EstablishSession", ex.Message);
            }
        }
    }
}
