-- The UserManagement database: every table, column and stored procedure that the library's jobs
-- read, write or call, in its plainest working form. Update.exe applies it to the database that
-- UserManagement.ini names; each object is created only when it is missing.

IF OBJECT_ID('Table_DatabaseInformation', 'U') IS NULL
CREATE TABLE Table_DatabaseInformation (
    Number INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    DatabaseVersion NVARCHAR(20) NULL,
    Mail_ID INT NULL,
    GlobalMailAddress INT NULL,
    UseSLI NVARCHAR(10) NULL,
    SLI_Employee_And_Student_Account NVARCHAR(10) NULL
)
GO

IF OBJECT_ID('MailAccounts', 'U') IS NULL
CREATE TABLE MailAccounts (
    Mail_ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    MailAccountFrom NVARCHAR(255) NULL,
    MailAccountTo NVARCHAR(255) NULL,
    MailAccountMailServer NVARCHAR(255) NULL,
    MailAccountUserName NVARCHAR(255) NULL,
    MailAccountPassword NVARCHAR(255) NULL
)
GO

IF OBJECT_ID('JobLogs', 'U') IS NULL
CREATE TABLE JobLogs (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ProgramName NVARCHAR(255) NULL,
    RunDate DATETIME NULL,
    RunStart DATETIME NULL,
    RunEnd DATETIME NULL,
    ElapsedSeconds INT NULL,
    Log NVARCHAR(MAX) NULL,
    HasErrors BIT NULL,
    OccuredErrors NVARCHAR(MAX) NULL
)
GO

IF OBJECT_ID('JobLogsSettings', 'U') IS NULL
CREATE TABLE JobLogsSettings (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    DaysBack INT NULL
)
GO

IF OBJECT_ID('SMSServerSettings', 'U') IS NULL
CREATE TABLE SMSServerSettings (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    CountryCode NVARCHAR(10) NULL,
    LocalNumberLength INT NULL
)
GO

IF OBJECT_ID('DomainAccounts', 'U') IS NULL
CREATE TABLE DomainAccounts (
    DomainAccounts_ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Domain NVARCHAR(255) NOT NULL DEFAULT '',
    DomainUser NVARCHAR(255) NOT NULL DEFAULT '',
    DomainPassword NVARCHAR(255) NOT NULL DEFAULT '',
    MailServer NVARCHAR(255) NOT NULL DEFAULT '',
    Description NVARCHAR(255) NOT NULL DEFAULT '',
    DisplayNameOnWeb NVARCHAR(255) NOT NULL DEFAULT '',
    ShowOnWeb BIT NOT NULL DEFAULT 0
)
GO

IF OBJECT_ID('ConfigurationTable', 'U') IS NULL
CREATE TABLE ConfigurationTable (
    Number INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Template NVARCHAR(255) NULL,
    FQDNAddUser NVARCHAR(255) NULL,
    Mail_ID INT NULL,
    PasswordPreTextBox NVARCHAR(255) NOT NULL DEFAULT '',
    PasswordComboBox NVARCHAR(255) NOT NULL DEFAULT '',
    PasswordPostTextBox NVARCHAR(255) NOT NULL DEFAULT '',
    PasswordRandomCustom NVARCHAR(255) NOT NULL DEFAULT '',
    PasswordRandomCustomLength INT NULL,
    ActivitySettings_ID INT NULL,
    DisableUsersNumericUpDown INT NULL,
    ADAttributes_ID INT NULL,
    GetUserLectio_ID INT NULL,
    GetUserLUDUS_ID INT NULL,
    TypeOfStudent NVARCHAR(255) NULL,
    PictureLibraryEmployees_ID INT NULL,
    PictureLibraryStudents_ID INT NULL,
    UNICAccountSettings_ID INT NULL,
    ActivitiesADGroupName NVARCHAR(255) NOT NULL DEFAULT '',
    SygehusCreateUserHowManyDaysBeforeHeStarts INT NOT NULL DEFAULT 0,
    SygehusKeepAliveUser INT NOT NULL DEFAULT 0
)
GO

IF OBJECT_ID('ActivitySettings', 'U') IS NULL
CREATE TABLE ActivitySettings (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ActivitiesCreateBeforeStart INT NULL,
    ActivitiesKeepAliveAfterEnd INT NULL
)
GO

IF OBJECT_ID('TemplateActivities', 'U') IS NULL
CREATE TABLE TemplateActivities (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ConfigurationTable_ID INT NULL,
    ActivityName NVARCHAR(255) NULL
)
GO

IF OBJECT_ID('RunTemplatesSettings', 'U') IS NULL
CREATE TABLE RunTemplatesSettings (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ConfigurationTable_ID INT NULL,
    Enabled BIT NULL
)
GO

