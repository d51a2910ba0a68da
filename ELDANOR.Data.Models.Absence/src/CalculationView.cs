/*
 * Chooses whether calculations are shown in minutes or in lessons; each member's Description
 * attribute holds its display text.
 */
using System.ComponentModel;

namespace ELDANOR.Data.Models.Absence
{
    public enum CalculationView
    {
        /// <summary>
        /// Minutes.
        /// </summary>
        [Description("Display calculations in minutes")]
        Minutes = 0,
        /// <summary>
        /// Lessons.
        /// </summary>
        [Description("Display calculations in lessons")]
        Lessons = 1
    }
}
