/*
 * Plain data holder for a domain account's credentials and display settings; its strings start
 * empty, not null.
 */
namespace ELDANOR.Common
{
    public class DomainAccount
    {
        public int ID;
        public string Username = "";
        public string Password = "";
        public bool ShowOnWeb = false;
        public string Domain = "";
        public string Description = "";
        public string MailServer = "";
        public string DisplayNameOnWeb = "";
    }
}