IF OBJECT_ID('Students', 'U') IS NULL
CREATE TABLE Students (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Template NVARCHAR(255) NULL,
    PrimaryTemplate NVARCHAR(255) NULL,
    TemplateNumber INT NULL,
    PrimaryTemplateNumber INT NULL,
    Action NVARCHAR(255) NULL,
    StudieNr NVARCHAR(255) NULL,
    Fornavne NVARCHAR(255) NULL,
    Efternavn NVARCHAR(255) NULL,
    FullName NVARCHAR(255) NULL,
    PreferedName NVARCHAR(255) NULL,
    CPR NVARCHAR(255) NULL,
    BirthDay NVARCHAR(255) NULL,
    UniLogin NVARCHAR(255) NULL,
    UserDomain NVARCHAR(255) NULL,
    AdminSystem NVARCHAR(255) NULL,
    UserType NVARCHAR(255) NULL,
    RecordType NVARCHAR(255) NULL,
    IDFromAdministrativeSystem NVARCHAR(255) NULL,
    InitialPassword NVARCHAR(255) NULL,
    Aktivitet NVARCHAR(255) NULL,
    Kort_Betegnelse NVARCHAR(255) NULL,
    Betegnelse NVARCHAR(255) NULL,
    Semester NVARCHAR(255) NULL,
    ActivityDescription NVARCHAR(255) NULL,
    ActivityDisplayName NVARCHAR(255) NULL,
    Aktivitet_LMS NVARCHAR(255) NULL,
    Activity_LMS_AllowRoll NVARCHAR(255) NULL,
    StartDato NVARCHAR(255) NULL,
    SlutDato NVARCHAR(255) NULL,
    Aktiviteter_StartDato NVARCHAR(255) NULL,
    Aktiviteter_SlutDato NVARCHAR(255) NULL,
    Skolefag NVARCHAR(255) NULL,
    Skolefag_Betegnelse NVARCHAR(255) NULL,
    Skolefag_Kort_Betegnelse NVARCHAR(255) NULL,
    CourseLevel NVARCHAR(255) NULL,
    SkoleFag_LMS NVARCHAR(255) NULL,
    Course_LMS_AllowRoll NVARCHAR(255) NULL,
    AfgangsDato NVARCHAR(255) NULL,
    Adresse NVARCHAR(255) NULL,
    PostNummer NVARCHAR(255) NULL,
    Sted NVARCHAR(255) NULL,
    City NVARCHAR(255) NULL,
    PhoneNumber NVARCHAR(255) NULL,
    MobilePhone NVARCHAR(255) NULL,
    InternalPhone NVARCHAR(255) NULL,
    WorkPhoneNumber NVARCHAR(255) NULL,
    WorkMobilePhone NVARCHAR(255) NULL,
    PrivateMobilePhone NVARCHAR(255) NULL,
    AlternateEmail NVARCHAR(255) NULL,
    PrivateMail NVARCHAR(255) NULL,
    WorkMail NVARCHAR(255) NULL,
    OtherInfo NVARCHAR(MAX) NULL,
    CompanyName NVARCHAR(255) NULL,
    Guardian1Name NVARCHAR(255) NULL,
    Remarks NVARCHAR(MAX) NULL,
    AfdelingsNavn NVARCHAR(255) NULL,
    Lokation NVARCHAR(255) NULL,
    Employee_Description NVARCHAR(255) NULL,
    EnableMail NVARCHAR(255) NULL,
    AddToDistributionGroup NVARCHAR(255) NULL,
    AddToSecurityGroup NVARCHAR(255) NULL,
    SecondaryDepartmentCode NVARCHAR(255) NULL,
    LocationPhoneNumber NVARCHAR(255) NULL,
    SMSPasscode NVARCHAR(255) NULL,
    Employee_Professionel_ID NVARCHAR(255) NULL,
    SLI_ID INT NULL,
    Manager NVARCHAR(255) NULL,
    NeverReceiveSMS BIT NOT NULL DEFAULT 0,
    PicturePrivacySetting INT NOT NULL DEFAULT 0,
    SecretAddress BIT NULL,
    SchoolCommunityHomeRoomNumber NVARCHAR(255) NULL,
    SchoolCommunityHomeStartDate DATE NULL,
    SchoolCommunityHomeEndDate DATE NULL,
    Current_Education_StartDate DATE NULL,
    Current_Education_EndDate DATE NULL,
    Current_SchoolPeriod_StartDate DATE NULL,
    Current_SchoolPeriod_EndDate DATE NULL,
    AD_Result NVARCHAR(255) NULL
)
GO

IF OBJECT_ID('ImportFromDB', 'U') IS NULL
CREATE TABLE ImportFromDB (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Template NVARCHAR(255) NULL,
    PrimaryTemplate NVARCHAR(255) NULL,
    TemplateNumber INT NULL,
    PrimaryTemplateNumber INT NULL,
    Action NVARCHAR(255) NULL,
    StudieNr NVARCHAR(255) NULL,
    Fornavne NVARCHAR(255) NULL,
    Efternavn NVARCHAR(255) NULL,
    FullName NVARCHAR(255) NULL,
    PreferedName NVARCHAR(255) NULL,
    CPR NVARCHAR(255) NULL,
    BirthDay NVARCHAR(255) NULL,
    UniLogin NVARCHAR(255) NULL,
    UserDomain NVARCHAR(255) NULL,
    AdminSystem NVARCHAR(255) NULL,
    UserType NVARCHAR(255) NULL,
    RecordType NVARCHAR(255) NULL,
    IDFromAdministrativeSystem NVARCHAR(255) NULL,
    InitialPassword NVARCHAR(255) NULL,
    Aktivitet NVARCHAR(255) NULL,
    Kort_Betegnelse NVARCHAR(255) NULL,
    Betegnelse NVARCHAR(255) NULL,
    Semester NVARCHAR(255) NULL,
    ActivityDescription NVARCHAR(255) NULL,
    ActivityDisplayName NVARCHAR(255) NULL,
    Aktivitet_LMS NVARCHAR(255) NULL,
    Activity_LMS_AllowRoll NVARCHAR(255) NULL,
    StartDato NVARCHAR(255) NULL,
    SlutDato NVARCHAR(255) NULL,
    Aktiviteter_StartDato NVARCHAR(255) NULL,
    Aktiviteter_SlutDato NVARCHAR(255) NULL,
    Skolefag NVARCHAR(255) NULL,
    Skolefag_Betegnelse NVARCHAR(255) NULL,
    Skolefag_Kort_Betegnelse NVARCHAR(255) NULL,
    CourseLevel NVARCHAR(255) NULL,
    SkoleFag_LMS NVARCHAR(255) NULL,
    Course_LMS_AllowRoll NVARCHAR(255) NULL,
    AfgangsDato NVARCHAR(255) NULL,
    Adresse NVARCHAR(255) NULL,
    PostNummer NVARCHAR(255) NULL,
    Sted NVARCHAR(255) NULL,
    City NVARCHAR(255) NULL,
    PhoneNumber NVARCHAR(255) NULL,
    MobilePhone NVARCHAR(255) NULL,
    InternalPhone NVARCHAR(255) NULL,
    WorkPhoneNumber NVARCHAR(255) NULL,
    WorkMobilePhone NVARCHAR(255) NULL,
    PrivateMobilePhone NVARCHAR(255) NULL,
    AlternateEmail NVARCHAR(255) NULL,
    PrivateMail NVARCHAR(255) NULL,
    WorkMail NVARCHAR(255) NULL,
    OtherInfo NVARCHAR(MAX) NULL,
    CompanyName NVARCHAR(255) NULL,
    Guardian1Name NVARCHAR(255) NULL,
    Remarks NVARCHAR(MAX) NULL,
    AfdelingsNavn NVARCHAR(255) NULL,
    Lokation NVARCHAR(255) NULL,
    Employee_Description NVARCHAR(255) NULL,
    EnableMail NVARCHAR(255) NULL,
    AddToDistributionGroup NVARCHAR(255) NULL,
    AddToSecurityGroup NVARCHAR(255) NULL,
    SecondaryDepartmentCode NVARCHAR(255) NULL,
    LocationPhoneNumber NVARCHAR(255) NULL,
    SMSPasscode NVARCHAR(255) NULL,
    Employee_Professionel_ID NVARCHAR(255) NULL,
    SLI_ID INT NULL,
    Manager NVARCHAR(255) NULL,
    NeverReceiveSMS BIT NOT NULL DEFAULT 0,
    PicturePrivacySetting INT NOT NULL DEFAULT 0,
    SecretAddress BIT NULL,
    SchoolCommunityHomeRoomNumber NVARCHAR(255) NULL,
    SchoolCommunityHomeStartDate DATE NULL,
    SchoolCommunityHomeEndDate DATE NULL,
    Current_Education_StartDate DATE NULL,
    Current_Education_EndDate DATE NULL,
    Current_SchoolPeriod_StartDate DATE NULL,
    Current_SchoolPeriod_EndDate DATE NULL,
    AD_Result NVARCHAR(255) NULL
)
GO

