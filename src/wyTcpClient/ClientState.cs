/*
 * TCP client lifecycle states, separate from Remote.ClientState despite the shared name.
 */
using System.Net.Sockets;

using lormeRex;

namespace wyTcpClient
{
    public enum ClientState
    {
        init = 0,        
        connected,
        closed
    }
}
