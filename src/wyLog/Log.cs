/*
 * Appends messages to a per-day log file in the current directory. A lock keeps concurrent writes
 * from interleaving, and writes are dropped after Dispose.
 */
using System;
using System.IO;
using System.Text;

namespace wyLog
{
    //日志：追加到运行目录下的日志文件，每天一个文件
    public class Log : IDisposable
    {
        private readonly object mLock = new object();
        private bool mClosed = false;

        public void Write(string msg, MsgType type)
        {
            lock (mLock)
            {
                if (mClosed)
                {
                    return;
                }
                // msg is appended exactly as given; no newline or timestamp is added here.
                File.AppendAllText(Log_FileName(), msg, Encoding.UTF8);
            }
        }

        //每天一个文件（LogType.Daily）
        private string Log_FileName()
        {
            // The local date is read on each write, so a write after midnight goes to the next
            // day's file.
            return Path.Combine(Environment.CurrentDirectory, DateTime.Now.ToString("yyyy-MM-dd") + ".log");
        }

        //关闭后不再写入
        public void Dispose()
        {
            lock (mLock)
            {
                mClosed = true;
            }
        }
    }
}
