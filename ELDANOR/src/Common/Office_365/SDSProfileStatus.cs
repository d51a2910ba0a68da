/*
 * Profile states with explicit values from 0 to 5; success is 0 and the default.
 */
namespace ELDANOR.Common.Office_365
{
    public enum SDSProfileStatus
    {
        success = 0,
        inProgress = 1,
        paused = 2,
        error = 3,
        quarantined = 4,
        validationError = 5
    }
}
