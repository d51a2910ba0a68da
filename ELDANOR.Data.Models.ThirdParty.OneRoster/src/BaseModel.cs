namespace ELDANOR.Data.Models.ThirdParty.OneRoster
{
    /// <summary>
    /// Base of the OneRoster models.
    /// </summary>
    public abstract class BaseModel
    {
    }

    /// <summary>
    /// A OneRoster user, linked by UserAgent and UserOrg.
    /// </summary>
    public class user : BaseModel
    {
    }

    /// <summary>
    /// A OneRoster organisation, linked by UserOrg.
    /// </summary>
    public class org : BaseModel
    {
    }
}
