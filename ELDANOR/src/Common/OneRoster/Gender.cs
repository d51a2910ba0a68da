/*
 * Two values: male is 0 and the default, and female is 1.
 */
namespace ELDANOR.Common.OneRoster
{
    public enum Gender { 
        male,
        female
    }
}
