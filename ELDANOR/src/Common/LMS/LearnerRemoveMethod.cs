/*
 * Two learner removal methods; Stopped (0) is labelled "Left School", not by its name.
 */
using System.ComponentModel;

namespace ELDANOR.Common.LMS
{
    public enum LearnerRemoveMethod
    {
        [Description("Left School")]
        Stopped,
        [Description("Stopped on activity/course")]
        StoppedOnActivityCourse
    }
}