IF OBJECT_ID('Students_Before_Criteria', 'U') IS NULL
CREATE TABLE Students_Before_Criteria (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Template NVARCHAR(255) NULL,
    PrimaryTemplate NVARCHAR(255) NULL,
    TemplateNumber INT NULL,
    PrimaryTemplateNumber INT NULL,
    Action NVARCHAR(255) NULL,
    StudieNr NVARCHAR(255) NULL,
    Fornavne NVARCHAR(255) NULL,
    Efternavn NVARCHAR(255) NULL,
    FullName NVARCHAR(255) NULL,
    PreferedName NVARCHAR(255) NULL,
    CPR NVARCHAR(255) NULL,
    BirthDay NVARCHAR(255) NULL,
    UniLogin NVARCHAR(255) NULL,
    UserDomain NVARCHAR(255) NULL,
    AdminSystem NVARCHAR(255) NULL,
    UserType NVARCHAR(255) NULL,
    RecordType NVARCHAR(255) NULL,
    IDFromAdministrativeSystem NVARCHAR(255) NULL,
    InitialPassword NVARCHAR(255) NULL,
    Aktivitet NVARCHAR(255) NULL,
    Kort_Betegnelse NVARCHAR(255) NULL,
    Betegnelse NVARCHAR(255) NULL,
    Semester NVARCHAR(255) NULL,
    ActivityDescription NVARCHAR(255) NULL,
    ActivityDisplayName NVARCHAR(255) NULL,
    Aktivitet_LMS NVARCHAR(255) NULL,
    Activity_LMS_AllowRoll NVARCHAR(255) NULL,
    StartDato NVARCHAR(255) NULL,
    SlutDato NVARCHAR(255) NULL,
    Aktiviteter_StartDato NVARCHAR(255) NULL,
    Aktiviteter_SlutDato NVARCHAR(255) NULL,
    Skolefag NVARCHAR(255) NULL,
    Skolefag_Betegnelse NVARCHAR(255) NULL,
    Skolefag_Kort_Betegnelse NVARCHAR(255) NULL,
    CourseLevel NVARCHAR(255) NULL,
    SkoleFag_LMS NVARCHAR(255) NULL,
    Course_LMS_AllowRoll NVARCHAR(255) NULL,
    AfgangsDato NVARCHAR(255) NULL,
    Adresse NVARCHAR(255) NULL,
    PostNummer NVARCHAR(255) NULL,
    Sted NVARCHAR(255) NULL,
    City NVARCHAR(255) NULL,
    PhoneNumber NVARCHAR(255) NULL,
    MobilePhone NVARCHAR(255) NULL,
    InternalPhone NVARCHAR(255) NULL,
    WorkPhoneNumber NVARCHAR(255) NULL,
    WorkMobilePhone NVARCHAR(255) NULL,
    PrivateMobilePhone NVARCHAR(255) NULL,
    AlternateEmail NVARCHAR(255) NULL,
    PrivateMail NVARCHAR(255) NULL,
    WorkMail NVARCHAR(255) NULL,
    OtherInfo NVARCHAR(MAX) NULL,
    CompanyName NVARCHAR(255) NULL,
    Guardian1Name NVARCHAR(255) NULL,
    Remarks NVARCHAR(MAX) NULL,
    AfdelingsNavn NVARCHAR(255) NULL,
    Lokation NVARCHAR(255) NULL,
    Employee_Description NVARCHAR(255) NULL,
    EnableMail NVARCHAR(255) NULL,
    AddToDistributionGroup NVARCHAR(255) NULL,
    AddToSecurityGroup NVARCHAR(255) NULL,
    SecondaryDepartmentCode NVARCHAR(255) NULL,
    LocationPhoneNumber NVARCHAR(255) NULL,
    SMSPasscode NVARCHAR(255) NULL,
    Employee_Professionel_ID NVARCHAR(255) NULL,
    SLI_ID INT NULL,
    Manager NVARCHAR(255) NULL,
    NeverReceiveSMS BIT NOT NULL DEFAULT 0,
    PicturePrivacySetting INT NOT NULL DEFAULT 0,
    SecretAddress BIT NULL,
    SchoolCommunityHomeRoomNumber NVARCHAR(255) NULL,
    SchoolCommunityHomeStartDate DATE NULL,
    SchoolCommunityHomeEndDate DATE NULL,
    Current_Education_StartDate DATE NULL,
    Current_Education_EndDate DATE NULL,
    Current_SchoolPeriod_StartDate DATE NULL,
    Current_SchoolPeriod_EndDate DATE NULL,
    AD_Result NVARCHAR(255) NULL
)
GO

IF OBJECT_ID('Table_Aktivitet', 'U') IS NULL
CREATE TABLE Table_Aktivitet (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    AKTIVITET NVARCHAR(255) NULL,
    ActivityDisplayName NVARCHAR(255) NULL,
    Kort_Betegnelse NVARCHAR(255) NULL,
    Semester NVARCHAR(255) NULL,
    Betegnelse NVARCHAR(255) NULL,
    Template NVARCHAR(255) NULL,
    ActivityDomain NVARCHAR(255) NULL,
    ADRunTemplate NVARCHAR(255) NULL
)
GO

