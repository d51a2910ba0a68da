/*
 * Five score states in alphabetical order, from exempt at 0 to submitted at 4.
 */
namespace ELDANOR.Common.OneRoster
{
    public enum ScoreStatus
    {
        exempt,
        fully_graded,
        not_submitted,
        partially_graded,
        submitted
    }
}
