/*
 * Keyword kinds: Sick is 0 and the default, Child is 1, and Healthy is 2.
 */
namespace ELDANOR.Common.SickEmployee
{
    public enum KeyWordTypes
    { 
        Sick, 
        Child,
        Healthy
    }
}
