/*
 * Two validation attributes reject a member that is null, of the wrong kind or has no elements,
 * and name the member in the error. One accepts only arrays; the other accepts any non-generic
 * ICollection.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace ELDANOR.Data.Models.ThirdParty.OneRoster.Validators
{
    public class NotEmptyArrayAttribute : ValidationAttribute
    {
        protected override ValidationResult IsValid(object value, ValidationContext validationContext)
        {
            var array = value as Array;
            // A null or non-array value counts as empty.
            if (array == null || array.Length == 0)
            {
                // The message uses MemberName, so a member named grades gives "At least one grades
                // required".
                return new ValidationResult($"At least one {validationContext.MemberName} required");
            }
            return ValidationResult.Success;
        }
    }
    
    public class NotEmptyCollectionAttribute : ValidationAttribute
    {
        protected override ValidationResult IsValid(object value, ValidationContext validationContext)
        {
            // List<T> implements ICollection and is counted, while a bare IEnumerable is not and
            // fails.
            var collection = value as System.Collections.ICollection;
            // A null or non-ICollection value counts as empty.
            if (collection == null || collection.Count == 0)
            {
                return new ValidationResult($"At least one {validationContext.MemberName} required");
            }
            return ValidationResult.Success;
        }
    }
}
