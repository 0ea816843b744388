/*
 * Builds and parses the binary packets exchanged with the server. Every packet starts with a head
 * holding the two tag bytes, the version code and a message type. Each builder fills a packet
 * structure and passes it to Common.COM_StructToBytes, which writes it into the caller's buffer
 * and returns a length. Requests carry the plain type and responses set its high bit;
 * Msg_ValidResp and Msg_GetResp check and strip that bit on received bytes. Text fields are filled
 * from strings via Encoding.Default, and unused bytes stay zero. Packets with a data area are
 * serialized with a full MSG_PACKET_LEN area, then their reported length is cut to the bytes
 * actually used.
 */
using System;
using System.Text;
using wyCommon;

namespace lormeRex
{
    /// <summary>
    /// Only the static constants are shared; every method creates its own Common and packet
    /// structure, so calls share no state and may come in any order.
    /// </summary>
    public class Message
    {
        private static byte MSG_VERSION_CODE = 0x01;        /* 版本号 */
        private static byte MSG_TAG1         = 0xAA;        /* 标识 */
        private static byte MSG_TAG2         = 0xBB;        /* 标识 */

        private static int  MSG_VER_NAME_LEN = 8;           /* 版本名称长度 */
        private static int  MSG_ACCOUNT_LEN  = 26;          /* 账户名长度 */
        private static int  MSG_PASSWORD_LEN = 34;          /* 密码长度 */

        /// <summary>
        /// Size of the data area counted in the length that COM_StructToBytes returns for data
        /// packets, and the cap on data copied into a data request.
        /// </summary>
        private static int  MSG_PACKET_LEN   = 2048;
        
        /// <summary>
        /// Keeps the low seven bits of a received type and clears the 0x80 response bit.
        /// </summary>
        private static byte  MSG_TYPE_MASK   = 0x7f;

        /*
         * 函数名称： Msg_BuildResp
         * 功能描述： 构建响应报文
         *           有两种响应：
         *           1）只有头的响应，比如收到在线请求后的响应
         *           2）有附件数据的响应，比如收到控制消息后的响应
         * 参数说明： outBuf --- 响应报文的缓冲区，调用者负责分配
         *            msgType --- 响应报文类型
         *            dataLen --- 附件数据长度；如果是只有头的响应，该参数设为0
         * 返回值  ： 所构建报文的实际长度
         */
        public int Msg_BuildResp(byte[] outBuf,MSG_TYPE_EN msgType,MSG_ERROR_CODE_EN errCode,byte[] data, int dataLen)
        {
            MSG_RESP_ST rspPack = new MSG_RESP_ST();
            Common cm = new Common();
            int respPackLen = 0;          /* 响应报文的总长度 */


            rspPack.head.tag = new byte[2];
            rspPack.head.tag[0] = MSG_TAG1;
            rspPack.head.tag[1] = MSG_TAG2;
            rspPack.head.verCode = MSG_VERSION_CODE;
            // The reply reuses the request's type with the top bit set, so type 0x05 becomes 0x85;
            // Msg_ValidResp requires this bit on the receiving side.
            rspPack.head.msgType = (byte)((int)msgType | 0x80);     /* 响应，最高位为1 */


            rspPack.errorCode = (byte)errCode;

            // With dataLen 0 no data array is allocated and data is never read. Otherwise data
            // must hold at least dataLen bytes or Array.Copy throws.
            if (dataLen > 0)
            {
                rspPack.data = new byte[dataLen];
                Array.Copy(data, rspPack.data, dataLen);
            }
            rspPack.dataLen = (ushort)dataLen;


            // The return below treats this length as including a 2048-byte data area: it subtracts
            // MSG_PACKET_LEN and adds dataLen, so with dataLen 10 the result is 2038 less than
            // reported here.
            respPackLen = cm.COM_StructToBytes(rspPack, outBuf);


            /* 返回实际长度，结构体按MSG_PACKET_LEN分配的长度，这里根据实际长度调整 */
            return respPackLen - MSG_PACKET_LEN + dataLen;
        }



