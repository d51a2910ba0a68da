/*
 * Describes one lesson event for a student: identifiers, activity and course texts, the time span,
 * an AbsenceStatusEnum status, absence and total minutes, and note fields.
 */
using System;

namespace ELDANOR.Data.Models.Absence
{
    public class AbsenceEvent
    {
        public string EventId { get; set; }
        public int ServerId { get; set; }
        /// <summary>
        /// LessonNumber is held as a string, not a number.
        /// </summary>
        public string LessonNumber { get; set; }
        public string StudentLogin { get; set; }
        public int SliId { get; set; }
        public string StudentName { get; set; }
        public string Activity { get; set; }
        public string ActivityShortDescription { get; set; }
        public string ActivityDescription { get; set; }
        public string ActivityType { get; set; }
        public string Course { get; set; }
        public string CourseDescription { get; set; }
        public string CourseShortDescription { get; set; }
        public string StudentReason { get; set; }
        public DateTime StartDate { get; set; }
        public DateTime StartTime { get; set; }
        public DateTime EndTime { get; set; }
        public AbsenceStatusEnum Status { get; set; }
        public int MinutesAbsence { get; set; }
        public int MinutesTotal { get; set; }
        public string Note { get; set; }
        public string NoteOwner { get; set; }
        /// <summary>
        /// NoteType is nullable here, unlike the int in AbsenceNote, so an event can exist with no
        /// note type at all.
        /// </summary>
        public int? NoteType { get; set; }
        public string AdminNote { get; set; }
    }
}
