using System;
using System.IO;
using System.Text;

namespace wyLog
{
    //日志：追加到运行目录下的日志文件，每天一个文件
    public class Log : IDisposable
    {
        private readonly object mLock = new object();
        private LogType mLogType = LogType.Daily;

        public void Write(string msg, MsgType type)
        {
            lock (mLock)
            {
                File.AppendAllText(Log_FileName(), msg, Encoding.UTF8);
            }
        }

        private string Log_FileName()
        {
            string name = DateTime.Now.ToString(mLogType == LogType.Daily ? "yyyy-MM-dd" : "yyyy-MM");
            return Path.Combine(Environment.CurrentDirectory, name + ".log");
        }

        public void Dispose()
        {
        }
    }
}
