using System.ComponentModel;
using ELDANOR.EnumAttributes;

namespace ELDANOR.Common.LMS
{
    /// <summary>
    /// Each member lists in AllowedELDANORPrograms the programs it applies to; all currently allow only
    /// itslearning and Office365Teams. Description gives the label, which may differ from the name.
    /// </summary>
    public enum ActivityCombinations
    {
        [Description("Activity id")]
        [AllowedELDANORPrograms(ELDANORPrograms.itslearning, ELDANORPrograms.Office365Teams)]
        ActivityID,
        [Description("Short description")]
        [AllowedELDANORPrograms(ELDANORPrograms.itslearning, ELDANORPrograms.Office365Teams)]
        ShortDescription,
        [Description("Description")]
        [AllowedELDANORPrograms(ELDANORPrograms.itslearning, ELDANORPrograms.Office365Teams)]
        Description,
        [Description("Description (Activity)")]
        [AllowedELDANORPrograms(ELDANORPrograms.itslearning, ELDANORPrograms.Office365Teams)]
        Description_DisplayName,
        [Description("Activity Activity description (Short description)")]
        [AllowedELDANORPrograms(ELDANORPrograms.itslearning, ELDANORPrograms.Office365Teams)]
        DisplayName_Description_ShortDescription,
        [Description("Activity description (Short description)")]
        [AllowedELDANORPrograms(ELDANORPrograms.itslearning, ELDANORPrograms.Office365Teams)]
        Description_ShortDescription,
        [Description("Activity")]
        [AllowedELDANORPrograms(ELDANORPrograms.itslearning, ELDANORPrograms.Office365Teams)]
        DisplayName
    }
}
