using System.Collections.Generic;

namespace ELDANOR.Data.Models.Absence
{
   
    /// <summary>
    /// Student statistics built from four parts: each absence, per-activity counts, per-course
    /// counts and the overall total.
    /// </summary>
    public class AppStudentStatistics
    {
        public AbsenceEvent[] StudentRegisteredAbsence { get; set; } //List of each absence
        public Students.StudentAbsencePrActivity[] StudentAbsencePrActivity { get; set; } //AbsenceTypes(late,legal,illegal) count pr activity
        public Students.StudentAbsencePrCourse[] StudentAbsencePrCourse { get; set; } //AbsenceTypes(late,legal,illegal) count pr course
        public AbsenceData StudentAbsence { get; set; } //Total absence
    }
    

}
