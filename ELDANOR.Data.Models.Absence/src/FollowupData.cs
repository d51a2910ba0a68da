/*
 * Follow-up row per student: names, study number, absence percentage as a float and a count of
 * continuous absence days.
 */
namespace ELDANOR.Data.Models.Absence
{
    public class FollowupData
    {
        public int SLI_ID { get; set; }
        public string GivenName { get; set; }
        public string SurName { get; set; }
        public float AbsencePercent { get; set; }
        public int ContinoiusAbsenceDays { get; set; }
        public string StudieNR { get; set; }

    }
}