IF OBJECT_ID('ImportFromDB_Aktivitet', 'U') IS NULL
CREATE TABLE ImportFromDB_Aktivitet (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    AKTIVITET NVARCHAR(255) NULL,
    ActivityDisplayName NVARCHAR(255) NULL,
    Kort_Betegnelse NVARCHAR(255) NULL,
    Semester NVARCHAR(255) NULL,
    Betegnelse NVARCHAR(255) NULL,
    Template NVARCHAR(255) NULL,
    ActivityDomain NVARCHAR(255) NULL,
    ADRunTemplate NVARCHAR(255) NULL
)
GO

IF OBJECT_ID('Table_Aktivitet_Web', 'U') IS NULL
CREATE TABLE Table_Aktivitet_Web (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    AKTIVITET NVARCHAR(255) NULL,
    ActivityDisplayName NVARCHAR(255) NULL,
    Kort_Betegnelse NVARCHAR(255) NULL,
    Betegnelse NVARCHAR(255) NULL,
    AccessGroup NVARCHAR(255) NULL
)
GO

IF OBJECT_ID('ImportFromDB_Aktivitet_Web', 'U') IS NULL
CREATE TABLE ImportFromDB_Aktivitet_Web (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    AKTIVITET NVARCHAR(255) NULL,
    ActivityDisplayName NVARCHAR(255) NULL,
    Kort_Betegnelse NVARCHAR(255) NULL,
    Betegnelse NVARCHAR(255) NULL,
    AccessGroup NVARCHAR(255) NULL
)
GO

IF OBJECT_ID('ImportFromDB_SkemaBrikker', 'U') IS NULL
CREATE TABLE ImportFromDB_SkemaBrikker (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    SkemaBegivenhed_ID NVARCHAR(300) NULL,
    Aktivitet NVARCHAR(255) NULL,
    StartTime NVARCHAR(255) NULL,
    EndTime NVARCHAR(255) NULL
)
GO

IF OBJECT_ID('SkemaBrikkerNewEntries', 'U') IS NULL
CREATE TABLE SkemaBrikkerNewEntries (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    SkemaBegivenhed_ID NVARCHAR(300) NULL
)
GO

IF OBJECT_ID('ActivitiesSMSPhoneNumbers', 'U') IS NULL
CREATE TABLE ActivitiesSMSPhoneNumbers (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    UserName NVARCHAR(255) NULL,
    PhoneNumber NVARCHAR(255) NULL,
    Email NVARCHAR(255) NULL,
    Language INT NULL,
    NeverReceiveSMS BIT NOT NULL DEFAULT 0,
    PicturePrivacySetting INT NOT NULL DEFAULT 0
)
GO

IF OBJECT_ID('ActivitiesWebMergeLists', 'U') IS NULL
CREATE TABLE ActivitiesWebMergeLists (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Name NVARCHAR(255) NULL,
    HTMLCode NVARCHAR(MAX) NOT NULL DEFAULT '',
    HTMLCodeDK NVARCHAR(MAX) NOT NULL DEFAULT '',
    CanBeUsedOnUserType INT NOT NULL DEFAULT 0
)
GO

IF OBJECT_ID('GuestUsers', 'U') IS NULL
CREATE TABLE GuestUsers (
    GuestUsers_ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ConfigurationTable_ID INT NULL,
    UserName NVARCHAR(255) NULL,
    FirstName NVARCHAR(255) NULL,
    LastName NVARCHAR(255) NULL,
    StartDato DATETIME NULL,
    EndDato DATETIME NULL,
    InitialPassword NVARCHAR(255) NULL,
    CompanyName NVARCHAR(255) NULL,
    MailAddress NVARCHAR(255) NULL,
    PhoneNumber NVARCHAR(255) NULL,
    ContactPerson NVARCHAR(255) NULL,
    Remarks NVARCHAR(MAX) NULL
)
GO

IF OBJECT_ID('MultipleUsers', 'U') IS NULL
CREATE TABLE MultipleUsers (
    MultipleUsers_ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ConfigurationTable_ID INT NULL,
    UserName NVARCHAR(255) NULL,
    GroupName NVARCHAR(255) NULL,
    StartDato DATETIME NULL,
    EndDato DATETIME NULL,
    InitialPassword NVARCHAR(255) NULL
)
GO

IF OBJECT_ID('GoogleApps_RunStatus', 'U') IS NULL
CREATE TABLE GoogleApps_RunStatus (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Status NVARCHAR(50) NULL
)
GO

IF OBJECT_ID('Moodle_RunStatus', 'U') IS NULL
CREATE TABLE Moodle_RunStatus (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Status NVARCHAR(50) NULL
)
GO

IF OBJECT_ID('Moodle_CohortsRunStatus', 'U') IS NULL
CREATE TABLE Moodle_CohortsRunStatus (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Status NVARCHAR(50) NULL
)
GO

IF OBJECT_ID('Canvas_RunStatus', 'U') IS NULL
CREATE TABLE Canvas_RunStatus (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Status NVARCHAR(50) NULL
)
GO

IF OBJECT_ID('Office365SharePoint_RunStatus', 'U') IS NULL
CREATE TABLE Office365SharePoint_RunStatus (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Status NVARCHAR(50) NULL
)
GO

IF OBJECT_ID('ELearningForce_RunStatus', 'U') IS NULL
CREATE TABLE ELearningForce_RunStatus (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Status NVARCHAR(50) NULL
)
GO

IF OBJECT_ID('Office365OneNoteClassNotebook_RunStatus', 'U') IS NULL
CREATE TABLE Office365OneNoteClassNotebook_RunStatus (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Status NVARCHAR(50) NULL
)
GO

IF OBJECT_ID('itslearning_RunStatus', 'U') IS NULL
CREATE TABLE itslearning_RunStatus (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Status NVARCHAR(50) NULL
)
GO

IF OBJECT_ID('Office365Teams_RunStatus', 'U') IS NULL
CREATE TABLE Office365Teams_RunStatus (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Status NVARCHAR(50) NULL
)
GO

IF OBJECT_ID('GoogleApps_DriveRemoveLog', 'U') IS NULL
CREATE TABLE GoogleApps_DriveRemoveLog (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Name NVARCHAR(255) NULL,
    WhenRemoved DATETIME NULL
)
GO

IF OBJECT_ID('GoogleApps_SitesRemoveLog', 'U') IS NULL
CREATE TABLE GoogleApps_SitesRemoveLog (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Name NVARCHAR(255) NULL,
    WhenRemoved DATETIME NULL
)
GO

