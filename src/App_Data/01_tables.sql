-- draraVel database: tables.
-- Plain T-SQL (IDENTITY, PRIMARY KEY, DEFAULT, NULL/NOT NULL only), run in file-name order on a new database.
-- Columns are the ones the program's SQL, DataRow reads and stored procedures use.

------------------------------------------------------------------------------------------------
-- Security (sign-in service, security groups, settings)
------------------------------------------------------------------------------------------------
-- Password: "PBKDF2$<iterations>$<salt base64>$<hash base64>" (PBKDF2-SHA1, 32-byte hash), written and
-- checked by the sign-in service (IGWebAppSecure). Status: A active, V pending verification, D disabled, E external.
CREATE TABLE tblSecLogins (
    LoginID int IDENTITY(1,1) PRIMARY KEY,
    Username nvarchar(200) NOT NULL,
    Password nvarchar(300) NULL,
    DispName nvarchar(200) NULL,
    Status nvarchar(5) NOT NULL DEFAULT 'A',
    Mobile nvarchar(50) NULL,
    CreatedDate datetime NULL DEFAULT GETDATE(),
    LastLoginDate datetime NULL
)
GO
CREATE TABLE tblSecGroups (
    SecGroupID int IDENTITY(1,1) PRIMARY KEY,
    SecGroupName nvarchar(200) NOT NULL,
    DefaultStartPagePriority int NULL DEFAULT 0,
    ModifiedBy int NULL,
    ModifiedDate datetime NULL DEFAULT GETDATE()
)
GO
-- Members of a security group (kept by spCtc_AssignToSecGroup from tblCtcTagNamesSecurityMod).
CREATE TABLE tblSecGroupLogins (
    SecGroupID int NOT NULL,
    LoginID int NOT NULL,
    CreatedDate datetime NULL DEFAULT GETDATE(),
    PRIMARY KEY (SecGroupID, LoginID)
)
GO
CREATE TABLE tblSecLookup (
    LookupCat nvarchar(100) NOT NULL,
    LookupKey nvarchar(100) NOT NULL,
    LookupValue nvarchar(max) NULL,
    DispOrder int NULL DEFAULT 0,
    PRIMARY KEY (LookupCat, LookupKey)
)
GO
-- Portal sign-up waiting for e-mail verification (the password is AES-encrypted by the portal).
CREATE TABLE tblSecTmpSignup (
    TmpSignupID int IDENTITY(1,1) PRIMARY KEY,
    LoginID int NOT NULL,
    NameUsed nvarchar(200) NULL,
    EmailUsed nvarchar(200) NULL,
    IDUsed nvarchar(100) NULL,
    PasswordUsed nvarchar(500) NULL,
    ReqIPAddr nvarchar(100) NULL,
    Title nvarchar(50) NULL,
    FirstName nvarchar(100) NULL,
    LastName nvarchar(100) NULL,
    NRIC nvarchar(50) NULL,
    BirthdayDD nvarchar(10) NULL,
    BirthdayMM nvarchar(10) NULL,
    BirthdayYY nvarchar(10) NULL,
    Status nvarchar(20) NOT NULL DEFAULT 'Pending',
    ExpiryDate datetime NULL DEFAULT DATEADD(day, 3, GETDATE()),
    CreatedDate datetime NULL DEFAULT GETDATE()
)
GO

