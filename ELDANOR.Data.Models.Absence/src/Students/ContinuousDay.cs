/*
 * Per-student record for one day with a lesson count and available and absent minutes, declared as
 * public fields rather than properties.
 */
using System;

namespace ELDANOR.Data.Models.Absence.Students
{
    public class ContinuousDay
    {
        public int SLI_ID;
        public DateTime StartDate;
        public string studentname;
        public string login;
        public int LessonsThere;
        public int AvailableMinutes;
        public int AbsMinutes;
    }
}
