/*
 * Links two users as subject and agent; each id string is tied by ForeignKey to the user
 * navigation property beside it.
 */
using System.ComponentModel.DataAnnotations.Schema;

namespace ELDANOR.Data.Models.ThirdParty.OneRoster
{
    public class UserAgent : BaseModel
    {
        public string SubjectUserId { get; set; }
        [ForeignKey("SubjectUserId")]
        public user Subject { get; set; }
        public string AgentUserId { get; set; }
        [ForeignKey("AgentUserId")]
        public user Agent { get; set; }
    }
}
