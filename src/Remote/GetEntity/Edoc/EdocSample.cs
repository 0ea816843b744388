/*
 * Empty serializable class taking all its behaviour from DAL.Common.GetEntity for EdocSample.
 */
using System;

namespace Remote.GetEntity.Edoc
{
    [Serializable]
    public class EdocSample : DAL.Common.GetEntity<DAL.Entity.EdocSample>
    {
    }
}
