/*
 * Six org levels in implicit order, from department at 0 to national at 5.
 */
namespace ELDANOR.Common.OneRoster
{
    public enum OrgType
    {
        department ,
        school ,    
        district,
        local,
        state, 
        national
    }
}