------------------------------------------------------------------------------------------------
-- Contacts: persons (entities), roles, fields, tags (contact groups)
------------------------------------------------------------------------------------------------
-- EntityType: I individual, O organisation. DefaultRoleID: the role mass mailings use.
CREATE TABLE tblCtcPersons (
    PersonID int IDENTITY(1,1) PRIMARY KEY,
    EntityType nvarchar(5) NULL DEFAULT 'I',
    EntityKey nvarchar(100) NULL,
    EntityKeyType nvarchar(50) NULL,
    Title nvarchar(50) NULL,
    FirstName nvarchar(100) NULL,
    MiddleName nvarchar(100) NULL,
    LastName nvarchar(200) NULL,
    Suffix nvarchar(50) NULL,
    DisplayName nvarchar(300) NULL,
    OtherName nvarchar(200) NULL,
    Sex nvarchar(10) NULL,
    BirthdayDD int NULL,
    BirthdayMM int NULL,
    BirthdayYY int NULL,
    Remarks nvarchar(max) NULL,
    LoginID int NULL,
    DefaultRoleID int NULL,
    OrganisationName nvarchar(300) NULL,
    Department nvarchar(200) NULL,
    ExclusionList nvarchar(500) NULL,
    Industry nvarchar(200) NULL,
    Job_Type nvarchar(200) NULL,
    Language nvarchar(100) NULL,
    List_Code nvarchar(100) NULL,
    Marital_Status nvarchar(50) NULL,
    Race nvarchar(100) NULL,
    Religion nvarchar(100) NULL,
    Staff_Strength nvarchar(50) NULL,
    Staff_Initials nvarchar(50) NULL,
    CreatedBy int NULL,
    CreatedDate datetime NULL DEFAULT GETDATE(),
    ModifiedBy int NULL,
    ModifiedDate datetime NULL
)
GO
-- A role is one set of contact details of a person: the personal role has no Organisation.
CREATE TABLE tblCtcRoles (
    RoleID int IDENTITY(1,1) PRIMARY KEY,
    PersonID int NOT NULL,
    OrgType nvarchar(100) NULL,
    Organisation nvarchar(300) NULL,
    Designation nvarchar(200) NULL,
    Department nvarchar(200) NULL,
    Address nvarchar(1000) NULL,
    AddrP1 nvarchar(200) NULL,
    AddrP2 nvarchar(200) NULL,
    AddrP3 nvarchar(200) NULL,
    AddrP4 nvarchar(200) NULL,
    AddrP5 nvarchar(200) NULL,
    City nvarchar(100) NULL,
    State nvarchar(100) NULL,
    Country nvarchar(100) NULL,
    PostalCode nvarchar(50) NULL,
    Tel1 nvarchar(50) NULL,
    Tel2 nvarchar(50) NULL,
    Fax nvarchar(50) NULL,
    Mobile nvarchar(50) NULL,
    Email1 nvarchar(200) NULL,
    Email2 nvarchar(200) NULL,
    Website1 nvarchar(300) NULL,
    Website2 nvarchar(300) NULL,
    InfoID int NULL,
    Status nvarchar(5) NULL DEFAULT 'A',
    CreatedBy int NULL,
    CreatedDate datetime NULL DEFAULT GETDATE(),
    ModifiedBy int NULL,
    ModifiedDate datetime NULL
)
GO
CREATE TABLE tblCtcPersonSecurity (
    PersonID int NOT NULL,
    Permission int NOT NULL,
    Target nvarchar(max) NULL,
    PRIMARY KEY (PersonID, Permission)
)
GO
-- Quick-add staging (BasicAddPerson / BasicDuplicateCheck).
CREATE TABLE tblCtcTempPersons (
    PersonID int IDENTITY(1,1) PRIMARY KEY,
    Title nvarchar(50) NULL,
    FirstName nvarchar(100) NULL,
    MiddleName nvarchar(100) NULL,
    LastName nvarchar(200) NULL,
    Suffix nvarchar(50) NULL,
    DisplayName nvarchar(300) NULL,
    OtherName nvarchar(200) NULL,
    EntityKey nvarchar(100) NULL,
    EntityKeyType nvarchar(50) NULL,
    Remarks nvarchar(max) NULL,
    Sex nvarchar(10) NULL,
    BirthdayDD int NULL,
    BirthdayMM int NULL,
    BirthdayYY int NULL,
    LoginID int NULL,
    CreatedBy int NULL,
    CreatedDate datetime NULL DEFAULT GETDATE()
)
GO
CREATE TABLE tblCtcTempPersonSecurity (
    PersonID int NOT NULL,
    Permission int NOT NULL,
    Target nvarchar(max) NULL,
    PRIMARY KEY (PersonID, Permission)
)
GO
CREATE TABLE tblCtcTempRoles (
    RoleID int IDENTITY(1,1) PRIMARY KEY,
    PersonID int NULL,
    OrgType nvarchar(100) NULL,
    Organisation nvarchar(300) NULL,
    Designation nvarchar(200) NULL,
    Department nvarchar(200) NULL,
    Address nvarchar(1000) NULL,
    AddrP1 nvarchar(200) NULL,
    AddrP2 nvarchar(200) NULL,
    AddrP3 nvarchar(200) NULL,
    AddrP4 nvarchar(200) NULL,
    AddrP5 nvarchar(200) NULL,
    City nvarchar(100) NULL,
    State nvarchar(100) NULL,
    Country nvarchar(100) NULL,
    PostalCode nvarchar(50) NULL,
    Tel1 nvarchar(50) NULL,
    Tel2 nvarchar(50) NULL,
    Fax nvarchar(50) NULL,
    Mobile nvarchar(50) NULL,
    Email1 nvarchar(200) NULL,
    Email2 nvarchar(200) NULL,
    Website1 nvarchar(300) NULL,
    Website2 nvarchar(300) NULL,
    InfoID int NULL,
    CreatedBy int NULL,
    CreatedDate datetime NULL DEFAULT GETDATE()
)
GO
-- Potential duplicates of the record being entered, scored per login (DispOrder = % match).
CREATE TABLE tblCtcTempDup (
    TempDupID int IDENTITY(1,1) PRIMARY KEY,
    LoginID int NOT NULL,
    RoleID int NOT NULL,
    DispOrder decimal(18,4) NULL
)
GO
-- Custom ("other details") fields. FieldType: 0 folder, 1 date, 2 number, 3 currency, 4 text, 5 code, 6 list.
CREATE TABLE tblCtcFieldNames (
    FieldName nvarchar(200) NOT NULL PRIMARY KEY,
    FieldType int NOT NULL DEFAULT 4,
    DispOrder int NULL DEFAULT 0
)
GO
CREATE TABLE tblCtcFieldNamesSecurity (
    FieldName nvarchar(200) NOT NULL,
    Permission int NOT NULL,
    Target nvarchar(max) NULL,
    PRIMARY KEY (FieldName, Permission)
)
GO
CREATE TABLE tblCtcRoleData (
    RoleDataID int IDENTITY(1,1) PRIMARY KEY,
    RoleID int NOT NULL,
    FieldName nvarchar(200) NOT NULL,
    FieldData nvarchar(max) NULL,
    CreatedBy int NULL,
    CreatedDate datetime NULL DEFAULT GETDATE(),
    ModifiedBy int NULL,
    ModifiedDate datetime NULL,
    UNIQUE (RoleID, FieldName)
)
GO
-- Contact groups ("tags"); a group role of a group is a tag named "<GroupCode> (<RoleName>)".
CREATE TABLE tblCtcTagNames (
    TagName nvarchar(300) NOT NULL PRIMARY KEY,
    DispOrder int NULL DEFAULT 3,
    CreatedDate datetime NULL DEFAULT GETDATE()
)
GO
CREATE TABLE tblCtcTagNamesSecurity (
    TagName nvarchar(300) NOT NULL,
    Permission int NOT NULL,
    Target nvarchar(max) NULL,
    PRIMARY KEY (TagName, Permission)
)
GO
-- Members of the tag are made members of the security group.
CREATE TABLE tblCtcTagNamesSecurityMod (
    TagName nvarchar(300) NOT NULL,
    SecGroupID int NOT NULL,
    PRIMARY KEY (TagName, SecGroupID)
)
GO
CREATE TABLE tblCtcTagNamesTargetMod (
    TagName nvarchar(300) NOT NULL,
    Permission int NOT NULL DEFAULT 4,
    Target nvarchar(max) NULL,
    PRIMARY KEY (TagName, Permission)
)
GO
-- Fields a contact group brings along.
CREATE TABLE tblCtcTagFieldNames (
    TagName nvarchar(300) NOT NULL,
    FieldName nvarchar(200) NOT NULL,
    PRIMARY KEY (TagName, FieldName)
)
GO
CREATE TABLE tblCtcRoleTags (
    RoleTagID int IDENTITY(1,1) PRIMARY KEY,
    RoleID int NOT NULL,
    TagName nvarchar(300) NOT NULL,
    CreatedBy int NULL,
    CreatedDate datetime NULL DEFAULT GETDATE(),
    ModifiedBy int NULL,
    ModifiedDate datetime NULL
)
GO
-- History of contact-group removals and removal requests (spCtc_RoleTag_Delete/Delete2/RequestDelete).
CREATE TABLE tblCtcRoleTagsLog (
    RoleTagLogID int IDENTITY(1,1) PRIMARY KEY,
    RoleID int NOT NULL,
    TagName nvarchar(300) NOT NULL,
    Action nvarchar(20) NOT NULL,
    Reason nvarchar(max) NULL,
    LoginID int NULL,
    LogDate datetime NULL DEFAULT GETDATE()
)
GO
-- Security templates: Type Person / Contact / FieldName / TagName / Tab; Permission 1 Security, 2 Edit, 3 ViewDetail, 4 View.
CREATE TABLE tblCtcTemplateSecurity (
    TemplateID nvarchar(100) NOT NULL,
    Type nvarchar(50) NOT NULL,
    Permission int NOT NULL,
    Target nvarchar(max) NULL,
    PRIMARY KEY (TemplateID, Type, Permission)
)
GO
-- Contact-viewer tabs. EntityType I (individual) or O (organisation).
CREATE TABLE tblCtcTabs (
    TabName nvarchar(100) NOT NULL,
    EntityType nvarchar(5) NOT NULL DEFAULT 'I',
    TabKey int NULL,
    URL nvarchar(500) NULL,
    Disabled bit NULL DEFAULT 0,
    CSS nvarchar(200) NULL,
    JS nvarchar(500) NULL,
    DispOrder int NULL DEFAULT 0,
    PRIMARY KEY (TabName, EntityType)
)
GO
CREATE TABLE tblCtcTabsSecurity (
    TabName nvarchar(100) NOT NULL,
    EntityType nvarchar(5) NOT NULL DEFAULT 'I',
    Permission int NOT NULL,
    Target nvarchar(max) NULL,
    PRIMARY KEY (TabName, EntityType, Permission)
)
GO
CREATE TABLE tblCtcLookup (
    LookupID int IDENTITY(1,1) PRIMARY KEY,
    LookupCat nvarchar(100) NOT NULL,
    LookupKey nvarchar(300) NULL,
    Description nvarchar(max) NULL,
    DispOrder int NULL DEFAULT 0
)
GO
-- Postal-code address lookup.
CREATE TABLE tblCtcAddrLookup (
    AddrLookupID int IDENTITY(1,1) PRIMARY KEY,
    Country nvarchar(100) NOT NULL,
    PostalCode nvarchar(50) NOT NULL,
    AddrP1 nvarchar(200) NULL,
    AddrP2 nvarchar(200) NULL,
    AddrP3 nvarchar(200) NULL,
    AddrP4 nvarchar(200) NULL,
    AddrP5 nvarchar(200) NULL
)
GO
-- Relationship types (RelKeyAB: "A is <RelKeyAB> of B") and relationships between roles.
CREATE TABLE tblCtcRelationSetUp (
    RelLookUpID int IDENTITY(1,1) PRIMARY KEY,
    RelKeyAB nvarchar(100) NOT NULL,
    RelKeyBA nvarchar(100) NOT NULL,
    RelSexA nvarchar(10) NULL,
    RelSexB nvarchar(10) NULL
)
GO
CREATE TABLE tblCtcRelationships (
    RelationshipID int IDENTITY(1,1) PRIMARY KEY,
    RoleID_A int NOT NULL,
    RoleID_B int NOT NULL,
    RelKeyAB nvarchar(100) NOT NULL,
    RelData nvarchar(500) NULL,
    LinkID int NULL,
    CreatedDate datetime NULL DEFAULT GETDATE()
)
GO
CREATE TABLE tblCtcSerialNo (
    SNO int NOT NULL PRIMARY KEY
)
GO
-- Import/export column maps.
CREATE TABLE tblCtcIEMaps (
    MapID int IDENTITY(1,1) PRIMARY KEY,
    MapName nvarchar(200) NOT NULL,
    Type nvarchar(5) NULL DEFAULT 'B',
    FieldCount int NULL DEFAULT 0,
    CreatedBy int NULL,
    CreatedDate datetime NULL DEFAULT GETDATE(),
    ModifiedBy int NULL,
    ModifiedDate datetime NULL
)
GO
CREATE TABLE tblCtcIEMapFields (
    MapFieldID int IDENTITY(1,1) PRIMARY KEY,
    MapID int NOT NULL,
    FieldOrder int NOT NULL,
    Alias nvarchar(100) NULL,
    TableName nvarchar(100) NULL,
    FieldName nvarchar(200) NULL,
    Length int NULL,
    Header nvarchar(200) NULL,
    IsKey bit NULL DEFAULT 0
)
GO
-- Search steps and shortlists: SearchID 0 personal shortlist, 1..n search steps, -1 picker list, sid pick sets.
CREATE TABLE tblCtcShortlist (
    ShortlistID int IDENTITY(1,1) PRIMARY KEY,
    LoginID int NOT NULL,
    RoleID int NOT NULL,
    SearchID int NOT NULL DEFAULT 0
)
GO
CREATE TABLE tblCtcSearchEntity_Log (
    SearchID int IDENTITY(1,1) PRIMARY KEY,
    LoginID int NULL,
    SearchJSON nvarchar(max) NULL,
    SearchSQL nvarchar(max) NULL,
    CreatedDate datetime NULL DEFAULT GETDATE()
)
GO
CREATE TABLE tblCtcSearchEntity_Results (
    SearchResultID int IDENTITY(1,1) PRIMARY KEY,
    SearchID int NOT NULL,
    RoleID int NOT NULL
)
GO
-- User controls of the configurable search page.
CREATE TABLE tblCtcSearchControl (
    SearchControlID int IDENTITY(1,1) PRIMARY KEY,
    Name nvarchar(100) NULL,
    URL nvarchar(300) NULL,
    DispOrder int NULL DEFAULT 0
)
GO
-- Attendance / personal details items entered with the member quick-add.
CREATE TABLE tblAttPersonDetails (
    AttPersonDetailID int IDENTITY(1,1) PRIMARY KEY,
    RoleID int NOT NULL,
    ItemKey nvarchar(100) NULL,
    ItemValue nvarchar(max) NULL,
    CreatedDate datetime NULL DEFAULT GETDATE(),
    CreatedBy int NULL
)
GO