IF OBJECT_ID('GoogleApps_ClassroomRemoveLog', 'U') IS NULL
CREATE TABLE GoogleApps_ClassroomRemoveLog (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Name NVARCHAR(255) NULL,
    WhenRemoved DATETIME NULL
)
GO

IF OBJECT_ID('Moodle_RemoveLog', 'U') IS NULL
CREATE TABLE Moodle_RemoveLog (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Name NVARCHAR(255) NULL,
    WhenRemoved DATETIME NULL
)
GO

IF OBJECT_ID('Moodle_CohortsRemoveLog', 'U') IS NULL
CREATE TABLE Moodle_CohortsRemoveLog (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Name NVARCHAR(255) NULL,
    WhenRemoved DATETIME NULL
)
GO

IF OBJECT_ID('Canvas_RemoveLog', 'U') IS NULL
CREATE TABLE Canvas_RemoveLog (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Name NVARCHAR(255) NULL,
    WhenRemoved DATETIME NULL
)
GO

IF OBJECT_ID('Office365SharePoint_RemoveLog', 'U') IS NULL
CREATE TABLE Office365SharePoint_RemoveLog (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Name NVARCHAR(255) NULL,
    WhenRemoved DATETIME NULL
)
GO

IF OBJECT_ID('ELearningForce_RemoveLog', 'U') IS NULL
CREATE TABLE ELearningForce_RemoveLog (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Name NVARCHAR(255) NULL,
    WhenRemoved DATETIME NULL
)
GO

IF OBJECT_ID('Office365OneNoteClassNotebook_RemoveLog', 'U') IS NULL
CREATE TABLE Office365OneNoteClassNotebook_RemoveLog (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Name NVARCHAR(255) NULL,
    WhenRemoved DATETIME NULL
)
GO

IF OBJECT_ID('itslearning_RemoveLog', 'U') IS NULL
CREATE TABLE itslearning_RemoveLog (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Name NVARCHAR(255) NULL,
    WhenRemoved DATETIME NULL
)
GO

IF OBJECT_ID('Office365Teams_RemoveLog', 'U') IS NULL
CREATE TABLE Office365Teams_RemoveLog (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Name NVARCHAR(255) NULL,
    WhenRemoved DATETIME NULL
)
GO

IF OBJECT_ID('Fronter_Teachers', 'U') IS NULL
CREATE TABLE Fronter_Teachers (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    UserName NVARCHAR(255) NULL
)
GO

IF OBJECT_ID('Fronter_Learners', 'U') IS NULL
CREATE TABLE Fronter_Learners (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    UserName NVARCHAR(255) NULL
)
GO

IF OBJECT_ID('Moodle_Teachers', 'U') IS NULL
CREATE TABLE Moodle_Teachers (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    UserName NVARCHAR(255) NULL
)
GO

IF OBJECT_ID('Moodle_Learners', 'U') IS NULL
CREATE TABLE Moodle_Learners (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    UserName NVARCHAR(255) NULL
)
GO

IF OBJECT_ID('itslearning_Teachers', 'U') IS NULL
CREATE TABLE itslearning_Teachers (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    UserName NVARCHAR(255) NULL
)
GO

IF OBJECT_ID('itslearning_Learners', 'U') IS NULL
CREATE TABLE itslearning_Learners (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    UserName NVARCHAR(255) NULL
)
GO

IF OBJECT_ID('HowToUpdate', 'U') IS NULL
CREATE TABLE HowToUpdate (
    HowToUpdate_ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    HowToUpdateName NVARCHAR(255) NULL
)
GO

IF OBJECT_ID('ADAttributeTypes', 'U') IS NULL
CREATE TABLE ADAttributeTypes (
    ADAttributeType_ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ADAttributeTypeName NVARCHAR(255) NULL
)
GO

IF OBJECT_ID('ADAttributes', 'U') IS NULL
CREATE TABLE ADAttributes (
    ADAttribute_ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ADAttributeName NVARCHAR(255) NULL,
    ADAttributeLength NVARCHAR(10) NOT NULL DEFAULT '',
    ADAttributeType_ID INT NULL
)
GO

IF OBJECT_ID('ADAttributesConfigurationTable', 'U') IS NULL
CREATE TABLE ADAttributesConfigurationTable (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Name NVARCHAR(255) NULL
)
GO

IF OBJECT_ID('ADAttributes_HowToUpdate_ConfigurationTable', 'U') IS NULL
CREATE TABLE ADAttributes_HowToUpdate_ConfigurationTable (
    ADAttributes_HowToUpdate_ConfigurationTable_ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ADAttributes_ID INT NULL,
    ADAttribute_ID INT NULL,
    HowToUpdate_ID INT NULL,
    PreDBField NVARCHAR(255) NOT NULL DEFAULT '',
    DBField NVARCHAR(255) NULL,
    PostDBField NVARCHAR(255) NOT NULL DEFAULT '',
    UpdateUserADAttribute BIT NOT NULL DEFAULT 0,
    UpdateGroupADAttribute BIT NOT NULL DEFAULT 0
)
GO

IF OBJECT_ID('UserInitialPasswords', 'U') IS NULL
CREATE TABLE UserInitialPasswords (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    UserName NVARCHAR(255) NULL,
    Domain NVARCHAR(255) NULL,
    Password NVARCHAR(255) NULL
)
GO

IF OBJECT_ID('Passwords', 'U') IS NULL
CREATE TABLE Passwords (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    UserName NVARCHAR(255) NULL,
    Password NVARCHAR(1000) NULL,
    ChangedDateTime DATETIME NULL,
    IgnoreSystemName NVARCHAR(255) NULL
)
GO

IF OBJECT_ID('PictureLibraries', 'U') IS NULL
CREATE TABLE PictureLibraries (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    StudentsTableField2Use NVARCHAR(255) NULL,
    UserName NVARCHAR(255) NULL,
    Password NVARCHAR(255) NULL,
    Domain NVARCHAR(255) NULL
)
GO

IF OBJECT_ID('PictureLibraryPaths', 'U') IS NULL
CREATE TABLE PictureLibraryPaths (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    PictureLibraries_ID INT NULL,
    PictureLibraryPath NVARCHAR(1000) NULL
)
GO

