/*
 * Form kinds numbered 0 to 3, with UAG as the default 0.
 */
namespace ELDANOR.Common.SSO
{
    public enum FormTypes
    {
        UAG, 
        TMG,
        Office365,
        Google
    }
}
