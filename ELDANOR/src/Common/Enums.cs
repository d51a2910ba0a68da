/*
 * Collects enumerations shared across the program. Most give every member an explicit number, so
 * values stored elsewhere keep their meaning if members are reordered or new ones are added in
 * between. Several enums start at a value other than 0 or include an out-of-range marker, which
 * affects what an unassigned field reads as.
 */
namespace ELDANOR.Common
{
    #region GroupTypes
    public enum GroupTypes
    {
        GlobalGroup = 0,
        PersonalGroup = 1
    }
    #endregion

    #region LenderType
    public enum LenderType
    {
        Teacher = 0,
        Student = 1,
        External = 2

    }
    #endregion

    #region AdminSystems
    public enum AdminSystems
    {
        Easy = 0,
        SIS = 1,
        Ludus = 2,
        Lectio = 3,
        TabulexTea = 4,
        Maze = 5,
        Active_Directory = 6,
        Cases21 = 7,
        FirstClassHumanEdge = 8,
        KMDElev = 9,
        MicrosoftNavision = 10,
        NemBoern = 11,
        Stads = 12,
        EduMate = 13,
        Synergetic = 14,
        Scyllabus = 15,
        SEQTA = 16,
        EasyIQ = 17,
        Unilogin = 18,
        ProgresSkoling = 19,
        ProgresGym = 20,
    }
    #endregion

    #region LanguageTypes
    public enum LanguageTypes
    {
        da_DK = 0,
        en = 1,
        no = 2,
        fo_FO = 3,
        kl_GL = 4,

        en_AU = 3081,

        /// <summary>
        /// Set far above the other values so it cannot collide with a real language entry added
        /// later.
        /// </summary>
        None = 1000000,

    }
    #endregion

    #region ExternalPrograms
    /// <summary>
    /// Eksterne programmer der bliver brugt
    /// </summary>
    public enum ExternalPrograms 
    { 
        Excel = 0, 
        iMacros = 1, 
        Exchange = 2, 
        Office365 = 3,
        GoogleApps = 4,
        Fronter = 5,
        Lectio = 6,
    }
    #endregion


    #region Database type
    public enum DatabaseType
    {
        /// <summary>
        /// Numbering starts at 1, so an unassigned DatabaseType field (0) matches no named member.
        /// </summary>
        MSSQL = 1,
        MySQL = 2,
        Oracle = 3,
    }
    #endregion

    #region NotificationType
    public enum NotificationType
    {
        /// <summary>
        /// Unknown is 0, so an unassigned NotificationType field reads as Unknown.
        /// </summary>
        Unknown = 0,
        News = 1,
        Timetable = 2,
        TimetableChanged = 3,
        Grades = 4,
        Alert = 5
    }
    #endregion

    public enum ParkZone_ErrorCodes
    {
        None = 0,
        Invalid_PermissionGroup = 20,
        Invalid_EndDate = 50,
        UserIDExecedLength = 60,
        Allready_Exists = 70,
        NotFound = 80,
        Internal_Error = 1000
    }



    public enum ExchangeSetting
    {
        /// <summary>
        /// None is -1, so an unassigned ExchangeSetting field (0) reads as Exchange_2007, not None.
        /// </summary>
        None = -1,
        Exchange_2007 = 0,
        Exchange_2010 = 1,
        Exchange_2010_External_Mail = 2,
        Exchange_2010_Private_Mail = 3,
        Exchange_2010_Remote_Mailbox = 4,
        Exchange_2013 = 5,
        Exchange_2013_External_Mail = 6,
        Exchange_2013_Private_Mail = 7,
        Exchange_2013_Remote_Mailbox = 8,
        /// <summary>
        /// Numbers do not follow release order: Exchange_2003 is 9, after the 2013 entries, and
        /// Office_365 is 10. Comparing values numerically does not rank versions.
        /// </summary>
        Exchange_2003 = 9,
        Office_365 = 10,
        Exchange_2016 = 11,
        Exchange_2016_External_Mail = 12,
        Exchange_2016_Private_Mail = 13,
        Exchange_2016_Remote_Mailbox = 14,
    }

    public enum ExchangeServerRoleType
    {
        /// <summary>
        /// Each value is a distinct bit (2, 4, 16, 32, 64), so several roles can be OR-combined
        /// into one int and tested separately.
        /// </summary>
        Mailbox = 0x2,
        CAS = 0x4,
        UM = 0x10,
        HUB = 0x20,
        Edge = 0x40
    }


    #region LendingType
    /// <summary>
    /// Values are implicit (ELDANOR = 0, BOSS = 1); reordering the members changes them.
    /// </summary>
    public enum LendingType
    {
        ELDANOR,
        BOSS,
    }
    #endregion
}
