-- draraVel database: views (built from the tables of 01_tables.sql).

-- Every role with its person: the program's main contact view. The personal role has no Organisation.
CREATE VIEW vwCtcPRoles AS
SELECT R.RoleID, R.PersonID, P.LoginID, P.EntityType, P.EntityKey, P.EntityKeyType, P.EntityKey AS IC,
       P.Title, P.FirstName, P.MiddleName, P.LastName, P.Suffix, P.DisplayName, P.OtherName, P.Sex,
       P.BirthdayDD, P.BirthdayMM, P.BirthdayYY, P.Remarks, P.DefaultRoleID,
       R.OrgType, R.Organisation, R.Designation, R.Department,
       R.Address, R.AddrP1, R.AddrP2, R.AddrP3, R.AddrP4, R.AddrP5, R.City, R.State, R.Country, R.PostalCode,
       R.Tel1, R.Tel2, R.Fax, R.Mobile, R.Email1, R.Email2, R.Email1 AS Email, R.Website1, R.Website2, R.InfoID,
       CASE WHEN LEN(ISNULL(R.Organisation, '')) = 0 THEN 0 ELSE 1 END AS IsOrganisationRole,
       R.CreatedBy, R.CreatedDate, R.ModifiedBy, R.ModifiedDate, P.DisplayName AS Name
FROM tblCtcRoles R
INNER JOIN tblCtcPersons P ON P.PersonID = R.PersonID
GO
-- Roles offered by the organisation-role pickers (every role; the picker shows "Name, Organisation").
CREATE VIEW vwCtcPRolesOrganisation AS
SELECT R.RoleID, R.PersonID, P.LoginID, P.EntityType, P.DisplayName, P.FirstName, P.LastName,
       R.Organisation, R.Designation, R.Department, R.Tel1, R.Tel2, R.Mobile, R.Email1, R.Email2,
       ISNULL(R.Status, 'A') AS Status
FROM tblCtcRoles R
INNER JOIN tblCtcPersons P ON P.PersonID = R.PersonID
GO
-- Type-ahead search text of every role (EntityPicker / GroupRolePicker).
CREATE VIEW tblCtcEntityRoleSearch1 AS
SELECT R.RoleID, R.PersonID, P.EntityType, ISNULL(R.Status, 'A') AS Status,
       CASE WHEN LEN(ISNULL(R.Organisation, '')) = 0 THEN 0 ELSE 1 END AS IsOrganisationRole,
       ISNULL(P.DisplayName, '') + ISNULL(', ' + R.Organisation, '') + ISNULL(' - ' + R.Designation, '')
         + ' (' + CAST(R.RoleID AS nvarchar(20)) + ')' AS SearchText
FROM tblCtcRoles R
INNER JOIN tblCtcPersons P ON P.PersonID = R.PersonID
GO
-- One row per role for the search result pages and their exports.
CREATE VIEW vwCtcSearchResults AS
SELECT R.PersonID, R.RoleID, P.LoginID, P.EntityType, P.DisplayName, P.Title, P.FirstName, P.MiddleName, P.LastName,
       ISNULL(R.Organisation, 'Personal') AS Organisation, R.Designation, R.Department,
       ISNULL(R.Department + ' / ' + R.Designation, ISNULL(R.Department, ISNULL(R.Designation, ''))) AS DND,
       ISNULL(R.Address, LTRIM(ISNULL(R.AddrP1 + ' ', '') + ISNULL(R.AddrP2 + ' ', '') + ISNULL(R.AddrP3 + ' ', '') + ISNULL(R.AddrP4, ''))) AS Address,
       R.City, R.State, R.Country, R.PostalCode,
       R.Tel1, R.Tel2, R.Mobile, R.Fax, R.Email1, R.Email2, R.Website1
FROM tblCtcRoles R
INNER JOIN tblCtcPersons P ON P.PersonID = R.PersonID
GO
-- Admin variant: also the identity number, remarks and record dates.
CREATE VIEW vwCtcSearchResultsAdmin AS
SELECT R.PersonID, R.RoleID, P.LoginID, P.EntityType, P.EntityKey, P.DisplayName, P.Title, P.FirstName, P.MiddleName, P.LastName,
       P.Sex, P.BirthdayDD, P.BirthdayMM, P.BirthdayYY,
       ISNULL(R.Organisation, 'Personal') AS Organisation, R.Designation, R.Department,
       ISNULL(R.Department + ' / ' + R.Designation, ISNULL(R.Department, ISNULL(R.Designation, ''))) AS DND,
       ISNULL(R.Address, LTRIM(ISNULL(R.AddrP1 + ' ', '') + ISNULL(R.AddrP2 + ' ', '') + ISNULL(R.AddrP3 + ' ', '') + ISNULL(R.AddrP4, ''))) AS Address,
       R.City, R.State, R.Country, R.PostalCode,
       R.Tel1, R.Tel2, R.Mobile, R.Fax, R.Email1, R.Email2, R.Website1,
       P.Remarks, R.CreatedDate, R.ModifiedDate
