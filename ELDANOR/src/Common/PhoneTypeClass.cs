/*
 * Phone kinds numbered 0 to 3 in declaration order.
 */
namespace ELDANOR.Common
{
    public enum PhoneTypeClass
    {
        Unspecified,   //Default
        Iphone,
        Android,
        WindowsPhone
    }
}