------------------------------------------------------------------------------------------------
-- Groups
------------------------------------------------------------------------------------------------
CREATE TABLE tblCtcGroups (
    GroupID int IDENTITY(1,1) PRIMARY KEY,
    GroupName nvarchar(300) NOT NULL,
    GroupDescription nvarchar(max) NULL,
    GroupCode nvarchar(100) NULL,
    GroupType nvarchar(100) NULL,
    CustomGroupDataTable nvarchar(200) NULL,
    InfoID int NULL,
    CreatedDate datetime NULL DEFAULT GETDATE()
)
GO
-- Immediate parent/child links; ChildLabel is the path "Root/Parent/Child".
CREATE TABLE tblCtcGroupHierarchy (
    ParentGroupID int NOT NULL,
    ChildGroupID int NOT NULL,
    ChildLabel nvarchar(1000) NULL,
    PRIMARY KEY (ParentGroupID, ChildGroupID)
)
GO
-- Transitive closure of the hierarchy (every group is its own ancestor at Matrix 0).
CREATE TABLE tblCtcGroupsLayout (
    ParentGroupID int NOT NULL,
    ChildGroupID int NOT NULL,
    Matrix int NOT NULL DEFAULT 0,
    PRIMARY KEY (ParentGroupID, ChildGroupID)
)
GO
-- GroupRoleBitMask: 1 default role, 2 part of group, 4 leader, 8 system admin.
CREATE TABLE tblCtcGroupRoles (
    GroupID int NOT NULL,
    RoleName nvarchar(200) NOT NULL,
    TagName nvarchar(300) NOT NULL,
    GroupRoleBitMask int NOT NULL DEFAULT 0,
    GroupDepthAccess int NOT NULL DEFAULT 99,
    PRIMARY KEY (GroupID, RoleName)
)
GO
-- Role group data access: groups a role reaches through its group roles (Depth below the group).
CREATE TABLE tblCtcRoleGDA (
    RoleID int NOT NULL,
    GroupID int NOT NULL,
    Depth int NOT NULL DEFAULT 0,
    ConsolidatedBitMask int NOT NULL DEFAULT 0,
    PRIMARY KEY (RoleID, GroupID)
)
GO
-- Per login: the group-role tags it may work with and the bitmask it holds over them (LoginID -1: everyone).
CREATE TABLE tblCtcGroupRolesPermissions (
    LoginID int NOT NULL,
    TagName nvarchar(300) NOT NULL,
    RoleBitMask int NOT NULL DEFAULT 0,
    PRIMARY KEY (LoginID, TagName)
)
GO
CREATE TABLE tblCtcGroupRolesTemplate (
    GroupRolesTemplateID int IDENTITY(1,1) PRIMARY KEY,
    Type nvarchar(100) NOT NULL,
    GroupRole nvarchar(200) NOT NULL,
    DispOrder int NULL DEFAULT 0,
    SpecialRole bit NULL DEFAULT 0,
    GroupRoleBitMask int NULL DEFAULT 0,
    Depth int NULL DEFAULT 99
)
GO
CREATE TABLE tblCtcGroupTypeTemplate (
    GroupType nvarchar(100) NOT NULL PRIMARY KEY,
    Description nvarchar(200) NULL,
    DispOrder int NULL DEFAULT 0
)
GO
CREATE TABLE tblCtcGroupTypeHierarchy (
    ParentGroupType nvarchar(100) NOT NULL,
    ChildGroupType nvarchar(100) NOT NULL,
    PRIMARY KEY (ParentGroupType, ChildGroupType)
)
GO
-- Group profile fields. GroupType holds "Type1|Type2|"; FieldType 1 text, 2 multi-line, 3 drop-down.
CREATE TABLE tblCtcGroupFields (
    FieldID int IDENTITY(1,1) PRIMARY KEY,
    FieldName nvarchar(200) NOT NULL,
    GroupType nvarchar(500) NULL,
    FieldType int NULL DEFAULT 1,
    Enable bit NULL DEFAULT 1,
    defaultValue nvarchar(max) NULL,
    dFlag bit NULL DEFAULT 0,
    SaveTo nvarchar(max) NULL,
    ddlList nvarchar(max) NULL,
    isDataNumeric bit NULL DEFAULT 0,
    maxSize int NULL DEFAULT 0,
    width nvarchar(20) NULL,
    style nvarchar(200) NULL,
    DispOrder int NULL DEFAULT 0
)
GO
CREATE TABLE tblCtcGroupFieldsSecurity (
    FieldName nvarchar(200) NOT NULL,
    Permission int NOT NULL DEFAULT 4,
    Target nvarchar(max) NULL,
    PRIMARY KEY (FieldName, Permission)
)
GO
CREATE TABLE tblCtcGroupFieldData (
    GroupFieldDataID int IDENTITY(1,1) PRIMARY KEY,
    GroupID int NOT NULL,
    GroupType nvarchar(100) NULL,
    FieldName nvarchar(200) NOT NULL,
    FieldData nvarchar(max) NULL,
    CreatedBy int NULL,
    CreatedDate datetime NULL DEFAULT GETDATE(),
    ModifiedBy int NULL,
    ModifiedDate datetime NULL
)
GO

