/*
 * Card servers numbered from 1, so 0 matches none; Description holds each display label.
 */
namespace ELDANOR.Common.Absence
{
    public enum CardServers
    {
        [System.ComponentModel.Description("Buanco")]
        Buanco = 1,
        [System.ComponentModel.Description("inLogic")]
        inLogic = 2,
        [System.ComponentModel.Description("inLogic QR")]
        inLogicQR = 3
    }
}
