/*
 * Holds an Identifier string together with a Type string.
 */
namespace ELDANOR.Data.Models.ThirdParty.OneRoster
{
    public class UserId
    {
        public string Type { get; set; }
        public string Identifier { get; set; }
    }
}
