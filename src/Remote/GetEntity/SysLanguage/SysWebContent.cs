/*
 * Empty serializable class taking all its behaviour from DAL.Common.GetEntity for SysWebContent.
 */
using System;

namespace Remote.GetEntity.SysLanguage
{
    [Serializable]
    public class SysWebContent : DAL.Common.GetEntity<DAL.Entity.SysWebContent>
    {
    }
}
