/*
 * Org levels numbered 0 to 4 with capitalised Description labels; ToString returns the lowercase
 * member name instead.
 */
using System.ComponentModel;

namespace ELDANOR.Common.IMS
{
    public enum DepartmentTypes
    {
        [Description("Department")]
        department = 0,
        [Description("School")]
        school = 1,
        [Description("District")]
        district = 2,
        [Description("Local")]
        local = 3,
        [Description("State")]
        state = 4
    }
}
