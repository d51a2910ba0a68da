/*
 * Picture sizes whose values carry the size number 64, 128 or 256; Original is 0.
 */
namespace ELDANOR.Common
{
    public enum PictureSize
    {
        Original = 0,
        Small = 64,
        Medium = 128,
        Large = 256
    }

}
