/*
 * OneRoster major status codes: success is 0 and the default, and failure is 1.
 */
namespace ELDANOR.Common.OneRoster
{
    public enum CodeMajor
    {
        success,
        failure
    }
}
