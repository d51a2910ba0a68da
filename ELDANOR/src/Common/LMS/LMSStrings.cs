/*
 * Builds T-SQL text for LMS queries. The two methods turn a chosen activity or course naming
 * scheme into a parenthesised SQL expression over columns of a caller-named table. The static
 * strings hold column lists and CASE expressions that pick the same naming schemes per row from
 * the numeric columns Activity1/Activity2 or Course1/Course2 on Students. The strings are pasted
 * directly into SQL by the caller, so column names here must match the table schema exactly.
 */
using System;
using ELDANOR.Common;

namespace ELDANOR.Common.LMS
{
    public static class LMSStrings
    {
        /// <summary>
        /// Returns a SQL expression prefixed with TableName. For example, with TableName "S" and
        /// Description_DisplayName, the result is (IsNull(S.ActivityDescription, '') + ' (' +
        /// IsNull(S.ActivityDisplayName, '') + ')'). A row with description "Math" and a null
        /// display name gives "Math ()".
        /// </summary>
        public static string ActivitySetNeedToBeUpdated(ELDANOR.Common.LMS.ActivityCombinations ActivityCombination, string TableName)
        {
            switch (ActivityCombination)
            {
                case ActivityCombinations.ActivityID:
                    return "(" + TableName + ".Aktivitet)";
                case ActivityCombinations.ShortDescription:
                    return "(" + TableName + ".Kort_Betegnelse)";
                case ActivityCombinations.Description:
                    return "(" + TableName + ".ActivityDescription)";
                case ActivityCombinations.Description_DisplayName:
                    // Each part is wrapped in IsNull because SQL Server '+' concatenation would
                    // otherwise turn the whole name NULL when one column is NULL. The
                    // single-column cases are not wrapped and return NULL for a NULL column.
                    return "(IsNull(" + TableName + ".ActivityDescription, '') + ' (' + IsNull(" + TableName + ".ActivityDisplayName, '') + ')')";
                case ActivityCombinations.DisplayName_Description_ShortDescription:
                    return "(IsNull(" + TableName + ".ActivityDisplayName, '') + ' ' + IsNull(" + TableName + ".ActivityDescription, '') + ' (' + IsNull(" + TableName + ".Kort_Betegnelse, '') + ')')";
                case ActivityCombinations.Description_ShortDescription:
                    return "(IsNull(" + TableName + ".ActivityDescription, '') + ' (' + IsNull(" + TableName + ".Kort_Betegnelse, '') + ')')";
                case ActivityCombinations.DisplayName:
                    return "(" + TableName + ".ActivityDisplayName)";
                default:
                    // Any value not covered above throws rather than producing partial SQL. The
                    // message includes the value so the unsupported combination can be identified.
                    throw new NotSupportedException("Value not supported. Value = " + ActivityCombination);
            }
        }

        /// <summary>
        /// Same pattern as ActivitySetNeedToBeUpdated, but for course naming. Every case includes
        /// the Skolefag columns, and some cases combine them with activity columns.
        /// </summary>
        public static string CourseSetNeedToBeUpdated(CourseCombinations CourseCombination, string TableName)
        {
            switch (CourseCombination)
            {
                case CourseCombinations.ActivityID_CourseID:
                    // Neither column is wrapped in IsNull here, so a NULL in either Aktivitet or
                    // Skolefag makes the whole value NULL. For example, Aktivitet "A1" and
                    // Skolefag "MA" give "A1_MA".
                    return "(" + TableName + ".Aktivitet + '_' + " + TableName + ".Skolefag)";
                case CourseCombinations.ShortDescription:
                    return "(" + TableName + ".Skolefag_Kort_Betegnelse)";
                case CourseCombinations.Description:
                    return "(" + TableName + ".Skolefag_Betegnelse)";
                case CourseCombinations.Description_ActivityDisplayName:
                    return "(IsNull(" + TableName + ".SkoleFag_betegnelse, '') + ' (' + IsNull(" + TableName + ".ActivityDisplayName, '') + ')')";
                case CourseCombinations.CourseID_Description_ShortDescription:
                    return "(IsNull(" + TableName + ".SkoleFag, '') + ' ' + IsNull(" + TableName + ".SkoleFag_betegnelse, '') + ' (' + IsNull(" + TableName + ".SkoleFag_Kort_betegnelse, '') + ')')";
                case CourseCombinations.Description_ShortDescription:
                    return "(IsNull(" + TableName + ".SkoleFag_betegnelse, '') + ' (' + IsNull(" + TableName + ".SkoleFag_Kort_betegnelse, '') + ')')";
                case CourseCombinations.Activity_CourseDescription:
                    return "(IsNull(" + TableName + ".ActivityDisplayName, '') + ' - ' + IsNull(" + TableName + ".SkoleFag_betegnelse, ''))";
                case CourseCombinations.Activity_CourseShortDescription:
                    return "(IsNull(" + TableName + ".ActivityDisplayName, '') + ' - ' + IsNull(" + TableName + ".SkoleFag_Kort_betegnelse, ''))";
                case CourseCombinations.ActivityShortDescription_CourseShortDescription:
                    return "(IsNull(" + TableName + ".Kort_Betegnelse, '') + ' ' + IsNull(" + TableName + ".SkoleFag_Kort_betegnelse, ''))";
                default:
                    throw new NotSupportedException("Value not supported. Value = " + CourseCombination);
            }
        }


