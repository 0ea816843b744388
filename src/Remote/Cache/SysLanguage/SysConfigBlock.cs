/*
 * Empty serializable class taking all its behaviour from DAL.Cache.CommonRule for SysConfigBlock.
 */
using System;

namespace Remote.Cache.SysLanguage
{
    [Serializable]
    public class SysConfigBlock : DAL.Cache.CommonRule<DAL.Entity.SysConfigBlock>
    {
    }
}
