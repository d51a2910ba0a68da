/*
 * Request to attach one AbsenceNote to a list of timetable items for the student given by SliId.
 */
using System.Collections.Generic;

namespace ELDANOR.Data.Models.Absence
{
    public class CreateNoteCommand
    {
        public List<TimetableItem> TimetableItems { get; set; }
        public AbsenceNote Note { get; set; }
        public string SliId { get; set; }
    }
}
