/*
 * User kinds with explicit values 0 to 5, with Employee as the default 0.
 */
namespace ELDANOR.Common
{
    public enum UserTypes
    {
        Employee = 0,
        Student = 1,
        MultipleUser = 2,
        GuestUser = 3,
        Observer = 4,
        Parent = 5,
    }
}
