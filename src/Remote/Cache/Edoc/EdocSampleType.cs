/*
 * Empty serializable class taking all its behaviour from DAL.Cache.CommonRule for EdocSampleType.
 */
using System;

namespace Remote.Cache.Edoc
{
    [Serializable]
    public class EdocSampleType : DAL.Cache.CommonRule<DAL.Entity.EdocSampleType>
    {
    }
}
