/*
 * Two empty serializable classes that close DAL.Cache.CommonRule over the EdocSampleTextType and
 * EdocSample entities.
 */
using System;

namespace Remote.Cache.Edoc
{
    [Serializable]
    public class EdocSampleTextType : DAL.Cache.CommonRule<DAL.Entity.EdocSampleTextType>
    {
    }
    
    [Serializable]
    public class EdocSample : DAL.Cache.CommonRule<DAL.Entity.EdocSample>
    {
    }
}
