/*
 * Kinds of SMS entry, numbered implicitly from 0 to 18 in declaration order, from Custom at 0 to
 * WelcomeSmsMail at 18. Inserting or reordering members shifts every value after the change.
 */
namespace ELDANOR.Common.SMS
{
    public enum EntryTypes
    { 
        Custom,
        Predefined,
        WelcomeSms,
        Alarm,
        ManuelIllegal,
        ManuelTooLate,
        ManuelLegal,
        SmsReceivedOk,
        CardIllegal,
        CardLegal,
        CardNoCheckout,
        CardTooLate,
        SmsReceivedInsideIgnoreWindow,
        SmsReceivedLateValidForTomorrow,
        SmsReceivedLateNotValidForTomorrow,
        SmsReceivedNotAllowed,
        SmsReceivedNotRegisteredCorrectly,
        AbsenceMonitoring,
        WelcomeSmsMail
    }

}
