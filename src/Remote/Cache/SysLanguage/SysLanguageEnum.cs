/*
 * Empty serializable class taking all its behaviour from DAL.Cache.CommonRule for SysLanguageEnum.
 */
using System;

namespace Remote.Cache.SysLanguage
{
    [Serializable]
    public class SysLanguageEnum : DAL.Cache.CommonRule<DAL.Entity.SysLanguageEnum>
    {
    }
}
