/*
 * Empty serializable class taking all its behaviour from DAL.Cache.CommonRule for SysFormsMain.
 */
using System;

namespace Remote.Cache.SysLanguage
{
    [Serializable]
    public class SysFormsMain : DAL.Cache.CommonRule<DAL.Entity.SysFormsMain>
    {
    }
}
