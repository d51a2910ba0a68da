/*
 * Minimal status registration for a student, where SLI_ID and TooLate are strings and Status is an
 * int.
 */
namespace ELDANOR.Data.Models.Absence
{
    public class AbsenceRegistration
    {
        public string SLI_ID { get; set; }
        public string TooLate { get; set; }
        public int Status { get; set; }

        /// <summary>
        /// This is the only constructor, so every instance needs all three values.
        /// </summary>
        public AbsenceRegistration(string sliId, string tooLate, int absenceStatus)
        {
            SLI_ID = sliId;
            TooLate = tooLate;
            Status = absenceStatus;
        }
    }
}
