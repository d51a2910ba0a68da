/*
 * Three severities: status is 0 and the default, error is 1, and warning is 2.
 */
namespace ELDANOR.Common.OneRoster
{
    public enum Severity
    {
        status, 
        error, 
        warning
    }
}
