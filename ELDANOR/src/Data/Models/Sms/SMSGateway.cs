using ELDANOR.Common.SMS;

namespace ELDANOR.Data.Models.Sms
{
    /// <summary>
    /// One row of the Gateways table, as SMSGatewayServer.GetGateways reads it.
    /// </summary>
    public class SMSGateway
    {
        public int ID;
        public string URL;
        public string UserName;
        public string Password;
        public string HostName;
        public ModemTypes ModemType;
    }
}
