/*
 * Nine naming choices built from activity and course fields. Each member's Description is the text
 * a user sees, and values run from 0 to 8 in declaration order.
 */
using System.ComponentModel;
using ELDANOR.EnumAttributes;

namespace ELDANOR.Common.LMS
{
    /// <summary>
    /// Every member is limited by AllowedELDANORPrograms to itslearning and Office365Teams. Description
    /// supplies the label; members take implicit values from zero, so add new ones at the end to
    /// keep stored numbers.
    /// </summary>
    public enum CourseCombinations
    {
        [Description("Activity id Course id")]
        [AllowedELDANORPrograms(ELDANORPrograms.itslearning, ELDANORPrograms.Office365Teams)]
        ActivityID_CourseID,
        [Description("Short description")]
        [AllowedELDANORPrograms(ELDANORPrograms.itslearning, ELDANORPrograms.Office365Teams)]
        ShortDescription,
        /// <summary>
        /// ShortDescription (1), Description (2) and Description_ShortDescription (5) have the same
        /// names and values as members of ActivityCombinations. The first two also have the same
        /// labels, and value 3 is labelled "Description (Activity)" in both enums.
        /// </summary>
        [Description("Description")]
        [AllowedELDANORPrograms(ELDANORPrograms.itslearning, ELDANORPrograms.Office365Teams)]
        Description,
        /// <summary>
        /// The label says "Activity" for the part the member name calls ActivityDisplayName.
        /// </summary>
        [Description("Description (Activity)")]
        [AllowedELDANORPrograms(ELDANORPrograms.itslearning, ELDANORPrograms.Office365Teams)]
        Description_ActivityDisplayName,
        [Description("Course id Description (Short description)")]
        [AllowedELDANORPrograms(ELDANORPrograms.itslearning, ELDANORPrograms.Office365Teams)]
        CourseID_Description_ShortDescription,
        [Description("Description (Short description)")]
        [AllowedELDANORPrograms(ELDANORPrograms.itslearning, ELDANORPrograms.Office365Teams)]
        Description_ShortDescription,
        /// <summary>
        /// This member and the next differ only in which course field follows the activity.
        /// </summary>
        [Description("Activity Course description")]
        [AllowedELDANORPrograms(ELDANORPrograms.itslearning, ELDANORPrograms.Office365Teams)]
        Activity_CourseDescription,
        [Description("Activity Course short description")]
        [AllowedELDANORPrograms(ELDANORPrograms.itslearning, ELDANORPrograms.Office365Teams)]
        Activity_CourseShortDescription,
        [Description("Activity short description Course short description")]
        [AllowedELDANORPrograms(ELDANORPrograms.itslearning, ELDANORPrograms.Office365Teams)]
        ActivityShortDescription_CourseShortDescription
    }

}
