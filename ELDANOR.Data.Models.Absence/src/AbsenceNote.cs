/*
 * One note on an absence; its create time and date are strings, and NoteType is a non-nullable
 * int.
 */
namespace ELDANOR.Data.Models.Absence
{
    public class AbsenceNote
    {
        public string NoteCreateTime { get; set; }
        public string NoteMessage { get; set; }
        public string NoteDate { get; set; }
        public int NoteType { get; set; }
        public string NoteOwner { get; set; }
        public string NoteOwnerDomain { get; set; }
    }
}
