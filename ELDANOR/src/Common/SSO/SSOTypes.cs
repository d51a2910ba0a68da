/*
 * SSO kinds numbered 1 to 4, so a default 0 matches none.
 */
namespace ELDANOR.Common.SSO
{
    public enum SSOTypes
    {
        UniLogin = 1, 
        MS_ADFS = 2, 
        Custom = 3, 
        WAYF = 4
    }
}
