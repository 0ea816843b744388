/*
 * Empty serializable class taking all its behaviour from DAL.Cache.CommonRule for SysWebContent.
 */
using System;

namespace Remote.Cache.SysLanguage
{
    [Serializable]
    public class SysWebContent : DAL.Cache.CommonRule<DAL.Entity.SysWebContent>
    {
    }
}
