/*
 * Two setups: StandAlone is 0 and the default, and GateWayServer is 1.
 */
namespace ELDANOR.Common.SMS
{
    public enum SMSGateWaySolution
    {
        StandAlone, 
        GateWayServer
    }
}
