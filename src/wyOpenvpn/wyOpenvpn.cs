/*
 * Enumerations for VPN connection states and VPN thread states, each starting at 0.
 */
namespace wyOpenvpn
{
    public enum VpnConnectState
    {
        disconnected = 0,
        connecting,
        reconnecting,
        connected,
        exited
    }

    public enum VpnThreadState
    {
        init = 0,
        start,
        running,
        stop,
        exit
    }
}