FROM tblCtcRoles R
INNER JOIN tblCtcPersons P ON P.PersonID = R.PersonID
GO
-- Group-role tags shown under the group's name instead of its code (when tblCtcLookup TagNameMask is set).
CREATE VIEW vwCtcMaskRoleTagName AS
SELECT GR.TagName, G.GroupName + ' (' + GR.RoleName + ')' AS MaskRoleTagName, G.GroupName + ' (' + GR.RoleName + ')' AS MaskRole,
       GR.GroupID, GR.RoleName
FROM tblCtcGroupRoles GR
INNER JOIN tblCtcGroups G ON G.GroupID = GR.GroupID
GO
-- Roles of every group, labelled with the group's path.
CREATE VIEW vwCtcGroupRoles AS
SELECT GR.GroupID, G.GroupName, G.GroupType, G.GroupCode, GR.RoleName, GR.TagName, GR.GroupRoleBitMask, GR.GroupDepthAccess,
       ISNULL(GH.ChildLabel, G.GroupName) + ' (' + GR.RoleName + ')' AS Label
FROM tblCtcGroupRoles GR
INNER JOIN tblCtcGroups G ON G.GroupID = GR.GroupID
LEFT OUTER JOIN tblCtcGroupHierarchy GH ON GH.ChildGroupID = G.GroupID
GO
CREATE VIEW vwCtcGroupRoleName AS
SELECT DISTINCT RoleName FROM tblCtcGroupRoles
GO
-- Members of group roles (group search results).
CREATE VIEW vwCtcGRoles AS
SELECT GR.GroupID, G.GroupName, G.GroupType, GR.RoleName, GR.TagName, R.PersonID, R.RoleID, P.DisplayName, R.Organisation
FROM tblCtcGroupRoles GR
INNER JOIN tblCtcGroups G ON G.GroupID = GR.GroupID
INNER JOIN tblCtcRoleTags RT ON RT.TagName = GR.TagName
INNER JOIN tblCtcRoles R ON R.RoleID = RT.RoleID
INNER JOIN tblCtcPersons P ON P.PersonID = R.PersonID
GO
-- Every group with its label (group picker without security).
CREATE VIEW vwCtcGroupsGeneral AS
SELECT G.GroupID, ISNULL(GH.ChildLabel, G.GroupName) AS Label, G.GroupName, G.GroupType, G.GroupCode
FROM tblCtcGroups G
LEFT OUTER JOIN tblCtcGroupHierarchy GH ON GH.ChildGroupID = G.GroupID
GO
-- Groups a role may reach (group picker with security: filtered on RoleID, RoleID -1 = open to all).
CREATE VIEW vwCtcGroups AS
SELECT GDA.RoleID, G.GroupID, ISNULL(GH.ChildLabel, G.GroupName) AS Label, G.GroupName, G.GroupType, G.GroupCode, GDA.Depth, GDA.ConsolidatedBitMask
FROM tblCtcRoleGDA GDA
INNER JOIN tblCtcGroups G ON G.GroupID = GDA.GroupID
LEFT OUTER JOIN tblCtcGroupHierarchy GH ON GH.ChildGroupID = G.GroupID
GO
-- Group roles for the transfer-list export.
CREATE VIEW vwCtcGetTransferGrouplist AS
SELECT G.GroupID, ISNULL(GH.ChildLabel, G.GroupName) AS FullGroupName, G.GroupType, GR.RoleName, GR.TagName
FROM tblCtcGroupRoles GR
INNER JOIN tblCtcGroups G ON G.GroupID = GR.GroupID
LEFT OUTER JOIN tblCtcGroupHierarchy GH ON GH.ChildGroupID = G.GroupID
GO
-- Relationships seen from each side: RoleID (= RoleID_A) is RelKeyAB of RoleID_B.
CREATE VIEW vwCtcRelationship AS
SELECT RS.RoleID_A AS RoleID, RS.RoleID_A, RS.RoleID_B, RS.RelKeyAB, RS.LinkID
FROM tblCtcRelationships RS
UNION ALL
SELECT RS.RoleID_B AS RoleID, RS.RoleID_B AS RoleID_A, RS.RoleID_A AS RoleID_B, SU.RelKeyBA AS RelKeyAB, RS.LinkID
FROM tblCtcRelationships RS
INNER JOIN tblCtcRelationSetUp SU ON SU.RelKeyAB = RS.RelKeyAB
GO
-- Communications history of each role (one row per recipient of a contact record).
CREATE VIEW vwCtcContactedDetails AS
SELECT CI.ContactInfoID, C.ContactID, CI.RoleID, R.PersonID, C.ContactPerson,
       ISNULL(CI.ContactDate, ISNULL(C.TargetDate, C.CreatedDate)) AS ContactedDate,
       C.Subject, C.Message, C.Medium, CI.Status, CI.ContactedVia, C.Category, CI.Remarks,
       ISNULL(R.Organisation, 'Personal') AS ContactedUnder, C.RecCount, C.Misc, C.Direction, C.OStatus, C.URL,
       CASE WHEN C.Medium IN ('Tel', 'Mtg') OR CI.Status IN ('P', 'E') THEN 1 ELSE 0 END AS Editable
