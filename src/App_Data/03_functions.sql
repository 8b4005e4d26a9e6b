-- draraVel database: scalar and table-valued functions.
-- Permission numbers: 1 Security, 2 Edit, 3 ViewDetail, 4 View; a lower number includes the higher ones.
-- Security targets (Target columns) are ";"-separated lists: "*" (every signed-in login, when it is the whole
-- list), "u{username}" (a login) and "c{username}" (the creator of the record), as the sign-in service reads them.

-- NULL for an empty or blank text, the text otherwise (the program passes N'' for values it leaves out).
CREATE FUNCTION dbo.fnCtc_NullIfEmpty (@Value nvarchar(max))
RETURNS nvarchar(max)
AS
BEGIN
    RETURN (SELECT CASE WHEN LEN(LTRIM(RTRIM(ISNULL(@Value, '')))) = 0 THEN NULL ELSE @Value END)
END
GO
-- 1 when the Target list grants the login (same rule as the sign-in service's recipient condition).
CREATE FUNCTION dbo.fnCtc_IsTarget (@LoginID int, @Target nvarchar(max))
RETURNS bit
AS
BEGIN
    RETURN (SELECT CASE WHEN @Target IS NULL OR ISNULL(L.Username, '') = '' THEN 0
                        WHEN @Target = N'*' THEN 1
                        WHEN CHARINDEX(N';u{' + L.Username + N'};', N';' + @Target + N';') > 0 THEN 1
                        WHEN CHARINDEX(N';c{' + L.Username + N'};', N';' + @Target + N';') > 0 THEN 1
                        ELSE 0 END
            FROM tblSecLogins L WHERE L.LoginID = @LoginID)
END
GO
-- 1 when the login's person holds a contact-group tag listed in tblCtcLookup CtcAdminRoleTags (contact administrator).
CREATE FUNCTION dbo.fnCtc_IsContactAdmin (@LoginID int)
RETURNS bit
AS
BEGIN
    RETURN (SELECT CASE WHEN EXISTS (SELECT 1 FROM tblCtcPersons P
                                     INNER JOIN tblCtcRoles R ON R.PersonID = P.PersonID
                                     INNER JOIN tblCtcRoleTags RT ON RT.RoleID = R.RoleID
                                     INNER JOIN tblCtcLookup CL ON CL.LookupCat = 'CtcAdminRoleTags' AND CL.LookupKey = RT.TagName
                                     WHERE P.LoginID = @LoginID AND @LoginID > 0)
                        THEN 1 ELSE 0 END)
END
GO
-- 1 when the login is a master group administrator (tblCtcLookup MasterGroupAdmin holds targets).
CREATE FUNCTION dbo.fnCtc_IsMasterGroupAdmin (@LoginID int)
RETURNS bit
AS
BEGIN
    RETURN (SELECT CASE WHEN EXISTS (SELECT 1 FROM tblCtcLookup WHERE LookupCat = 'MasterGroupAdmin' AND dbo.fnCtc_IsTarget(@LoginID, Description) = 1)
                        THEN 1 ELSE 0 END)
END
GO
-- May the login act on the person with this permission? Contact administrators may do all; a login may
-- edit and view its own person; otherwise the person's own security rows (tblCtcPersonSecurity) or, when it has
-- none, the Default Person security template decide; group leaders and system admins (role bitmask 4/8)
-- may edit and view the members of the groups they lead.
CREATE FUNCTION dbo.fnCtc_CanAccessPersonID (@LoginID int, @PersonID int, @Permission int)
RETURNS bit
AS
BEGIN
    IF ISNULL(@LoginID, 0) <= 0 RETURN 0
    IF dbo.fnCtc_IsContactAdmin(@LoginID) = 1 RETURN 1
    IF NOT EXISTS (SELECT 1 FROM tblCtcPersons WHERE PersonID = @PersonID) RETURN 0
    IF @Permission >= 2 AND EXISTS (SELECT 1 FROM tblCtcPersons WHERE PersonID = @PersonID AND LoginID = @LoginID) RETURN 1
    IF EXISTS (SELECT 1 FROM tblCtcPersonSecurity WHERE PersonID = @PersonID)
    BEGIN
        IF EXISTS (SELECT 1 FROM tblCtcPersonSecurity WHERE PersonID = @PersonID AND Permission <= @Permission AND dbo.fnCtc_IsTarget(@LoginID, Target) = 1) RETURN 1
    END
    ELSE
    BEGIN
        IF EXISTS (SELECT 1 FROM tblCtcTemplateSecurity WHERE TemplateID = 'Default' AND Type = 'Person' AND Permission <= @Permission AND dbo.fnCtc_IsTarget(@LoginID, Target) = 1) RETURN 1
    END
    IF @Permission >= 2 AND EXISTS (SELECT 1 FROM tblCtcRoleGDA LG
                                    INNER JOIN tblCtcRoles LR ON LR.RoleID = LG.RoleID
                                    INNER JOIN tblCtcPersons LP ON LP.PersonID = LR.PersonID AND LP.LoginID = @LoginID
                                    INNER JOIN tblCtcRoleGDA MG ON MG.GroupID = LG.GroupID
                                    INNER JOIN tblCtcRoles MR ON MR.RoleID = MG.RoleID AND MR.PersonID = @PersonID
                                    WHERE (LG.ConsolidatedBitMask & 12) <> 0) RETURN 1
    RETURN 0
END
GO
-- May the login use the contact group (tag) with this permission? Contact administrators may do all; otherwise
-- the tag's security rows, or (edit/view) a group-role tag of a group the login leads.
CREATE FUNCTION dbo.fnCtc_CanAccessTagName (@LoginID int, @TagName nvarchar(300), @Permission int)
RETURNS bit
AS
BEGIN
    IF ISNULL(@LoginID, 0) <= 0 RETURN 0
    IF dbo.fnCtc_IsContactAdmin(@LoginID) = 1 RETURN 1
    IF EXISTS (SELECT 1 FROM tblCtcTagNamesSecurity WHERE TagName = @TagName AND Permission <= @Permission AND dbo.fnCtc_IsTarget(@LoginID, Target) = 1) RETURN 1
    IF @Permission >= 2 AND EXISTS (SELECT 1 FROM tblCtcGroupRolesPermissions WHERE LoginID = @LoginID AND TagName = @TagName AND (RoleBitMask & 12) <> 0) RETURN 1
    RETURN 0
END
GO
-- May the login act on the group with this permission? Contact and master group administrators may do all;
-- security/edit need a leader or system-admin role (bitmask 4/8) over the group, view/view-detail any role
-- that reaches the group (or a group open to everyone, RoleID -1).
CREATE FUNCTION dbo.fnCtc_CanAccessGroupID (@LoginID int, @GroupID int, @Permission int)
RETURNS bit
AS
BEGIN
    IF ISNULL(@LoginID, 0) <= 0 RETURN 0
    IF dbo.fnCtc_IsContactAdmin(@LoginID) = 1 OR dbo.fnCtc_IsMasterGroupAdmin(@LoginID) = 1 RETURN 1
    IF @Permission <= 2
    BEGIN
        IF EXISTS (SELECT 1 FROM tblCtcRoleGDA G INNER JOIN tblCtcRoles R ON R.RoleID = G.RoleID
                   INNER JOIN tblCtcPersons P ON P.PersonID = R.PersonID
                   WHERE P.LoginID = @LoginID AND G.GroupID = @GroupID AND (G.ConsolidatedBitMask & 12) <> 0) RETURN 1
        RETURN 0
    END
    IF EXISTS (SELECT 1 FROM tblCtcRoleGDA WHERE GroupID = @GroupID AND RoleID = -1) RETURN 1
    IF EXISTS (SELECT 1 FROM tblCtcRoleGDA G INNER JOIN tblCtcRoles R ON R.RoleID = G.RoleID
               INNER JOIN tblCtcPersons P ON P.PersonID = R.PersonID
               WHERE P.LoginID = @LoginID AND G.GroupID = @GroupID) RETURN 1
    RETURN 0
END
GO
-- Age in whole years on @AsOf.
CREATE FUNCTION dbo.fnCtc_GetAge (@BirthDate datetime, @AsOf datetime)
RETURNS int
AS
BEGIN
    RETURN (SELECT CASE WHEN @BirthDate IS NULL THEN NULL
                        ELSE DATEDIFF(yy, @BirthDate, @AsOf)
                             - CASE WHEN DATEADD(yy, DATEDIFF(yy, @BirthDate, @AsOf), @BirthDate) > @AsOf THEN 1 ELSE 0 END END)
END
GO
-- Kind of a Singapore identity number: 'NRIC' (S/T), 'FIN' (F/G), or 'X' when it is not a valid one.
CREATE FUNCTION dbo.fnCtc_CheckSGID (@ID nvarchar(100))
RETURNS nvarchar(10)
AS
BEGIN
    DECLARE @s nvarchar(100), @p nvarchar(1), @c nvarchar(1), @digits nvarchar(7), @sum int, @letters nvarchar(11)
    SET @s = UPPER(LTRIM(RTRIM(ISNULL(@ID, ''))))
    IF LEN(@s) <> 9 RETURN 'X'
    SET @p = SUBSTRING(@s, 1, 1)
    SET @c = SUBSTRING(@s, 9, 1)
    SET @digits = SUBSTRING(@s, 2, 7)
    IF @p NOT IN ('S', 'T', 'F', 'G') RETURN 'X'
    IF ISNUMERIC(@digits) = 0 OR CHARINDEX('.', @digits) > 0 OR CHARINDEX('-', @digits) > 0 OR CHARINDEX('+', @digits) > 0 OR CHARINDEX(',', @digits) > 0 RETURN 'X'
    SET @sum = CAST(SUBSTRING(@digits, 1, 1) AS int) * 2 + CAST(SUBSTRING(@digits, 2, 1) AS int) * 7
             + CAST(SUBSTRING(@digits, 3, 1) AS int) * 6 + CAST(SUBSTRING(@digits, 4, 1) AS int) * 5
             + CAST(SUBSTRING(@digits, 5, 1) AS int) * 4 + CAST(SUBSTRING(@digits, 6, 1) AS int) * 3
             + CAST(SUBSTRING(@digits, 7, 1) AS int) * 2
    IF @p IN ('T', 'G') SET @sum = @sum + 4
    IF @p IN ('S', 'T') SET @letters = 'JZIHGFEDCBA' ELSE SET @letters = 'XWUTRQPNMLK'
    IF SUBSTRING(@letters, (@sum % 11) + 1, 1) <> @c RETURN 'X'
    IF @p IN ('S', 'T') RETURN 'NRIC'
    RETURN 'FIN'
END
GO
-- Folder of a person's files under the entity file root (tblCtcLookup CtcConfig CtcEntityDir): "<dir>\<PersonID>[\<sub>]".
CREATE FUNCTION dbo.fnCtc_GetEntityFilePath (@PersonID int, @SubFolder nvarchar(200))
RETURNS nvarchar(500)
AS
BEGIN
    DECLARE @Dir nvarchar(300)
    SELECT TOP 1 @Dir = Description FROM tblCtcLookup WHERE LookupCat = 'CtcConfig' AND LookupKey = 'CtcEntityDir'
    IF NOT EXISTS (SELECT 1 FROM tblCtcPersons WHERE PersonID = @PersonID) RETURN ''
    RETURN ISNULL(@Dir, '\Entities') + '\' + CAST(@PersonID AS nvarchar(20))
           + CASE WHEN LEN(ISNULL(@SubFolder, '')) > 0 THEN '\' + @SubFolder ELSE '' END
END
GO
-- Names of the people holding a role of the group whose bitmask includes @BitMask ("A, B, C").
CREATE FUNCTION dbo.fnCtc_GetGroupNamesByBitmask (@GroupID int, @BitMask int)
RETURNS nvarchar(max)
AS
BEGIN
    DECLARE @Result nvarchar(max), @Name nvarchar(300), @LastID int, @ID int
    SET @Result = ''
    SET @LastID = 0
    WHILE 1 = 1
    BEGIN
        SET @ID = NULL
        SELECT TOP 1 @ID = P.PersonID, @Name = P.DisplayName
        FROM tblCtcGroupRoles GR
        INNER JOIN tblCtcRoleTags RT ON RT.TagName = GR.TagName
        INNER JOIN tblCtcRoles R ON R.RoleID = RT.RoleID
        INNER JOIN tblCtcPersons P ON P.PersonID = R.PersonID
        WHERE GR.GroupID = @GroupID AND (GR.GroupRoleBitMask & @BitMask) = @BitMask AND P.PersonID > @LastID
        ORDER BY P.PersonID
        IF @ID IS NULL BREAK
        SET @Result = @Result + CASE WHEN LEN(@Result) > 0 THEN ', ' ELSE '' END + ISNULL(@Name, '')
        SET @LastID = @ID
    END
    RETURN @Result
END
GO
-- Role names the person of @RoleID holds in the group ("Leader, Member").
CREATE FUNCTION dbo.fnCtc_GetInvolvedRoles (@RoleID int, @GroupID int)
RETURNS nvarchar(max)
AS
BEGIN
    DECLARE @Result nvarchar(max), @Name nvarchar(200), @Last nvarchar(200)
    SET @Result = ''
    SET @Last = ''
    WHILE 1 = 1
    BEGIN
        SET @Name = NULL
        SELECT TOP 1 @Name = GR.RoleName
        FROM tblCtcGroupRoles GR
        INNER JOIN tblCtcRoleTags RT ON RT.TagName = GR.TagName
        INNER JOIN tblCtcRoles R ON R.RoleID = RT.RoleID
        WHERE GR.GroupID = @GroupID AND GR.RoleName > @Last
          AND R.PersonID = (SELECT PersonID FROM tblCtcRoles WHERE RoleID = @RoleID)
        ORDER BY GR.RoleName
        IF @Name IS NULL BREAK
        SET @Result = @Result + CASE WHEN LEN(@Result) > 0 THEN ', ' ELSE '' END + @Name
        SET @Last = @Name
    END
    RETURN @Result
END
GO
-- Every group and role the person of @RoleID holds ("Group A (Leader), Group B (Member)").
CREATE FUNCTION dbo.ufn_GetInvolvedGroupAndRoles (@RoleID int)
RETURNS nvarchar(max)
AS
BEGIN
    DECLARE @Result nvarchar(max), @Item nvarchar(600), @Last nvarchar(600)
    SET @Result = ''
    SET @Last = ''
    WHILE 1 = 1
    BEGIN
        SET @Item = NULL
        SELECT TOP 1 @Item = G.GroupName + ' (' + GR.RoleName + ')'
        FROM tblCtcGroupRoles GR
        INNER JOIN tblCtcGroups G ON G.GroupID = GR.GroupID
        INNER JOIN tblCtcRoleTags RT ON RT.TagName = GR.TagName
        INNER JOIN tblCtcRoles R ON R.RoleID = RT.RoleID
        WHERE R.PersonID = (SELECT PersonID FROM tblCtcRoles WHERE RoleID = @RoleID)
          AND G.GroupName + ' (' + GR.RoleName + ')' > @Last
        ORDER BY G.GroupName + ' (' + GR.RoleName + ')'
        IF @Item IS NULL BREAK
        SET @Result = @Result + CASE WHEN LEN(@Result) > 0 THEN ', ' ELSE '' END + @Item
        SET @Last = @Item
    END
    RETURN @Result
END
GO
-- Path of a scanned document the login may view ('' when not found or not allowed).
CREATE FUNCTION dbo.fnCtc_GetMedDocPath (@ScanID int, @LoginID int)
RETURNS nvarchar(1000)
AS
BEGIN
    DECLARE @Path nvarchar(1000), @PersonID int
    SELECT @Path = FilePath, @PersonID = PersonID FROM tblCtcMedDocs WHERE ScanID = @ScanID
    IF @Path IS NULL RETURN ''
    IF @PersonID IS NOT NULL AND dbo.fnCtc_CanAccessPersonID(@LoginID, @PersonID, 3) = 0 RETURN ''
    RETURN @Path
END
GO
-- The digits of a phone number ("+65 9123-4567" gives "6591234567").
CREATE FUNCTION dbo.fnCtc_GetMobileNoOnly (@Number nvarchar(100))
RETURNS nvarchar(100)
AS
BEGIN
    DECLARE @Result nvarchar(100), @i int, @ch nvarchar(1)
    SET @Result = ''
    SET @i = 1
    WHILE @i <= LEN(ISNULL(@Number, ''))
    BEGIN
        SET @ch = SUBSTRING(@Number, @i, 1)
        IF @ch >= '0' AND @ch <= '9' SET @Result = @Result + @ch
        SET @i = @i + 1
    END
    RETURN @Result
END
GO
-- The addresses of a delimited list, one row each (EmailAddress), trimmed, without empty entries.
CREATE FUNCTION dbo.fnCtc_GetMultipleEmailAddress (@List nvarchar(max), @Delimiter nvarchar(10))
RETURNS @Result TABLE (EmailAddress nvarchar(300))
AS
BEGIN
    DECLARE @Rest nvarchar(max), @Pos int, @Item nvarchar(300)
    SET @Rest = ISNULL(@List, '')
    IF LEN(ISNULL(@Delimiter, '')) = 0 SET @Delimiter = ','
    SET @Rest = REPLACE(@Rest, ';', @Delimiter)
    WHILE LEN(@Rest) > 0
    BEGIN
        SET @Pos = CHARINDEX(@Delimiter, @Rest)
        IF @Pos > 0
        BEGIN
            SET @Item = LTRIM(RTRIM(SUBSTRING(@Rest, 1, @Pos - 1)))
            SET @Rest = SUBSTRING(@Rest, @Pos + LEN(@Delimiter), LEN(@Rest))
        END
        ELSE
        BEGIN
            SET @Item = LTRIM(RTRIM(@Rest))
            SET @Rest = ''
        END
        IF LEN(@Item) > 0 INSERT INTO @Result (EmailAddress) VALUES (@Item)
    END
    RETURN
END
GO
-- FileID of the person's photo ("Photo.<ext>" in the knowledge-base nugget of one of the person's roles).
CREATE FUNCTION dbo.fnCtc_GetPersonPhotoFileID (@PersonID int)
RETURNS int
AS
BEGIN
    RETURN (SELECT TOP 1 NF.FileID
            FROM tblCtcRoles R
            INNER JOIN tblKBNuggetFiles NF ON NF.InfoID = R.InfoID
            INNER JOIN tblKBUploadFiles UF ON UF.FileID = NF.FileID
            LEFT OUTER JOIN tblKBNuggets N ON N.InfoID = R.InfoID
            WHERE R.PersonID = @PersonID AND UF.FileName LIKE 'Photo.%'
            ORDER BY CASE WHEN NF.Version = N.LatestVer THEN 0 ELSE 1 END,
                     CASE WHEN LEN(ISNULL(R.Organisation, '')) = 0 THEN 0 ELSE 1 END, NF.FileID DESC)
