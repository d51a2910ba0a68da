/*
 * Note sources numbered 0 to 4, with Teacher as the default 0.
 */
namespace ELDANOR.Common.Absence
{
    public enum NoteType
    {
        Teacher = 0,
        FromStatistics = 1,
        Counselor = 2,
        Admin = 3,
        Guardian = 4,
    }
}
