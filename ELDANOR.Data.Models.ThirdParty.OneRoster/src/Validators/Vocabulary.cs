using System.ComponentModel.DataAnnotations;
using System.Linq;
using ELDANOR.Common.OneRoster;

using ELDANOR.Data.Models.ThirdParty.OneRoster.Vocabulary;

namespace ELDANOR.Data.Models.ThirdParty.OneRoster.Validators
{
    public class SubjectCodesAttribute : ValidationAttribute
    {
        /// <summary>
        /// Passes only when every entry is a key loaded by SubjectCodes.Initialize; an empty or unset
        /// array passes.
        /// </summary>
        protected override ValidationResult IsValid(object value, ValidationContext validationContext)
        {
            var subjects = value as string[];
            // An unset (null) value passes; any other value that is not a string array makes All throw.
            bool containsAll = value == null || subjects.All((subjectCode) => SubjectCodes.SubjectMap.Keys.Contains(subjectCode));
            if (containsAll)
            {
                return ValidationResult.Success;
            }
            return new ValidationResult("Invalid subjectCode entry");
        }
    }
    
    public class GradesAttribute : ValidationAttribute
    {
        /// <summary>
        /// Passes only when every entry is in Grades.Members; an empty or unset array passes.
        /// </summary>
        protected override ValidationResult IsValid(object value, ValidationContext validationContext)
        {
            var grades = value as string[];
            // An unset (null) value passes; any other value that is not a string array makes All throw.
            bool containsAll = value == null || grades.All((grade) => Grades.Members.Contains(grade));
            if (containsAll)
            {
                return ValidationResult.Success;
            }
            return new ValidationResult("Invalid grade entry");
        }
    }
}