        /*
         * 函数名称： Msg_BuildReqHead
         * 功能描述： 构建请求报文头
         * 参数说明： head --- 请求报文的头
         *            msgType --- 请求报文类型
         * 返回值  ： 无
         */
        public void Msg_BuildReqHead(ref MSG_HEAD_ST head,MSG_TYPE_EN msgType)
        {
            // A new tag array is allocated on every call, replacing any array the head already
            // held.
            head.tag = new byte[2];

            head.tag[0] = MSG_TAG1;
            head.tag[1] = MSG_TAG2;
            head.verCode = MSG_VERSION_CODE;
            // Requests keep the high bit clear, which is how they differ from responses built by
            // Msg_BuildResp.
            head.msgType = (byte)msgType;
        }



        /*
         * 函数名称： Msg_BuildOnlineReq
         * 功能描述： 构建上线报文
         * 参数说明： outBuf --- 报文的缓冲区，调用者负责分配
         *            version --- APP的版本,如EX3000V100
         *            account --- 账户
         *            password --- 密码
         *            超出字段长度的部分截去
         * 返回值  ： 构建的报文长度
         */
        public int Msg_BuildOnlineReq(byte[] outBuf,string version, string account, string password)
        {
            byte[] bArray;

            Common cm = new Common();
            MSG_ONLINE_ST onlinePack = new MSG_ONLINE_ST();

        
            // Fixed field sizes are 8, 26, 34 and 16 bytes. Freshly allocated arrays are
            // zero-filled, so shorter text is zero-padded, and ethip is sent as all zeros.
            onlinePack.version = new byte[MSG_VER_NAME_LEN];
            onlinePack.account = new byte[MSG_ACCOUNT_LEN];
            onlinePack.password = new byte[MSG_PASSWORD_LEN];
            onlinePack.ethip = new byte[16];

            /* 构建头 */
            Msg_BuildReqHead(ref onlinePack.head, MSG_TYPE_EN.MSG_PC_ONLINE);


            bArray = System.Text.Encoding.Default.GetBytes(version);
            // Truncation counts encoded bytes, not characters, so a multi-byte character can be
            // cut partway when the text is too long.
            Array.Copy(bArray, onlinePack.version, Math.Min(bArray.Length, MSG_VER_NAME_LEN));


            bArray = System.Text.Encoding.Default.GetBytes(account);
            Array.Copy(bArray, onlinePack.account, Math.Min(bArray.Length, MSG_ACCOUNT_LEN));


            bArray = System.Text.Encoding.Default.GetBytes(password);
            Array.Copy(bArray, onlinePack.password, Math.Min(bArray.Length, MSG_PASSWORD_LEN));


            return cm.COM_StructToBytes(onlinePack, outBuf);
        }

        /* 
         * 函数名称： Msg_BuildOfflineReq
         * 功能描述： 构建下线请求
         * 参数说明： outBuf ---  输出缓冲区，调用者负责分配
         * 返回值  ： 构建的报文长度
         */
        public int Msg_BuildOfflineReq(byte[] outBuf)
        {
            Common cm = new Common();
            MSG_HEAD_ST head = new MSG_HEAD_ST();

            Msg_BuildReqHead(ref head, MSG_TYPE_EN.MSG_PC_OFFLINE);

            // Only the head is serialized, so the packet holds nothing beyond tag, version and
            // type. Keep-alive, upgrade and VPN-address requests follow the same pattern.
            return cm.COM_StructToBytes(head, outBuf);
        }



        /* 
         * 函数名称： Msg_BuildKeepAliveReq
         * 功能描述： 构建保活请求
         * 参数说明： outBuf ---  输出缓冲区，调用者负责分配
         * 返回值  ： 构建的报文长度
         */
        public int Msg_BuildKeepAliveReq(byte[] outBuf)
        {
            Common cm = new Common();
            MSG_HEAD_ST head = new MSG_HEAD_ST();

            Msg_BuildReqHead(ref head, MSG_TYPE_EN.MSG_KEEP_ALIVE);

            return cm.COM_StructToBytes(head, outBuf);
        }



        /* 
         * 函数名称： Msg_BuildUpdateGatewayReq
         * 功能描述： 构建升级网关请求
         *           升级网关请求包括两种： 网关固件升级请求 和 DA固件升级请求，
         *           具体区别服务器端根据账号判断
         * 参数说明： outBuf ---  输出缓冲区，调用者负责分配
         * 返回值  ： 构建的报文长度
         */
        public int Msg_BuildUpdateGatewayReq(byte[] outBuf)
        {
            Common cm = new Common();
            MSG_HEAD_ST head = new MSG_HEAD_ST();

            Msg_BuildReqHead(ref head, MSG_TYPE_EN.MSG_UPDATE_GATEWAY);

            return cm.COM_StructToBytes(head, outBuf);
        }



