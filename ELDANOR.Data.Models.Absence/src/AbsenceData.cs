/*
 * Absence totals for one student keyed by SLI_ID, with total minutes, late, legal, illegal and
 * present counts, a trend and an active flag.
 */
namespace ELDANOR.Data.Models.Absence
{
    public class AbsenceData
    {
        public int SLI_ID { get; set; }
        /// <summary>
        /// name, login and reason have no initializer, so they stay null until set.
        /// </summary>
        public string name { get; set; }
        public string login { get; set; }
        public int TotalMinutes { get; set; }
        public int Late{ get; set; }
        public int Legal{ get; set; }
        public int Illegal{ get; set; }
        public int Present{ get; set; }
        public int Trend{ get; set; }
        public bool IsActive { get; set; }
        public string reason { get; set; }
    }
}
