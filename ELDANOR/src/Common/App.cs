/*
 * Declares the enums for the app menus and their view options. Each MenuType member carries
 * display text through Description, plus its allowed license types through the attributes in
 * ELDANOR.EnumAttributes. Some members also name allowed user types. These attribute values can be
 * read by reflection from the enum fields. StudentCardViewType and GradesViewType are plain
 * numbered choices, each with Description text.
 */
using System;
using System.ComponentModel;
using ELDANOR.Common;
using ELDANOR.Licenses;

namespace ELDANOR.Common
{
    #region ELDANOR App
    /// <summary>
    /// Enumerator der repræsenterer de forskellige applikationer i ELDANOR2
    /// </summary>
    public class App
    {

        /// <summary>
        /// Menu i den pågældende app
        /// </summary>
        public enum MenuType
        {

            [Description("News")]
            [ELDANOR.EnumAttributes.AllowedLicenseType(new Licenses.LicenseTypes[] { Licenses.LicenseTypes.App_Basic })]
            News = 0,
            [Description("Grades")]
            [ELDANOR.EnumAttributes.AllowedLicenseType(new Licenses.LicenseTypes[] { Licenses.LicenseTypes.App_Basic })]
            [ELDANOR.EnumAttributes.AllowedUserTypes(new UserTypes[] { UserTypes.Student })]
            Grades = 1,
            [Description("Timetable")]
            [ELDANOR.EnumAttributes.AllowedLicenseType(new Licenses.LicenseTypes[] { Licenses.LicenseTypes.App_Basic })]
            Timetable = 2,
            [Description("Homework")]
            [ELDANOR.EnumAttributes.AllowedLicenseType(new Licenses.LicenseTypes[] { Licenses.LicenseTypes.App_Basic })]
            Homework = 3,
            [Description("Absence Registration")]
            [ELDANOR.EnumAttributes.AllowedLicenseType(new Licenses.LicenseTypes[] { Licenses.LicenseTypes.App_Absence })]
            [ELDANOR.EnumAttributes.AllowedUserTypes(new UserTypes[] { UserTypes.Employee })]
            AbsenceRegistration = 4,
            [Description("StudentCard")]
            [ELDANOR.EnumAttributes.AllowedLicenseType(new Licenses.LicenseTypes[] { Licenses.LicenseTypes.Student_Card })]
            [ELDANOR.EnumAttributes.AllowedUserTypes(new UserTypes[] { UserTypes.Student })]
            StudentCard = 5,
            /// <summary>
            /// Carries the same Student_Card license as StudentCard; the two differ only in the
            /// user type listed.
            /// </summary>
            [Description("EmployeeCard")]
            [ELDANOR.EnumAttributes.AllowedLicenseType(new Licenses.LicenseTypes[] { Licenses.LicenseTypes.Student_Card })]
            [ELDANOR.EnumAttributes.AllowedUserTypes(new UserTypes[] { UserTypes.Employee })]
            EmployeeCard = 6,
            [Description("Parking")]
            [ELDANOR.EnumAttributes.AllowedLicenseType(new Licenses.LicenseTypes[] { Licenses.LicenseTypes.ParkZone, Licenses.LicenseTypes.APCOA })]
            Parking = 7,
            [Description("User Information")]
            [ELDANOR.EnumAttributes.AllowedLicenseType(new Licenses.LicenseTypes[] { Licenses.LicenseTypes.UserInfo })]
            UserInformation = 8,
            [Description("Absence User Statistic")]
            [ELDANOR.EnumAttributes.AllowedLicenseType(new Licenses.LicenseTypes[] { Licenses.LicenseTypes.Absence })]
            [ELDANOR.EnumAttributes.AllowedUserTypes(new UserTypes[] { UserTypes.Student })]
            AbsenceUserStatistic = 9,
            [Description("Link Collection")]
            [ELDANOR.EnumAttributes.AllowedLicenseType(new Licenses.LicenseTypes[] { Licenses.LicenseTypes.Links })]
            LinkCollection = 10,
            [Description("Sms Send")]
            [ELDANOR.EnumAttributes.AllowedLicenseType(new Licenses.LicenseTypes[] { Licenses.LicenseTypes.SMS_Web })]
            [ELDANOR.EnumAttributes.AllowedUserTypes(new UserTypes[] { UserTypes.Employee })]
            SmsSend = 11,
            [Description("Change Password")]
            [ELDANOR.EnumAttributes.AllowedLicenseType(new Licenses.LicenseTypes[] { Licenses.LicenseTypes.Reset_Password })]
            ChangePassword = 12,
            [Description("Report Absence")]
            [ELDANOR.EnumAttributes.AllowedLicenseType(new Licenses.LicenseTypes[] { Licenses.LicenseTypes.Absence })]
            [ELDANOR.EnumAttributes.AllowedUserTypes(new UserTypes[] { UserTypes.Student })]
            ReportAbsence = 13,
            [Description("School Information")]
            [ELDANOR.EnumAttributes.AllowedLicenseType(new Licenses.LicenseTypes[] { Licenses.LicenseTypes.App_Basic })]
            SchoolInformation = 14,
            [Description("Sms Alert")]
            [ELDANOR.EnumAttributes.AllowedLicenseType(new Licenses.LicenseTypes[] { Licenses.LicenseTypes.SMS_Alert })]
            [ELDANOR.EnumAttributes.AllowedUserTypes(new UserTypes[] { UserTypes.Employee })]
            SmsAlert = 15,
            [Description("Lending")]
            [ELDANOR.EnumAttributes.AllowedLicenseType(new Licenses.LicenseTypes[] { Licenses.LicenseTypes.Boss })]
            Lending = 16,
            [Description("Vouchers")]
            [ELDANOR.EnumAttributes.AllowedLicenseType(new Licenses.LicenseTypes[] { Licenses.LicenseTypes.UserInfo })]
            [ELDANOR.EnumAttributes.AllowedUserTypes(new UserTypes[] { UserTypes.Student })]
            Vouchers = 17
        }
        
        /// <summary>
        /// Default is 0, so an unset StudentCardViewType field reads as Default.
        /// </summary>
        public enum StudentCardViewType
        {
            [Description("Default")]
            Default = 0,
            [Description("Option 1")]
            Option1 = 1,
            [Description("Option 2")]
            Option2 = 2,
        }

        /// <summary>
        /// Numbering starts at 1, so default(GradesViewType), which is 0, matches no named member.
        /// </summary>
        public enum GradesViewType
        {
            [Description("Day")]
            Day = 1,
            [Description("Course")]
            Course = 2,
            [Description("Period")]
            Period = 3,
            [Description("Type")]
            Type = 4,
        }
    }
    #endregion
}
