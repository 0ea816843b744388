/*
 * Empty serializable class taking all its behaviour from DAL.Common.GetEntity for EdocSampleType.
 */
using System;

namespace Remote.GetEntity.Edoc
{
    [Serializable]
    public class EdocSampleType : DAL.Common.GetEntity<DAL.Entity.EdocSampleType>
    {
    }
}
