/*
 * Empty serializable class taking all its behaviour from DAL.Cache.CommonRule for EdocSampleText.
 */
using System;

namespace Remote.Cache.Edoc
{
    [Serializable]
    public class EdocSampleText : DAL.Cache.CommonRule<DAL.Entity.EdocSampleText>
    {
    }
}