        /* 
         * 函数名称： Msg_BuildGetVpnAddrReq
         * 功能描述： 构建获取VPN地址请求
         * 参数说明： outBuf ---  输出缓冲区，调用者负责分配
         * 返回值  ： 构建的报文长度
         */
        public int Msg_BuildGetVpnAddrReq(byte[] outBuf)
        {
            Common cm = new Common();
            MSG_HEAD_ST head = new MSG_HEAD_ST();

            Msg_BuildReqHead(ref head, MSG_TYPE_EN.MSG_GET_VPN_ADDR);

            return cm.COM_StructToBytes(head, outBuf);
        }


        /* 
         * 函数名称： Msg_BuildConnectVpnReq
         * 功能描述： 构建连接VPN请求
         * 参数说明： outBuf ---  输出缓冲区，调用者负责分配
         *           gwSn --- 要连接的网关SN
         *           vpnAddr --- 连接VPN的服务器地址,字符串表示，如192.168.7.1
         *           pcVpnIp --- PC的VPN Ip
         * 返回值  ： 构建的报文长度
         */
        public int Msg_BuildConnectVpnReq(byte[] outBuf, string gwSn, string vpnAddr, string pcVpnIp)
        {
            byte[] bArray;
            Common cm = new Common();
            MSG_CONNECT_VPN_ST connectPack = new MSG_CONNECT_VPN_ST();

            // The gateway serial uses the 26-byte account size. The two address fields are 16
            // bytes, which fits dotted IPv4 text such as 192.168.7.1.
            connectPack.gwSn = new byte[MSG_ACCOUNT_LEN];
            connectPack.vpnAddr = new byte[16];
            connectPack.pcVpnIp = new byte[16];

            Msg_BuildReqHead(ref connectPack.head, MSG_TYPE_EN.MSG_CONNECT_VPN);

            bArray = System.Text.Encoding.Default.GetBytes(gwSn);
            // The whole encoded string is copied; bytes past its end keep the zeros from
            // allocation.
            Array.Copy(bArray, connectPack.gwSn, bArray.Length);
            bArray = System.Text.Encoding.Default.GetBytes(vpnAddr);
            Array.Copy(bArray, connectPack.vpnAddr, bArray.Length);
            bArray = System.Text.Encoding.Default.GetBytes(pcVpnIp);
            Array.Copy(bArray, connectPack.pcVpnIp, bArray.Length);

            return cm.COM_StructToBytes(connectPack, outBuf);
        }


        /* 
         * 函数名称： Msg_BuildDisconnectVpnReq
         * 功能描述： 构建断开VPN请求
         * 参数说明： outBuf ---  输出缓冲区，调用者负责分配
         *            gwSn --- 要连接的网关SN
         * 返回值  ： 构建的报文长度
         */
        public int Msg_BuildDisconnectVpnReq(byte[] outBuf, string gwSn)
        {
            byte[] bArray;
            Common cm = new Common();
            MSG_DISCONNECT_VPN_ST disconnectPack = new MSG_DISCONNECT_VPN_ST();

            // Like the connect request, the gateway serial field is 26 bytes and zero-padded.
            disconnectPack.gwSn = new byte[MSG_ACCOUNT_LEN];
            Msg_BuildReqHead(ref disconnectPack.head, MSG_TYPE_EN.MSG_DISCONNECT_VPN);

            bArray = System.Text.Encoding.Default.GetBytes(gwSn);
            Array.Copy(bArray, disconnectPack.gwSn, bArray.Length);


            return cm.COM_StructToBytes(disconnectPack, outBuf);
        }


