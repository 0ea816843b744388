/*
 * Empty serializable class taking all its behaviour from DAL.Common.GetEntity for SysFormsMain.
 */
using System;

namespace Remote.GetEntity.SysLanguage
{
    [Serializable]
    public class SysFormsMain : DAL.Common.GetEntity<DAL.Entity.SysFormsMain>
    {
    }
}