END
GO
-- Extra lines of a timesheet entry: the other attendees ("Name (Organisation)") and the project title.
CREATE FUNCTION dbo.fnCtc_GetTimesheetOtherDetails (@ContactID int, @ProjectID nvarchar(50))
RETURNS nvarchar(max)
AS
BEGIN
    DECLARE @Result nvarchar(max), @Item nvarchar(600), @LastID int, @ID int, @Title nvarchar(300)
    SET @Result = ''
    SET @LastID = 0
    WHILE 1 = 1
    BEGIN
        SET @ID = NULL
        SELECT TOP 1 @ID = CI.ContactInfoID, @Item = ISNULL(P.DisplayName, '') + ISNULL(' (' + R.Organisation + ')', '')
        FROM tblCtcContactInfo CI
        INNER JOIN tblCtcRoles R ON R.RoleID = CI.RoleID
        INNER JOIN tblCtcPersons P ON P.PersonID = R.PersonID
        WHERE CI.ContactID = @ContactID AND CI.ContactInfoID > @LastID
        ORDER BY CI.ContactInfoID
        IF @ID IS NULL BREAK
        SET @Result = @Result + CASE WHEN LEN(@Result) > 0 THEN CHAR(13) + CHAR(10) ELSE '' END + @Item
        SET @LastID = @ID
    END
    IF LEN(ISNULL(@ProjectID, '')) > 0
    BEGIN
        SELECT @Title = Title FROM tblPJTProjects WHERE ProjectID = @ProjectID
        SET @Result = @Result + CASE WHEN LEN(@Result) > 0 THEN CHAR(13) + CHAR(10) ELSE '' END
                    + 'Project: ' + ISNULL(@Title, '') + ' (' + @ProjectID + ')'
    END
    RETURN @Result
