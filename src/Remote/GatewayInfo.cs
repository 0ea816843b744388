/*
 * Holds one gateway's record: the identity and Ethernet address reported by the server, its
 * connection state, and the VPN address and socket that are filled in once the gateway itself
 * connects in. The constructor also creates two Vspc objects, one for RS-485 and one for RS-232.
 * Both share the gateway's serial number and the same receive callback, so the callback can tell
 * which gateway and interface the data came from.
 */
using System.Net.Sockets;

using wyVspc;

namespace Remote
{
    public class GatewayInfo
    {
        public uint id;
        public string name;
        public string sn;
        public string ethip;
        public string coverip;

        public Remote.GwState state;

        public string vpnIp;       //net addr //接入网关的VPN网络地址
        public Socket vpnSocket;   //vpn connect socket;

        public Vspc com485;
        public Vspc com232;

        public GatewayInfo(uint gwId, string gwName, string gwSn, string gwEthip, Remote.GwState gwState, VspcRecvCallBack recvCb)
        {
            this.id = gwId;
            this.name = gwName;
            this.sn = gwSn;
            this.ethip = gwEthip;
            this.coverip = "";

            this.state = gwState;

            this.vpnIp = "";
            this.vpnSocket = null;

            com485 = new Vspc(recvCb, gwSn, (int)wyVspc.InterfaceType.IF_RS485);   
            com232 = new Vspc(recvCb, gwSn, (int)wyVspc.InterfaceType.IF_RS232); 
        }//end public GatewayInfo(...)

    }//end class GatewayInfo
}