------------------------------------------------------------------------------------------------
-- Communications: contact records (events, tasks, reminders, e-mail, SMS ...) and their recipients
------------------------------------------------------------------------------------------------
-- OStatus: P pending, C completed, X cancelled, F failed. Direction: O outgoing, I incoming.
-- RecCount < 0 marks a mass send whose recipients are still to be inserted.
CREATE TABLE tblCtcContact (
    ContactID int IDENTITY(1,1) PRIMARY KEY,
    OContactID int NULL,
    ContactPerson int NULL,
    RoleTag nvarchar(300) NULL,
    FilterCond nvarchar(20) NULL,
    FilterRoleTag nvarchar(300) NULL,
    TargetDate datetime NULL,
    EndDate datetime NULL,
    ActualStartDate datetime NULL,
    ActualEndDate datetime NULL,
    FromAddress nvarchar(500) NULL,
    Subject nvarchar(1000) NULL,
    Message nvarchar(max) NULL,
    Medium nvarchar(50) NULL,
    URL nvarchar(2000) NULL,
    Misc nvarchar(1000) NULL,
    Direction nvarchar(5) NULL DEFAULT 'O',
    BCCAddress nvarchar(max) NULL,
    ProjectID nvarchar(50) NULL,
    Job nvarchar(200) NULL,
    Amount decimal(18,2) NULL,
    InfoID int NULL,
    FileID int NULL,
    ReportID int NULL,
    OStatus nvarchar(5) NULL DEFAULT 'P',
    RecCount int NULL DEFAULT 1,
    Category int NULL,
    SendViaSvcIndex int NULL,
    CreatedDate datetime NULL DEFAULT GETDATE(),
    ModifiedDate datetime NULL DEFAULT GETDATE(),
    LastContactedOn datetime NULL
)
GO
-- One recipient / attendee of a contact record. Status: P pending, C completed, E being edited, F failed.
CREATE TABLE tblCtcContactInfo (
    ContactInfoID int IDENTITY(1,1) PRIMARY KEY,
    ContactID int NOT NULL,
    RoleID int NULL,
    ContactDate datetime NULL,
    Status nvarchar(5) NULL DEFAULT 'P',
    ContactedVia nvarchar(500) NULL,
    Remarks nvarchar(500) NULL,
    iMIS_ID int NULL,
    OpenCount int NULL DEFAULT 0,
    LastOpenDate datetime NULL
)
GO
CREATE TABLE tblCtcContactSecurity (
    ContactID int NOT NULL,
    Permission int NOT NULL,
    Target nvarchar(max) NULL,
    PRIMARY KEY (ContactID, Permission)
)
GO
-- Checked-out working copies of contact records (TemplateName rows are the templates of new records).
CREATE TABLE tblCtcTempContact (
    TempCID int IDENTITY(1,1) PRIMARY KEY,
    ContactID int NULL,
    OTempCID int NULL,
    TemplateName nvarchar(100) NULL,
    ContactPerson int NULL,
    RoleTag nvarchar(300) NULL,
    FilterCond nvarchar(20) NULL,
    FilterRoleTag nvarchar(300) NULL,
    TargetDate datetime NULL,
    EndDate datetime NULL,
    ActualStartDate datetime NULL,
    ActualEndDate datetime NULL,
    FromAddress nvarchar(500) NULL,
    Subject nvarchar(1000) NULL,
    Message nvarchar(max) NULL,
    Medium nvarchar(50) NULL,
    URL nvarchar(2000) NULL,
    Misc nvarchar(1000) NULL,
    Direction nvarchar(5) NULL,
    BCCAddress nvarchar(max) NULL,
    ProjectID nvarchar(50) NULL,
    Job nvarchar(200) NULL,
    Amount decimal(18,2) NULL,
    InfoID int NULL,
    FileID int NULL,
    ReportID int NULL,
    OStatus nvarchar(5) NULL,
    RecCount int NULL DEFAULT 0,
    Category int NULL,
    CreatedDate datetime NULL DEFAULT GETDATE(),
    EditDate datetime NULL DEFAULT GETDATE(),
    CheckoutID int NULL
)
GO
CREATE TABLE tblCtcTempContactInfo (
    TempContactInfoID int IDENTITY(1,1) PRIMARY KEY,
    TempCID int NOT NULL,
    RoleID int NULL,
    ContactDate datetime NULL,
    Status nvarchar(5) NULL,
    ContactedVia nvarchar(500) NULL,
    Remarks nvarchar(500) NULL
)
GO
CREATE TABLE tblCtcTempContactSecurity (
    TempCID int NOT NULL,
    Permission int NOT NULL,
    Target nvarchar(max) NULL,
    PRIMARY KEY (TempCID, Permission)
)
GO
CREATE TABLE tblCtcContactFollowup (
    ContactFollowupID int IDENTITY(1,1) PRIMARY KEY,
    RoleID int NULL,
    ContactID int NULL,
    ContactDate datetime NULL,
    FollowupType nvarchar(50) NULL,
    Message nvarchar(max) NULL,
    Data1 nvarchar(500) NULL,
    Data2 nvarchar(500) NULL,
    CreatedDate datetime NULL DEFAULT GETDATE(),
    ModifiedDate datetime NULL,
    CreatedBy int NULL,
    ModifiedBy int NULL
)
GO
CREATE TABLE tblCtcContactRepeats (
    RepeatContactID int NOT NULL PRIMARY KEY,
    RepeatType nvarchar(50) NULL
)
GO
CREATE TABLE tblCtcEventReg (
    ContactID int NOT NULL PRIMARY KEY,
    ValidFrom datetime NULL,
    ValidTo datetime NULL,
    DaysBefore int NULL,
    DaysAfter int NULL
)
GO
CREATE TABLE tblCtcAttendanceSetUp (
    ContactID int NOT NULL PRIMARY KEY,
    AttendanceEvent bit NULL DEFAULT 0,
    AttendanceDateLock bit NULL DEFAULT 0,
    AttendanceType nvarchar(50) NULL
)
GO
-- Calendar / task categories. Scope E event, T task; RelativeURL an optional module page.
CREATE TABLE tblCtcCategories (
    CategoryID int IDENTITY(1,1) PRIMARY KEY,
    Scope nvarchar(5) NULL,
    Category nvarchar(200) NOT NULL,
    TabCaption nvarchar(100) NULL,
    RelativeURL nvarchar(500) NULL,
    SortOrder int NULL DEFAULT 0
)
GO
-- Recurring / special-date schedules of a contact record and the roles they are limited to.
CREATE TABLE tblCtcSpecialDates (
    SDID int IDENTITY(1,1) PRIMARY KEY,
    ContactID int NOT NULL,
    Description nvarchar(500) NULL,
    DateMod int NULL,
    DateFrom datetime NULL,
    DateTo datetime NULL,
    RepeatType nvarchar(20) NULL,
    TableName nvarchar(100) NULL,
    FieldName nvarchar(200) NULL,
    Cond nvarchar(500) NULL,
    LastRunDate datetime NULL
)
GO
CREATE TABLE tblCtcSpecialDatesRoles (
    SDRoleID int IDENTITY(1,1) PRIMARY KEY,
    SDID int NOT NULL,
    RoleID int NOT NULL
)
GO
-- Special (inbound action) e-mail addresses.
CREATE TABLE tblCtcSpecialEmails (
    Email nvarchar(200) NOT NULL PRIMARY KEY,
    Action nvarchar(100) NULL,
    ID nvarchar(100) NULL,
    FromOption nvarchar(50) NULL,
    FromName nvarchar(200) NULL,
    FromAddress nvarchar(200) NULL,
    ReplyToOption nvarchar(50) NULL,
    ReplyToName nvarchar(200) NULL,
    ReplyToAddress nvarchar(200) NULL,
    Description nvarchar(500) NULL,
    SendTarget nvarchar(max) NULL,
    EditTarget nvarchar(max) NULL,
    SecTarget nvarchar(max) NULL
)
GO
-- Link-click counting of sent messages: one tblCtcURLCountRoles row per click.
CREATE TABLE tblCtcURLCount (
    URLID int IDENTITY(1,1) PRIMARY KEY,
    ContactID int NOT NULL,
    URL nvarchar(2000) NOT NULL,
    HitCount int NOT NULL DEFAULT 0
)
GO
CREATE TABLE tblCtcURLCountRoles (
    URLCountRoleID int IDENTITY(1,1) PRIMARY KEY,
    URLID int NOT NULL,
    RoleID int NOT NULL,
    LoginID int NULL,
    HitDate datetime NULL DEFAULT GETDATE()
)
GO
-- Opens, deliveries and bounces reported for sent messages (tracking pixel, Mandrill, SendGrid).
CREATE TABLE tblCtcEmailEvents (
    EmailEventID int IDENTITY(1,1) PRIMARY KEY,
    Source nvarchar(20) NOT NULL,
    EventType nvarchar(50) NULL,
    MessageID nvarchar(300) NULL,
    EventTime bigint NULL,
    EmailTo nvarchar(300) NULL,
    Subject nvarchar(1000) NULL,
    EmailFrom nvarchar(300) NULL,
    State nvarchar(100) NULL,
    ContactInfoID int NULL,
    EmailCC nvarchar(300) NULL,
    Reason nvarchar(max) NULL,
    Ref nvarchar(300) NULL,
    LoginID int NULL,
    CreatedDate datetime NULL DEFAULT GETDATE()
)
GO

