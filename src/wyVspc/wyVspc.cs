/*
 * Signature for handlers receiving a gateway serial, interface type, data buffer and length.
 */
using lormeRex;

namespace wyVspc
{
    public delegate bool VspcRecvCallBack(string gwSn, int ifType, byte[] recvData, int dataLen);

}
