/*
 * Display settings for absence views: which categories to show, a label and color per category,
 * day counts to look back, a report interval and display flags.
 */
namespace ELDANOR.Data.Models.Absence
{
    public class AbsenceSettings
    {
        public bool AbsenceShowLegal { get; set; }
        public bool AbsenceShowIllegal { get; set; }
        public bool AbsenceShowLate { get; set; }
        public int DaysBack { get; set; }
        public int TooLate { get; set; }
        public string PresentLabel { get; set; }
        public string LateLabel { get; set; }
        public string LegalLabel { get; set; }
        public string IllegalLabel { get; set; }
        /// <summary>
        /// Colors default to empty strings, while the label properties have no initializer and stay
        /// null.
        /// </summary>
        public string AbsenceColorPresent { get; set; } = "";
        public string AbsenceColorLate { get; set; } = "";
        public string AbsenceColorLegal { get; set; } = "";
        public string AbsenceColorIllegal { get; set; } = "";
        public bool ShowAbsenceReason { get; set; }
        /// <summary>
        /// Defaults to a seven-day look-back for student reasons, with activity and course shown.
        /// </summary>
        public int StudentReasonDaysBack { get; set; } = 7;
        public bool ShowActivity { get; set; } = true;
        public bool ShowCourse { get; set; } = true;
        public bool ShowPercentOnStudentStat { get; set; }
        /// <summary>
        /// ReportInterval has no initializer and stays null until assigned.
        /// </summary>
        public ReportInterval ReportInterval { get; set; }
        public bool ShowGrades { get; set; }
    }
}
