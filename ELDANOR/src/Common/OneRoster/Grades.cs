/*
 * A fixed set of 21 grade codes; HashSet lookups are exact, case-sensitive string matches.
 */
using System.Collections.Generic;



namespace ELDANOR.Common.OneRoster
{
    public class Grades
    {
        public static ICollection<string> Members = new HashSet<string>(new[] { "IT", "PR", "PK", "TK", "KG", "01", "02", "03", "04", "05", "06", "07", "08", "09", "10", "11", "12", "13", "PS", "UG", "Other" });
    }
}
