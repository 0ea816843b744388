/*
 * Reads the remoting TCP port from the appSettings key "remoting" and shares it through one lazily
 * created instance.
 */
using System;
using System.Configuration;//for configurationmanager

namespace Remote.Config
{
    public class Config
    {
        private static readonly Object ObjLock = new Object();
        private static Config MyClass = null;
        public static Config GetInstance()
        {
            lock (ObjLock)
            {
                if (MyClass == null)
                {
                    MyClass = new Config();
                }
            }
            return MyClass;
        }
        public Config()
        {
            // int.Parse throws if the key is absent or not an integer; a value of "8085" gives
            // Port 8085.
            this.Port = int.Parse(ConfigurationManager.AppSettings["remoting"]);
        }

        private Int32 port;
        public Int32 Port
        {
            get { return port; }
            set { port = value; }
        }
    }
}
