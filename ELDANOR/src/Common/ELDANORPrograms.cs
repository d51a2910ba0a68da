/*
 * Names programs as enum members numbered by position alone, since no member sets a value; some
 * members also carry a Description attribute with display text.
 */
namespace ELDANOR.Common
{
    /// <summary>
    /// Members before WebTimeTable take implicit values from zero in order, so add new programs
    /// only at the end to keep existing numbers.
    /// </summary>
    public enum ELDANORPrograms
    {
        /// <summary>
        /// GetTimeTable is 0 and each following member adds one, so Office365Teams is 32 and
        /// CityParking is 33.
        /// </summary>
        GetTimeTable,
        GetStudents,
        GetGrades,
        GetExams,
        Fronter,
        Moodle,
        Absence_WritebackCheck,
        LectioUpload,
        PasswordSync,
        ExportUserInfoToAdminSystemsLectio,
        ExportUserInfoToAdminSystems,
        Canvas,
        GoogleAppsDrives,
        GoogleAppsSites,
        ElearningForce,
        GetTimeTable_Attendance,
        Office365,
        Office365SharePoint,
        GoogleAppsClassrooms,
        Office365OneNoteClassNotebook,
        App,
        Web,
        BackEnd,
        Pro,
        Guardian,
        Apcoa,
        Parkzone,
        Axpoint,
        MoodleCohorts,
        SLI,
        UNISync,
        itslearning,
        Office365Teams,
        /// <summary>
        /// Description holds the display text, which can differ from the member name, as here.
        /// </summary>
        [System.ComponentModel.Description("City Parkering")]
        CityParking,
        [System.ComponentModel.Description("DocuNote")]
        DocuNote,
        [System.ComponentModel.Description("edCom")]
        edCom,
        [System.ComponentModel.Description("Skype")]
        Skype,
        [System.ComponentModel.Description("Links")]
        Links,
        [System.ComponentModel.Description("Bibliomatik")]
        Bibliomatik,
        [System.ComponentModel.Description("TimeEdit")]
        TimeEdit,
        [System.ComponentModel.Description("Boss")]
        Boss,
        [System.ComponentModel.Description("Absence")]
        Absence,
        [System.ComponentModel.Description("Safeticket")]
        Safeticket,
        [System.ComponentModel.Description("StudyQuiz")]
        StudyQuiz,
        [System.ComponentModel.Description("ReIndex")]
        ReIndex,

        /// <summary>
        /// WebTimeTable also takes its number from position; counting on from CityParking at 33, it
        /// is 45.
        /// </summary>
        [System.ComponentModel.Description("Web TimeTable")]
        WebTimeTable,
        /// <summary>
        /// Members from here take implicit values too, ADComputer at 46 through adToken at 66, so
        /// inserting or removing one shifts every number after it.
        /// </summary>
        ADComputer,
        ADUser,
        AddUsers2FronterGroups,
        CSE,
        CSUDDATA,
        Exams,
        FilesComparison,
        GetSkemabrikker,
        /// <summary>
        /// Grades (54) is a separate member from GetGrades (2); likewise Exams (51) and Students
        /// (63) have numbers separate from GetExams and GetStudents.
        /// </summary>
        Grades,
        Kontrolbehandling,
        KontrolbehandlingFuture,
        MultiSchool,
        PBS,
        Parents,
        ScoolSCHEMABRIK,
        SkemaBrikker,
        SkemaBrikkerReset,
        Students,
        UNILOGIN,
        adPassword,
        adToken,
    }
}