IF OBJECT_ID('ExportUserInfoToAdminSystems', 'U') IS NULL
CREATE TABLE ExportUserInfoToAdminSystems (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    DateTimeStamp DATETIME NULL,
    UserName NVARCHAR(255) NULL,
    AdminSystem NVARCHAR(255) NULL,
    UserType NVARCHAR(255) NULL,
    WorkPhoneNumber NVARCHAR(255) NULL,
    PrivateMobilePhone NVARCHAR(255) NULL,
    PhoneNumber NVARCHAR(255) NULL,
    PrivateMail NVARCHAR(255) NULL,
    WorkMobilePhone NVARCHAR(255) NULL,
    WorkMail NVARCHAR(255) NULL,
    OtherInfo NVARCHAR(MAX) NULL
)
GO

IF OBJECT_ID('GetUserLectio', 'U') IS NULL
CREATE TABLE GetUserLectio (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    LectioUploadExportUserInfoToAdminSystems BIT NULL
)
GO

IF OBJECT_ID('GetUserLudus', 'U') IS NULL
CREATE TABLE GetUserLudus (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    LudusUserName NVARCHAR(255) NOT NULL DEFAULT '',
    LudusPassword NVARCHAR(255) NOT NULL DEFAULT '',
    LudusServer NVARCHAR(255) NOT NULL DEFAULT '',
    LudusDatabase NVARCHAR(255) NOT NULL DEFAULT ''
)
GO

IF OBJECT_ID('PIDs', 'U') IS NULL
CREATE TABLE PIDs (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    PID INT NULL,
    ELDANORProgram INT NULL,
    ExternalProgram INT NULL
)
GO

IF OBJECT_ID('Failsafe', 'U') IS NULL
CREATE TABLE Failsafe (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    GetStudentsAllow2Run INT NOT NULL DEFAULT 0
)
GO

IF OBJECT_ID('FailSafe_Log', 'U') IS NULL
CREATE TABLE FailSafe_Log (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ELDANORProgram NVARCHAR(255) NULL,
    ErrorText NVARCHAR(MAX) NULL,
    WhenLogged DATETIME NULL DEFAULT GETDATE()
)
GO

IF OBJECT_ID('Services', 'U') IS NULL
CREATE TABLE Services (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Name NVARCHAR(255) NULL,
    RunOnServer NVARCHAR(1000) NULL
)
GO

IF OBJECT_ID('CustomSQLCommands', 'U') IS NULL
CREATE TABLE CustomSQLCommands (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ProgramName NVARCHAR(255) NULL,
    RunAfterAddonFile BIT NOT NULL DEFAULT 0,
    Priority INT NULL,
    Description NVARCHAR(255) NULL,
    SQLCommand NVARCHAR(MAX) NULL,
    CustomProgramStuff NVARCHAR(MAX) NULL
)
GO

IF OBJECT_ID('SLI', 'U') IS NULL
CREATE TABLE SLI (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    SLI_ID_Employee NVARCHAR(255) NULL,
    Primary_Template_Employees NVARCHAR(255) NULL,
    CPR NVARCHAR(255) NULL,
    SLI_Employee_Active BIT NOT NULL DEFAULT 1
)
GO

IF OBJECT_ID('Sygehus_Ekstra_Bruger_Attributer', 'U') IS NULL
CREATE TABLE Sygehus_Ekstra_Bruger_Attributer (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    SLI_ID INT NULL,
    Fornavne NVARCHAR(255) NULL,
    Efternavn NVARCHAR(255) NULL,
    PreferredName NVARCHAR(255) NULL,
    AfdelingsID INT NULL,
    AnsaettelsesDato NVARCHAR(255) NULL,
    FratraedelsesDato NVARCHAR(255) NULL,
    EksternTelefon NVARCHAR(255) NULL,
    MobilTelefon NVARCHAR(255) NULL,
    InternTelefon NVARCHAR(255) NULL,
    EnableMail BIT NULL,
    AddToDistributionGroup BIT NULL,
    AddToSecurityGroup BIT NULL,
    Manager_SLI_ID INT NULL
)
GO

IF OBJECT_ID('Sygehus_Lokation', 'U') IS NULL
CREATE TABLE Sygehus_Lokation (
    LokationsID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Lokation NVARCHAR(255) NULL,
    CompanyName NVARCHAR(255) NULL,
    Address NVARCHAR(255) NULL,
    PostalCode NVARCHAR(255) NULL,
    City NVARCHAR(255) NULL,
    PhoneNumber NVARCHAR(255) NULL,
    SMSPasscode NVARCHAR(255) NULL
)
GO

IF OBJECT_ID('Business_OverallDepartments', 'U') IS NULL
CREATE TABLE Business_OverallDepartments (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Name NVARCHAR(255) NULL
)
GO

IF OBJECT_ID('Sygehus_Afdelinger', 'U') IS NULL
CREATE TABLE Sygehus_Afdelinger (
    AfdelingsID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    AfdelingsNavn NVARCHAR(255) NULL,
    ConfigurationTableID INT NULL,
    LokationsID INT NULL,
    OverallDepartmentsID INT NULL
)
GO

IF OBJECT_ID('Sygehus_Xref_Afdelinger_SLI_Table', 'U') IS NULL
CREATE TABLE Sygehus_Xref_Afdelinger_SLI_Table (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    SLI_ID INT NULL,
    AfdelingsID INT NULL,
    AddToDistributionGroup BIT NULL,
    AddToSecurityGroup BIT NULL
)
GO

IF OBJECT_ID('Sygehus_Stillingsbetegnelser', 'U') IS NULL
CREATE TABLE Sygehus_Stillingsbetegnelser (
    StillingsbetegnelseID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    StillingsbetegnelseNavn NVARCHAR(255) NULL
)
GO

IF OBJECT_ID('Sygehus_Xref_Stillingsbetegnelser_SLI_Table', 'U') IS NULL
CREATE TABLE Sygehus_Xref_Stillingsbetegnelser_SLI_Table (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    SLI_ID INT NULL,
    StillingsbetegnelseID INT NULL
)
GO

IF OBJECT_ID('Sygehus_SystemType', 'U') IS NULL
CREATE TABLE Sygehus_SystemType (
    SystemTypeID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    SystemTypeName NVARCHAR(255) NULL
)
GO

IF OBJECT_ID('Sygehus_Systemer', 'U') IS NULL
CREATE TABLE Sygehus_Systemer (
    SystemerID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    SystemNavn NVARCHAR(255) NULL,
    SystemTypeID INT NULL,
    Automatic BIT NOT NULL DEFAULT 0,
    DaysToKeepAlive INT NOT NULL DEFAULT 0
)
GO

