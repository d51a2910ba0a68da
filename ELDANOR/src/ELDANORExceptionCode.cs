/*
 * Numbers the outcomes ELDANORException can carry. Values run 0 to 43 and are assigned explicitly,
 * so stored numbers keep their meaning when members are reordered.
 */
namespace ELDANOR
{
    #region ELDANORExceptionCode
    public enum ELDANORExceptionCode
    {
        /// <summary>
        /// Success is 0, the enum default, so an exception created without a code reports Success.
        /// </summary>
        Success = 0,
        UserNotFound = 1,
        GroupNotFound = 2,
        SiteNotFound = 3,
        ThresholdExceeded = 4,
        AccessDenied = 5,
        MailboxSizeExceeded = 6,
        NotFound = 7,
        AllreadyExists = 8,
        VersionNotSupported = 9,
        WrongUsernameorPassword = 10,
        WrongOldPassword = 11,
        WrongPassword = 12,
        PasswordsDoNotMatch = 13,
        PasswordDoesNotMeetRules = 14,
        LicenseExpiration = 15,
        LicenseExpired = 16,
        PathNotFound = 17,
        BadRequest = 18,
        FileNotFound = 19,
        FolderNotFound = 20,
        NoteBookNotFound = 21,
        PermissionNotFound = 22,
        NotUpdated = 23,
        ChangePasswordAtNextlogon = 24,
        /// <summary>
        /// Codes with no text case in GenerateExceptionMessage, such as this one, use their member
        /// name as the exception message.
        /// </summary>
        UnexpectedError = 25,
        ServerError = 26,
        InvalidInput = 27,
        InvalidLicense = 28,
        SqlNoDataFound = 29,
        SqlError = 30,
        Unauthorized = 31,
        Forbidden = 32,
        Timeout = 33,
        NoNetworkAvailable = 34,
        NoInput = 35,
        SuccessCreated = 36,
        SuccessDelete = 37,
        UserNotFoundInEldanor = 38,
        UserDisabled = 39,
        UserIsLocked = 40,
        LogOK = 41,
        Domain_does_not_exist_in_ELDANOR = 42,
        CannotDecryptPassword = 43,
    }
    #endregion
}