------------------------------------------------------------------------------------------------
-- Template mass e-mail / SMS and birthday greetings
------------------------------------------------------------------------------------------------
CREATE TABLE tblCtc_MiscEmailTemplates (
    EmailTemplateID int IDENTITY(1,1) PRIMARY KEY,
    Description nvarchar(200) NULL,
    SelectSQL nvarchar(max) NULL,
    CriteriaLbl_Date1 nvarchar(100) NOT NULL DEFAULT '',
    CriteriaLbl_Date2 nvarchar(100) NOT NULL DEFAULT '',
    CriteriaLbl_Num1 nvarchar(100) NOT NULL DEFAULT '',
    CriteriaLbl_Num2 nvarchar(100) NOT NULL DEFAULT '',
    CriteriaLbl_DropDown1 nvarchar(100) NOT NULL DEFAULT '',
    CriteriaLbl_DropDown2 nvarchar(100) NOT NULL DEFAULT '',
    CriteriaLbl_DropDownSQL1 nvarchar(max) NULL,
    CriteriaLbl_DropDownSQL2 nvarchar(max) NULL,
    CriteriaLbl_Text1 nvarchar(100) NOT NULL DEFAULT '',
    CriteriaLbl_Text2 nvarchar(100) NOT NULL DEFAULT '',
    Criteria_Date1 datetime NULL,
    Criteria_Date2 datetime NULL,
    Criteria_Num1 decimal(18,2) NULL,
    Criteria_Num2 decimal(18,2) NULL,
    Criteria_DropDown1 nvarchar(200) NULL,
    Criteria_DropDown2 nvarchar(200) NULL,
    Criteria_Text1 nvarchar(500) NULL,
    Criteria_Text2 nvarchar(500) NULL,
    Criteria_ExclCode nvarchar(500) NULL,
    Criteria_ExclEmail nvarchar(max) NULL,
    Criteria_RemoveDuplicates bit NULL DEFAULT 1,
    FromEmail nvarchar(200) NULL,
    FromName nvarchar(200) NULL,
    Subject nvarchar(500) NULL,
    CommHistLog nvarchar(500) NULL,
    MsgBody nvarchar(max) NULL,
    TestEmail nvarchar(200) NULL,
    ModifiedBy int NULL,
    ModifiedDate datetime NULL
)
GO
-- Recipient list being prepared (ID = RoleID).
CREATE TABLE tblCtc_MiscEmail (
    ID int NOT NULL,
    FullName nvarchar(300) NULL,
    Salutation nvarchar(50) NULL,
    Surname nvarchar(200) NULL,
    PrintedName nvarchar(300) NULL,
    COMPANY nvarchar(300) NULL,
    EMAIL nvarchar(200) NULL,
    GENDER nvarchar(10) NULL,
    PI_RACE nvarchar(100) NULL,
    PI_RELIGION nvarchar(100) NULL,
    PI_LANG_PREF nvarchar(100) NULL,
    CP_EXCL_ALL nvarchar(500) NULL,
    CreatedBy int NULL
)
GO
CREATE TABLE tblCtc_MiscEmail_CurrentSend (
    ID int NOT NULL,
    FullName nvarchar(300) NULL,
    Salutation nvarchar(50) NULL,
    Surname nvarchar(200) NULL,
    PrintedName nvarchar(300) NULL,
    COMPANY nvarchar(300) NULL,
    EMAIL nvarchar(200) NULL,
    GENDER nvarchar(10) NULL,
    PI_RACE nvarchar(100) NULL,
    PI_RELIGION nvarchar(100) NULL,
    PI_LANG_PREF nvarchar(100) NULL,
    CP_EXCL_ALL nvarchar(500) NULL,
    CreatedBy int NULL
)
GO
CREATE TABLE tblCtc_MiscEmail_Excludes (
    ExcludeID int IDENTITY(1,1) PRIMARY KEY,
    ImportID int NOT NULL,
    SheetName nvarchar(200) NULL,
    ID nvarchar(50) NULL,
    FullName nvarchar(300) NULL,
    Salutation nvarchar(50) NULL,
    Surname nvarchar(200) NULL,
    PrintedName nvarchar(300) NULL,
    COMPANY nvarchar(300) NULL,
    EMAIL nvarchar(200) NULL,
    GENDER nvarchar(10) NULL,
    PI_RACE nvarchar(100) NULL,
    PI_RELIGION nvarchar(100) NULL,
    PI_LANG_PREF nvarchar(100) NULL,
    CP_EXCL_ALL nvarchar(500) NULL,
    CreatedDate datetime NULL DEFAULT GETDATE()
)
GO
CREATE TABLE tblCtc_MiscEmailSend (
    MiscSendID int IDENTITY(1,1) PRIMARY KEY,
    EmailTemplateID int NULL,
    ContactID int NULL,
    CreatedBy int NULL,
    CreatedDate datetime NULL DEFAULT GETDATE()
)
GO
CREATE TABLE tblCtc_MiscSMSTemplates (
    SMSTemplateID int IDENTITY(1,1) PRIMARY KEY,
    Description nvarchar(200) NULL,
    SelectSQL nvarchar(max) NULL,
    CriteriaLbl_Date1 nvarchar(100) NOT NULL DEFAULT '',
    CriteriaLbl_Date2 nvarchar(100) NOT NULL DEFAULT '',
    CriteriaLbl_Num1 nvarchar(100) NOT NULL DEFAULT '',
    CriteriaLbl_Num2 nvarchar(100) NOT NULL DEFAULT '',
    CriteriaLbl_DropDown1 nvarchar(100) NOT NULL DEFAULT '',
    CriteriaLbl_DropDown2 nvarchar(100) NOT NULL DEFAULT '',
    CriteriaLbl_DropDownSQL1 nvarchar(max) NULL,
    CriteriaLbl_DropDownSQL2 nvarchar(max) NULL,
    CriteriaLbl_Text1 nvarchar(100) NOT NULL DEFAULT '',
    CriteriaLbl_Text2 nvarchar(100) NOT NULL DEFAULT '',
    Criteria_Date1 datetime NULL,
    Criteria_Date2 datetime NULL,
    Criteria_Num1 decimal(18,2) NULL,
    Criteria_Num2 decimal(18,2) NULL,
    Criteria_DropDown1 nvarchar(200) NULL,
    Criteria_DropDown2 nvarchar(200) NULL,
    Criteria_Text1 nvarchar(500) NULL,
    Criteria_Text2 nvarchar(500) NULL,
    Criteria_ExclCode nvarchar(500) NULL,
    Criteria_ExclMobile nvarchar(max) NULL,
    Criteria_RemoveDuplicates bit NULL DEFAULT 1,
    FromSMS nvarchar(100) NULL,
    CommHistLog nvarchar(500) NULL,
    MsgBody nvarchar(max) NULL,
    TestMobile nvarchar(50) NULL,
    ModifiedBy int NULL,
    ModifiedDate datetime NULL
)
GO
CREATE TABLE tblCtc_MiscSMS (
    ID int NOT NULL,
    FullName nvarchar(300) NULL,
    Salutation nvarchar(50) NULL,
    Surname nvarchar(200) NULL,
    PrintedName nvarchar(300) NULL,
    COMPANY nvarchar(300) NULL,
    Mobile nvarchar(50) NULL,
    GENDER nvarchar(10) NULL,
    PI_RACE nvarchar(100) NULL,
    PI_RELIGION nvarchar(100) NULL,
    PI_LANG_PREF nvarchar(100) NULL,
    CP_EXCL_ALL nvarchar(500) NULL,
    CreatedBy int NULL
)
GO
CREATE TABLE tblCtc_MiscSMS_CurrentSend (
    ID int NOT NULL,
    FullName nvarchar(300) NULL,
    Salutation nvarchar(50) NULL,
    Surname nvarchar(200) NULL,
    PrintedName nvarchar(300) NULL,
    COMPANY nvarchar(300) NULL,
    Mobile nvarchar(50) NULL,
    GENDER nvarchar(10) NULL,
    PI_RACE nvarchar(100) NULL,
    PI_RELIGION nvarchar(100) NULL,
    PI_LANG_PREF nvarchar(100) NULL,
    CP_EXCL_ALL nvarchar(500) NULL,
    CreatedBy int NULL
)
GO
CREATE TABLE tblCtc_MiscSMS_Excludes (
    ExcludeID int IDENTITY(1,1) PRIMARY KEY,
    ImportID int NOT NULL,
    SheetName nvarchar(200) NULL,
    ID nvarchar(50) NULL,
    FullName nvarchar(300) NULL,
    Salutation nvarchar(50) NULL,
    Surname nvarchar(200) NULL,
    PrintedName nvarchar(300) NULL,
    COMPANY nvarchar(300) NULL,
    Mobile nvarchar(50) NULL,
    GENDER nvarchar(10) NULL,
    PI_RACE nvarchar(100) NULL,
    PI_RELIGION nvarchar(100) NULL,
    PI_LANG_PREF nvarchar(100) NULL,
    CP_EXCL_ALL nvarchar(500) NULL,
    CreatedDate datetime NULL DEFAULT GETDATE()
)
GO
CREATE TABLE tblCtc_MiscSMSSend (
    MiscSendID int IDENTITY(1,1) PRIMARY KEY,
    SMSTemplateID int NULL,
    ContactID int NULL,
    CreatedBy int NULL,
    CreatedDate datetime NULL DEFAULT GETDATE()
)
GO
-- Birthday greetings list of a month (YearMth "yyyyMM"), one generation (GenNo) per recalculation.
CREATE TABLE tblCtc_MiscBirthdayGreetings (
    BG_ID int IDENTITY(1,1) PRIMARY KEY,
    YearMth nvarchar(6) NOT NULL,
    GenNo int NOT NULL DEFAULT 1,
    EntityID int NULL,
    OtherID nvarchar(100) NULL,
    FullName nvarchar(300) NULL,
    Salutation nvarchar(50) NULL,
    Surname nvarchar(200) NULL,
    PrintedName nvarchar(300) NULL,
    Gender nvarchar(10) NULL,
    BirthdayDD int NULL,
    BirthdayMM int NULL,
    BirthdayYY int NULL,
    Email nvarchar(200) NULL,
    AddressType nvarchar(50) NULL,
    Company nvarchar(300) NULL,
    AddrLine1 nvarchar(200) NULL,
    AddrLine2 nvarchar(200) NULL,
    AddrLine3 nvarchar(200) NULL,
    AddrLine4 nvarchar(200) NULL,
    Country nvarchar(100) NULL,
    PostCode nvarchar(50) NULL,
    LangCode nvarchar(50) NULL,
    ExclCode nvarchar(500) NULL,
    RDAmount decimal(18,2) NULL,
    ToDateRD decimal(18,2) NULL,
    ToDateOTD decimal(18,2) NULL,
    RecentOTD decimal(18,2) NULL,
    SendVia nvarchar(20) NULL,
    Status nvarchar(20) NULL DEFAULT 'Pending',
    StatusDate datetime NULL,
    CreatedBy int NULL,
    CreatedDate datetime NULL DEFAULT GETDATE()
)
GO