IF OBJECT_ID('Business_PatientTransport', 'U') IS NULL
CREATE TABLE Business_PatientTransport (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    SystemTypeID INT NULL
)
GO

IF OBJECT_ID('Business_Systems_ADGroups', 'U') IS NULL
CREATE TABLE Business_Systems_ADGroups (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    SystemTypeID INT NULL
)
GO

IF OBJECT_ID('Sygehus_Xref_Systemer_SLI_Table', 'U') IS NULL
CREATE TABLE Sygehus_Xref_Systemer_SLI_Table (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    SLI_ID INT NULL,
    SystemerID INT NULL,
    Aktiv BIT NOT NULL DEFAULT 1,
    Nedlaeg BIT NOT NULL DEFAULT 0,
    Oprettet BIT NOT NULL DEFAULT 0
)
GO

IF OBJECT_ID('Gateways', 'U') IS NULL
CREATE TABLE Gateways (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    URL NVARCHAR(255) NULL,
    UserName NVARCHAR(255) NULL,
    Password NVARCHAR(255) NULL,
    ModemType INT NOT NULL DEFAULT 0
)
GO

IF OBJECT_ID('SMSLog', 'U') IS NULL
CREATE TABLE SMSLog (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ModemType INT NULL,
    Gateway_ID INT NULL,
    SMS_ID NVARCHAR(255) NULL,
    SendToPhone NVARCHAR(255) NULL,
    Message NVARCHAR(MAX) NULL,
    Status INT NULL,
    WhenLogged DATETIME NULL DEFAULT GETDATE(),
    WhenSent DATETIME NULL
)
GO

IF OBJECT_ID('SMSReceiveLog', 'U') IS NULL
CREATE TABLE SMSReceiveLog (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ModemType INT NULL,
    PhoneNumber NVARCHAR(255) NULL,
    Message NVARCHAR(MAX) NULL,
    Status NVARCHAR(255) NULL,
    ReceivedFromGateway DATETIME NULL
)
GO

IF OBJECT_ID('Metadata', 'U') IS NULL
CREATE TABLE Metadata (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    MetadataProgram INT NULL,
    SettingsID INT NOT NULL DEFAULT 0,
    KeyName NVARCHAR(255) NULL,
    StaticTextPre NVARCHAR(255) NULL,
    DBField NVARCHAR(255) NULL,
    StaticTextPost NVARCHAR(255) NULL,
    Required BIT NOT NULL DEFAULT 0,
    ObjectName NVARCHAR(255) NULL
)
GO
IF OBJECT_ID('SP_Write2SMSLog', 'P') IS NOT NULL DROP PROCEDURE SP_Write2SMSLog
GO
-- Logs an SMS without gateway and returns the new log row's ID.
CREATE PROCEDURE SP_Write2SMSLog @ModemType INT, @SendToPhone NVARCHAR(255), @Message NVARCHAR(MAX), @Status INT
AS
BEGIN
    SET NOCOUNT ON
    INSERT INTO SMSLog (ModemType, SendToPhone, Message, Status) VALUES (@ModemType, @SendToPhone, @Message, @Status)
    SELECT CAST(SCOPE_IDENTITY() AS INT) AS ID
END
GO

IF OBJECT_ID('SP_Write2SMSLogwithID', 'P') IS NOT NULL DROP PROCEDURE SP_Write2SMSLogwithID
GO
-- Logs an SMS sent through a gateway under the gateway's SMS ID and returns the new log row's ID.
CREATE PROCEDURE SP_Write2SMSLogwithID @ModemType INT, @Gateway_ID INT, @SMS_ID NVARCHAR(255), @SendToPhone NVARCHAR(255), @Message NVARCHAR(MAX), @Status INT
AS
BEGIN
    SET NOCOUNT ON
    INSERT INTO SMSLog (ModemType, Gateway_ID, SMS_ID, SendToPhone, Message, Status) VALUES (@ModemType, @Gateway_ID, @SMS_ID, @SendToPhone, @Message, @Status)
    SELECT CAST(SCOPE_IDENTITY() AS INT) AS ID
END
GO

IF OBJECT_ID('SPSavePasswordChange', 'P') IS NOT NULL DROP PROCEDURE SPSavePasswordChange
GO
-- Stores a user's changed password (as the DB string the library decrypts) for the password sync,
-- with the system that already has it. The same password again is refused.
CREATE PROCEDURE SPSavePasswordChange @UserName NVARCHAR(50), @Password NVARCHAR(100), @ChangedDateTime DATETIME, @IgnoreSystemName NVARCHAR(100)
AS
BEGIN
    SET NOCOUNT ON
    IF EXISTS (SELECT * FROM Passwords WHERE (UserName = @UserName) AND (Password = @Password))
    BEGIN
        RAISERROR('The new password was the same as the current password.', 16, 1)
        RETURN 1
    END
    UPDATE Passwords SET Password = @Password, ChangedDateTime = @ChangedDateTime, IgnoreSystemName = @IgnoreSystemName WHERE (UserName = @UserName)
    IF @@ROWCOUNT = 0
        INSERT INTO Passwords (UserName, Password, ChangedDateTime, IgnoreSystemName) VALUES (@UserName, @Password, @ChangedDateTime, @IgnoreSystemName)
END
GO

IF OBJECT_ID('SP_AddUser2Group', 'P') IS NOT NULL DROP PROCEDURE SP_AddUser2Group
GO
-- Adds the users that @SQLCommand selects (a query returning user names) to an activity in
-- ImportFromDB, copying each user's primary-template row.
CREATE PROCEDURE SP_AddUser2Group @Activity NVARCHAR(255), @ActivityID NVARCHAR(255), @ShortDescription NVARCHAR(255), @Description NVARCHAR(255), @DisplayName NVARCHAR(255), @SQLCommand NVARCHAR(MAX), @Action NVARCHAR(50)
AS
BEGIN
    DECLARE @Aktivitet NVARCHAR(255) = CASE WHEN IsNull(@ActivityID, '') <> '' THEN @ActivityID ELSE @Activity END
    DECLARE @sql NVARCHAR(MAX) = N'INSERT INTO ImportFromDB (Template, PrimaryTemplate, TemplateNumber, PrimaryTemplateNumber, Action, StudieNr, Fornavne, Efternavn, FullName, CPR, UserDomain, AdminSystem, UserType, RecordType, IDFromAdministrativeSystem, Aktivitet, Kort_Betegnelse, ActivityDescription, ActivityDisplayName)
