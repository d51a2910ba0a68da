/*
 * Tests for how ELDANORException builds its message and code, how bare web addresses become anchor
 * tags, which SQL expressions the LMS column combinations produce, and what messages the OneRoster
 * validation attributes return. The OneRoster tests run the attributes through
 * System.ComponentModel.DataAnnotations on a private Course class. Each of them calls
 * SubjectCodes.Initialize itself, so neither test depends on the other having run first.
 */
using System;
using System.ComponentModel.DataAnnotations;
using ELDANOR;
using ELDANOR.Common;
using ELDANOR.Common.LMS;
using ELDANOR.Data.Models.ThirdParty.OneRoster.Validators;
using ELDANOR.Data.Models.ThirdParty.OneRoster.Vocabulary;
using Xunit;

namespace ELDANOR.Tests
{
    public class ELDANORExceptionTests
    {
        [Fact]
        public void CodeGivesWrittenTextOrItsName()
        {
            var notFound = new ELDANORException(ELDANORExceptionCode.UserNotFound);
            Assert.Equal("User not found", notFound.Message);
            Assert.Equal(ELDANORExceptionCode.UserNotFound, notFound.ExceptionCode);
            // A code with no written text gives its enum name as the message, and a number outside
            // the enum, such as 99, gives just its digits.
            Assert.Equal("LogOK", new ELDANORException(ELDANORExceptionCode.LogOK).Message);
            Assert.Equal("99", new ELDANORException((ELDANORExceptionCode)99).Message);
        }

        [Fact]
        public void FormatConstructorsFillPlaceholdersAndKeepCode()
        {
            var inner = new InvalidOperationException("inner");
            var ex = new ELDANORException("User {0} in {1}", inner, ELDANORExceptionCode.NotFound, "bob", "dom");
            Assert.Equal("User bob in dom", ex.Message);
            Assert.Same(inner, ex.InnerException);
            Assert.Equal(ELDANORExceptionCode.NotFound, ex.ExceptionCode);
            // The message-only constructor leaves the code at Success (0).
            Assert.Equal(ELDANORExceptionCode.Success, new ELDANORException("plain").ExceptionCode);
            // The format string asks for argument index 1 but only index 0 exists, so
            // string.Format throws FormatException inside the constructor.
            Assert.Throws<FormatException>(() => new ELDANORException("{1}", "only one"));
        }
    }

    public class ConvertLinksToHrefTests
    {
        [Fact]
        public void BareUrlsBecomeLinksAndLinksStay()
        {
            Assert.Equal("See <a href=\"http://www.example.com\" target=\"_blank\">www.example.com</a> now",
                GlobalELDANORVariables.ConvertLinksToHref("See www.example.com now"));
            Assert.Equal("<a href=\"https://a.dk/x\" target=\"_blank\">https://a.dk/x</a> and <a href=\"http://b.dk\" target=\"_blank\">http://b.dk</a>",
                GlobalELDANORVariables.ConvertLinksToHref("https://a.dk/x and http://b.dk"));
            const string linked = "<a href=\"http://c.dk\">http://c.dk</a>";
            // Text that is already inside an anchor comes back unchanged, with no second link
            // wrapped around it.
            Assert.Equal(linked, GlobalELDANORVariables.ConvertLinksToHref(linked));
        }
    }

    public class LMSStringsTests
    {
        [Fact]
        public void CombinationsBuildTheirSqlExpression()
        {
            // IsNull turns each NULL column into an empty string, because in SQL Server a NULL on
            // either side of + makes the whole result NULL.
            Assert.Equal("(IsNull(S.ActivityDescription, '') + ' (' + IsNull(S.ActivityDisplayName, '') + ')')",
                LMSStrings.ActivitySetNeedToBeUpdated(ActivityCombinations.Description_DisplayName, "S"));
            Assert.Equal("(S.ActivityDisplayName)", LMSStrings.ActivitySetNeedToBeUpdated(ActivityCombinations.DisplayName, "S"));
            Assert.Equal("(T.Aktivitet + '_' + T.Skolefag)",
                LMSStrings.CourseSetNeedToBeUpdated(CourseCombinations.ActivityID_CourseID, "T"));
            Assert.Contains("Convert(Date, Aktiviteter_StartDato, 105) As Activity_StartDate", LMSStrings.LMSIncludeStudentFieldsSites);
        }

        [Fact]
        public void UnknownCombinationThrows()
        {
            // Casting 99 gives a value that no case handles, so each builder falls through to
            // NotSupportedException.
            Assert.Throws<NotSupportedException>(() => LMSStrings.ActivitySetNeedToBeUpdated((ActivityCombinations)99, "S"));
            Assert.Throws<NotSupportedException>(() => LMSStrings.CourseSetNeedToBeUpdated((CourseCombinations)99, "S"));
        }
    }

    public class OneRosterValidationTests
    {
        private class Course
        {
            [SubjectCodes] public string[] SubjectCodes { get; set; }
            [Grades] public string[] Grades { get; set; }
            [NotEmptyArray] public string[] Classes { get; set; }
            [NotEmptyCollection] public System.Collections.Generic.List<string> Terms { get; set; }
        }

        private static string[] Errors(Course course)
        {
            var results = new System.Collections.Generic.List<ValidationResult>();
            // The true argument makes every property attribute run; with false, TryValidateObject
            // checks only [Required].
            Validator.TryValidateObject(course, new ValidationContext(course), results, true);
            return results.ConvertAll(r => r.ErrorMessage).ToArray();
        }

        [Fact]
        public void ValidCourseHasNoErrors()
        {
            SubjectCodes.Initialize();
            Assert.Equal("Algebra I", SubjectCodes.SubjectMap["02052"]);
            // "Other" is accepted as a grade next to the two-digit "09".
            var course = new Course { SubjectCodes = new[] { "02052", "03051" }, Grades = new[] { "09", "Other" }, Classes = new[] { "c1" }, Terms = new System.Collections.Generic.List<string> { "t1" } };
            Assert.Empty(Errors(course));
        }

        [Fact]
        public void EachRuleRejectsItsBadValue()
        {
            SubjectCodes.Initialize();
            var course = new Course { SubjectCodes = new[] { "99999" }, Grades = new[] { "9" }, Classes = new string[0], Terms = new System.Collections.Generic.List<string>() };
            // The test expects one message per property, in the order the properties are declared;
            // "9" fails where "09" passes.
            Assert.Equal(new[] { "Invalid subjectCode entry", "Invalid grade entry", "At least one Classes required", "At least one Terms required" }, Errors(course));
            // With every property null, the code-list rules pass, but the not-empty rules count a
            // null array or list as empty.
            Assert.Equal(new[] { "At least one Classes required", "At least one Terms required" }, Errors(new Course()));
        }
    }
}
