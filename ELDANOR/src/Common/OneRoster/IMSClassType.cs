/*
 * Class kinds: homeroom is 0 and the default, and scheduled is 1.
 */
namespace ELDANOR.Common.OneRoster
{
    public enum IMSClassType
    {
        homeroom, 
        scheduled
    }
}
