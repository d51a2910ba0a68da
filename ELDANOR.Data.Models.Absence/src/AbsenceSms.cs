/*
 * One received SMS: keyword, message text, and receive and valid timestamps, all held as strings.
 */
namespace ELDANOR.Data.Models.Absence
{
    public class AbsenceSms
    {
        public string SmsKeyword { get; set; }
        public string SmsMessage { get; set; }
        public string SmsReceiveTimestamp { get; set; }
        public string SmsValidTimestamp { get; set; }
    }
}
