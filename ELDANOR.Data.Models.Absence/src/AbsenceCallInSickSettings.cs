/*
 * Settings for call-in-sick reporting: flags for templates, for a required reason and for limiting
 * changes to current and future, a settings id, and four text fields that default to empty rather
 * than null.
 */
namespace ELDANOR.Data.Models.Absence
{
    public class AbsenceCallInSickSettings
    {
        public bool AbsenceOnTemplate { get; set; }
        public bool ElevplanOnTemplate { get; set; }
        public int AbsenceSettingsId { get; set; }
        public bool RequireReasonOnReportAbsence { get; set; }
        public bool OnlyTouchCurrentAndFuture { get; set; }
        public string Description { get; set; } = "";
        public string Keyword { get; set; } = "";
        public string IgnoreMessageStart { get; set; } = "";
        public string IgnoreMessageEnd { get; set; } = "";
    }
}
