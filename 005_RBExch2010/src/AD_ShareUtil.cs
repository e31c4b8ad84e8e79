using System;
using System.Runtime.InteropServices;

namespace RBExch2010
{
    /// <summary>
    /// NetApi32 's declaration
    /// </summary>
    class NetApi32
    {
        public enum NetError
        {
            NERR_Success = 0,            // Success
            NERR_BASE = 2100,
            NERR_UnknownDevDir = (NERR_BASE + 16),
            NERR_DuplicateShare = (NERR_BASE + 18),
            NERR_BufTooSmall = (NERR_BASE + 23),
        }

        public enum SHARE_TYPE : ulong
        {
            STYPE_DISKTREE = 0,
            STYPE_PRINTQ = 1,
            STYPE_DEVICE = 2,
            STYPE_IPC = 3,
            STYPE_SPECIAL = 0x80000000, // IPC$, ADMIN$, print$, ..
        }

        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        public struct SHARE_INFO_502
        {
            [MarshalAs(UnmanagedType.LPWStr)]
            public string shi502_netname;
            public uint shi502_type;
            [MarshalAs(UnmanagedType.LPWStr)]
            public string shi502_remark;
            public int shi502_permissions;
            public int shi502_max_uses;
            public int shi502_current_uses;
            [MarshalAs(UnmanagedType.LPWStr)]
            public string shi502_path;
            public IntPtr shi502_passwd;
            public int shi502_reserved;
            public IntPtr shi502_security_descriptor;
        }

        [DllImport("Netapi32.dll", CharSet = CharSet.Unicode, PreserveSig = true)]
        public static extern int NetShareAdd([MarshalAs(UnmanagedType.LPWStr)] string strServer, int dwLevel, IntPtr buf, IntPtr parm_err); 

    }

    public class AD_ShareUtil
    {
        private const int SESSION_LOG = 0;
        private const int BACKUP_LOG = 1;
        /// <summary>
        /// Create a network share
        /// </summary>
        /// <param name="strServer"> name of server in UNC format i.e., \\server</param>
        /// <param name="strShareFolder"> Absolute path of folder to be shared; parent folder must exist </param>
        /// <param name="strShareName"> Share Name </param>
        /// <param name="strShareDesc"> Share Description </param>
        /// <returns> true if successful; false otherwise </returns>
        public bool CreateNetworkShare(string strServer, string strShareFolder, string strShareName, string strShareDesc)
        {
            bool bRet = false;
            try
            {
                NetApi32.NetError nRet = NetApi32.NetError.NERR_Success;
                AD_ShareUtil cShare = new AD_ShareUtil();

                nRet = cShare.CreateShare(strServer, strShareFolder, strShareName, strShareDesc, false);
                if (nRet == NetApi32.NetError.NERR_Success)
                {
                    bRet = true;
                }
                else if (nRet == NetApi32.NetError.NERR_DuplicateShare)
                {
                    bRet = true;
                }

                return bRet;
            }
            catch (Exception err)
            {
                clsLog.WriteLog("Error in creating share, " + err.Message, SESSION_LOG, BACKUP_LOG);
                return false;
            }
        }

        private NetApi32.NetError CreateShare(string strServer, string strPath, string strShareName, string strShareDesc, bool bAdmin)
        {
            IntPtr iBuf;

            int iRet = 0, iSize;

            NetApi32.SHARE_INFO_502 sShareInfo = new NetApi32.SHARE_INFO_502();

            // create the struct passed to the API
            sShareInfo.shi502_netname = strShareName;
            sShareInfo.shi502_type = (uint)NetApi32.SHARE_TYPE.STYPE_DISKTREE;
            if (bAdmin)
            {
                sShareInfo.shi502_type = (uint)NetApi32.SHARE_TYPE.STYPE_SPECIAL;
                sShareInfo.shi502_netname += "$";
            }
            sShareInfo.shi502_permissions = 0;
            sShareInfo.shi502_path = strPath;
            sShareInfo.shi502_passwd = IntPtr.Zero;
            sShareInfo.shi502_remark = strShareDesc;
            sShareInfo.shi502_max_uses = -1;
            sShareInfo.shi502_security_descriptor = IntPtr.Zero;

            // defaults to local server if not specified
            // NetShareAdd only works remotely if specify server name
            string s = strServer; 
            if (strServer.Length != 0)
            {
                s = strServer;
                if (strServer[0] != '\\')
                    s = @"\\" + strServer;
            }

            // creat and set up the unmanaged memory buffer
            iSize = Marshal.SizeOf(sShareInfo);
            iBuf = Marshal.AllocCoTaskMem(iSize);
            Marshal.StructureToPtr(sShareInfo, iBuf, false);

            // if there is a problem we don't care about the param, so pass 0
            // pass it unmanaged memory buffer
            iRet = NetApi32.NetShareAdd(s, 502, iBuf, IntPtr.Zero);

            // clean up unmanaged memory
            Marshal.FreeCoTaskMem(iBuf);

            return (NetApi32.NetError)iRet;
        }

    }

}
