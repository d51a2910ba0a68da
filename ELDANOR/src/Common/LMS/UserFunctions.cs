/*
 * User and group operations numbered implicitly from 0 in declaration order, from
 * PasswordNeverExpires at 0 to CreateELDANORGroupNode at 32.
 */
namespace ELDANOR.Common.LMS
{
    public enum UserFunctions
    {
        PasswordNeverExpires,
        StrongPassword,
        MailboxLanguage,
        MailboxTimeZone,
        CalendarRights,
        SetMailAddress,
        MailForward,
        License,
        CreateGroups,
        GetGroupUPN,
        CleanUpGroups, 
        DeleteGroups, 
        AddGroupMembers,
        RemoveGroupMembers,
        CreateTemplateGroups,
        GetTemplateGroupUPN,
        DeleteTemplateGroups,
        AddTemplateGroupMembers,
        RemoveTemplateGroupMembers,
        ReplyToAll,
        PrivateMailForward,
        Enable,
        Disable,
        Update,
        Delete,
        ChangeID,
        UploadPicture,
        CreateUserDrive, 
        AddressBookPolicy,

        Add, 

        /// <summary>
        /// These three come out as 30, 31 and 32, the same values SiteFunctions gives explicitly to
        /// members with these names. Adding or removing any member above changes them.
        /// </summary>
        CreateELDANORCourseNode,
        CreateELDANORTemplateGroupNode,
        CreateELDANORGroupNode
    }
}
