/*
 * Empty serializable class taking all its behaviour from DAL.Common.GetEntity for EdocSampleText.
 */
using System;

namespace Remote.GetEntity.Edoc
{
    [Serializable]
    public class EdocSampleText : DAL.Common.GetEntity<DAL.Entity.EdocSampleText>
    {
    }
}
