/*
 * Student absence views: StudentInfo identifies a student, StudentAbsenceDaysInfo pairs it with an
 * array of day records, and the per-activity and per-course classes hold total, late, legal,
 * illegal and present counts.
 */
using System;

namespace ELDANOR.Data.Models.Absence.Students
{
    public class StudentInfo
    {
        public string FullName { get; set; }
        public string SSN { get; set; }
        public int SLI_ID { get; set; }
        public string UserName { get; set; }
    }

    public class StudentAbsenceDaysInfo
    {
        public StudentInfo Info { get; set; }
        public StudentAbsenceDay[] Days { get; set; }
    }
    
    public class StudentAbsenceDay
    {
        public DateTime Date { get; set; }
        /// <summary>
        /// Minutes are floats here, unlike the int minutes in the other absence models.
        /// </summary>
        public float AvailableMinutes { get; set; }
        public float AbsenceMinutes { get; set; }
        /// <summary>
        /// Reasons is an array with no initializer, so it is null until set.
        /// </summary>
        public string[] Reasons { get; set; }
    }

    public class StudentAbsencePrActivity
    {
        public string activity { get; set; }
        public string activityType { get; set; }
        public string name { get; set; }
        public int total { get; set; }
        public int late { get; set; }
        public int legal { get; set; }
        public int illegal { get; set; }
        public int present { get; set; }
    }

    /// <summary>
    /// Holds the same counts as StudentAbsencePrActivity, keyed by course and course level instead
    /// of activity.
    /// </summary>
    public class StudentAbsencePrCourse
    {
        public string course { get; set; }
        public string courseLevel { get; set; }
        public string courseDescription { get; set; }
        public int total { get; set; }
        public int late { get; set; }
        public int legal { get; set; }
        public int illegal { get; set; }
        public int present { get; set; }
    }
}
