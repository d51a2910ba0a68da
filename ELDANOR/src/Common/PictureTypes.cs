/*
 * Picture kinds numbered 0 to 5, with WebProfilePicture as the default 0.
 */
namespace ELDANOR.Common
{
    public enum PictureTypes
    {
        WebProfilePicture,
        Original,
        OriginalRejected,
        OriginalPending,
        NoPicture,
        Employee
    }

}
