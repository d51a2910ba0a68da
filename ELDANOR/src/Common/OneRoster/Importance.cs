/*
 * Two ranks: primary is 0 and the default, and secondary is 1.
 */
namespace ELDANOR.Common.OneRoster
{
    public enum Importance
    {
        primary,
        secondary
    }
}
