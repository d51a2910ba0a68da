/*
 * Carries an ELDANORExceptionCode alongside the normal exception message. Constructors that
 * receive only a code build the message through GenerateExceptionMessage. Format-style
 * constructors run string.Format on the message and its arguments. Constructors without a code
 * leave ExceptionCode at 0, which is Success, so callers cannot tell "no code" from Success.
 */
using System;

namespace ELDANOR
{
    [Serializable()]
    public class ELDANORException : System.Exception
    {
        /// <summary>
        /// Stays at the enum default, Success, unless one of the code-taking constructors sets it.
        /// </summary>
        public ELDANORExceptionCode ExceptionCode;

        public ELDANORException()
        {
        }

        public ELDANORException(string message)
            : base(message)
        {

        }

        /// <summary>
        /// A literal brace in the format text must be doubled, or string.Format throws a
        /// FormatException while this exception is being constructed. When the only argument is a
        /// string, the compiler chooses the single-message constructor instead of this one.
        /// </summary>
        public ELDANORException(string format, params object[] args)
            : base(string.Format(format, args))
        {

        }

        /// <summary>
        /// Passing an Exception as the second argument binds here rather than to the params
        /// overload, so it becomes InnerException instead of a format argument.
        /// </summary>
        public ELDANORException(string message, Exception innerException)
            : base(message, innerException)
        {

        }

        public ELDANORException(string format, System.Exception innerException, ELDANORExceptionCode ExceptionCode, params object[] args)
            : base(string.Format(format, args), innerException)
        {

            this.ExceptionCode = ExceptionCode;
        }

        public ELDANORException(string Message, System.Exception innerException, ELDANORExceptionCode ExceptionCode)
            : base(Message, innerException)
        {
            this.ExceptionCode = ExceptionCode;
        }

        public ELDANORException(string Message, ELDANORExceptionCode ExceptionCode)
            : base(Message )
        {
            this.ExceptionCode = ExceptionCode;
        }

        public ELDANORException(ELDANORExceptionCode ExceptionCode)
            : base(GenerateExceptionMessage(ExceptionCode))
        {
            this.ExceptionCode = ExceptionCode;
        }
        public ELDANORException(ELDANORExceptionCode ExceptionCode, System.Exception innerException)
            : base(GenerateExceptionMessage(ExceptionCode), innerException)
        {
            this.ExceptionCode = ExceptionCode;
        }

        /// <summary>
        /// Known codes get fixed English text. Any other code falls back to its enum name; for
        /// example, LicenseExpired gives the message "LicenseExpired".
        /// </summary>
        private static string GenerateExceptionMessage(ELDANORExceptionCode ExceptionCode)
        {
            String Message = "";
            switch (ExceptionCode)
            {
                case ELDANORExceptionCode.UserNotFound:
                    Message = "User not found";
                    break;
                case ELDANORExceptionCode.GroupNotFound:
                    Message = "Group not found";
                    break;
                case ELDANORExceptionCode.NotFound:
                    Message = "Object not found";
                    break;
                case ELDANORExceptionCode.SiteNotFound:
                    Message = "Site not found";
                    break;
                case ELDANORExceptionCode.AccessDenied:
                    Message = "Access denied";
                    break;
                case ELDANORExceptionCode.FolderNotFound:
                    Message = "Folder not found";
                    break;
                case ELDANORExceptionCode.FileNotFound:
                    Message = "File not found";
                    break;
                case ELDANORExceptionCode.ThresholdExceeded:
                    Message = "Threshold exceeded";
                    break;
                case ELDANORExceptionCode.WrongOldPassword:
                    Message = "The old password is incorrect";
                    break;
                case ELDANORExceptionCode.PermissionNotFound:
                    Message = "Permission not found";
                    break;
                case ELDANORExceptionCode.NotUpdated:
                    Message = "Record was not updated";
                    break;
                default:
                    Message = ExceptionCode.ToString();
                    break;

            }
            return Message;
        }
    }
}
