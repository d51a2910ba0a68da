/*
 * Holds Active Directory constants as nested enums inside an otherwise empty class: access-control
 * and account flags, negative password error codes, and group-type bit flags.
 */
namespace ELDANOR
{
    public class ActiveDirectory
    {
        public ActiveDirectory()
        {
        }

        /// <summary>
        /// Several members share a number: ADS_ACETYPE_ACCESS_DENIED and
        /// ADS_ACEFLAG_OBJECT_TYPE_PRESENT are both 1. Converting 1 back to ADS therefore yields
        /// only one of these names.
        /// </summary>
        public enum ADS : int
        {
            ADS_RIGHT_DS_CONTROL_ACCESS = 0x00000100,
            ADS_ACETYPE_ACCESS_ALLOWED = 0x0,
            ADS_ACETYPE_ACCESS_DENIED = 0x1,
            ADS_ACETYPE_ACCESS_ALLOWED_OBJECT = 0x5,
            ADS_ACETYPE_ACCESS_DENIED_OBJECT = 0x6,
            ADS_ACEFLAG_INHERITED_ACE = 0x10,
            ADS_ACEFLAG_OBJECT_TYPE_PRESENT = 0x1,
            ADS_UF_ACCOUNTDISABLE = 0x0002,
        }

        public enum PasswordErrors : int
        {
            PasswordDoesNotMeetRules = -2146233087,     // The password does not meet the password policy requirements. Check the minimum password length, password complexity and password history requirements.
            WrongOldPassword = -2147023570,
            NotFound = -2147016656,                     // Objekt blev ikke fundet
            History = -2147016657,                     // Systemet kan ikke angive sidste adgangskode
        }

        public enum GroupType : int
        {    
            GROUP_TYPE_BUILTIN_LOCAL_GROUP      = 0x00000001,
            GROUP_TYPE_ACCOUNT_GROUP            = 0x00000002,
            GROUP_TYPE_RESOURCE_GROUP           = 0x00000004,
            GROUP_TYPE_UNIVERSAL_GROUP          = 0x00000008,
            GROUP_TYPE_APP_BASIC_GROUP          = 0x00000010,
            GROUP_TYPE_APP_QUERY_GROUP          = 0x00000020,
            GROUP_TYPE_SECURITY_ENABLED         = unchecked((int)0x80000000),
            /// <summary>
            /// Built as GROUP_TYPE_SECURITY_ENABLED (0x80000000) OR GROUP_TYPE_UNIVERSAL_GROUP
            /// (0x8). The high bit pushes the literal past int.MaxValue, so unchecked is needed to
            /// store it as a negative int.
            /// </summary>
            GROUP_TYPE_UNIVERSAL_SECURITY_GROUP = unchecked((int)0x80000008),
            GROUP_TYPE_GLOBAL_SECURITY_GROUP    = unchecked((int)0x80000002),
        }
    }
}
