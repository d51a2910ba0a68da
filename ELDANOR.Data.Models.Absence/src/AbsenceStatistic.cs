/*
 * Counts per absence category, a lesson total and a percentage, plus the registered items; marked
 * obsolete in favor of AppStudentStatistics.
 */
using System.Collections.Generic;

namespace ELDANOR.Data.Models.Absence
{
    [System.Obsolete("This is used by verison 1 controller, new and improved AppStudentStatistics is version 2")]
    public class AbsenceStatistic
    {
        public int LateAbsenceCount { get; set; }
        public int IllegalAbsenceCount { get; set; }
        public int LegalAbsenceCount { get; set; }
        public int AllLessons { get; set; }
        public decimal AbsencePercentage { get; set; }
        /// <summary>
        /// Starts as an empty list, so it is not null by default.
        /// </summary>
        public List<TimetableItem> ListOfRegisteredAbsence { get; set; } = new List<TimetableItem>();
    }
}
