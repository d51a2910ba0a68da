/*
 * One student's absence and present minutes for a single StartDate, with given name, surname and
 * study number, keyed by SLI_ID.
 */
using System;

namespace ELDANOR.Data.Models.Absence
{
    public class AbsencePrDay
    {
        public int SLI_ID { get; set; }
        public string GivenName { get; set; }
        public string SurName { get; set; }
        public DateTime StartDate { get; set; }
        public int AbsenseMinutes { get; set; }
        public int PresentMinutes { get; set; }
        public string StudieNR { get; set; }
    }
}
