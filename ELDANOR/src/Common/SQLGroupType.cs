/*
 * Two setting group kinds numbered 1 and 2, so 0 matches neither.
 */
namespace ELDANOR.Common
{
    public enum SQLGroupType
    {
        Site_Settings = 1,
        Template_Settings = 2
    }
}
