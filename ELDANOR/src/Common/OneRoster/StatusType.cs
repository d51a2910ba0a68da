/*
 * Record states: active is 0 and the default, tobedeleted is 1, and inactive is 2.
 */
namespace ELDANOR.Common.OneRoster
{
    public enum StatusType
    {
        active,
        tobedeleted,
        inactive
    }
}
