/*
 * Picture privacy levels, from AllowAll at 0 (the default) to DenyAll at 2.
 */
namespace ELDANOR.Common
{
    public enum PicturePrivacySettings
    {
        AllowAll,
        AllowInternally,
        DenyAll
    }
}
