/*
 * Hosts the remoting server. One Server instance opens a TCP server channel on the port from
 * Config and registers it with security on. It then publishes DAL.Common.ExecuteSql, the Edoc
 * classes of both the GetEntity and Cache namespaces, and the GetEntity SysLanguage classes as
 * singleton well-known types. Each type's URI is its full type name, and GetInstance is the path
 * that builds all of this.
 */
using System;

using System.Runtime.Remoting;
using System.Runtime.Remoting.Channels.Tcp;
using System.Runtime.Remoting.Channels;//for TcpChannel

namespace Remote {
    public class Server {
        private static readonly Object ObjLock = new Object();
        private static Server MyClass = null;
        /// <summary>
        /// Creates the shared Server under a lock, so concurrent first calls cannot both run the
        /// constructor and bind the port twice; later calls return the stored instance.
        /// </summary>
        public static Server GetInstance() {
            lock (ObjLock) {
                if (MyClass == null) {
                    MyClass = new Server();
                }
            }
            return MyClass;
        }

        //for GetEntity
        public TcpServerChannel c_TcpServerChannel;
        /// <summary>
        /// Constructing a Server starts listening at once: it binds the channel to Config's port,
        /// registers the channel, then publishes the types. If reading or binding the port throws
        /// here, MyClass stays null and the next GetInstance tries again.
        /// </summary>
        public Server() {
            //창建全局TCP服务端口，及端口注册
            //GetEntity work
            c_TcpServerChannel = new TcpServerChannel(Config.Config.GetInstance().Port);
            // Passing true for ensureSecurity turns on authentication and encryption, so clients
            // must connect through a secure TCP channel too.
            ChannelServices.RegisterChannel(c_TcpServerChannel, true);//을콘땍제立섞鷺눌

            //Creat Server
            Initial();
        }

