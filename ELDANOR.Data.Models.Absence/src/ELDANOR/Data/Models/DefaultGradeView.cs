/*
 * Obsolete grade view choices numbered from one, so the default value zero matches no member.
 */
using System;

namespace ELDANOR.Data.Models
{
    [Obsolete("Use ELDANOR.Common.App.GradesViewType")]
    public enum DefaultGradeView
    {
        Day = 1,
        Course = 2,
        Period = 3
    }
}
