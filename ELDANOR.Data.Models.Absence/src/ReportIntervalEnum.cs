using ELDANOR.Common;
using ELDANOR.EnumAttributes;
using System.ComponentModel;

namespace ELDANOR.Data.Models.Absence
{
    /// <summary>
    /// Values are numbered explicitly, so never renumber them. Members carrying
    /// AllowedELDANORPrograms are limited to the listed programs.
    /// </summary>
    public enum ReportIntervalEnum
    {
        /// <summary>
        /// Custom span.
        /// </summary>
        [Description("Optional time span")]
        [AllowedELDANORPrograms(ELDANORPrograms.Parents, ELDANORPrograms.Students)]
        Custom = 0,
        /// <summary>
        /// Last 30 days.
        /// </summary>
        [Description("Last 30 days")]
        Last30Days = 1,
        /// <summary>
        /// This month from the 1st.
        /// </summary>
        [Description("This month")]
        ThisMonth = 2,
        /// <summary>
        /// Last month.
        /// </summary>
        [Description("Last month")]
        LastMonth = 3,
        /// <summary>
        /// All data.
        /// </summary>
        [Description("All registered data")]
        Everything = 4,
        /// <summary>
        /// The description reads two months while the name says 8 weeks; the value 5 must stay as
        /// it is.
        /// </summary>
        [Description("Last 2 month")]
        Last8Weeks = 5,
        /// <summary>
        /// Choose from school period list.
        /// </summary>
        [Description("School period")]
        [AllowedELDANORPrograms(ELDANORPrograms.Parents, ELDANORPrograms.Students)]
        SchoolPeriod = 6,
        /// <summary>
        /// Choose from education period list.
        /// </summary>
        [Description("Education period")]
        [AllowedELDANORPrograms(ELDANORPrograms.Parents, ELDANORPrograms.Students)]
        EducationPeriod = 7,
        /// <summary>
        /// Choose from semester list.
        /// </summary>
        [Description("Semester")]
        [AllowedELDANORPrograms(ELDANORPrograms.Parents, ELDANORPrograms.Students)]
        Semester = 8,
        /// <summary>
        /// Last week from today
        /// </summary>
        [Description("Last 7 days")]
        Last7Days = 9,
        /// <summary>
        /// Limited to the parents and students programs, like Custom and the period lists.
        /// </summary>
        [Description("Mixed")]
        [AllowedELDANORPrograms(ELDANORPrograms.Parents, ELDANORPrograms.Students)]
        Mixed = 10
    }
}
