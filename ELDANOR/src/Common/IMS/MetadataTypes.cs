/*
 * A single member, Office365, with value 0 and a spaced display label.
 */
using System.ComponentModel;

namespace ELDANOR.Common.IMS
{
    public enum MetadataTypes
    {
        [Description("Office 365")]
        Office365
    }

}
