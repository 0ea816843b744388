/*
 * Enumerations and plain structures for a remote client link: connection and work states,
 * requested events, gateway interface kinds, a byte-exact gateway record and send/receive buffers,
 * with no behaviour of their own.
 */
using System.Threading;
using System.Net.Sockets;
using System.Runtime.InteropServices;


using lormeRex;

namespace Remote
{
    public enum ClientState
    {
        Unconnect = 0,
        Connected,
        Online,
        Offline,
        Disconnect
    }

    public enum ClientWorkState
    {
        Idle = 0,
        Sended,
        Recved,
        Timeout
    }

    /// <summary>
    /// Each value is a distinct single bit, so several events can be OR-ed into one value and
    /// tested with a mask.
    /// </summary>
    public enum ClientEvent
    {
        None = 0x00,
        Disconnect = 0x01,
        UpdateGateway = 0x02,
        CheckVpnState = 0x04,
        ConnectVpn = 0x08,
        DisconnectVpn = 0x10,
        Exit = 0x80

    }

    public enum InterfaceType
    {
        IF_ETH = 0,
        IF_RS485 = 1,
        IF_RS232,
        IF_UNKNOWN
    }

    /// <summary>
    /// Pack = 1 removes padding, so the record is 4 + 14 + 26 + 16 + 1 = 61 bytes.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public struct GATEWAY_INFO_ST
    {
        [MarshalAs(UnmanagedType.U4)]
        public uint id;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 14)]
        public byte[] name;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 26)]
        public byte[] sn;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
        public byte[] ethip;
        [MarshalAs(UnmanagedType.U1)]
        public byte state;    //0=offline;1=online
    }

    //data transfer
    public struct ClientNetInfo
    {
        public int recvLen;
        public byte[] recvBuf;
        public int sendLen;
        public byte[] sendBuf;
    }

    public enum GwState
    {
        offline = 0,
        online,
        connecting,
        connected,
        disconnecting,
        disconnected
    };
}
