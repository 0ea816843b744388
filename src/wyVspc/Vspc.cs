/*
 * Opens the virtual serial port driver and creates named ports through it; each Vspc writes
 * gateway data out of its port and passes what a serial program writes to the callback, together
 * with its gateway serial number and interface type. Vspc_Create must succeed before Vspc_OnSend,
 * which reuses the handle and port name it stored.
 */
using System;
using VspcDriver;

namespace wyVspc
{
    public enum InterfaceType
    {
        IF_RS485 = 0,
        IF_RS232 = 1
    }

    //虚拟串口驱动
    public class VspcCtrl
    {
        public bool mDriverOk;
        public IntPtr mCtrl;

        public VspcCtrl()
        {
            mCtrl = Driver.Open();
            // A zero handle means the driver could not be opened.
            mDriverOk = (mCtrl != IntPtr.Zero);
        }
    }

    //一个虚拟串口：网关的数据从串口输出，串口程序写入的数据交给回调
    public class Vspc
    {
        private readonly VspcRecvCallBack mRecvCb;
        private readonly string mGwSn;
        private readonly int mIfType;
        private IntPtr mCtrl;
        private string mPortName;

        public Vspc(VspcRecvCallBack recvCb, string gwSn, int ifType)
        {
            mRecvCb = recvCb;
            mGwSn = gwSn;
            mIfType = ifType;
        }

        public bool Vspc_Create(IntPtr ctrl, string portName)
        {
            if (!Driver.CreatePort(ctrl, portName, (data, len) => mRecvCb(mGwSn, mIfType, data, len)))
            {
                return false;
            }
            mCtrl = ctrl;
            mPortName = portName;
            return true;
        }

        public void Vspc_Delete(IntPtr ctrl)
        {
            Driver.DeletePort(ctrl, mPortName);
            mPortName = null;
        }

        public void Vspc_OnSend(byte[] data, int len)
        {
            Driver.Write(mCtrl, mPortName, data, len);
        }
    }
}