        /// <summary>
        /// These columns are selected from the source table. The two dates are converted to Date
        /// with style 105 and aliased as Activity_StartDate and Activity_EndDate.
        /// </summary>
        public static string LMSIncludeStudentFieldsSites =
    @"
Aktivitet, ActivityDisplayName, Kort_Betegnelse, ActivityDescription, Aktivitet_LMS, Activity_LMS_AllowRoll
, Convert(Date, Aktiviteter_StartDato, 105) As Activity_StartDate, Convert(Date, Aktiviteter_SlutDato, 105) As Activity_EndDate
, Skolefag, Skolefag_Betegnelse, Skolefag_Kort_Betegnelse, CourseLevel, SkoleFag_LMS, Course_LMS_AllowRoll
";
        /// <summary>
        /// Lists the same fields by their output names, using the aliases instead of the Convert
        /// calls, and without Aktivitet. The variant below adds Aktivitet back.
        /// </summary>
        public static string LMSIncludeStudentFieldsSitesIndex =
    @"
ActivityDisplayName, Kort_Betegnelse, ActivityDescription, Aktivitet_LMS, Activity_LMS_AllowRoll
, Activity_StartDate, Activity_EndDate
, Skolefag, Skolefag_Betegnelse, Skolefag_Kort_Betegnelse, CourseLevel, SkoleFag_LMS, Course_LMS_AllowRoll
";
        /// <summary>
        /// User columns come first, then the site list is appended after ", ". The append works
        /// only because LMSIncludeStudentFieldsSites is declared above: static initializers run in
        /// textual order. Moving this field above it would concatenate null, which leaves the site
        /// columns out silently. The text is joined once at type load, so later reassigning the
        /// site field does not change this one.
        /// </summary>
        public static string LMSIncludeStudentFieldsUsersSites =
@"
StudieNr As UserName, Convert(Date, StartDato, 105) As StartDate, Convert(Date, SlutDato, 105) As EndDate, RecordType
, PrimaryTemplate, Students.Template, PrimaryTemplateNumber, TemplateNumber
, " + LMSIncludeStudentFieldsSites;
        /// <summary>
        /// Depends on LMSIncludeStudentFieldsSitesIndex being declared first, for the same
        /// initialization-order reason as the field above.
        /// </summary>
        public static string LMSIncludeStudentFieldsUsersSitesIndex =
@"
PrimaryTemplate, Template, PrimaryTemplateNumber, TemplateNumber, Aktivitet
, " + LMSIncludeStudentFieldsSitesIndex;
        /// <summary>
        /// A short key list that uses the output aliases UserName, StartDate and EndDate instead of
        /// the source columns.
        /// </summary>
        public static string LMSIncludeStudentFieldsUsersSitesIndex3 =
@"
UserName, PrimaryTemplateNumber, TemplateNumber, Aktivitet, StartDate, EndDate
";

