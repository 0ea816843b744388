/*
 * Wraps one blocking IPv4 TCP socket behind a state flag and reports every failure as a return
 * value instead of an exception. TcpConnect must succeed before sending or polling does anything:
 * it drops any earlier socket, connects within the connect timeout and applies the read/write
 * timeout. An exception in a send, poll or receive marks the client closed, so TcpSend then gives
 * -1 and TcpAvailableLen 0 until the next TcpConnect.
 */
using System;
using System.Net.Sockets;

namespace wyTcpClient
{
    //TCP客户端：连接超时和读写超时（毫秒）
    public class TcpClient
    {
        private Socket mSocket;
        /// <summary>
        /// Starts as init; only the connected state lets TcpSend and TcpAvailableLen use the
        /// socket.
        /// </summary>
        private ClientState mState = ClientState.init;
        private readonly int mConnectTimeout;
        private readonly int mRwTimeout;

        public TcpClient(int connectTimeout, int rwTimeout)
        {
            mConnectTimeout = connectTimeout;
            mRwTimeout = rwTimeout;
        }

        public bool TcpConnect(string host, int port)
        {
            // Closing first releases the previous socket on a reconnect and leaves the state
            // closed if this attempt fails.
            TcpClose();
            Socket sock = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp);
            try
            {
                IAsyncResult ar = sock.BeginConnect(host, port, null, null);
                // WaitOne gives false once mConnectTimeout ms pass, and Connected is false when
                // the attempt completed but was refused; both close the new socket.
                if (!ar.AsyncWaitHandle.WaitOne(mConnectTimeout) || !sock.Connected)
                {
                    sock.Close();
                    return false;
                }
                sock.EndConnect(ar);
            }
            catch (Exception)
            {
                sock.Close();
                return false;
            }
            sock.SendTimeout = mRwTimeout;
            sock.ReceiveTimeout = mRwTimeout;
            mSocket = sock;
            mState = ClientState.connected;
            return true;
        }

        //返回发送的字节数，链路断开时小于0
        public int TcpSend(byte[] buf, int offset, int size)
        {
            if (mState != ClientState.connected)
            {
                return -1;
            }
            try
            {
                return mSocket.Send(buf, offset, size, SocketFlags.None);
            }
            catch (Exception)
            {
                mState = ClientState.closed;
                return -1;
            }
        }

        //返回可读的字节数：无数据为0，链路被关闭或异常时小于0
        public int TcpAvailableLen()
        {
            if (mState != ClientState.connected)
            {
                return 0;
            }
            try
            {
                // Readable with nothing to read means the peer has closed the connection, which is
                // reported as -1 rather than 0.
                if (mSocket.Poll(0, SelectMode.SelectRead) && mSocket.Available == 0)
                {
                    mState = ClientState.closed;
                    return -1;
                }
                return mSocket.Available;
            }
            catch (Exception)
            {
                mState = ClientState.closed;
                return -1;
            }
        }

        public int TcpRecv(byte[] buf, int offset, int size)
        {
            try
            {
                // The state is not checked here; after TcpClose the socket is null, and that
                // exception also yields -1.
                return mSocket.Receive(buf, offset, size, SocketFlags.None);
            }
            catch (Exception)
            {
                mState = ClientState.closed;
                return -1;
            }
        }

        public void TcpClose()
        {
            if (mSocket != null)
            {
                try
                {
                    // Shutdown throws on a socket that is no longer connected; ignoring it lets
                    // Close still run.
                    mSocket.Shutdown(SocketShutdown.Both);
                }
                catch (Exception)
                {
                }
                mSocket.Close();
                mSocket = null;
            }
            mState = ClientState.closed;
        }
    }
}
