/*
 * Four session kinds, from gradingPeriod at 0 to term at 3.
 */
namespace ELDANOR.Common.OneRoster
{
    public enum SessionType
    {
        gradingPeriod ,     
        semester,           
        schoolYear , 
        term
    }
}
