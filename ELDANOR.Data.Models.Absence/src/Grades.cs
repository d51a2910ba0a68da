/*
 * One grade entry: the due date both as a DateTime and as preformatted text, descriptions of
 * evaluation form, education and course, and the grade's value and type.
 */
using System;

namespace ELDANOR.Data.Models.Absence
{
    public class Grades
    {
        public int Id { get; set; }
        public DateTime DueDate { get; set; }
        public string FormattedDueDate { get; set; }
        public string EvaluationFormDescription { get; set; }
        public string EducationDescription { get; set; }
        public string CourseDescription { get; set; }
        public string CourseLevel { get; set; }
        public string GradeValue { get; set; }
        public string GradeType { get; set; }
        public string GradeTypeDescription { get; set; }
    }


}
