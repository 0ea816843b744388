/*
 * Helpers for hashing a string and for copying marshalable structures to and from byte buffers.
 * Both structure helpers go through a temporary unmanaged block of Marshal.SizeOf bytes, and a
 * finally block frees it even when copying throws.
 */
using System;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Text;

namespace wyCommon
{
    public class Common
    {
        //字符串的MD5，32位小写十六进制
        public string COM_Md5(string str)
        {
            using (MD5 md5 = MD5.Create())
            {
                // Encoding.Default depends on the platform, so non-ASCII text can hash differently
                // on different systems.
                byte[] hash = md5.ComputeHash(Encoding.Default.GetBytes(str));
                StringBuilder sb = new StringBuilder();
                foreach (byte b in hash)
                {
                    // "x2" gives two lowercase digits per byte (10 becomes "0a"), so the 16-byte
                    // hash yields 32 characters.
                    sb.Append(b.ToString("x2"));
                }
                return sb.ToString();
            }
        }

        //结构体转字节流，返回写入的字节数
        public int COM_StructToBytes(object structObj, byte[] outBuf)
        {
            // outBuf must hold at least size bytes, or Marshal.Copy throws.
            int size = Marshal.SizeOf(structObj);
            IntPtr ptr = Marshal.AllocHGlobal(size);
            try
            {
                Marshal.StructureToPtr(structObj, ptr, false);
                Marshal.Copy(ptr, outBuf, 0, size);
            }
            finally
            {
                Marshal.FreeHGlobal(ptr);
            }
            return size;
        }

        //字节流转结构体，从buf[offset]起，len之后的部分补0
        public object COM_BytesToStruct(byte[] buf, int offset, int len, Type type)
        {
            int size = Marshal.SizeOf(type);
            // len acts as an end index. Example: size 8, offset 4, len 10 gives min(8, 6) = 6
            // copied bytes, and the last 2 stay zero; len at or below offset copies nothing.
            int copyLen = Math.Max(0, Math.Min(size, len - offset));
            IntPtr ptr = Marshal.AllocHGlobal(size);
            try
            {
                // Zeroes the whole block first so bytes past copyLen read as 0.
                Marshal.Copy(new byte[size], 0, ptr, size);
                Marshal.Copy(buf, offset, ptr, copyLen);
                return Marshal.PtrToStructure(ptr, type);
            }
            finally
            {
                Marshal.FreeHGlobal(ptr);
            }
        }
    }
}
