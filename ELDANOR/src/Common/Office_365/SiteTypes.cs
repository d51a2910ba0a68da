/*
 * Site kinds numbered 0 to 3, with DefaultSite as the default value 0.
 */
namespace ELDANOR.Common.Office_365
{
    public enum SiteTypes
    {
        DefaultSite = 0,
        Skolebordet = 1, 
        ELDANOR = 2, 
        Wizdom = 3
    }


}
