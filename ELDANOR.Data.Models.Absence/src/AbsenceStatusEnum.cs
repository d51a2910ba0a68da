/*
 * Four attendance states with fixed numeric values from zero to three.
 */
namespace ELDANOR.Data.Models.Absence
{
    public enum AbsenceStatusEnum
    {
        Attended = 0,
        TooLate = 1,
        ApprovedAbsence = 2,
        IllegalAbsence = 3
    }
}
