/*
 * Four attendance outcomes numbered 0 to 3, with Attended as the default 0.
 */
namespace ELDANOR.Common.Absence
{
    public enum AbsenceCodes
    { 
        Attended = 0,
        TooLate = 1,
        ApprovedAbsence = 2,
        IllegalAbsence = 3,
    }
}
