/*
 * Modem kinds numbered 0 to 2; only inLogicModem carries a Description label.
 */
using System.ComponentModel;

namespace ELDANOR.Common.SMS
{
    

    public enum ModemTypes
    {
        iSMS, 
        FoxBox,
        [Description("inLogic Modem")]
        inLogicModem

    }
}
