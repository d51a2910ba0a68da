/*
 * Holds one call-in-sick report: a reason text that defaults to empty, plus two flags.
 */
namespace ELDANOR.Data.Models.Absence
{
    public class AbsenceCallInSick
    {
        public string AbsenceReason { get; set; } = "";
        public bool Elevplan { get; set; }
        public bool School { get; set; }
    }
}
