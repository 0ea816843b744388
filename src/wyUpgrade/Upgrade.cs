/*
 * Downloads one file over HTTP into the run folder, returning false instead of throwing on any
 * failure.
 */
using System;
using System.IO;
using System.Net;

namespace wyUpgrade
{
    //升级：从升级地址下载文件到运行目录
    public class Upgrade
    {
        private readonly string mRunDir;

        public Upgrade(string runDir)
        {
            mRunDir = runDir;
        }

        public bool Upgrade_Download(string url, string remoteName, string localName)
        {
            try
            {
                // Both paths are plain string joins, so url and mRunDir must already end with a
                // separator.
                HttpWebRequest req = (HttpWebRequest)WebRequest.Create(url + remoteName);
                req.Timeout = 5000;
                req.ReadWriteTimeout = 5000;
                using (WebResponse resp = req.GetResponse())
                using (Stream src = resp.GetResponseStream())
                using (MemoryStream mem = new MemoryStream())
                {
                    // The whole body is buffered first, so a download that fails midway leaves the
                    // local file untouched.
                    src.CopyTo(mem);
                    File.WriteAllBytes(mRunDir + localName, mem.ToArray());
                }
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }
    }
}