FROM tblCtcContactInfo CI
INNER JOIN tblCtcContact C ON C.ContactID = CI.ContactID
INNER JOIN tblCtcRoles R ON R.RoleID = CI.RoleID
GO
-- Progress of each contact record (mass sends on the communications home page).
CREATE VIEW vwCtcContactStatus AS
SELECT C.ContactID, C.Subject, C.Medium, C.ContactPerson, C.Direction, C.RecCount, C.OStatus,
       C.TargetDate AS StartedOn,
       (SELECT MAX(CI.ContactDate) FROM tblCtcContactInfo CI WHERE CI.ContactID = C.ContactID) AS LastContactedOn,
       (SELECT COUNT(*) FROM tblCtcContactInfo CI WHERE CI.ContactID = C.ContactID AND CI.Status = 'P') AS Pending,
       (SELECT COUNT(*) FROM tblCtcContactInfo CI WHERE CI.ContactID = C.ContactID AND CI.Status = 'C') AS Completed,
       (SELECT COUNT(*) FROM tblCtcContactInfo CI WHERE CI.ContactID = C.ContactID AND CI.Status = 'F') AS Failed
FROM tblCtcContact C
GO
-- Special-date events a recurring message can follow ("TableName|FieldName|Cond").
CREATE VIEW vwCtcEvents AS
SELECT LookupKey, Description, DispOrder FROM tblCtcLookup WHERE LookupCat = 'SpecialDateEvents'
GO
-- Calendar events marked as attendance events.
CREATE VIEW vwAttendanceSubject AS
SELECT C.ContactID, C.Subject, C.TargetDate, C.EndDate, C.Category, A.AttendanceType, A.AttendanceDateLock
FROM tblCtcAttendanceSetUp A
INNER JOIN tblCtcContact C ON C.ContactID = A.ContactID
WHERE A.AttendanceEvent = 1
GO
-- Timesheet entries: calendar events with their attendees' organisation and the login who entered them.
CREATE VIEW vwCtcTimesheet AS
SELECT C.ContactID, C.TargetDate AS [From Date], C.EndDate AS [To Date],
       C.Category, Cat.Category AS CategoryName, R.Organisation, P.DisplayName AS [Contact],
       L.DispName AS [Staff Contact], C.ProjectID, PJ.Title AS Project, C.Subject, C.Message AS Details,
       CAST(DATEDIFF(mi, C.TargetDate, ISNULL(C.EndDate, C.TargetDate)) AS decimal(18,2)) / 60 AS DurationHours,
       (DATEDIFF(mi, C.TargetDate, ISNULL(C.EndDate, C.TargetDate)) + 59) / 60 AS DurationHoursOrPartThereof
FROM tblCtcContact C
INNER JOIN tblCtcContactInfo CI ON CI.ContactID = C.ContactID AND CI.Status = 'P'
INNER JOIN tblCtcRoles R ON R.RoleID = CI.RoleID
INNER JOIN tblCtcPersons P ON P.PersonID = R.PersonID
LEFT OUTER JOIN tblSecLogins L ON L.LoginID = C.ContactPerson
LEFT OUTER JOIN tblCtcCategories Cat ON Cat.CategoryID = C.Category
LEFT OUTER JOIN tblPJTProjects PJ ON PJ.ProjectID = C.ProjectID
WHERE C.Medium = 'Calendar' AND C.OStatus = 'P'
GO
CREATE VIEW vwCtcSecGroups AS
SELECT SecGroupID, SecGroupName FROM tblSecGroups
GO
CREATE VIEW vwCtc_MiscEmail AS
SELECT ID, FullName, Salutation, Surname, PrintedName, COMPANY, EMAIL, GENDER, PI_RACE, PI_RELIGION, PI_LANG_PREF, CP_EXCL_ALL, CreatedBy
FROM tblCtc_MiscEmail
GO
CREATE VIEW vwCtc_MiscSMS AS
SELECT ID, FullName, Salutation, Surname, PrintedName, COMPANY, Mobile, GENDER, PI_RACE, PI_RELIGION, PI_LANG_PREF, CP_EXCL_ALL, CreatedBy
FROM tblCtc_MiscSMS
GO
-- Birthday greetings list (updatable: the Post export marks rows Processed through this view).
CREATE VIEW vwCtc_BirthdayGreet AS
SELECT BG_ID, YearMth, GenNo, EntityID, OtherID, FullName, Salutation, Surname, PrintedName, Gender,
       BirthdayDD, BirthdayMM, BirthdayYY, Email, AddressType, Company, AddrLine1, AddrLine2, AddrLine3, AddrLine4,
       Country, PostCode, LangCode, ExclCode, RDAmount, ToDateRD, ToDateOTD, RecentOTD, SendVia, Status, StatusDate
FROM tblCtc_MiscBirthdayGreetings
GO
