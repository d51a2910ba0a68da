/*
 * Password systems, with None at 0, so a default value means none is set.
 */
namespace ELDANOR.Common
{
    public enum PasswordSystemsName
    {
        None,
        ActiveDirectory,
        UNIC,
        LiveAtEdu,
        Fronter,
        Lectio,
        GoogleApps,
        ELDANORServers,
        Office365
    }
}
