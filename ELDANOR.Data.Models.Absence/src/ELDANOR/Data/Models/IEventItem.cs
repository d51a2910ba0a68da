/*
 * Contract for items that carry an admin server id, a timetable id and an absence reason.
 */
namespace ELDANOR.Data.Models
{
    public interface IEventItem
    {
        int AdminServerId { get; set; }
        string TimetableId { get; set; }
        string AbsenceReason { get; set; }
    }
}
