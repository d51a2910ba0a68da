/*
 * Two settings with fixed values: Sections is 0 and UseNameInsteadOfTitle is 1.
 */
namespace ELDANOR.Common.Office_365
{
    public enum OnenoteSetting
    {
        Sections = 0,
        UseNameInsteadOfTitle = 1,
    }


}
