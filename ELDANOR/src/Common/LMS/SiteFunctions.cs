/*
 * Site operations. The first fifteen take implicit values from 0 to 14; the rest have explicit
 * values from 25 to 32.
 */
namespace ELDANOR.Common.LMS
{
    public enum SiteFunctions
    {
        AddLearners,
        Learners_RemoveMembers_Method_1_And_StoppedBeforeTime,
        Learners_RemoveMembers_Method_0,
        RemoveLearnersFromActiveIfDeletedFromAdminSystem,      
        Teachers_RemoveMembers,
        AddTeachers,
        AddTeachers_SQLGroups,
        Create,
        Update,
        Delete,
        UpdateURL,
        UpdateActive,
        ChangeID,
        AddTeacherGroup,
        AddLearnerGroup,
        /// <summary>
        /// The numbering jumps from 14 to 25 here, leaving 15 to 24 unassigned. The members above
        /// are implicit, so inserting one among them shifts every later value up to
        /// AddLearnerGroup.
        /// </summary>
        AddNoteBook = 25,
        AddNoteBookUsers = 26,
        DeleteNoteBook = 27,
        ReAddLearners = 28, 
        ReAddTeachers = 29, 

        CreateELDANORCourseNode = 30, 
        CreateELDANORTemplateGroupNode = 31, 
        CreateELDANORGroupNode = 32
    }
}
