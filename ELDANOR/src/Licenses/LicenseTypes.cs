/*
 * Licensable features, each with an explicit number and a Description that holds its display
 * label; the label has to be read through reflection, since ToString returns the member name.
 * Members run roughly in alphabetical order, while values are scattered across 0 to 112 and 1112
 * to 1140, so declaration order says nothing about the numbers. UserManagement is 0 and is
 * therefore the default value. Several labels differ from their member names, and two members
 * share one label.
 */
using System.ComponentModel;

namespace ELDANOR.Licenses
{
    public enum LicenseTypes
    {
        [Description("UserManagement")]
        UserManagement = 0,

        [Description("Absence")]
        Absence = 1,

        [Description("Absence Cards")]
        Absence_Cards = 2,

        [Description("Absence Extended")]
        Absence_Extended = 3,

        /// <summary>
        /// The label "ELDANOR Web" does not follow from the member name. Look members up by name or
        /// value, not by guessing the label text.
        /// </summary>
        [Description("ELDANOR Web")]
        Activity_Web = 80,

        /// <summary>
        /// A member inserted here without a value would get 81 (80 + 1), the same as
        /// AddUser_GroupFolders. C# accepts duplicate enum values without error, so give every new
        /// member an explicit number.
        /// </summary>
        [Description("AD Attributes")]
        AD_Attributes = 4,

        [Description("AddUser")]
        AddUser = 1119,

        /// <summary>
        /// Its label, "Group folder", is close to GroupFolder's "Group folder creation", but the
        /// two members have distinct values, 81 and 89.
        /// </summary>
        [Description("Group folder")]
        AddUser_GroupFolders = 81,

        [Description("APCOA")]
        APCOA = 1130,

        [Description("App - Absence")]
        App_Absence = 6,

        [Description("App - Basic")]
        App_Basic = 7,

        [Description("Axpoint")]
        Axpoint = 1132,

        [Description("Bibliomatik")]
        Bibliomatik = 8,

        [Description("Boss")]
        Boss = 9,

        [Description("Buanco")]
        Buanco = 10,

        [Description("Business Function descriptions")]
        Business_Function_descriptions = 82,

        [Description("Canvas")]
        Canvas = 1118,

        [Description("CasePoint")]
        CasePoint = 13,

        [Description("CSV Export")]
        CSV_Export = 14,

        /// <summary>
        /// The label is "User lock", not a form of the member name.
        /// </summary>
        [Description("User lock")]
        Disable_Enable_Users = 83,

        [Description("edCom")]
        edCom = 1133,

        [Description("Elbek & Vejrup - Fagsystem")]
        Elbek_og_Vejrup_Fagsystem = 15,

        [Description("Elearningforce Sharepoint LMS")]
        Elearningforce = 16,
                
        [Description("Elevplan")]
        Elevplan = 17,

        [Description("Employee Sick")]
        Employee_Sick = 18,

        [Description("Exam")]
        Exam = 19,

        /// <summary>
        /// The label is "Exchange Reviewer", although the member name speaks of calendar rights.
        /// </summary>
        [Description("Exchange Reviewer")]
        Exchange_calendar_rights = 20,

        [Description("Export pictures to admin systems")]
        Export_pictures_to_admin_systems = 87,

        [Description("Export user info to admin systems")]
        Export_user_info_to_admin_systems = 88,

        [Description("Fronter")]
        Fronter = 23,

        [Description("General")]
        General = 1123,

        [Description("GetStudents")]
        GetStudents = 1122,

        /// <summary>
        /// The label "Timetable" is also used by Skemabrikker (97). Mapping this label back to a
        /// member is ambiguous, and a first-match search returns whichever of the two it reaches
        /// first.
        /// </summary>
        [Description("Timetable")]
        GetTimeTable = 1121,

        [Description("Google Apps")]
        Google_Apps = 25,

        [Description("Google Apps Drive")]
        Google_Apps_Drive = 26,

        [Description("Google Apps WebSites")]
        Google_Apps_WebSites = 27,

        [Description("Google Classroom")]
        Google_Classroom = 1124,

        [Description("Grades")]
        Grades = 28,

        [Description("Group folder creation")]
        GroupFolder = 89,

        [Description("Guest Users")]
        Guest_Users = 31,

        [Description("Indtast CPR")]
        Indtast_CPR = 90,

        [Description("Integra")]
        Integra = 32,

        [Description("Internet Block")]
        Internet_Block = 33,

        [Description("IT Rules")]
        IT_Rules = 34,

        [Description("Kiosk")]
        Kiosk = 35,

        [Description("Links")]
        Links = 91,

        [Description("Merge Letters")]
        Merge_List_Web = 92,

        [Description("Moodle")]
        Moodle = 37,

        [Description("Moodle Cohorts")]
        Moodle_Cohorts = 1136,

        /// <summary>
        /// The label is "Fileserver transfer", unrelated to the member name.
        /// </summary>
        [Description("Fileserver transfer")]
        MoveUserDirs = 94,

        [Description("Multiple Users")]
        Multiple_Users = 38,