        /* 
         * 函数名称： Msg_BuildDataReq
         * 功能描述： 构建固件数据的请求报文
         * 参数说明： outBuf ---  输出缓冲区，调用者负责分配
         *            msgType --- 报文类型
         *            packetTotal --- 数据包总数
         *            packetCur --- 当前报文的包序号
         *            data --- 待构建的数据
         *            dataLen --- 数据的长度
         * 返回值  ： 构建的报文长度
         */
        public int Msg_BuildDataReq(byte[] outBuf,MSG_TYPE_EN msgType, ushort packetTotal, ushort packetCur, byte[] data, ushort dataLen)
        {
            Common cm = new Common();
            MSG_DATA_ST reqPack = new MSG_DATA_ST();
            int reqPackLen = 0;          /* 请求报文的总长度 */


            // The data area is always MSG_PACKET_LEN bytes, whatever dataLen is, so the serialized
            // size is fixed and is trimmed after serialization.
            reqPack.data = new byte[MSG_PACKET_LEN];

            // Oversized lengths are clamped, so dataLen 3000 becomes 2048 and only the first 2048
            // bytes of data are sent.
            if (dataLen > MSG_PACKET_LEN)
            {
                dataLen = (ushort)MSG_PACKET_LEN;
            }

            Msg_BuildReqHead(ref reqPack.head,msgType);

            reqPack.packetTotal = packetTotal;
            reqPack.packetCur = packetCur;
            reqPack.dataLen = dataLen;
            // data must contain at least dataLen bytes after clamping, or Array.Copy throws.
            Array.Copy(data, reqPack.data, dataLen);

            // The length is then reduced by MSG_PACKET_LEN - dataLen. With dataLen 500 it shrinks
            // by 1548, so only the used part of the data area is counted.
            reqPackLen = cm.COM_StructToBytes(reqPack, outBuf);

            /* 调整消息的长度 */
            reqPackLen -= (MSG_PACKET_LEN - dataLen);

            return reqPackLen;
        }


        /*
         * 函数名称： Msg_ValidResp
         * 功能描述： 判断消息头是否合法
         * 参数说明： msgHead --- 收到的消息头
         * 返回值  ： 合法返回true,反之。
         */
        public bool Msg_ValidResp(MSG_HEAD_ST msgHead)
        {
            bool ret = false;

            // All four checks must pass. A type below 0x80 means the response bit is missing, so a
            // request type sent back unchanged is rejected. The tag array must have at least two
            // elements.
            if (msgHead.tag[0] == MSG_TAG1
                && msgHead.tag[1] == MSG_TAG2
                && msgHead.verCode == MSG_VERSION_CODE
                && msgHead.msgType >= 0x80
               )
            {
                ret = true;
            }

            return ret;
        }


        /*
         * 函数名称： Msg_GetResp
         * 功能描述： 解析响应报文
         * 参数说明： data --- 数据的缓冲区
         *            dataLen --- 缓冲区中数据的总长度，注意不是指structSize
         * 返回值  ： 响应结构体
         *            如果响应不合法，其msgType为15，等于1111b,表示响应要丢弃
         */
        public MSG_RESP_ST Msg_GetResp(byte[] data, int dataLen)
        {
            Common cm = new Common();

            // dataLen is the number of bytes actually received, not the structure's size.
            MSG_RESP_ST respPack = (MSG_RESP_ST)cm.COM_BytesToStruct(data, 0, dataLen, typeof(MSG_RESP_ST));

            if(true == Msg_ValidResp(respPack.head))
            {
                /* 去除高位的置1 */
                respPack.head.msgType = (byte)(respPack.head.msgType & MSG_TYPE_MASK);
            }
            else
            {
                // An invalid packet still returns a structure. Only its type is overwritten, and
                // errorCode and data stay as parsed.
                respPack.head.msgType = 0x0f;
            }

            return respPack;
        }



        /*
         * 函数名称： Msg_RespErrorCode
         * 功能描述： 获取响应报文的状态码
         * 参数说明： data --- 数据的缓冲区
         *            dataLen --- 缓冲区中数据的总长度，注意不是指structSize
         * 返回值  ： 错误码
         */
        public MSG_ERROR_CODE_EN Msg_RespErrorCode(byte[] data, int dataLen)
        {
            Common cm = new Common();

            // No header check is done here, so an error code is read even from a packet that
            // Msg_GetResp would mark for discarding.
            MSG_RESP_ST respPack = (MSG_RESP_ST)cm.COM_BytesToStruct(data, 0, dataLen, typeof(MSG_RESP_ST));
            
            return (MSG_ERROR_CODE_EN)respPack.errorCode;
        }
    }
}