SELECT DISTINCT Template, PrimaryTemplate, TemplateNumber, PrimaryTemplateNumber, @Action, StudieNr, Fornavne, Efternavn, FullName, CPR, UserDomain, AdminSystem, UserType, RecordType, IDFromAdministrativeSystem, @Aktivitet, @ShortDescription, @Description, @DisplayName
FROM ImportFromDB WHERE (TemplateNumber = PrimaryTemplateNumber) AND (StudieNr IN (' + @SQLCommand + N'))'
    EXEC sp_executesql @sql, N'@Action NVARCHAR(50), @Aktivitet NVARCHAR(255), @ShortDescription NVARCHAR(255), @Description NVARCHAR(255), @DisplayName NVARCHAR(255)', @Action, @Aktivitet, @ShortDescription, @Description, @DisplayName
END
GO

IF OBJECT_ID('SP_Get_MetaDataNew', 'P') IS NOT NULL DROP PROCEDURE SP_Get_MetaDataNew
GO
-- The metadata templates of a program (and settings set, when given) filled in for one user: each
-- template's Students column (or @SQLSentence, which gets @Username and @DBField) gives the value,
-- all values joined with @Separator when @JoinValues is 'True', else the first.
CREATE PROCEDURE SP_Get_MetaDataNew @MetadataProgram INT, @Username NVARCHAR(255), @JoinValues NVARCHAR(10), @Separator NVARCHAR(10), @SQLSentence NVARCHAR(MAX), @SettingsID INT
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @Template NVARCHAR(255), @TemplateNumber INT
    SELECT TOP 1 @Template = PrimaryTemplate, @TemplateNumber = PrimaryTemplateNumber FROM Students WHERE (StudieNr = @Username) ORDER BY PrimaryTemplate
    CREATE TABLE #Metadata (KeyName NVARCHAR(255), StaticTextPre NVARCHAR(255), DBField NVARCHAR(255), StaticTextPost NVARCHAR(255), Required BIT, ObjectName NVARCHAR(255), Value NVARCHAR(MAX), FoundInTable BIT)
    DECLARE @KeyName NVARCHAR(255), @Pre NVARCHAR(255), @DBField NVARCHAR(255), @Post NVARCHAR(255), @Required BIT, @ObjectName NVARCHAR(255), @Value NVARCHAR(MAX), @sql NVARCHAR(MAX)
    DECLARE MetadataCursor CURSOR LOCAL FAST_FORWARD FOR
        SELECT KeyName, IsNull(StaticTextPre, ''), DBField, IsNull(StaticTextPost, ''), Required, IsNull(ObjectName, '') FROM Metadata
        WHERE (MetadataProgram = @MetadataProgram) AND ((@SettingsID = 0) OR (SettingsID = @SettingsID)) ORDER BY KeyName
    OPEN MetadataCursor
    FETCH NEXT FROM MetadataCursor INTO @KeyName, @Pre, @DBField, @Post, @Required, @ObjectName
    WHILE @@FETCH_STATUS = 0
    BEGIN
        SET @Value = NULL
        IF IsNull(@SQLSentence, '') <> ''
            SET @sql = @SQLSentence
        ELSE IF @JoinValues = 'True'
            SET @sql = N'SELECT @Value = STRING_AGG([' + @DBField + N'], @Separator) FROM (SELECT DISTINCT [' + @DBField + N'] FROM Students WHERE (StudieNr = @Username) AND (IsNull([' + @DBField + N'], '''') <> '''')) AS V'
        ELSE
            SET @sql = N'SELECT TOP 1 @Value = [' + @DBField + N'] FROM Students WHERE (StudieNr = @Username) AND (IsNull([' + @DBField + N'], '''') <> '''') ORDER BY CASE WHEN TemplateNumber = PrimaryTemplateNumber THEN 0 ELSE 1 END'
        EXEC sp_executesql @sql, N'@Value NVARCHAR(MAX) OUTPUT, @Username NVARCHAR(255), @Separator NVARCHAR(10), @DBField NVARCHAR(255)', @Value OUTPUT, @Username, @Separator, @DBField
        INSERT INTO #Metadata VALUES (@KeyName, @Pre, @DBField, @Post, @Required, @ObjectName, IsNull(@Value, ''), CASE WHEN @Value IS NULL THEN 0 ELSE 1 END)
        FETCH NEXT FROM MetadataCursor INTO @KeyName, @Pre, @DBField, @Post, @Required, @ObjectName
    END
    CLOSE MetadataCursor
    DEALLOCATE MetadataCursor
    SELECT KeyName, StaticTextPre, DBField, StaticTextPost, Required, ObjectName, Value, FoundInTable, @Template AS Template, @TemplateNumber AS TemplateNumber FROM #Metadata
    DROP TABLE #Metadata
END
GO

-- The settings rows the start-up reads, and the names the code looks rows up by.
IF NOT EXISTS (SELECT * FROM Table_DatabaseInformation)
    INSERT INTO Table_DatabaseInformation (DatabaseVersion, UseSLI, SLI_Employee_And_Student_Account) VALUES ('19.3.5', 'No', 'No')
ELSE
    UPDATE Table_DatabaseInformation SET DatabaseVersion = '19.3.5'
GO
IF NOT EXISTS (SELECT * FROM JobLogsSettings) INSERT INTO JobLogsSettings (DaysBack) VALUES (30)
GO
IF NOT EXISTS (SELECT * FROM SMSServerSettings) INSERT INTO SMSServerSettings (CountryCode, LocalNumberLength) VALUES ('45', 8)
GO
IF NOT EXISTS (SELECT * FROM Failsafe) INSERT INTO Failsafe (GetStudentsAllow2Run) VALUES (0)
GO
IF NOT EXISTS (SELECT * FROM HowToUpdate)
    INSERT INTO HowToUpdate (HowToUpdateName) VALUES ('First found occurrence'), ('Concatenate all occurrences')
GO
IF NOT EXISTS (SELECT * FROM ADAttributeTypes)
    INSERT INTO ADAttributeTypes (ADAttributeTypeName) VALUES ('String'), ('Integer')
GO
