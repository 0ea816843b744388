/*
 * Exercises Message's builders and parser and Common's struct conversion on fixed byte arrays,
 * then TcpClient against a loopback listener: before connecting, with a connected peer, after the
 * peer closes, and on a refused reconnect.
 */
using System;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using lormeRex;
using wyCommon;
using Xunit;

// Common's struct round trip, Message's build and parse, and TcpClient's error returns.
public class ProtocolTests
{
    readonly Message mMessage = new Message();
    readonly Common mCommon = new Common();

    [Fact]
    public void Md5IsLowerHex()
    {
        Assert.Equal("1ae6950fdd5c12ede41e84e10518e70b", mCommon.COM_Md5("pass"));
    }

    [Fact]
    public void OnlineRequestRoundTrips()
    {
        byte[] buf = new byte[4096];
        int len = mMessage.Msg_BuildOnlineReq(buf, "1.2", "demo", "1ae6950fdd5c12ede41e84e10518e70b");
        // The length is the fixed struct size whatever the string lengths, as the equal length of
        // the second build confirms.
        Assert.Equal(4 + 8 + 26 + 34 + 16, len);
        // Each frame opens with the tag 0xAA 0xBB, version 1 and the message type.
        Assert.Equal(new byte[] { 0xAA, 0xBB, 1, (byte)MSG_TYPE_EN.MSG_PC_ONLINE }, buf.Take(4));
        var back = (MSG_ONLINE_ST)mCommon.COM_BytesToStruct(buf, 0, len, typeof(MSG_ONLINE_ST));
        // The fields are NUL-padded fixed arrays, hence TrimEnd.
        Assert.Equal("demo", Encoding.Default.GetString(back.account).TrimEnd('\0'));
        Assert.Equal("1ae6950fdd5c12ede41e84e10518e70b", Encoding.Default.GetString(back.password).TrimEnd('\0'));

        // A version as long as the documented example (EX3000V100) is cut to its eight bytes.
        Assert.Equal(len, mMessage.Msg_BuildOnlineReq(buf, "EX3000V100", "demo", "x"));
        back = (MSG_ONLINE_ST)mCommon.COM_BytesToStruct(buf, 0, len, typeof(MSG_ONLINE_ST));
        Assert.Equal("EX3000V1", Encoding.Default.GetString(back.version));
    }

    [Fact]
    public void ShortReplyParsesWithTheRestZero()
    {
        // Only 10 of the 11 bytes are passed, so the trailing 0x55 is left out and the fourth data
        // byte reads 0.
        byte[] buf = { 0xAA, 0xBB, 1, 0x88, 0, 3, 0, 7, 8, 9, 0x55 };
        MSG_RESP_ST resp = mMessage.Msg_GetResp(buf, 10);
        Assert.Equal((byte)MSG_TYPE_EN.MSG_UPDATE_GATEWAY, resp.head.msgType);
        Assert.Equal(3, resp.dataLen);
        Assert.Equal(new byte[] { 7, 8, 9, 0 }, resp.data.Take(4));
        Assert.Equal(MSG_ERROR_CODE_EN.MSG_OK, mMessage.Msg_RespErrorCode(buf, 10));
    }

    [Theory]
    [InlineData(new byte[] { 0xAB, 0xBB, 1, 0x82, 3, 0, 0 })]   // wrong tag
    [InlineData(new byte[] { 0xAA, 0xBB, 2, 0x82, 3, 0, 0 })]   // wrong version
    [InlineData(new byte[] { 0xAA, 0xBB, 1, 0x02, 3, 0, 0 })]   // a request, not a reply
    public void InvalidReplyIsMarkedToDrop(byte[] buf)
    {
        // Any bad head marks the reply with type 0x0f instead of throwing.
        Assert.Equal(0x0f, mMessage.Msg_GetResp(buf, buf.Length).head.msgType);
    }

    [Fact]
    public void DataRequestAndReplyAreCutToTheirData()
    {
        byte[] buf = new byte[4096];
        int len = mMessage.Msg_BuildDataReq(buf, MSG_TYPE_EN.MSG_DATA_232, 1, 1, new byte[] { 1, 2, 3 }, 3);
        // The message ends after the three data bytes instead of filling the struct's whole data
        // array.
        Assert.Equal(4 + 6 + 3, len);
        var data = (MSG_DATA_ST)mCommon.COM_BytesToStruct(buf, 0, len, typeof(MSG_DATA_ST));
        Assert.Equal(3, data.dataLen);
        Assert.Equal(new byte[] { 1, 2, 3 }, data.data.Take(3));
        // A reply with no data comes to 7 bytes.
        Assert.Equal(7, mMessage.Msg_BuildResp(buf, MSG_TYPE_EN.MSG_KEEP_ALIVE, MSG_ERROR_CODE_EN.MSG_OK, null, 0));
        Assert.Equal(new byte[] { 0xAA, 0xBB, 1, 0x84, 0, 0, 0 }, buf.Take(7));
    }

    [Fact]
    public void TcpClientErrorReturns()
    {
        var tcp = new wyTcpClient.TcpClient(1000, 3000);
        // Before connecting, the state is init: a send gives -1, but the available length is 0.
        Assert.True(tcp.TcpSend(new byte[1], 0, 1) < 0);
        Assert.Equal(0, tcp.TcpAvailableLen());
        var listener = new TcpListener(IPAddress.Loopback, 0);
        listener.Start();
        int port = ((IPEndPoint)listener.LocalEndpoint).Port;
        Assert.True(tcp.TcpConnect("127.0.0.1", port));
        using (Socket peer = listener.AcceptSocket())
        {
            Assert.Equal(0, tcp.TcpAvailableLen());
            peer.Send(new byte[] { 1, 2 });
            // The two bytes may arrive after Send returns, so the check is polled.
            Assert.True(Harness.WaitFor(() => tcp.TcpAvailableLen() == 2, 2000));
            Assert.Equal(2, tcp.TcpRecv(new byte[8], 0, 8));
            Assert.Equal(1, tcp.TcpSend(new byte[1], 0, 1));
        }
        listener.Stop();
        // With the peer closed, the socket is readable with nothing available, so TcpAvailableLen
        // goes negative.
        Assert.True(Harness.WaitFor(() => tcp.TcpAvailableLen() < 0, 2000));
        tcp.TcpClose();
        // The listener has stopped, so the reconnect is refused and gives false.
        Assert.False(tcp.TcpConnect("127.0.0.1", port));
    }
}
