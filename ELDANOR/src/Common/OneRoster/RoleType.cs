/*
 * Eight roles in alphabetical order, from administrator at 0 to teacher at 7.
 */
namespace ELDANOR.Common.OneRoster
{
    public enum RoleType
    {
        administrator, 
        aide, 
        guardian, 
        parent, 
        proctor, 
        relative, 
        student, 
        teacher
    }
}
