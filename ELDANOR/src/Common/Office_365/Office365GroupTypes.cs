/*
 * Three group kinds: Security is 0 and the default, Unified is 1, and DynamicMembership is 2.
 */
namespace ELDANOR.Common.Office_365
{
    public enum Office365GroupTypes
    {
        Security,
        Unified,
        DynamicMembership,
    }
}
