/*
 * Empty serializable class taking all its behaviour from DAL.Common.GetEntity for
 * EdocSampleTextType.
 */
using System;

namespace Remote.GetEntity.Edoc
{
    [Serializable]
    public class EdocSampleTextType : DAL.Common.GetEntity<DAL.Entity.EdocSampleTextType>
    {
    }
}
