/*
 * Object kinds a reference can point to, valued 0 to 14.
 */
namespace ELDANOR.Common.OneRoster
{
    public enum GUIDRefType
    {
        academicSession,
        category,
        /// <summary>
        /// The @ prefix lets the keyword class serve as a member name; ToString still returns
        /// "class".
        /// </summary>
        @class,
        course,
        demographics,
        enrollment,
        gradingPeriod,
        lineItem,
        org,
        resource,
        result,
        student,
        teacher,
        term,
        user
    }
}
