/*
 * Empty serializable class taking all its behaviour from DAL.Common.GetEntity for SysLanguageEnum.
 */
using System;

namespace Remote.GetEntity.SysLanguage
{
    [Serializable]
    public class SysLanguageEnum : DAL.Common.GetEntity<DAL.Entity.SysLanguageEnum>
    {
    }
}
