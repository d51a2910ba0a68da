/*
 * Two site deletion modes: AutoDelete is 0 and the default, and ManualDelete is 1; each has a
 * label.
 */
using System.ComponentModel;

namespace ELDANOR.Common.LMS
{
    public enum AutoDeleteSites
    {
        [Description("Auto delete when there are no more learners")]
        AutoDelete,
        [Description("Manual delete sites")]
        ManualDelete
    }
}