------------------------------------------------------------------------------------------------
-- Knowledge base (files and rich-text nuggets), projects, main module tables
------------------------------------------------------------------------------------------------
CREATE TABLE tblKBLookup (
    LookupCat nvarchar(100) NOT NULL,
    LookupKey nvarchar(200) NOT NULL,
    Description nvarchar(max) NULL,
    PRIMARY KEY (LookupCat, LookupKey)
)
GO
CREATE TABLE tblKBNuggets (
    InfoID int IDENTITY(1,1) PRIMARY KEY,
    Title nvarchar(500) NULL,
    Keywords nvarchar(500) NULL,
    Summary nvarchar(max) NULL,
    LatestVer nvarchar(20) NULL,
    ReqdApprovalCnt int NULL DEFAULT 0,
    TemplateID int NULL,
    CreatedDate datetime NULL DEFAULT GETDATE()
)
GO
CREATE TABLE tblKBNuggetVersions (
    InfoID int NOT NULL,
    Version nvarchar(20) NOT NULL,
    Status nvarchar(20) NULL,
    CreatedBy int NULL,
    PostedBy int NULL,
    PostedOn datetime NULL,
    EffectDateFrom datetime NULL,
    EffectDateTo datetime NULL,
    PRIMARY KEY (InfoID, Version)
)
GO
CREATE TABLE tblKBNuggetSecurity (
    InfoID int NOT NULL,
    Permission int NOT NULL,
    Target nvarchar(max) NULL,
    PRIMARY KEY (InfoID, Permission)
)
GO
CREATE TABLE tblKBNuggetFiles (
    NuggetFileID int IDENTITY(1,1) PRIMARY KEY,
    InfoID int NOT NULL,
    Version nvarchar(20) NULL,
    FileID int NOT NULL,
    Details nvarchar(max) NULL,
    Tag nvarchar(50) NULL,
    PageOrder int NULL,
    PageName nvarchar(50) NULL,
    FileType int NULL
)
GO
CREATE TABLE tblKBNuggetCategory (
    InfoID int NOT NULL,
    CategoryID int NOT NULL,
    Flag int NULL DEFAULT 0,
    PRIMARY KEY (InfoID, CategoryID)
)
GO
CREATE TABLE tblKBUploadFiles (
    FileID int IDENTITY(1,1) PRIMARY KEY,
    FileName nvarchar(500) NULL,
    FilePath nvarchar(1000) NULL,
    FileInfo nvarchar(500) NULL,
    UploadedBy int NULL,
    ULDate datetime NULL DEFAULT GETDATE()
)
GO
-- Scanned / medical documents served by ViewPDF.ashx (fnCtc_GetMedDocPath).
CREATE TABLE tblCtcMedDocs (
    ScanID int IDENTITY(1,1) PRIMARY KEY,
    PersonID int NULL,
    FilePath nvarchar(1000) NULL,
    Description nvarchar(500) NULL,
    CreatedBy int NULL,
    CreatedDate datetime NULL DEFAULT GETDATE()
)
GO
CREATE TABLE tblPJTProjects (
    ProjectID nvarchar(50) NOT NULL PRIMARY KEY,
    Title nvarchar(300) NULL,
    Status nvarchar(20) NULL,
    CRoleID int NULL,
    CreatedDate datetime NULL DEFAULT GETDATE()
)
GO
CREATE TABLE tblPJTProjectRoles (
    ProjectID nvarchar(50) NOT NULL,
    RoleID int NOT NULL,
    RoleType nvarchar(50) NULL,
    PrdraraVel bit NULL DEFAULT 0,
    PRIMARY KEY (ProjectID, RoleID)
)
GO
CREATE TABLE tblPJTProjectSecurity (
    ProjectID nvarchar(50) NOT NULL,
    LoginID int NOT NULL,
    Permission int NOT NULL DEFAULT 4,
    PRIMARY KEY (ProjectID, LoginID)
)
GO
CREATE TABLE tblPJTLookup (
    LookupCat nvarchar(100) NOT NULL,
    LookupKey nvarchar(200) NOT NULL,
    Description nvarchar(max) NULL,
    DispOrder int NULL DEFAULT 0,
    PRIMARY KEY (LookupCat, LookupKey)
)
GO
CREATE TABLE tblMainLookup (
    LookupCat nvarchar(100) NOT NULL,
    LookupKey nvarchar(200) NOT NULL,
    Description nvarchar(max) NULL,
    DispOrder int NULL DEFAULT 0,
    PRIMARY KEY (LookupCat, LookupKey)
)
GO
-- Group page tabs: Module "Group.<GroupType>".
CREATE TABLE tblMainTabs (
    Module nvarchar(100) NOT NULL,
    TabKey int NOT NULL,
    TabName nvarchar(100) NULL,
    Url nvarchar(500) NULL,
    Disabled bit NULL DEFAULT 0,
    Css nvarchar(200) NULL,
    Js nvarchar(500) NULL,
    DispOrder int NULL DEFAULT 1,
    PRIMARY KEY (Module, TabKey)
)
GO
-- Which group role sees a tab (empty GroupName: any group of the type; empty RoleName: everyone in the group).
CREATE TABLE tblMainTabAC (
    TabACID int IDENTITY(1,1) PRIMARY KEY,
    Module nvarchar(100) NOT NULL,
    TabKey int NOT NULL,
    GroupName nvarchar(300) NULL DEFAULT '',
    RoleName nvarchar(200) NULL DEFAULT ''
)
GO
CREATE TABLE tblMainTempStore (
    TempStoreID int IDENTITY(1,1) PRIMARY KEY,
    PKey nvarchar(200) NULL,
    DataValue nvarchar(max) NULL,
    CreatedBy int NULL,
    Flag int NULL DEFAULT 0,
    CreatedOn datetime NULL DEFAULT GETDATE()
)
GO
CREATE TABLE tblMainReports (
    ReportID int IDENTITY(1,1) PRIMARY KEY,
    ReportGroup nvarchar(100) NULL,
    ReportName nvarchar(200) NULL,
    URL nvarchar(500) NULL,
    DispOrder int NULL DEFAULT 0
)
GO
CREATE TABLE tblGlobalSearch (
    SearchID int IDENTITY(1,1) PRIMARY KEY,
    SearchString nvarchar(1000) NULL,
    SearchDate datetime NULL DEFAULT GETDATE()
)
GO
CREATE TABLE tblGlobalSearchResult (
    SearchResultID int IDENTITY(1,1) PRIMARY KEY,
    SearchID int NOT NULL,
    Key1 nvarchar(300) NULL,
    Key2 nvarchar(300) NULL,
    Key3 nvarchar(300) NULL,
    PercentMatch decimal(18,4) NULL
)
GO
CREATE TABLE tblUserActivities (
    ActivityID int IDENTITY(1,1) PRIMARY KEY,
    LoginID int NULL,
    Action nvarchar(100) NULL,
    Module nvarchar(100) NULL,
    RecordID nvarchar(100) NULL,
    Details nvarchar(max) NULL,
    IPAddress nvarchar(100) NULL,
    CreatedDate datetime NULL DEFAULT GETDATE()
)
GO
-- Legacy inventory import staging (modImportOld.ImportIntoTempTable).
CREATE TABLE tblINVTempMovementImport (
    RowNo int NULL,
    SKU nvarchar(100) NULL,
    RefID nvarchar(100) NULL,
    Qty decimal(18,4) NULL,
    Remarks nvarchar(500) NULL
)
GO
