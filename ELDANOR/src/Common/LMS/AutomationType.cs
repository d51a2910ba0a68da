/*
 * Two automation levels: Full is 0 and the default, and Semi is 1.
 */
using System.ComponentModel;

namespace ELDANOR.Common.LMS
{
    public enum AutomationType
    { 
        [Description("Full")]
        Full,
        [Description("Semi")]
        Semi
    }
}
