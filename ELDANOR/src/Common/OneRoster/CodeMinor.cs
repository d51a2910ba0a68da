/*
 * OneRoster minor status codes with implicit values from 0 (full_success). Description gives the
 * text form, since ToString returns the underscored name.
 */
using System.ComponentModel;

namespace ELDANOR.Common.OneRoster
{
    public enum CodeMinor
    {
        [Description("full success")]
        full_success,
        [Description("unknown object")]
        unknown_object,
        [Description("invalid data")]
        invalid_data,
        [Description("unauthorized")]
        unauthorized ,
        /// <summary>
        /// From here on, the labels keep their underscores, so Description matches the member name.
        /// </summary>
        [Description("invalid_sort_field")]
        invalid_sort_field,
        [Description("invalid_filter_field")]
        invalid_filter_field,
        [Description("invalid_selection_field")]
        invalid_selection_field,
        [Description("invalid_blank_selection_field")]
        invalid_blank_selection_field, 
    }
}
