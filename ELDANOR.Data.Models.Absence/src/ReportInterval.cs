/*
 * Pairs a ReportIntervalEnum type with explicit from and to dates.
 */
using System;

namespace ELDANOR.Data.Models.Absence
{
    public class ReportInterval
    {
        public ReportIntervalEnum Type { get; set; }
        public DateTime FromDate { get; set; }
        public DateTime ToDate { get; set; }
    }
}
