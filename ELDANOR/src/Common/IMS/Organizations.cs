/*
 * The same five lowercase levels as DepartmentTypes, with implicit values 0 to 4, plus national at
 * 5, each with a capitalised label.
 */
using System.ComponentModel;

namespace ELDANOR.Common.IMS
{
    public enum Organizations
    {
        [Description("Department")]
        department,
        [Description("School")]
        school,
        [Description("District")]
        district,
        [Description("Local")]
        local,
        [Description("State")]
        state,
        [Description("National")]
        national
    }
}