        [Description("Office 365")]
        Office_365 = 39,

        [Description("Office 365 SharePoint")]
        Office_365_SharePoint = 40,

        [Description("OneNote Class Notebook")]
        OneNote_Class_Notebook = 1128,

        [Description("PaperCut")]
        PaperCut = 42,

        [Description("ParkZone")]
        ParkZone = 1116,

        [Description("PAS")]
        PAS = 43,

        [Description("Password expiration")]
        Password_expiration = 44,

        [Description("Password Sync - Active Directory")]
        Password_Sync_Active_Directory = 47,

        [Description("Password Sync - Don't show current")]
        Password_Sync_Dont_show_current = 1114,

        [Description("Password Sync - Google Apps")]
        Password_Sync_Google_Apps = 48,

        [Description("Password Sync - Lectio")]
        Password_Sync_Lectio = 49,

        [Description("Password Sync - Office 365")]
        Password_Sync_Office_365 = 50,

        [Description("Password Sync - UNI-C")]
        Password_Sync_UNI_C = 51,

        [Description("PCounter")]
        PCounter = 52,

        [Description("Photo booth")]
        Photo_booth = 1117,

        [Description("Powersave")]
        Powersave = 53,

        [Description("PURE")]
        PURE = 54,

        [Description("ReIndex")]
        ReIndex = 55,

        /// <summary>
        /// The labels of this member and the next cross over: Reset_Password is "Password
        /// Self-service", while Reset_Password_4_Others is "Password reset".
        /// </summary>
        [Description("Password Self-service")]
        Reset_Password = 95,

        [Description("Password reset")]
        Reset_Password_4_Others = 96,

        [Description("Safeticket")]
        Safeticket = 56,

        [Description("Scyllabus")]
        Scyllabus = 1131,

        [Description("Selfie")]
        Selfie = 112,

        [Description("Timetable")]
        Skemabrikker = 97,

        [Description("Exchange Timetable blocks")]
        Skemabrikker_Exchange = 98,

        [Description("Office 365 Timetable blocks")]
        Skemabrikker_LiveAtEdu = 99,

        [Description("Skift Kodeord")]
        Skift_Kodeord = 100,

        [Description("Skolebordet")]
        Skolebordet = 57,

        [Description("SLI")]
        SLI = 58,

        [Description("SLS")]
        SLS = 59,

        [Description("SMS Alert")]
        SMS_Alert = 61,

        [Description("SMS Timetable")]
        SMS_Schema = 101,

        [Description("SMS Password")]
        SMS_Server_Change_Password = 102,

        [Description("SMS Subscription")]
        SMS_Subscription = 63,

        /// <summary>
        /// The label is just "SMS", shorter than the member name.
        /// </summary>
        [Description("SMS")]
        SMS_Web = 103,

        [Description("SMS Webservice")]
        SMS_Webservice = 1129,

        [Description("SMS Welcome")]
        SMS_Welcome = 65,

        [Description("SSO")]
        SSO = 1126,

        [Description("Student Card")]
        Student_Card = 1115,

        [Description("Study Quiz")]
        Study_Quiz = 66,

        [Description("TimeEdit")]
        TimeEdit = 106,

        [Description("TimeTable Google Apps")]
        TimeTable_Google_Apps = 68,

        [Description("TimeTable Homework")]
        TimeTable_Homework = 1113,

        [Description("UCFMD")]
        UCFMD = 69,

        [Description("ELDANOR Cloud")]
        ELDANOR_Cloud = 107,

        [Description("ELDANOR Dashboard")]
        ELDANOR_Dashboard = 1125,

        [Description("ELDANOR Professional")]
        ELDANOR_Professional = 104,

        [Description("Office 365 ELDANOR SharePoint Portal")]
        ELDANOR_Sharepoint_Portal = 1112,

        [Description("Unik Pine Tree - DAM")]
        Unik_Pine_Tree_DAM = 72,

        /// <summary>
        /// The labels here and on UNI_Sync do not follow the member names: "UNI-C Data Provider"
        /// and "UNI-Login".
        /// </summary>
        [Description("UNI-C Data Provider")]
        UNI_Login_Data_Provider = 108,

        [Description("UNI-Login")]
        UNI_Sync = 109,

        [Description("UserInfo")]
        UserInfo = 75,

        [Description("Web Timetable")]
        Web_Skema = 111,

        [Description("WebUntis")]
        WebUntis = 1134,

        [Description("Webservices data export")]
        Webservices_data_export = 77,

        [Description("Welcome")]
        Welcome = 78,

        [Description("Windows Phone")]
        Windows_Phone = 1127,

        [Description("DocuNote")]
        DocuNote = 1137,

        [Description("itslearning")]
        itslearning = 1138,

        [Description("Office 365 Teams")]
        Office_365_Teams = 1139,

        /// <summary>
        /// Highest value, 1140, so a member added after it without a value would get 1141. The
        /// trailing comma lets new members be appended without editing this line.
        /// </summary>
        [Description("City Parking")]
        CityParking = 1140,
    }
}