END
GO
-- Name printed on letters for a role: "Title FirstName LastName" (or the display name), e.g. "Mr John Tan".
CREATE FUNCTION dbo._fnCtc_GetPrintedName (@RoleID int)
RETURNS nvarchar(300)
AS
BEGIN
    RETURN (SELECT TOP 1 CASE WHEN LEN(LTRIM(ISNULL(P.FirstName, '') + ISNULL(P.LastName, ''))) > 0
                              THEN LTRIM(ISNULL(P.Title + ' ', '') + ISNULL(P.FirstName + ' ', '') + ISNULL(P.LastName, ''))
                              ELSE ISNULL(P.DisplayName, '') END
            FROM tblCtcRoles R INNER JOIN tblCtcPersons P ON P.PersonID = R.PersonID
            WHERE R.RoleID = @RoleID)
END
GO
-- Who an address label run may go to: the shortlist, or a contact group the login may view.
CREATE FUNCTION dbo.tfCtc_GetAddressLabelOptions (@LoginID int)
RETURNS TABLE
AS
RETURN (
    SELECT 'Shortlist' AS OptionKey, 'Shortlist' AS OptionDescription, 0 AS DispOrder
    UNION ALL
    SELECT TN.TagName AS OptionKey, ISNULL(M.MaskRoleTagName, TN.TagName) AS OptionDescription, ISNULL(TN.DispOrder, 3) + 1 AS DispOrder
    FROM tblCtcTagNames TN
    LEFT OUTER JOIN vwCtcMaskRoleTagName M ON M.TagName = TN.TagName
    WHERE dbo.fnCtc_CanAccessTagName(@LoginID, TN.TagName, 4) = 1
)
GO
-- Address labels of the chosen option (see tfCtc_GetAddressLabelOptions): one row per person, its lowest role.
CREATE FUNCTION dbo.tfCtc_GetAddressLabels (@LoginID int, @Option nvarchar(300))
RETURNS TABLE
AS
RETURN (
    SELECT R.RoleID AS ID, ISNULL(LTRIM(ISNULL(P.Title + ' ', '') + ISNULL(P.DisplayName, '')), '') AS Title,
           ISNULL(R.Organisation + CHAR(13) + CHAR(10), '')
           + ISNULL(R.Address + CHAR(13) + CHAR(10), '')
           + ISNULL(R.AddrP1 + CHAR(13) + CHAR(10), '') + ISNULL(R.AddrP2 + CHAR(13) + CHAR(10), '')
           + ISNULL(R.AddrP3 + CHAR(13) + CHAR(10), '') + ISNULL(R.AddrP4 + CHAR(13) + CHAR(10), '')
           + LTRIM(ISNULL(R.City + ' ', '') + ISNULL(R.State + ' ', '') + ISNULL(R.PostalCode, '')) + CHAR(13) + CHAR(10)
           + ISNULL(R.Country, '') AS FullAddress,
           ISNULL(R.Country, '') + ISNULL(R.PostalCode, '') AS SortField
    FROM tblCtcRoles R
    INNER JOIN tblCtcPersons P ON P.PersonID = R.PersonID
    WHERE R.RoleID IN (SELECT MIN(R2.RoleID) FROM tblCtcRoles R2
                       WHERE R2.RoleID IN (SELECT SL.RoleID FROM tblCtcShortlist SL WHERE @Option = 'Shortlist' AND SL.LoginID = @LoginID AND SL.SearchID = 0)
                          OR R2.RoleID IN (SELECT RT.RoleID FROM tblCtcRoleTags RT WHERE RT.TagName = @Option)
                       GROUP BY R2.PersonID)
)
GO
-- Transfer list of the login's latest search step: each role with the group roles its person holds now.
CREATE FUNCTION dbo.tfCtc_GetTransferSearchlist (@LoginID int)
RETURNS TABLE
AS
RETURN (
    SELECT R.RoleID, R.PersonID, P.DisplayName, ISNULL(R.Organisation, 'Personal') AS Organisation,
           R.Mobile, R.Email1, dbo.ufn_GetInvolvedGroupAndRoles(R.RoleID) AS [Current Group Roles]
    FROM tblCtcShortlist SL
    INNER JOIN tblCtcRoles R ON R.RoleID = SL.RoleID
    INNER JOIN tblCtcPersons P ON P.PersonID = R.PersonID
    WHERE SL.LoginID = @LoginID
      AND SL.SearchID = (SELECT MAX(S2.SearchID) FROM tblCtcShortlist S2 WHERE S2.LoginID = @LoginID AND S2.SearchID > 0)
)
GO
-- Transfer list of the login's personal shortlist.
CREATE FUNCTION dbo.tfCtc_GetTransferShortlist (@LoginID int)
RETURNS TABLE
AS
RETURN (
    SELECT R.RoleID, R.PersonID, P.DisplayName, ISNULL(R.Organisation, 'Personal') AS Organisation,
           R.Mobile, R.Email1, dbo.ufn_GetInvolvedGroupAndRoles(R.RoleID) AS [Current Group Roles]
    FROM tblCtcShortlist SL
    INNER JOIN tblCtcRoles R ON R.RoleID = SL.RoleID
    INNER JOIN tblCtcPersons P ON P.PersonID = R.PersonID
    WHERE SL.LoginID = @LoginID AND SL.SearchID = 0
)
GO
-- Group roles the login may see whose label contains the text.
CREATE FUNCTION dbo.tfCtc_SearchGroupRoles (@LoginID int, @Text nvarchar(300))
RETURNS TABLE
AS
RETURN (
    SELECT GR.Label AS GroupRoleDescription, GR.TagName, GR.GroupID, GR.RoleName
    FROM vwCtcGroupRoles GR
    WHERE GR.Label LIKE '%' + ISNULL(@Text, '') + '%'
      AND (dbo.fnCtc_CanAccessGroupID(@LoginID, GR.GroupID, 4) = 1 OR dbo.fnCtc_CanAccessTagName(@LoginID, GR.TagName, 4) = 1)
)
GO
