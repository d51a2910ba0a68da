/*
 * Sort keys numbered 1 to 4, so a default 0 matches none.
 */
namespace ELDANOR.Common
{
    public enum SortOrder
    {
        Fullname = 1, 
        SurName = 2, 
        UserName = 3,
        IdFromAdminSystem = 4
    }
}
