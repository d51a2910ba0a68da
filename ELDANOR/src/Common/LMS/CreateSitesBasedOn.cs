/*
 * Four site creation rules: None is 0 and the default, and All is 3; each has a label.
 */
using System.ComponentModel;

namespace ELDANOR.Common.LMS
{
    public enum CreateSitesBasedOn
    {
        [Description("None")]
        None,
        [Description("LMS field has to be true in students table")]
        LMSHasToBeTrue,
        [Description("Based on filter")]
        BasedOnFilter,
        [Description("All")]
        All
    }
}
