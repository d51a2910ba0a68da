namespace ELDANOR.Common
{
    /// <summary>
    /// ELDANOR is zero, so the default value of this type is ELDANOR.
    /// </summary>
    public enum Product
    {
        ELDANOR,
        ELDANORCloud
    }
}
