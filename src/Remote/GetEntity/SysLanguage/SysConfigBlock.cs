/*
 * Empty serializable class taking all its behaviour from DAL.Common.GetEntity for SysConfigBlock.
 */
using System;

namespace Remote.GetEntity.SysLanguage
{
    [Serializable]
    public class SysConfigBlock : DAL.Common.GetEntity<DAL.Entity.SysConfigBlock>
    {
    }
}
