namespace ELDANOR.Data.Models.Absence
{
    /// <summary>
    /// One lesson of a student's timetable, listed by AbsenceStatistic and CreateNoteCommand.
    /// </summary>
    public class TimetableItem
    {
    }
}
