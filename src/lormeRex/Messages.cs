/*
 * Wire format of the gateway/PC protocol: message type and error-code enumerations plus packed
 * structures that each begin with a four-byte header. Callers fill a structure and marshal it to
 * bytes, or marshal received bytes back, picking the structure by the header's msgType. Pack = 1
 * keeps offsets free of padding, so each size below is the plain sum of its fields.
 */
using System.Windows.Forms;

using System.Runtime.InteropServices;

namespace lormeRex
{
    /// <summary>
    /// Numbered 0 to 15 without gaps, so every value fits the one-byte msgType of the header, and
    /// MSG_TOTAL equals the count of the values before it.
    /// </summary>
    public enum MSG_TYPE_EN
    {
        //reg/unreg
        MSG_GW_ONLINE = 0,          /* gateway online, unused          */
        MSG_GW_OFFLINE = 1,         /* gateway offline,unused          */     
        MSG_PC_ONLINE = 2,		    /* PC client-manager online        */
        MSG_PC_OFFLINE = 3,         /* PC client-manager offline       */
        MSG_KEEP_ALIVE = 4,	        /* keep alive message              */
        MSG_GW_REPORT = 5,          /* gateway report                  */
        MSG_GW_CONFIG = 6,          /* gateway config                  */
        MSG_GW_WR_VAR = 7,          /* gateway write variable          */
        MSG_UPDATE_GATEWAY = 8,     /* update gateway from client-lock to server,   */
                                    /* say gateway build online        */
        MSG_GET_VPN_ADDR = 9,	    /* ask for vpn addr(cover-ip)      */
        MSG_CONNECT_VPN = 10,       /* connect vpn                     */
        MSG_DISCONNECT_VPN = 11,    /* disconnect vpn                  */
        MSG_DATA_485 = 12,          /* data interface is 485           */
        MSG_DATA_232 = 13,          /* data interface is 232           */
        MSG_DEV_STATE = 14,         /* report state                    */
        MSG_ERROR_TYPE = 15,        /* report char dev error           */
        MSG_TOTAL = 16              /*这个不使用，只是用来记录这里有多少个事件*/
    };

    /// <summary>
    /// Stored in the one-byte MSG_RESP_ST.errorCode, with MSG_OK as 0 and the errors counting up
    /// from 1.
    /// </summary>
    public enum MSG_ERROR_CODE_EN
    {
        MSG_OK = 0,
        MSG_ERROR,
        MSG_ERROR_VERSION,
        MSG_ERROR_ACCOUNT,
        MSG_ERROR_REPEAT
    };
    
    //define message head
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public struct MSG_HEAD_ST
    {
        /// <summary>
        /// The header is 2 + 1 + 1 = 4 bytes; each ByValArray field must hold exactly its SizeConst
        /// elements when marshaled, or the marshaler rejects the structure.
        /// </summary>
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 2)]
        public byte[] tag;          //"uh"
        [MarshalAs(UnmanagedType.U1)]
        public byte verCode;        //协议版本
        [MarshalAs(UnmanagedType.U1)]
        public byte msgType;       //消息类型the same as its struct
    };


    //***短包***
    //gateway report to server
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public struct MSG_ONLINE_ST
    {
        /// <summary>
        /// Total size is 4 + 8 + 26 + 34 + 16 = 88 bytes.
        /// </summary>
        [MarshalAs(UnmanagedType.Struct)]
        public MSG_HEAD_ST head;    //none
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)] 
        public byte[] version;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 26)]
        public byte[] account;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=34)]
        public byte[] password;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=16)]
        public byte[] ethip;
    };

    //MSG_ERROR and so on
    [StructLayout(LayoutKind.Sequential, Pack=1)]
    public struct MSG_RESP_ST
    {
        [MarshalAs(UnmanagedType.Struct)]
        public MSG_HEAD_ST head;    //none
        /// <summary>
        /// Total size is 4 + 1 + 2 + 2048 = 2055 bytes; data always occupies 2048 bytes on the
        /// wire, whatever value dataLen holds.
        /// </summary>
        [MarshalAs(UnmanagedType.U1)]
        public byte errorCode;
        [MarshalAs(UnmanagedType.U2)]
        public ushort dataLen;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 2048)]
        public byte[] data;
    };

   

    //***长包***
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public struct MSG_CONNECT_VPN_ST
    {
        /// <summary>
        /// Total size is 4 + 26 + 16 + 16 = 62 bytes.
        /// </summary>
        [MarshalAs(UnmanagedType.Struct)]
        public MSG_HEAD_ST head;    //none
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 26)]
        public byte[] gwSn;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
        public byte[] vpnAddr;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
        public byte[] pcVpnIp;
    };

    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public struct MSG_DISCONNECT_VPN_ST
    {
        /// <summary>
        /// Total size is 4 + 26 = 30 bytes; gwSn has the same 26-byte width as the sn field of
        /// GATEWAY_INFO_ST.
        /// </summary>
        [MarshalAs(UnmanagedType.Struct)]
        public MSG_HEAD_ST head;    //none
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 26)]
        public byte[] gwSn;
    };

    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public struct MSG_DATA_ST
    {
        [MarshalAs(UnmanagedType.Struct)]
        public MSG_HEAD_ST head;    //none
        /// <summary>
        /// Three 16-bit counters follow the header, so data starts at offset 10 and the structure
        /// is 10 + 2048 = 2058 bytes.
        /// </summary>
        [MarshalAs(UnmanagedType.U2)]
        public ushort packetTotal;
        [MarshalAs(UnmanagedType.U2)]
        public ushort packetCur;
        [MarshalAs(UnmanagedType.U2)]
        public ushort dataLen;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 2048)]
        public byte[] data;
    };
}