        /// <summary>
        /// Branches 0 to 6 build the activity names in the same order as the cases in
        /// ActivitySetNeedToBeUpdated, with Students as the table. Branch 1 wraps Kort_Betegnelse
        /// in IsNull, whereas the method returns it bare. The CASE has no ELSE, so an Activity1
        /// value outside 0 to 6 yields NULL.
        /// </summary>
        public static string ActivityAddToTable1 = @"
(Case 
when Activity1 = 0 then Students.Aktivitet
when Activity1 = 1 then IsNull(Students.Kort_Betegnelse, '')
when Activity1 = 2 then IsNull(Students.ActivityDescription, '')
when Activity1 = 3 then IsNull(Students.ActivityDescription, '') + ' (' + IsNull(Students.ActivityDisplayName, '') + ')' 
When Activity1 = 4 Then IsNull(Students.ActivityDisplayName, '') + ' ' + IsNull(Students.ActivityDescription, '') + ' (' + IsNull(Students.Kort_Betegnelse, '') + ')' 
when Activity1 = 5 then IsNull(Students.ActivityDescription, '') + ' (' + IsNull(Students.Kort_Betegnelse, '') + ')'
when Activity1 = 6 then Students.ActivityDisplayName
End)
";
        /// <summary>
        /// Identical to ActivityAddToTable1 except that it branches on Activity2, so a second
        /// activity name can be computed from a separate setting in the same row.
        /// </summary>
        public static string ActivityAddToTable2 = @"
(Case 
when Activity2 = 0 then Students.Aktivitet
when Activity2 = 1 then IsNull(Students.Kort_Betegnelse, '')
when Activity2 = 2 then IsNull(Students.ActivityDescription, '')
when Activity2 = 3 then IsNull(Students.ActivityDescription, '') + ' (' + IsNull(Students.ActivityDisplayName, '') + ')' 
When Activity2 = 4 Then IsNull(Students.ActivityDisplayName, '') + ' ' + IsNull(Students.ActivityDescription, '') + ' (' + IsNull(Students.Kort_Betegnelse, '') + ')' 
when Activity2 = 5 then IsNull(Students.ActivityDescription, '') + ' (' + IsNull(Students.Kort_Betegnelse, '') + ')'
when Activity2 = 6 then Students.ActivityDisplayName
End)
";
        /// <summary>
        /// Branches 0 to 8 follow the case order of CourseSetNeedToBeUpdated with Students as the
        /// table. A Course1 value outside 0 to 8 yields NULL, since there is no ELSE.
        /// </summary>
        public static string CourseAddToTable1 = @"
(Case 
when Course1 = 0 then Students.Aktivitet + '_' + Students.SkoleFag
when Course1 = 1 then IsNull(Students.SkoleFag_Kort_betegnelse, '')
when Course1 = 2 then IsNull(Students.SkoleFag_betegnelse, '')
when Course1 = 3 then IsNull(Students.SkoleFag_betegnelse, '') + ' (' + IsNull(Students.ActivityDisplayName, '') + ')'
When Course1 = 4 Then IsNull(Students.SkoleFag, '') + ' ' + IsNull(Students.SkoleFag_betegnelse, '') + ' (' + IsNull(Students.SkoleFag_Kort_betegnelse, '') + ')'
when Course1 = 5 then IsNull(Students.SkoleFag_betegnelse, '') + ' (' + IsNull(Students.SkoleFag_Kort_betegnelse, '') + ')'
When Course1 = 6 Then IsNull(Students.ActivityDisplayName, '') + ' - ' + IsNull(Students.SkoleFag_betegnelse, '')
when Course1 = 7 then IsNull(Students.ActivityDisplayName, '') + ' - ' + IsNull(Students.SkoleFag_Kort_betegnelse, '')
when Course1 = 8 then IsNull(Students.Kort_Betegnelse, '') + ' ' + IsNull(Students.SkoleFag_Kort_betegnelse, '')
End)
";
        /// <summary>
        /// Identical to CourseAddToTable1 except that it branches on Course2.
        /// </summary>
        public static string CourseAddToTable2 = @"
(Case 
when Course2 = 0 then Students.Aktivitet + '_' + Students.SkoleFag
when Course2 = 1 then IsNull(Students.SkoleFag_Kort_betegnelse, '')
when Course2 = 2 then IsNull(Students.SkoleFag_betegnelse, '')
when Course2 = 3 then IsNull(Students.SkoleFag_betegnelse, '') + ' (' + IsNull(Students.ActivityDisplayName, '') + ')'
When Course2 = 4 Then IsNull(Students.SkoleFag, '') + ' ' + IsNull(Students.SkoleFag_betegnelse, '') + ' (' + IsNull(Students.SkoleFag_Kort_betegnelse, '') + ')'
when Course2 = 5 then IsNull(Students.SkoleFag_betegnelse, '') + ' (' + IsNull(Students.SkoleFag_Kort_betegnelse, '') + ')'
When Course2 = 6 Then IsNull(Students.ActivityDisplayName, '') + ' - ' + IsNull(Students.SkoleFag_betegnelse, '')
when Course2 = 7 then IsNull(Students.ActivityDisplayName, '') + ' - ' + IsNull(Students.SkoleFag_Kort_betegnelse, '')
when Course2 = 8 then IsNull(Students.Kort_Betegnelse, '') + ' ' + IsNull(Students.SkoleFag_Kort_betegnelse, '')
End)
";
    }
}
