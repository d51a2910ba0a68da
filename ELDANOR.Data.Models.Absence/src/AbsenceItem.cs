/*
 * Extends AbsenceRegistration with a student's names, picture strings in several sizes, an absence
 * reason, and lists of SMS messages and notes.
 */
using System.Collections.Generic;

namespace ELDANOR.Data.Models.Absence
{
    public class AbsenceItem : AbsenceRegistration
    {
        public string UserName { get; set; }
        public string FirstName { get; set; }
        public string LastName { get; set; }
        /// <summary>
        /// TextMessages and Notes have no initializer, so they are null until a list is assigned.
        /// </summary>
        public List<AbsenceSms> TextMessages { get; set; }
        public List<AbsenceNote> Notes { get; set; }
        public string Picture { get; set; }
        public string PictureSmall { get; set; }
        public string PictureMedium { get; set; }
        public string PictureLarge { get; set; }
        public string AbsenceReason { get; set; }
        /// <summary>
        /// Passes all three values to the base constructor, which stores them in SLI_ID, TooLate
        /// and Status.
        /// </summary>
        public AbsenceItem(string sliId, string tooLate, int absenceStatus) : base(sliId, tooLate, absenceStatus)
        {
        }
    }
}
