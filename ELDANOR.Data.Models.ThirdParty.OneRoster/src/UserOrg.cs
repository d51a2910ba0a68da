/*
 * Joins a user to an org, keeping each key string beside its navigation property.
 */
namespace ELDANOR.Data.Models.ThirdParty.OneRoster
{
    public class UserOrg : BaseModel
    {
        public string UserId { get; set; }
        public user User { get; set; }
        public string OrgId { get; set; }
        public org Org { get; set; }
    }
}