        /// <summary>
        /// Singleton mode means the first client call creates one object, which then serves every
        /// caller. The URI is typeof(T).ToString(), for example Remote.GetEntity.Edoc.EdocSample,
        /// so renaming or moving a class changes the address clients must use.
        /// </summary>
        private void Initial() {
            WellKnownServiceTypeEntry DAL_Common_ExecuteSql = new WellKnownServiceTypeEntry(typeof(DAL.Common.ExecuteSql), typeof(DAL.Common.ExecuteSql).ToString(), WellKnownObjectMode.Singleton);
            RemotingConfiguration.RegisterWellKnownServiceType(DAL_Common_ExecuteSql);

            //Remote.GetEntity.Edoc;

            WellKnownServiceTypeEntry Remote_GetEntitys_Edoc_EdocSample = new WellKnownServiceTypeEntry(typeof(Remote.GetEntity.Edoc.EdocSample), typeof(Remote.GetEntity.Edoc.EdocSample).ToString(), WellKnownObjectMode.Singleton);
            // Registering only records the type; no object exists until a client first calls it.
            RemotingConfiguration.RegisterWellKnownServiceType(Remote_GetEntitys_Edoc_EdocSample);
            WellKnownServiceTypeEntry Remote_GetEntitys_Edoc_EdocSampleText = new WellKnownServiceTypeEntry(typeof(Remote.GetEntity.Edoc.EdocSampleText), typeof(Remote.GetEntity.Edoc.EdocSampleText).ToString(), WellKnownObjectMode.Singleton);
            RemotingConfiguration.RegisterWellKnownServiceType(Remote_GetEntitys_Edoc_EdocSampleText);
            WellKnownServiceTypeEntry Remote_GetEntitys_Edoc_EdocSampleTextType = new WellKnownServiceTypeEntry(typeof(Remote.GetEntity.Edoc.EdocSampleTextType), typeof(Remote.GetEntity.Edoc.EdocSampleTextType).ToString(), WellKnownObjectMode.Singleton);
            RemotingConfiguration.RegisterWellKnownServiceType(Remote_GetEntitys_Edoc_EdocSampleTextType);
            WellKnownServiceTypeEntry Remote_GetEntitys_Edoc_EdocSampleType = new WellKnownServiceTypeEntry(typeof(Remote.GetEntity.Edoc.EdocSampleType), typeof(Remote.GetEntity.Edoc.EdocSampleType).ToString(), WellKnownObjectMode.Singleton);
            RemotingConfiguration.RegisterWellKnownServiceType(Remote_GetEntitys_Edoc_EdocSampleType);

            // The Cache classes share short names with the GetEntity ones, but their full names
            // differ, so their URIs do not collide.
            WellKnownServiceTypeEntry Remote_Cache_GetEntitys_Edoc_EdocSample = new WellKnownServiceTypeEntry(typeof(Remote.Cache.Edoc.EdocSample), typeof(Remote.Cache.Edoc.EdocSample).ToString(), WellKnownObjectMode.Singleton);
            RemotingConfiguration.RegisterWellKnownServiceType(Remote_Cache_GetEntitys_Edoc_EdocSample);
            WellKnownServiceTypeEntry Remote_Cache_GetEntitys_Edoc_EdocSampleText = new WellKnownServiceTypeEntry(typeof(Remote.Cache.Edoc.EdocSampleText), typeof(Remote.Cache.Edoc.EdocSampleText).ToString(), WellKnownObjectMode.Singleton);
            RemotingConfiguration.RegisterWellKnownServiceType(Remote_Cache_GetEntitys_Edoc_EdocSampleText);
            WellKnownServiceTypeEntry Remote_Cache_GetEntitys_Edoc_EdocSampleTextType = new WellKnownServiceTypeEntry(typeof(Remote.Cache.Edoc.EdocSampleTextType), typeof(Remote.Cache.Edoc.EdocSampleTextType).ToString(), WellKnownObjectMode.Singleton);
            RemotingConfiguration.RegisterWellKnownServiceType(Remote_Cache_GetEntitys_Edoc_EdocSampleTextType);
            WellKnownServiceTypeEntry Remote_Cache_GetEntitys_Edoc_EdocSampleType = new WellKnownServiceTypeEntry(typeof(Remote.Cache.Edoc.EdocSampleType), typeof(Remote.Cache.Edoc.EdocSampleType).ToString(), WellKnownObjectMode.Singleton);
            RemotingConfiguration.RegisterWellKnownServiceType(Remote_Cache_GetEntitys_Edoc_EdocSampleType);

            //Remote.GetEntity.SysLanguage;
            WellKnownServiceTypeEntry Remote_GetEntitys_SysLanguage_SysConfigBlock = new WellKnownServiceTypeEntry(typeof(Remote.GetEntity.SysLanguage.SysConfigBlock), typeof(Remote.GetEntity.SysLanguage.SysConfigBlock).ToString(), WellKnownObjectMode.Singleton);
            // A new entity class needs its own entry and registration here before clients can
            // reach it through this server.
            RemotingConfiguration.RegisterWellKnownServiceType(Remote_GetEntitys_SysLanguage_SysConfigBlock);
            WellKnownServiceTypeEntry Remote_GetEntitys_SysLanguage_SysFormsMain = new WellKnownServiceTypeEntry(typeof(Remote.GetEntity.SysLanguage.SysFormsMain), typeof(Remote.GetEntity.SysLanguage.SysFormsMain).ToString(), WellKnownObjectMode.Singleton);
            RemotingConfiguration.RegisterWellKnownServiceType(Remote_GetEntitys_SysLanguage_SysFormsMain);
            WellKnownServiceTypeEntry Remote_GetEntitys_SysLanguage_SysLanguageEnum = new WellKnownServiceTypeEntry(typeof(Remote.GetEntity.SysLanguage.SysLanguageEnum), typeof(Remote.GetEntity.SysLanguage.SysLanguageEnum).ToString(), WellKnownObjectMode.Singleton);
            RemotingConfiguration.RegisterWellKnownServiceType(Remote_GetEntitys_SysLanguage_SysLanguageEnum);
            WellKnownServiceTypeEntry Remote_GetEntitys_SysLanguage_SysWebContent = new WellKnownServiceTypeEntry(typeof(Remote.GetEntity.SysLanguage.SysWebContent), typeof(Remote.GetEntity.SysLanguage.SysWebContent).ToString(), WellKnownObjectMode.Singleton);
            RemotingConfiguration.RegisterWellKnownServiceType(Remote_GetEntitys_SysLanguage_SysWebContent);
        }
    }
}
