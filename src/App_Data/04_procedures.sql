-- draraVel database: stored procedures.
-- Plain procedural T-SQL: DECLARE / SET / SELECT @v = / IF [NOT] EXISTS / WHILE / EXEC ... OUTPUT / RETURN.

------------------------------------------------------------------------------------------------
-- Group data access
------------------------------------------------------------------------------------------------
-- Rebuilds tblCtcRoleGDA: for every role holding a group-role tag, the group and its sub-groups down to the
-- role's GroupDepthAccess (Depth = levels below), with the bitwise OR of the group-role bitmasks.
-- @All = 1 rebuilds every role (and the RoleID -1 rows of group types listed in tblCtcLookup PublicGroupType);
-- otherwise only @RoleID.
CREATE PROCEDURE dbo.spCtc_RebuildRGDA
    @RoleID int,
    @All bit = 0
AS
BEGIN
    IF @All = 1
    BEGIN
        DELETE FROM tblCtcRoleGDA
        INSERT INTO tblCtcRoleGDA (RoleID, GroupID, Depth, ConsolidatedBitMask)
        SELECT RT.RoleID, GL.ChildGroupID, MIN(GL.Matrix),
               MAX(GR.GroupRoleBitMask & 1) + MAX(GR.GroupRoleBitMask & 2) + MAX(GR.GroupRoleBitMask & 4) + MAX(GR.GroupRoleBitMask & 8)
        FROM tblCtcRoleTags RT
        INNER JOIN tblCtcGroupRoles GR ON GR.TagName = RT.TagName
        INNER JOIN tblCtcGroupsLayout GL ON GL.ParentGroupID = GR.GroupID AND GL.Matrix <= GR.GroupDepthAccess
        GROUP BY RT.RoleID, GL.ChildGroupID

        INSERT INTO tblCtcRoleGDA (RoleID, GroupID, Depth, ConsolidatedBitMask)
        SELECT -1, G.GroupID, 0, 0
        FROM tblCtcGroups G
        WHERE G.GroupType IN (SELECT LookupKey FROM tblCtcLookup WHERE LookupCat = 'PublicGroupType')
    END
    ELSE
    BEGIN
        DELETE FROM tblCtcRoleGDA WHERE RoleID = @RoleID
        INSERT INTO tblCtcRoleGDA (RoleID, GroupID, Depth, ConsolidatedBitMask)
        SELECT RT.RoleID, GL.ChildGroupID, MIN(GL.Matrix),
               MAX(GR.GroupRoleBitMask & 1) + MAX(GR.GroupRoleBitMask & 2) + MAX(GR.GroupRoleBitMask & 4) + MAX(GR.GroupRoleBitMask & 8)
        FROM tblCtcRoleTags RT
        INNER JOIN tblCtcGroupRoles GR ON GR.TagName = RT.TagName
        INNER JOIN tblCtcGroupsLayout GL ON GL.ParentGroupID = GR.GroupID AND GL.Matrix <= GR.GroupDepthAccess
        WHERE RT.RoleID = @RoleID
        GROUP BY RT.RoleID, GL.ChildGroupID
    END
END
GO
-- Rebuilds tblCtcGroupRolesPermissions: for a login, every group-role tag of the groups its roles reach, with the
-- bitmask it holds there (4 leader, 8 system admin ...). LoginID -1 rows list the tags of groups open to everyone.
-- @All = 1 (or @LoginID <= 0) rebuilds every login.
CREATE PROCEDURE dbo.spCtc_RebuildGroupRolesPermissions
    @LoginID int,
    @All bit = 0
AS
BEGIN
    IF @All = 1 OR ISNULL(@LoginID, 0) <= 0
    BEGIN
        DELETE FROM tblCtcGroupRolesPermissions
        INSERT INTO tblCtcGroupRolesPermissions (LoginID, TagName, RoleBitMask)
        SELECT P.LoginID, GR.TagName,
               MAX(GDA.ConsolidatedBitMask & 1) + MAX(GDA.ConsolidatedBitMask & 2) + MAX(GDA.ConsolidatedBitMask & 4) + MAX(GDA.ConsolidatedBitMask & 8)
        FROM tblCtcRoleGDA GDA
        INNER JOIN tblCtcRoles R ON R.RoleID = GDA.RoleID
        INNER JOIN tblCtcPersons P ON P.PersonID = R.PersonID
        INNER JOIN tblCtcGroupRoles GR ON GR.GroupID = GDA.GroupID
        WHERE P.LoginID > 0
        GROUP BY P.LoginID, GR.TagName

        INSERT INTO tblCtcGroupRolesPermissions (LoginID, TagName, RoleBitMask)
        SELECT DISTINCT -1, GR.TagName, 0
        FROM tblCtcRoleGDA GDA
        INNER JOIN tblCtcGroupRoles GR ON GR.GroupID = GDA.GroupID
        WHERE GDA.RoleID = -1
    END
    ELSE
    BEGIN
        DELETE FROM tblCtcGroupRolesPermissions WHERE LoginID = @LoginID
        INSERT INTO tblCtcGroupRolesPermissions (LoginID, TagName, RoleBitMask)
        SELECT P.LoginID, GR.TagName,
               MAX(GDA.ConsolidatedBitMask & 1) + MAX(GDA.ConsolidatedBitMask & 2) + MAX(GDA.ConsolidatedBitMask & 4) + MAX(GDA.ConsolidatedBitMask & 8)
        FROM tblCtcRoleGDA GDA
        INNER JOIN tblCtcRoles R ON R.RoleID = GDA.RoleID
        INNER JOIN tblCtcPersons P ON P.PersonID = R.PersonID
        INNER JOIN tblCtcGroupRoles GR ON GR.GroupID = GDA.GroupID
        WHERE P.LoginID = @LoginID
        GROUP BY P.LoginID, GR.TagName
    END
END
GO
-- Rebuilds all role group data access and the group-role permissions of every login.
CREATE PROCEDURE dbo.spCtc_RebuildAllRGDA
AS
BEGIN
    EXEC dbo.spCtc_RebuildRGDA 0, 1
    EXEC dbo.spCtc_RebuildGroupRolesPermissions -1, 1
END
GO

------------------------------------------------------------------------------------------------
-- Security groups
------------------------------------------------------------------------------------------------
-- Puts the login (every login when @LoginID <= 0) into the security groups that tblCtcTagNamesSecurityMod links to
-- the contact groups its person holds, and out of those it no longer qualifies for.
CREATE PROCEDURE dbo.spCtc_AssignToSecGroup
    @LoginID int
AS
BEGIN
    IF ISNULL(@LoginID, 0) <= 0
    BEGIN
        DELETE FROM tblSecGroupLogins
        WHERE SecGroupID IN (SELECT SecGroupID FROM tblCtcTagNamesSecurityMod)
          AND NOT EXISTS (SELECT 1 FROM tblCtcTagNamesSecurityMod M
                          INNER JOIN tblCtcRoleTags RT ON RT.TagName = M.TagName
                          INNER JOIN tblCtcRoles R ON R.RoleID = RT.RoleID
                          INNER JOIN tblCtcPersons P ON P.PersonID = R.PersonID
                          WHERE M.SecGroupID = tblSecGroupLogins.SecGroupID AND P.LoginID = tblSecGroupLogins.LoginID)
        INSERT INTO tblSecGroupLogins (SecGroupID, LoginID)
        SELECT DISTINCT M.SecGroupID, P.LoginID
        FROM tblCtcTagNamesSecurityMod M
        INNER JOIN tblCtcRoleTags RT ON RT.TagName = M.TagName
        INNER JOIN tblCtcRoles R ON R.RoleID = RT.RoleID
        INNER JOIN tblCtcPersons P ON P.PersonID = R.PersonID
        WHERE P.LoginID > 0
          AND NOT EXISTS (SELECT 1 FROM tblSecGroupLogins SGL WHERE SGL.SecGroupID = M.SecGroupID AND SGL.LoginID = P.LoginID)
    END
    ELSE
    BEGIN
        DELETE FROM tblSecGroupLogins
        WHERE LoginID = @LoginID
          AND SecGroupID IN (SELECT SecGroupID FROM tblCtcTagNamesSecurityMod)
          AND SecGroupID NOT IN (SELECT M.SecGroupID FROM tblCtcTagNamesSecurityMod M
                                 INNER JOIN tblCtcRoleTags RT ON RT.TagName = M.TagName
                                 INNER JOIN tblCtcRoles R ON R.RoleID = RT.RoleID
                                 INNER JOIN tblCtcPersons P ON P.PersonID = R.PersonID
                                 WHERE P.LoginID = @LoginID)
        INSERT INTO tblSecGroupLogins (SecGroupID, LoginID)
        SELECT DISTINCT M.SecGroupID, @LoginID
        FROM tblCtcTagNamesSecurityMod M
        INNER JOIN tblCtcRoleTags RT ON RT.TagName = M.TagName
        INNER JOIN tblCtcRoles R ON R.RoleID = RT.RoleID
        INNER JOIN tblCtcPersons P ON P.PersonID = R.PersonID
        WHERE P.LoginID = @LoginID
          AND M.SecGroupID NOT IN (SELECT SecGroupID FROM tblSecGroupLogins WHERE LoginID = @LoginID)
    END
END
GO
-- After a contact group is added or its security groups change: gives a new tag the security rows of the
-- Default TagName template (when it has none) and refreshes the security-group members of the tag
-- (@Rebuild = 1: of every login).
CREATE PROCEDURE dbo.spCtc_Rebuild_TagNamesSecurityMod
    @TagName nvarchar(300),
    @Rebuild bit = 0
AS
BEGIN
    SET NOCOUNT ON  -- its caller (_AddNewTags) reads -1 rows as "the tag already exists"
    IF LEN(ISNULL(@TagName, '')) > 0 AND EXISTS (SELECT 1 FROM tblCtcTagNames WHERE TagName = @TagName)
       AND NOT EXISTS (SELECT 1 FROM tblCtcTagNamesSecurity WHERE TagName = @TagName)
    BEGIN
        INSERT INTO tblCtcTagNamesSecurity (TagName, Permission, Target)
        SELECT @TagName, Permission,
               CASE WHEN REPLACE(REPLACE(Target, 'c{};', ''), ';c{}', '') = 'c{}' THEN '' ELSE REPLACE(REPLACE(Target, 'c{};', ''), ';c{}', '') END
        FROM tblCtcTemplateSecurity
        WHERE TemplateID = 'Default' AND Type = 'TagName'
    END
    IF @Rebuild = 1
        EXEC dbo.spCtc_AssignToSecGroup 0
    ELSE
    BEGIN
        INSERT INTO tblSecGroupLogins (SecGroupID, LoginID)
        SELECT DISTINCT M.SecGroupID, P.LoginID
        FROM tblCtcTagNamesSecurityMod M
        INNER JOIN tblCtcRoleTags RT ON RT.TagName = M.TagName
        INNER JOIN tblCtcRoles R ON R.RoleID = RT.RoleID
        INNER JOIN tblCtcPersons P ON P.PersonID = R.PersonID
        WHERE M.TagName = @TagName AND P.LoginID > 0
          AND NOT EXISTS (SELECT 1 FROM tblSecGroupLogins SGL WHERE SGL.SecGroupID = M.SecGroupID AND SGL.LoginID = P.LoginID)
    END
END
GO

------------------------------------------------------------------------------------------------
-- Persons, organisations and roles
------------------------------------------------------------------------------------------------
-- Creates an individual (tblCtcPersons, EntityType I) and returns its PersonID in @EntityID. Empty texts and zero
-- birthday parts are stored as NULL; a blank display name is built from the names; the ID number's kind
-- (NRIC / FIN / X) goes into EntityKeyType.
CREATE PROCEDURE dbo.spCtc_CreatePersonEntity
    @EntityKey nvarchar(100),
    @Title nvarchar(50),
    @FirstName nvarchar(100),
    @MiddleName nvarchar(100),
    @LastName nvarchar(200),
    @OtherName nvarchar(200),
    @Suffix nvarchar(50),
    @DisplayName nvarchar(300),
    @Sex nvarchar(10),
    @BirthdayDD int,
    @BirthdayMM int,
    @BirthdayYY int,
    @Remarks nvarchar(max),
    @CreatedBy int,
    @LoginID int = NULL,
    @EntityID int = NULL OUTPUT
AS
BEGIN
    DECLARE @Name nvarchar(300), @KeyType nvarchar(10)
    SET @Name = dbo.fnCtc_NullIfEmpty(@DisplayName)
    IF @Name IS NULL
        SET @Name = dbo.fnCtc_NullIfEmpty(LTRIM(RTRIM(ISNULL(dbo.fnCtc_NullIfEmpty(@FirstName) + ' ', '') + ISNULL(dbo.fnCtc_NullIfEmpty(@MiddleName) + ' ', '') + ISNULL(@LastName, ''))))
    SET @KeyType = NULL
    IF dbo.fnCtc_NullIfEmpty(@EntityKey) IS NOT NULL SET @KeyType = dbo.fnCtc_CheckSGID(@EntityKey)

    INSERT INTO tblCtcPersons (EntityType, EntityKey, EntityKeyType, Title, FirstName, MiddleName, LastName, Suffix, DisplayName, OtherName,
                               Sex, BirthdayDD, BirthdayMM, BirthdayYY, Remarks, LoginID, CreatedBy, CreatedDate)
    VALUES ('I', dbo.fnCtc_NullIfEmpty(@EntityKey), @KeyType, dbo.fnCtc_NullIfEmpty(@Title), dbo.fnCtc_NullIfEmpty(@FirstName),
            dbo.fnCtc_NullIfEmpty(@MiddleName), dbo.fnCtc_NullIfEmpty(@LastName), dbo.fnCtc_NullIfEmpty(@Suffix), @Name,
            dbo.fnCtc_NullIfEmpty(@OtherName), dbo.fnCtc_NullIfEmpty(@Sex),
            CASE WHEN ISNULL(@BirthdayDD, 0) > 0 THEN @BirthdayDD ELSE NULL END,
            CASE WHEN ISNULL(@BirthdayMM, 0) > 0 THEN @BirthdayMM ELSE NULL END,
            CASE WHEN ISNULL(@BirthdayYY, 0) > 0 THEN @BirthdayYY ELSE NULL END,
            dbo.fnCtc_NullIfEmpty(@Remarks),
            CASE WHEN ISNULL(@LoginID, 0) > 0 THEN @LoginID ELSE NULL END,
            CASE WHEN ISNULL(@CreatedBy, 0) > 0 THEN @CreatedBy ELSE NULL END, GETDATE())
    SET @EntityID = SCOPE_IDENTITY()
END
GO
-- Creates an organisation entity (EntityType O; its name is DisplayName, LastName and OrganisationName) and
-- returns its PersonID in @EntityID.
CREATE PROCEDURE dbo.spCtc_CreateOrganisationEntity
    @EntityKey nvarchar(100),
    @DisplayName nvarchar(300),
    @Remarks nvarchar(max),
    @CreatedBy int,
    @EntityID int = NULL OUTPUT
AS
BEGIN
    INSERT INTO tblCtcPersons (EntityType, EntityKey, DisplayName, LastName, OrganisationName, Remarks, CreatedBy, CreatedDate)
    VALUES ('O', dbo.fnCtc_NullIfEmpty(@EntityKey), dbo.fnCtc_NullIfEmpty(@DisplayName), dbo.fnCtc_NullIfEmpty(@DisplayName),
            dbo.fnCtc_NullIfEmpty(@DisplayName), dbo.fnCtc_NullIfEmpty(@Remarks),
            CASE WHEN ISNULL(@CreatedBy, 0) > 0 THEN @CreatedBy ELSE NULL END, GETDATE())
    SET @EntityID = SCOPE_IDENTITY()
END
GO
-- Creates a role (a set of contact details) of a person or organisation and returns it in @RoleID. An empty
-- Organisation makes it the personal role; an organisation's Main role is its own role, so it is stored with
-- none (its pages read the role with an empty Organisation). The person's first role becomes its DefaultRoleID.
CREATE PROCEDURE dbo.spCtc_CreateRoleEntity
    @EntityID int,
    @Organisation nvarchar(300),
    @Designation nvarchar(200),
    @Department nvarchar(200),
    @Address nvarchar(1000),
    @City nvarchar(100),
    @State nvarchar(100),
    @Country nvarchar(100),
    @PostalCode nvarchar(50),
    @Tel1 nvarchar(50),
    @Tel2 nvarchar(50),
    @Fax nvarchar(50),
    @Mobile nvarchar(50),
    @Email1 nvarchar(200),
    @Email2 nvarchar(200),
    @Website1 nvarchar(300),
    @Website2 nvarchar(300),
    @InfoID int,
    @AddrP1 nvarchar(200),
    @AddrP2 nvarchar(200),
    @AddrP3 nvarchar(200),
    @AddrP4 nvarchar(200),
    @AddrP5 nvarchar(200),
    @OrgType nvarchar(100),
    @CreatedBy int,
    @RoleID int = NULL OUTPUT
AS
BEGIN
    SET @RoleID = 0
    IF NOT EXISTS (SELECT 1 FROM tblCtcPersons WHERE PersonID = @EntityID) RETURN
    INSERT INTO tblCtcRoles (PersonID, OrgType, Organisation, Designation, Department, Address, AddrP1, AddrP2, AddrP3, AddrP4, AddrP5,
                             City, State, Country, PostalCode, Tel1, Tel2, Fax, Mobile, Email1, Email2, Website1, Website2, InfoID,
                             Status, CreatedBy, CreatedDate)
    VALUES (@EntityID, dbo.fnCtc_NullIfEmpty(@OrgType), CASE WHEN @OrgType = N'Main' THEN NULL ELSE dbo.fnCtc_NullIfEmpty(@Organisation) END, dbo.fnCtc_NullIfEmpty(@Designation),
            dbo.fnCtc_NullIfEmpty(@Department), dbo.fnCtc_NullIfEmpty(@Address), dbo.fnCtc_NullIfEmpty(@AddrP1), dbo.fnCtc_NullIfEmpty(@AddrP2),
            dbo.fnCtc_NullIfEmpty(@AddrP3), dbo.fnCtc_NullIfEmpty(@AddrP4), dbo.fnCtc_NullIfEmpty(@AddrP5), dbo.fnCtc_NullIfEmpty(@City),
            dbo.fnCtc_NullIfEmpty(@State), dbo.fnCtc_NullIfEmpty(@Country), dbo.fnCtc_NullIfEmpty(@PostalCode), dbo.fnCtc_NullIfEmpty(@Tel1),
            dbo.fnCtc_NullIfEmpty(@Tel2), dbo.fnCtc_NullIfEmpty(@Fax), dbo.fnCtc_NullIfEmpty(@Mobile), dbo.fnCtc_NullIfEmpty(@Email1),
            dbo.fnCtc_NullIfEmpty(@Email2), dbo.fnCtc_NullIfEmpty(@Website1), dbo.fnCtc_NullIfEmpty(@Website2),
            CASE WHEN ISNULL(@InfoID, 0) > 0 THEN @InfoID ELSE NULL END, 'A',
            CASE WHEN ISNULL(@CreatedBy, 0) > 0 THEN @CreatedBy ELSE NULL END, GETDATE())
    SET @RoleID = SCOPE_IDENTITY()
    UPDATE tblCtcPersons SET DefaultRoleID = @RoleID WHERE PersonID = @EntityID AND DefaultRoleID IS NULL
END
GO
-- Merges two duplicate records: everything of @RemoveID (a RoleID) moves to @KeepID and @RemoveID is deleted.
-- Empty details of the kept role (and person) are filled from the removed one; when the removed role was its
-- person's last, that person goes too (its login moves to the kept person if that has none). Needs Security
-- permission on both persons.
CREATE PROCEDURE dbo.spMain_MergeRecords
    @LoginID int,
    @KeyType nvarchar(50),
    @KeepID int,
    @RemoveID int
AS
BEGIN
    DECLARE @KeepPID int, @RemovePID int, @RemoveLoginID int
    IF ISNULL(@KeyType, 'RoleID') <> 'RoleID' OR @KeepID = @RemoveID RETURN -1
    SELECT @KeepPID = PersonID FROM tblCtcRoles WHERE RoleID = @KeepID
    SELECT @RemovePID = PersonID FROM tblCtcRoles WHERE RoleID = @RemoveID
    IF @KeepPID IS NULL OR @RemovePID IS NULL RETURN -1
    IF dbo.fnCtc_CanAccessPersonID(@LoginID, @KeepPID, 1) = 0 OR dbo.fnCtc_CanAccessPersonID(@LoginID, @RemovePID, 1) = 0 RETURN -2

    -- fill the kept role's empty details
    UPDATE tblCtcRoles SET
        Designation = ISNULL(Designation, (SELECT Designation FROM tblCtcRoles WHERE RoleID = @RemoveID)),
        Department = ISNULL(Department, (SELECT Department FROM tblCtcRoles WHERE RoleID = @RemoveID)),
        Address = ISNULL(Address, (SELECT Address FROM tblCtcRoles WHERE RoleID = @RemoveID)),
        AddrP1 = ISNULL(AddrP1, (SELECT AddrP1 FROM tblCtcRoles WHERE RoleID = @RemoveID)),
        AddrP2 = ISNULL(AddrP2, (SELECT AddrP2 FROM tblCtcRoles WHERE RoleID = @RemoveID)),
        AddrP3 = ISNULL(AddrP3, (SELECT AddrP3 FROM tblCtcRoles WHERE RoleID = @RemoveID)),
        AddrP4 = ISNULL(AddrP4, (SELECT AddrP4 FROM tblCtcRoles WHERE RoleID = @RemoveID)),
        AddrP5 = ISNULL(AddrP5, (SELECT AddrP5 FROM tblCtcRoles WHERE RoleID = @RemoveID)),
        City = ISNULL(City, (SELECT City FROM tblCtcRoles WHERE RoleID = @RemoveID)),
        State = ISNULL(State, (SELECT State FROM tblCtcRoles WHERE RoleID = @RemoveID)),
        Country = ISNULL(Country, (SELECT Country FROM tblCtcRoles WHERE RoleID = @RemoveID)),
        PostalCode = ISNULL(PostalCode, (SELECT PostalCode FROM tblCtcRoles WHERE RoleID = @RemoveID)),
        Tel1 = ISNULL(Tel1, (SELECT Tel1 FROM tblCtcRoles WHERE RoleID = @RemoveID)),
        Tel2 = ISNULL(Tel2, (SELECT Tel2 FROM tblCtcRoles WHERE RoleID = @RemoveID)),
        Fax = ISNULL(Fax, (SELECT Fax FROM tblCtcRoles WHERE RoleID = @RemoveID)),
        Mobile = ISNULL(Mobile, (SELECT Mobile FROM tblCtcRoles WHERE RoleID = @RemoveID)),
        Email1 = ISNULL(Email1, (SELECT Email1 FROM tblCtcRoles WHERE RoleID = @RemoveID)),
        Email2 = ISNULL(Email2, (SELECT Email2 FROM tblCtcRoles WHERE RoleID = @RemoveID)),
        Website1 = ISNULL(Website1, (SELECT Website1 FROM tblCtcRoles WHERE RoleID = @RemoveID)),
        Website2 = ISNULL(Website2, (SELECT Website2 FROM tblCtcRoles WHERE RoleID = @RemoveID)),
        InfoID = ISNULL(InfoID, (SELECT InfoID FROM tblCtcRoles WHERE RoleID = @RemoveID)),
        ModifiedBy = @LoginID, ModifiedDate = GETDATE()
    WHERE RoleID = @KeepID

    -- contact groups and custom fields the kept role lacks
    INSERT INTO tblCtcRoleTags (RoleID, TagName, CreatedBy, CreatedDate)
    SELECT @KeepID, TagName, @LoginID, GETDATE() FROM tblCtcRoleTags
    WHERE RoleID = @RemoveID AND TagName NOT IN (SELECT TagName FROM tblCtcRoleTags WHERE RoleID = @KeepID)
    DELETE FROM tblCtcRoleTags WHERE RoleID = @RemoveID
    INSERT INTO tblCtcRoleData (RoleID, FieldName, FieldData, CreatedBy, CreatedDate)
    SELECT @KeepID, FieldName, FieldData, @LoginID, GETDATE() FROM tblCtcRoleData
    WHERE RoleID = @RemoveID AND FieldName NOT IN (SELECT FieldName FROM tblCtcRoleData WHERE RoleID = @KeepID)
    UPDATE tblCtcRoleData SET FieldData = (SELECT TOP 1 D.FieldData FROM tblCtcRoleData D WHERE D.RoleID = @RemoveID AND D.FieldName = tblCtcRoleData.FieldName)
    WHERE RoleID = @KeepID AND LEN(ISNULL(FieldData, '')) = 0
      AND FieldName IN (SELECT FieldName FROM tblCtcRoleData WHERE RoleID = @RemoveID AND LEN(ISNULL(FieldData, '')) > 0)
    DELETE FROM tblCtcRoleData WHERE RoleID = @RemoveID

    -- everything else that points at the removed role
    UPDATE tblCtcContactInfo SET RoleID = @KeepID WHERE RoleID = @RemoveID
    UPDATE tblCtcTempContactInfo SET RoleID = @KeepID WHERE RoleID = @RemoveID
    UPDATE tblCtcContactFollowup SET RoleID = @KeepID WHERE RoleID = @RemoveID
    UPDATE tblCtcURLCountRoles SET RoleID = @KeepID WHERE RoleID = @RemoveID
    UPDATE tblAttPersonDetails SET RoleID = @KeepID WHERE RoleID = @RemoveID
    UPDATE tblCtcRelationships SET RoleID_A = @KeepID WHERE RoleID_A = @RemoveID
    UPDATE tblCtcRelationships SET RoleID_B = @KeepID WHERE RoleID_B = @RemoveID
    INSERT INTO tblCtcSpecialDatesRoles (SDID, RoleID)
    SELECT SDID, @KeepID FROM tblCtcSpecialDatesRoles
    WHERE RoleID = @RemoveID AND SDID NOT IN (SELECT SDID FROM tblCtcSpecialDatesRoles WHERE RoleID = @KeepID)
    DELETE FROM tblCtcSpecialDatesRoles WHERE RoleID = @RemoveID
    INSERT INTO tblPJTProjectRoles (ProjectID, RoleID, RoleType, PrdraraVel)
    SELECT ProjectID, @KeepID, RoleType, PrdraraVel FROM tblPJTProjectRoles
    WHERE RoleID = @RemoveID AND ProjectID NOT IN (SELECT ProjectID FROM tblPJTProjectRoles WHERE RoleID = @KeepID)
    DELETE FROM tblPJTProjectRoles WHERE RoleID = @RemoveID
    UPDATE tblPJTProjects SET CRoleID = @KeepID WHERE CRoleID = @RemoveID
    DELETE FROM tblCtcShortlist WHERE RoleID = @RemoveID
      AND EXISTS (SELECT 1 FROM tblCtcShortlist S WHERE S.RoleID = @KeepID AND S.LoginID = tblCtcShortlist.LoginID AND S.SearchID = tblCtcShortlist.SearchID)
    UPDATE tblCtcShortlist SET RoleID = @KeepID WHERE RoleID = @RemoveID
    DELETE FROM tblCtcTempDup WHERE RoleID = @RemoveID
    DELETE FROM tblCtcSearchEntity_Results WHERE RoleID = @RemoveID
    UPDATE tblCtcPersons SET DefaultRoleID = @KeepID WHERE DefaultRoleID = @RemoveID
    DELETE FROM tblCtcRoleGDA WHERE RoleID = @RemoveID
    DELETE FROM tblCtcRoles WHERE RoleID = @RemoveID

    -- the removed role's person, when it has no role left
    IF @RemovePID <> @KeepPID AND NOT EXISTS (SELECT 1 FROM tblCtcRoles WHERE PersonID = @RemovePID)
    BEGIN
        SELECT @RemoveLoginID = LoginID FROM tblCtcPersons WHERE PersonID = @RemovePID
        UPDATE tblCtcPersons SET
            Title = ISNULL(Title, (SELECT Title FROM tblCtcPersons WHERE PersonID = @RemovePID)),
            FirstName = ISNULL(FirstName, (SELECT FirstName FROM tblCtcPersons WHERE PersonID = @RemovePID)),
            MiddleName = ISNULL(MiddleName, (SELECT MiddleName FROM tblCtcPersons WHERE PersonID = @RemovePID)),
            LastName = ISNULL(LastName, (SELECT LastName FROM tblCtcPersons WHERE PersonID = @RemovePID)),
            EntityKey = ISNULL(EntityKey, (SELECT EntityKey FROM tblCtcPersons WHERE PersonID = @RemovePID)),
            EntityKeyType = ISNULL(EntityKeyType, (SELECT EntityKeyType FROM tblCtcPersons WHERE PersonID = @RemovePID)),
            Sex = ISNULL(Sex, (SELECT Sex FROM tblCtcPersons WHERE PersonID = @RemovePID)),
            BirthdayDD = ISNULL(BirthdayDD, (SELECT BirthdayDD FROM tblCtcPersons WHERE PersonID = @RemovePID)),
            BirthdayMM = ISNULL(BirthdayMM, (SELECT BirthdayMM FROM tblCtcPersons WHERE PersonID = @RemovePID)),
            BirthdayYY = ISNULL(BirthdayYY, (SELECT BirthdayYY FROM tblCtcPersons WHERE PersonID = @RemovePID)),
            LoginID = ISNULL(LoginID, @RemoveLoginID),
            ModifiedBy = @LoginID, ModifiedDate = GETDATE()
        WHERE PersonID = @KeepPID
        DELETE FROM tblCtcPersonSecurity WHERE PersonID = @RemovePID
        DELETE FROM tblCtcPersons WHERE PersonID = @RemovePID
    END

    EXEC dbo.spCtc_RebuildRGDA @KeepID, 0
    SET @RemoveLoginID = NULL
    SELECT @RemoveLoginID = LoginID FROM tblCtcPersons WHERE PersonID = @KeepPID
    IF ISNULL(@RemoveLoginID, 0) > 0
    BEGIN
        EXEC dbo.spCtc_RebuildGroupRolesPermissions @RemoveLoginID, 0
        EXEC dbo.spCtc_AssignToSecGroup @RemoveLoginID
    END
    RETURN 1
END
GO
-- After a portal sign-up: the role becomes its person's default role, its group data access and the login's
-- security groups are refreshed and the sign-up request is marked done.
CREATE PROCEDURE dbo.spCtc_SignupSuccess
    @RoleID int
AS
BEGIN
    DECLARE @PersonID int, @LoginID int
    SELECT @PersonID = PersonID FROM tblCtcRoles WHERE RoleID = @RoleID
    IF @PersonID IS NULL RETURN
    SELECT @LoginID = LoginID FROM tblCtcPersons WHERE PersonID = @PersonID
    UPDATE tblCtcPersons SET DefaultRoleID = @RoleID WHERE PersonID = @PersonID AND DefaultRoleID IS NULL
    EXEC dbo.spCtc_RebuildRGDA @RoleID, 0
    IF ISNULL(@LoginID, 0) > 0
    BEGIN
        EXEC dbo.spCtc_RebuildGroupRolesPermissions @LoginID, 0
        EXEC dbo.spCtc_AssignToSecGroup @LoginID
        UPDATE tblSecTmpSignup SET Status = 'Completed' WHERE LoginID = @LoginID AND Status = 'Pending'
    END
END
GO

------------------------------------------------------------------------------------------------
-- Contact groups on roles
------------------------------------------------------------------------------------------------
-- Refreshes what depends on a role's contact groups: its group data access, and the group-role
-- permissions and security groups of its person's login.
CREATE PROCEDURE dbo.spCtc_RecalcRoleData
    @RoleID int
AS
BEGIN
    DECLARE @LoginID int
    EXEC dbo.spCtc_RebuildRGDA @RoleID, 0
    SELECT @LoginID = P.LoginID FROM tblCtcRoles R INNER JOIN tblCtcPersons P ON P.PersonID = R.PersonID WHERE R.RoleID = @RoleID
    IF ISNULL(@LoginID, 0) > 0
    BEGIN
        EXEC dbo.spCtc_RebuildGroupRolesPermissions @LoginID, 0
        EXEC dbo.spCtc_AssignToSecGroup @LoginID
    END
END
GO
-- Puts a role into a contact group (or touches its modified date when it is already in), with the fields the
-- group brings. @CheckSecurity = 1 needs Edit permission on the group for @LoginID.
CREATE PROCEDURE dbo.spCtc_RoleTag_Upsert
    @RoleID int,
    @TagName nvarchar(300),
    @LoginID int,
    @CheckSecurity bit,
    @RecalcPersonData bit,
    @Success bit = 0 OUTPUT,
    @ReturnMsg nvarchar(500) = '' OUTPUT
AS
BEGIN
    SET @Success = 0
    SET @ReturnMsg = ''
    IF NOT EXISTS (SELECT 1 FROM tblCtcRoles WHERE RoleID = @RoleID)
    BEGIN
        SET @ReturnMsg = 'The contact record does not exist.<br>'
        RETURN
    END
    IF NOT EXISTS (SELECT 1 FROM tblCtcTagNames WHERE TagName = @TagName)
    BEGIN
        SET @ReturnMsg = 'Contact group ' + ISNULL(@TagName, '') + ' does not exist.<br>'
        RETURN
    END
    IF @CheckSecurity = 1 AND dbo.fnCtc_CanAccessTagName(@LoginID, @TagName, 2) = 0
    BEGIN
        SET @ReturnMsg = 'You do not have sufficient permission to add the contact to ' + @TagName + '.<br>'
        RETURN
    END
    IF EXISTS (SELECT 1 FROM tblCtcRoleTags WHERE RoleID = @RoleID AND TagName = @TagName)
        UPDATE tblCtcRoleTags SET ModifiedBy = @LoginID, ModifiedDate = GETDATE() WHERE RoleID = @RoleID AND TagName = @TagName
    ELSE
    BEGIN
        INSERT INTO tblCtcRoleTags (RoleID, TagName, CreatedBy, CreatedDate, ModifiedBy, ModifiedDate)
        VALUES (@RoleID, @TagName, @LoginID, GETDATE(), @LoginID, GETDATE())
        INSERT INTO tblCtcRoleTagsLog (RoleID, TagName, Action, LoginID) VALUES (@RoleID, @TagName, 'Add', @LoginID)
    END
    INSERT INTO tblCtcRoleData (RoleID, FieldName, CreatedBy, CreatedDate)
    SELECT @RoleID, FieldName, @LoginID, GETDATE() FROM tblCtcTagFieldNames
    WHERE TagName = @TagName AND FieldName NOT IN (SELECT FieldName FROM tblCtcRoleData WHERE RoleID = @RoleID)
    IF @RecalcPersonData = 1 OR EXISTS (SELECT 1 FROM tblCtcGroupRoles WHERE TagName = @TagName)
        EXEC dbo.spCtc_RecalcRoleData @RoleID
    SET @Success = 1
END
GO
-- As spCtc_RoleTag_Delete, keeping the reason for the removal in tblCtcRoleTagsLog.
CREATE PROCEDURE dbo.spCtc_RoleTag_Delete2
    @RoleID int,
    @TagName nvarchar(300),
    @LoginID int,
    @CheckSecurity bit,
    @RecalcPersonData bit,
    @Success bit = 0 OUTPUT,
    @ReturnMsg nvarchar(500) = '' OUTPUT,
    @Reason nvarchar(max) = NULL
AS
BEGIN
    SET @Success = 0
    SET @ReturnMsg = ''
    IF NOT EXISTS (SELECT 1 FROM tblCtcRoleTags WHERE RoleID = @RoleID AND TagName = @TagName)
    BEGIN
        SET @ReturnMsg = 'The contact is not in contact group ' + ISNULL(@TagName, '') + '.<br>'
        RETURN
    END
    IF @CheckSecurity = 1 AND dbo.fnCtc_CanAccessTagName(@LoginID, @TagName, 2) = 0
    BEGIN
        SET @ReturnMsg = 'You do not have sufficient permission to remove the contact from ' + @TagName + '.<br>'
        RETURN
    END
    DELETE FROM tblCtcRoleTags WHERE RoleID = @RoleID AND TagName = @TagName
    INSERT INTO tblCtcRoleTagsLog (RoleID, TagName, Action, Reason, LoginID) VALUES (@RoleID, @TagName, 'Remove', @Reason, @LoginID)
    IF @RecalcPersonData = 1 OR EXISTS (SELECT 1 FROM tblCtcGroupRoles WHERE TagName = @TagName)
        EXEC dbo.spCtc_RecalcRoleData @RoleID
    SET @Success = 1
END
GO
-- Takes a role out of a contact group. @CheckSecurity = 1 needs Edit permission on the group for @LoginID.
CREATE PROCEDURE dbo.spCtc_RoleTag_Delete
    @RoleID int,
    @TagName nvarchar(300),
    @LoginID int,
    @CheckSecurity bit,
    @RecalcPersonData bit,
    @Success bit = 0 OUTPUT,
    @ReturnMsg nvarchar(500) = '' OUTPUT
AS
BEGIN
    EXEC dbo.spCtc_RoleTag_Delete2 @RoleID, @TagName, @LoginID, @CheckSecurity, @RecalcPersonData, @Success OUTPUT, @ReturnMsg OUTPUT, NULL
END
GO
-- Asks the leaders and system admins of a group (by e-mail, queued for the comms service) to remove a role from
-- one group role (@RoleName) or from the whole group (@RoleName empty).
CREATE PROCEDURE dbo.spCtc_RoleTag_RequestDelete
    @RoleID int,
    @GroupID int,
    @RoleName nvarchar(200),
    @LoginID int,
    @Success bit = 0 OUTPUT,
    @ReturnMsg nvarchar(500) = '' OUTPUT
AS
BEGIN
    DECLARE @Name nvarchar(300), @GroupName nvarchar(300), @Requestor nvarchar(200), @Subject nvarchar(1000), @Msg nvarchar(max),
            @ContactID int, @Count int, @From nvarchar(300)
    SET @Success = 0
    SET @ReturnMsg = ''
    SELECT @Name = P.DisplayName FROM tblCtcRoles R INNER JOIN tblCtcPersons P ON P.PersonID = R.PersonID WHERE R.RoleID = @RoleID
    SELECT @GroupName = GroupName FROM tblCtcGroups WHERE GroupID = @GroupID
    IF @Name IS NULL OR @GroupName IS NULL
    BEGIN
        SET @ReturnMsg = 'Contact or group not found.<br>'
        RETURN
    END
    IF LEN(ISNULL(@RoleName, '')) > 0
    BEGIN
        IF NOT EXISTS (SELECT 1 FROM tblCtcGroupRoles GR INNER JOIN tblCtcRoleTags RT ON RT.TagName = GR.TagName
                       WHERE GR.GroupID = @GroupID AND GR.RoleName = @RoleName AND RT.RoleID = @RoleID)
        BEGIN
            SET @ReturnMsg = @Name + ' is not in role ' + @RoleName + '.<br>'
            RETURN
        END
    END
    SELECT @Requestor = DispName FROM tblSecLogins WHERE LoginID = @LoginID
    SET @Subject = 'Request to remove ' + @Name + ' from ' + @GroupName + CASE WHEN LEN(ISNULL(@RoleName, '')) > 0 THEN ' (' + @RoleName + ')' ELSE '' END
    SET @Msg = ISNULL(@Requestor, 'A user') + ' requests that ' + @Name + ' (RoleID ' + CAST(@RoleID AS nvarchar(20)) + ') be removed from '
             + CASE WHEN LEN(ISNULL(@RoleName, '')) > 0 THEN 'the role ' + @RoleName + ' of ' ELSE '' END + 'the group ' + @GroupName + '.'
    SELECT TOP 1 @From = Description FROM tblCtcLookup WHERE LookupCat = 'SvcConfig' AND LookupKey = 'MLSender1'

    INSERT INTO tblCtcContact (ContactPerson, TargetDate, FromAddress, Subject, Message, Medium, RecCount, Direction, OStatus, CreatedDate, ModifiedDate, Misc)
    VALUES (@LoginID, GETDATE(), @From, @Subject, @Msg, 'Email', 0, 'O', 'P', GETDATE(), GETDATE(), 'RoleTagRemovalRequest')
    SET @ContactID = SCOPE_IDENTITY()
    INSERT INTO tblCtcContactInfo (ContactID, RoleID, Status, ContactedVia)
    SELECT DISTINCT @ContactID, R.RoleID, CASE WHEN LEN(ISNULL(R.Email1, '')) > 0 THEN 'P' ELSE 'F' END, R.Email1
    FROM tblCtcGroupRoles GR
    INNER JOIN tblCtcRoleTags RT ON RT.TagName = GR.TagName
    INNER JOIN tblCtcRoles R ON R.RoleID = RT.RoleID
    WHERE GR.GroupID = @GroupID AND (GR.GroupRoleBitMask & 12) <> 0
    SELECT @Count = COUNT(*) FROM tblCtcContactInfo WHERE ContactID = @ContactID
    UPDATE tblCtcContact SET RecCount = @Count WHERE ContactID = @ContactID
    INSERT INTO tblCtcContactSecurity (ContactID, Permission, Target)
    SELECT @ContactID, Permission, Target FROM tblCtcTemplateSecurity WHERE TemplateID = 'Default' AND Type = 'Contact'
    INSERT INTO tblCtcRoleTagsLog (RoleID, TagName, Action, Reason, LoginID)
    SELECT @RoleID, TagName, 'RequestRemove', @Subject, @LoginID FROM tblCtcGroupRoles
    WHERE GroupID = @GroupID AND (RoleName = @RoleName OR LEN(ISNULL(@RoleName, '')) = 0)
    IF @Count = 0
    BEGIN
        SET @ReturnMsg = 'The group has no leader to send the request to.<br>'
        RETURN
    END
    SET @Success = 1
END
GO

------------------------------------------------------------------------------------------------
-- Groups
------------------------------------------------------------------------------------------------
-- What a person may do on a group's roles page (GroupRoles.aspx): contact and master group administrators and
-- system admins (8) of the group may do everything, leaders (4) may assign and remove people, other members may
-- ask for a removal. Role lists are "|"-separated.
CREATE PROCEDURE dbo.spCtc_GroupRolePgPermissions2
    @PersonID int,
    @GroupID int,
    @CanViewGroup bit = 0 OUTPUT,
    @CanAddGroupRole bit = 0 OUTPUT,
    @CanEditDelGroupRole bit = 0 OUTPUT,
    @CanRemoveAllGroupRolesFrPerson bit = 0 OUTPUT,
    @CanSelectPerson bit = 0 OUTPUT,
    @EditPersonURL nvarchar(250) = '' OUTPUT,
    @EditPersonURL_Width int = 0 OUTPUT,
    @EditPersonURL_Height int = 0 OUTPUT,
    @AllowedRoleAssgn nvarchar(max) = '' OUTPUT,
    @RoleDelRequestDesc nvarchar(50) = '' OUTPUT,
    @CanRequestRemoveAllGroupRolesFrPerson bit = 0 OUTPUT,
    @AllowedRoleDelRequest nvarchar(max) = '' OUTPUT
AS
BEGIN
    DECLARE @LoginID int, @Admin bit, @Mask int, @Member bit, @Roles nvarchar(max), @Name nvarchar(200), @Last nvarchar(200)
    SELECT @LoginID = LoginID FROM tblCtcPersons WHERE PersonID = @PersonID
    SET @Admin = 0
    IF dbo.fnCtc_IsContactAdmin(ISNULL(@LoginID, 0)) = 1 OR dbo.fnCtc_IsMasterGroupAdmin(ISNULL(@LoginID, 0)) = 1 SET @Admin = 1
    SELECT @Mask = MAX(G.ConsolidatedBitMask & 1) + MAX(G.ConsolidatedBitMask & 2) + MAX(G.ConsolidatedBitMask & 4) + MAX(G.ConsolidatedBitMask & 8)
    FROM tblCtcRoleGDA G INNER JOIN tblCtcRoles R ON R.RoleID = G.RoleID
    WHERE R.PersonID = @PersonID AND G.GroupID = @GroupID
    SET @Mask = ISNULL(@Mask, 0)
    SET @Member = 0
    IF EXISTS (SELECT 1 FROM tblCtcRoleGDA G INNER JOIN tblCtcRoles R ON R.RoleID = G.RoleID WHERE R.PersonID = @PersonID AND G.GroupID = @GroupID) SET @Member = 1

    SET @CanViewGroup = 0
    IF @Admin = 1 OR @Member = 1 OR EXISTS (SELECT 1 FROM tblCtcRoleGDA WHERE RoleID = -1 AND GroupID = @GroupID) SET @CanViewGroup = 1
    SET @CanAddGroupRole = CASE WHEN @Admin = 1 OR (@Mask & 8) <> 0 THEN 1 ELSE 0 END
    SET @CanEditDelGroupRole = CASE WHEN @Admin = 1 OR (@Mask & 8) <> 0 THEN 1 ELSE 0 END
    SET @CanRemoveAllGroupRolesFrPerson = CASE WHEN @Admin = 1 OR (@Mask & 12) <> 0 THEN 1 ELSE 0 END
    SET @CanSelectPerson = CASE WHEN @Admin = 1 OR (@Mask & 12) <> 0 THEN 1 ELSE 0 END
    SET @CanRequestRemoveAllGroupRolesFrPerson = CASE WHEN @CanRemoveAllGroupRolesFrPerson = 0 AND @Member = 1 THEN 1 ELSE 0 END
    SET @RoleDelRequestDesc = 'Request removal'

    SET @EditPersonURL = ''
    SELECT TOP 1 @EditPersonURL = Description FROM tblCtcLookup WHERE LookupCat = 'GroupRolePg' AND LookupKey = 'EditPersonURL'
    SELECT TOP 1 @EditPersonURL_Width = CAST(Description AS int) FROM tblCtcLookup WHERE LookupCat = 'GroupRolePg' AND LookupKey = 'EditPersonURL_Width'
    SELECT TOP 1 @EditPersonURL_Height = CAST(Description AS int) FROM tblCtcLookup WHERE LookupCat = 'GroupRolePg' AND LookupKey = 'EditPersonURL_Height'
    SET @EditPersonURL_Width = ISNULL(@EditPersonURL_Width, 900)
    SET @EditPersonURL_Height = ISNULL(@EditPersonURL_Height, 600)

    SET @Roles = ''
    SET @Last = ''
    WHILE 1 = 1
    BEGIN
        SET @Name = NULL
        SELECT TOP 1 @Name = RoleName FROM tblCtcGroupRoles WHERE GroupID = @GroupID AND RoleName > @Last ORDER BY RoleName
        IF @Name IS NULL BREAK
        SET @Roles = @Roles + CASE WHEN LEN(@Roles) > 0 THEN '|' ELSE '' END + @Name
        SET @Last = @Name
    END
    SET @AllowedRoleAssgn = CASE WHEN @CanSelectPerson = 1 THEN @Roles ELSE '' END
    SET @AllowedRoleDelRequest = CASE WHEN @CanRequestRemoveAllGroupRolesFrPerson = 1 THEN @Roles ELSE '' END
END
GO
-- Deletes a group with its roles (and their contact groups) when it has no sub-group and no member;
-- @ReturnMsg says why it was not deleted ('' when it was).
CREATE PROCEDURE dbo.spCtc_DeleteGroup
    @GroupID int,
    @ReturnMsg nvarchar(200) = '' OUTPUT
AS
BEGIN
    SET @ReturnMsg = ''
    IF NOT EXISTS (SELECT 1 FROM tblCtcGroups WHERE GroupID = @GroupID)
    BEGIN
        SET @ReturnMsg = 'Group not found.'
        RETURN
    END
    IF EXISTS (SELECT 1 FROM tblCtcGroupHierarchy WHERE ParentGroupID = @GroupID)
    BEGIN
        SET @ReturnMsg = 'The group has sub-groups; move or delete them first.'
        RETURN
    END
    IF EXISTS (SELECT 1 FROM tblCtcGroupRoles GR INNER JOIN tblCtcRoleTags RT ON RT.TagName = GR.TagName WHERE GR.GroupID = @GroupID)
    BEGIN
        SET @ReturnMsg = 'The group still has members; remove them from its roles first.'
        RETURN
    END
    DELETE FROM tblCtcTagNamesSecurity WHERE TagName IN (SELECT TagName FROM tblCtcGroupRoles WHERE GroupID = @GroupID)
    DELETE FROM tblCtcTagNamesSecurityMod WHERE TagName IN (SELECT TagName FROM tblCtcGroupRoles WHERE GroupID = @GroupID)
    DELETE FROM tblCtcTagFieldNames WHERE TagName IN (SELECT TagName FROM tblCtcGroupRoles WHERE GroupID = @GroupID)
    DELETE FROM tblCtcGroupRolesPermissions WHERE TagName IN (SELECT TagName FROM tblCtcGroupRoles WHERE GroupID = @GroupID)
    DELETE FROM tblCtcTagNames WHERE TagName IN (SELECT TagName FROM tblCtcGroupRoles WHERE GroupID = @GroupID)
    DELETE FROM tblCtcGroupRoles WHERE GroupID = @GroupID
    DELETE FROM tblCtcGroupHierarchy WHERE ChildGroupID = @GroupID
    DELETE FROM tblCtcGroupsLayout WHERE ChildGroupID = @GroupID OR ParentGroupID = @GroupID
    DELETE FROM tblCtcRoleGDA WHERE GroupID = @GroupID
    DELETE FROM tblCtcGroupFieldData WHERE GroupID = @GroupID
    DELETE FROM tblCtcGroups WHERE GroupID = @GroupID
END
GO
-- After a sub-group is created: makes sure it is in the groups layout and refreshes the group data access and
-- group-role permissions of everyone.
CREATE PROCEDURE dbo.spCtc_NewGroupCreated
    @GroupID int
AS
BEGIN
    IF NOT EXISTS (SELECT 1 FROM tblCtcGroupsLayout WHERE ParentGroupID = @GroupID AND ChildGroupID = @GroupID)
        INSERT INTO tblCtcGroupsLayout (ParentGroupID, ChildGroupID, Matrix) VALUES (@GroupID, @GroupID, 0)
    EXEC dbo.spCtc_RebuildAllRGDA
END
GO

------------------------------------------------------------------------------------------------
-- Search and shortlist
------------------------------------------------------------------------------------------------
-- Keeps in search step @SearchID of the login only the contacts the login may view.
CREATE PROCEDURE dbo.spCtc_SearchContacts
    @LoginID int,
    @SearchID int
AS
BEGIN
    DELETE FROM tblCtcShortlist
    WHERE LoginID = @LoginID AND SearchID = @SearchID
      AND RoleID IN (SELECT R.RoleID FROM tblCtcRoles R WHERE dbo.fnCtc_CanAccessPersonID(@LoginID, R.PersonID, 4) = 0)
    DELETE FROM tblCtcShortlist
    WHERE LoginID = @LoginID AND SearchID = @SearchID AND RoleID NOT IN (SELECT RoleID FROM tblCtcRoles)
END
GO
-- Keeps in the result set @SearchID (tblCtcSearchEntity_Results) only the contacts the login may view.
CREATE PROCEDURE dbo.spCtc_SearchContacts2
    @LoginID int,
    @SearchID int
AS
BEGIN
    DELETE FROM tblCtcSearchEntity_Results
    WHERE SearchID = @SearchID
      AND RoleID IN (SELECT R.RoleID FROM tblCtcRoles R WHERE dbo.fnCtc_CanAccessPersonID(@LoginID, R.PersonID, 4) = 0)
    DELETE FROM tblCtcSearchEntity_Results
    WHERE SearchID = @SearchID AND RoleID NOT IN (SELECT RoleID FROM tblCtcRoles)
END
GO
-- Adds the roles of search step @SearchID to the login's personal shortlist (SearchID 0).
CREATE PROCEDURE dbo.spCtc_Search_SaveShortlist
    @LoginID int,
    @SearchID int
AS
BEGIN
    INSERT INTO tblCtcShortlist (LoginID, RoleID, SearchID)
    SELECT DISTINCT @LoginID, RoleID, 0 FROM tblCtcShortlist
    WHERE LoginID = @LoginID AND SearchID = @SearchID AND @SearchID <> 0
      AND RoleID NOT IN (SELECT RoleID FROM tblCtcShortlist WHERE LoginID = @LoginID AND SearchID = 0)
END
GO
-- Removes the roles of search step @SearchID from the login's personal shortlist.
CREATE PROCEDURE dbo.spCtc_Search_RemoveFrShortlist
    @LoginID int,
    @SearchID int
AS
BEGIN
    DELETE FROM tblCtcShortlist
    WHERE LoginID = @LoginID AND SearchID = 0 AND @SearchID <> 0
      AND RoleID IN (SELECT RoleID FROM tblCtcShortlist WHERE LoginID = @LoginID AND SearchID = @SearchID)
END
GO
-- Keeps in the login's personal shortlist only the roles also in search step @SearchID.
CREATE PROCEDURE dbo.spCtc_Search_IntersectWShortlist
    @LoginID int,
    @SearchID int
AS
BEGIN
    DELETE FROM tblCtcShortlist
    WHERE LoginID = @LoginID AND SearchID = 0 AND @SearchID <> 0
      AND RoleID NOT IN (SELECT RoleID FROM tblCtcShortlist WHERE LoginID = @LoginID AND SearchID = @SearchID)
END
GO

------------------------------------------------------------------------------------------------
-- Communications
------------------------------------------------------------------------------------------------
-- Queues one SMS (tblCtcContact + one tblCtcContactInfo, status P) for the SMS comms service @SvcIndex. The
-- recipient role is the one whose mobile number matches, when there is one.
CREATE PROCEDURE dbo.spCtc_SendSMS
    @SvcIndex int,
    @FromSMS nvarchar(100),
    @Subject nvarchar(1000),
    @Message nvarchar(max),
    @Mobile nvarchar(50),
    @Remarks nvarchar(500),
    @ContactID int = NULL OUTPUT,
    @ContactInfoID int = NULL OUTPUT,
    @RetMsg nvarchar(500) = '' OUTPUT
AS
BEGIN
    DECLARE @RoleID int, @Digits nvarchar(100)
    SET @RetMsg = ''
    SET @ContactID = 0
    SET @ContactInfoID = 0
    SET @Digits = dbo.fnCtc_GetMobileNoOnly(@Mobile)
    IF LEN(@Digits) = 0
    BEGIN
        SET @RetMsg = 'Invalid mobile number.'
        RETURN
    END
    IF LEN(ISNULL(@Message, '')) = 0
    BEGIN
        SET @RetMsg = 'The message is empty.'
        RETURN
    END
    SELECT TOP 1 @RoleID = RoleID FROM tblCtcRoles
    WHERE LEN(dbo.fnCtc_GetMobileNoOnly(Mobile)) >= 6 AND (@Digits LIKE '%' + dbo.fnCtc_GetMobileNoOnly(Mobile) OR dbo.fnCtc_GetMobileNoOnly(Mobile) LIKE '%' + @Digits)
    ORDER BY CASE WHEN LEN(ISNULL(Organisation, '')) = 0 THEN 0 ELSE 1 END, RoleID
    INSERT INTO tblCtcContact (ContactPerson, TargetDate, FromAddress, Subject, Message, Medium, RecCount, Direction, OStatus, SendViaSvcIndex, CreatedDate, ModifiedDate)
    VALUES (0, GETDATE(), dbo.fnCtc_NullIfEmpty(@FromSMS), @Subject, @Message, 'SMS', 1, 'O', 'P',
            CASE WHEN ISNULL(@SvcIndex, 0) > 0 THEN @SvcIndex ELSE NULL END, GETDATE(), GETDATE())
    SET @ContactID = SCOPE_IDENTITY()
    INSERT INTO tblCtcContactInfo (ContactID, RoleID, Status, ContactedVia, Remarks)
    VALUES (@ContactID, @RoleID, 'P', @Mobile, dbo.fnCtc_NullIfEmpty(@Remarks))
    SET @ContactInfoID = SCOPE_IDENTITY()
END
GO
-- After a calendar event is added, changed or cancelled: its reminders (child records with Misc "who|minutes")
-- follow the event's time, and the reminders of a cancelled event are cancelled with it.
CREATE PROCEDURE dbo.spCtc_Calendar_PostAddUpdDel
    @ContactID int
AS
BEGIN
    DECLARE @Target datetime, @Status nvarchar(5), @Cancelled nvarchar(5)
    SELECT @Target = TargetDate, @Status = OStatus FROM tblCtcContact WHERE ContactID = @ContactID
    IF @Status IS NULL RETURN
    SELECT TOP 1 @Cancelled = LookupKey FROM tblCtcLookup WHERE LookupCat = 'Status' AND Description = 'Cancelled'
    SET @Cancelled = ISNULL(@Cancelled, 'X')
    IF @Status = @Cancelled
    BEGIN
        UPDATE tblCtcContactInfo SET Status = 'X'
        WHERE Status IN ('P', 'F') AND ContactID IN (SELECT ContactID FROM tblCtcContact WHERE OContactID = @ContactID)
        UPDATE tblCtcContact SET OStatus = @Cancelled, ModifiedDate = GETDATE() WHERE OContactID = @ContactID AND OStatus <> @Cancelled
        RETURN
    END
    IF @Target IS NOT NULL
    BEGIN
        UPDATE tblCtcContact
        SET TargetDate = DATEADD(mi, -CAST(SUBSTRING(Misc, CHARINDEX('|', Misc) + 1, LEN(Misc)) AS int), @Target), ModifiedDate = GETDATE()
        WHERE OContactID = @ContactID AND CHARINDEX('|', Misc) > 0
          AND ISNUMERIC(SUBSTRING(Misc, CHARINDEX('|', Misc) + 1, LEN(Misc))) = 1
          AND OStatus = 'P'
    END
END
GO
-- Queues an e-mail about a changed calendar event to the contacts of its project (tblPJTProjectRoles).
CREATE PROCEDURE dbo.spPJT_SendEmailOnCalendarUpdated
    @ProjectID nvarchar(50),
    @ContactID int
AS
BEGIN
    DECLARE @Subject nvarchar(1000), @Target datetime, @EndDate datetime, @Title nvarchar(300), @NewID int, @Count int, @From nvarchar(300), @Msg nvarchar(max)
    IF LEN(ISNULL(@ProjectID, '')) = 0 RETURN
    SELECT @Subject = Subject, @Target = TargetDate, @EndDate = EndDate FROM tblCtcContact WHERE ContactID = @ContactID
    IF @Subject IS NULL AND @Target IS NULL RETURN
    SELECT @Title = Title FROM tblPJTProjects WHERE ProjectID = @ProjectID
    SELECT TOP 1 @From = Description FROM tblCtcLookup WHERE LookupCat = 'SvcConfig' AND LookupKey = 'MLSender1'
    SET @Msg = 'The calendar entry "' + ISNULL(@Subject, '') + '" of project ' + ISNULL(@Title, @ProjectID) + ' (' + @ProjectID + ') was updated.'
             + ' Starts: ' + ISNULL(CONVERT(nvarchar(30), @Target, 113), '-') + ', ends: ' + ISNULL(CONVERT(nvarchar(30), @EndDate, 113), '-') + '.'
    INSERT INTO tblCtcContact (OContactID, ContactPerson, TargetDate, FromAddress, Subject, Message, Medium, RecCount, Direction, OStatus, ProjectID, CreatedDate, ModifiedDate, Misc)
    VALUES (NULL, 0, GETDATE(), @From, 'Calendar updated: ' + ISNULL(@Subject, ''), @Msg, 'Email', 0, 'O', 'P', @ProjectID, GETDATE(), GETDATE(), 'CalendarUpdated|' + CAST(@ContactID AS nvarchar(20)))
    SET @NewID = SCOPE_IDENTITY()
    INSERT INTO tblCtcContactInfo (ContactID, RoleID, Status, ContactedVia)
    SELECT @NewID, R.RoleID, CASE WHEN LEN(ISNULL(R.Email1, '')) > 0 THEN 'P' ELSE 'F' END, R.Email1
    FROM tblPJTProjectRoles PR INNER JOIN tblCtcRoles R ON R.RoleID = PR.RoleID
    WHERE PR.ProjectID = @ProjectID
    SELECT @Count = COUNT(*) FROM tblCtcContactInfo WHERE ContactID = @NewID
    UPDATE tblCtcContact SET RecCount = @Count WHERE ContactID = @NewID
    INSERT INTO tblCtcContactSecurity (ContactID, Permission, Target)
    SELECT @NewID, Permission, Target FROM tblCtcTemplateSecurity WHERE TemplateID = 'Default' AND Type = 'Contact'
END
GO
-- Records an open of a sent message (tracking image): the recipient row's open count and an event row.
CREATE PROCEDURE dbo.spCtc_ProcessOpenMsg
    @ContactInfoID int,
    @Ref nvarchar(300),
    @LoginID int
AS
BEGIN
    IF NOT EXISTS (SELECT 1 FROM tblCtcContactInfo WHERE ContactInfoID = @ContactInfoID) RETURN
    UPDATE tblCtcContactInfo SET OpenCount = ISNULL(OpenCount, 0) + 1, LastOpenDate = GETDATE() WHERE ContactInfoID = @ContactInfoID
    INSERT INTO tblCtcEmailEvents (Source, EventType, ContactInfoID, Ref, LoginID)
    VALUES ('Pixel', 'open', @ContactInfoID, dbo.fnCtc_NullIfEmpty(@Ref), CASE WHEN ISNULL(@LoginID, 0) > 0 THEN @LoginID ELSE NULL END)
END
GO
-- Counts a click on a tracked link of a sent message (one tblCtcURLCountRoles row per click).
CREATE PROCEDURE dbo.spCtc_ProcessURLCount
    @URLID int,
    @RoleID int,
    @LoginID int
AS
BEGIN
    IF NOT EXISTS (SELECT 1 FROM tblCtcURLCount WHERE URLID = @URLID) RETURN
    UPDATE tblCtcURLCount SET HitCount = HitCount + 1 WHERE URLID = @URLID
    INSERT INTO tblCtcURLCountRoles (URLID, RoleID, LoginID, HitDate)
    VALUES (@URLID, ISNULL(@RoleID, 0), CASE WHEN ISNULL(@LoginID, 0) > 0 THEN @LoginID ELSE NULL END, GETDATE())
END
GO
-- Applies a delivery event of an e-mail provider to the recipient row (tblCtcContactInfo ContactInfoID = @CIID):
-- bounces and rejections fail it and put its role into the bounce contact group of AppSettings, spam reports and
-- unsubscriptions into the no-e-mail group, opens are counted. Every event is logged in tblCtcEmailEvents.
CREATE PROCEDURE dbo.spCtc_ApplyEmailEvent
    @Source nvarchar(20),
    @Action nvarchar(50),
    @CIID int
AS
BEGIN
    DECLARE @RoleID int, @Tag nvarchar(300), @Kind nvarchar(20)
    IF ISNULL(@CIID, 0) <= 0 RETURN
    SELECT @RoleID = RoleID FROM tblCtcContactInfo WHERE ContactInfoID = @CIID
    SET @Kind = CASE WHEN @Action IN ('hard_bounce', 'bounce', 'reject', 'dropped') THEN 'HardBounceTag'
                     WHEN @Action IN ('soft_bounce') THEN 'SoftBounceTag'
                     WHEN @Action IN ('spam', 'spamreport', 'unsub', 'unsubscribe', 'group_unsubscribe') THEN 'NoEmailTag'
                     ELSE '' END
    IF @Action = 'open'
        UPDATE tblCtcContactInfo SET OpenCount = ISNULL(OpenCount, 0) + 1, LastOpenDate = GETDATE() WHERE ContactInfoID = @CIID
    IF @Action IN ('send', 'delivered')
        UPDATE tblCtcContactInfo SET Status = 'C', ContactDate = ISNULL(ContactDate, GETDATE()) WHERE ContactInfoID = @CIID AND Status IN ('P', 'E')
    IF @Kind IN ('HardBounceTag', 'SoftBounceTag')
        UPDATE tblCtcContactInfo SET Status = 'F', Remarks = SUBSTRING(ISNULL(Remarks, '') + @Source + ' ' + @Action + '. ', 1, 500) WHERE ContactInfoID = @CIID
    IF LEN(@Kind) > 0 AND @RoleID IS NOT NULL
    BEGIN
        SELECT TOP 1 @Tag = Description FROM tblCtcLookup WHERE LookupCat = 'AppSettings' AND LookupKey = @Kind
        IF LEN(ISNULL(@Tag, '')) > 0
        BEGIN
            IF NOT EXISTS (SELECT 1 FROM tblCtcTagNames WHERE TagName = @Tag)
                INSERT INTO tblCtcTagNames (TagName, DispOrder) VALUES (@Tag, 999)
            IF NOT EXISTS (SELECT 1 FROM tblCtcRoleTags WHERE RoleID = @RoleID AND TagName = @Tag)
                INSERT INTO tblCtcRoleTags (RoleID, TagName, CreatedBy, CreatedDate) VALUES (@RoleID, @Tag, 0, GETDATE())
        END
    END
END
GO
-- Mandrill webhook event (Email_Mandrill.ashx). @Key must match tblCtcLookup EmailWebhook/Mandrill.
CREATE PROCEDURE dbo.spCtc_Mandrill_ProcessEvent
    @Action nvarchar(50),
    @MessageID nvarchar(300),
    @EventTime bigint,
    @EmailTo nvarchar(300),
    @Subject nvarchar(1000),
    @EmailFrom nvarchar(300),
    @State nvarchar(100),
    @CIID int,
    @EmailCC nvarchar(300),
    @Reason nvarchar(max),
    @Key nvarchar(200),
    @Success bit = 0 OUTPUT,
    @RetMsg nvarchar(max) = '' OUTPUT
AS
BEGIN
    DECLARE @Expected nvarchar(200)
    SET @Success = 0
    SET @RetMsg = ''
    SELECT TOP 1 @Expected = Description FROM tblCtcLookup WHERE LookupCat = 'EmailWebhook' AND LookupKey = 'Mandrill'
    IF LEN(ISNULL(@Expected, '')) = 0 OR ISNULL(@Key, '') <> @Expected
    BEGIN
        SET @RetMsg = 'Invalid key.'
        RETURN
    END
    INSERT INTO tblCtcEmailEvents (Source, EventType, MessageID, EventTime, EmailTo, Subject, EmailFrom, State, ContactInfoID, EmailCC, Reason)
    VALUES ('Mandrill', @Action, @MessageID, @EventTime, @EmailTo, @Subject, @EmailFrom, @State,
            CASE WHEN ISNULL(@CIID, 0) > 0 THEN @CIID ELSE NULL END, @EmailCC, @Reason)
    EXEC dbo.spCtc_ApplyEmailEvent 'Mandrill', @Action, @CIID
    SET @Success = 1
END
GO
-- SendGrid webhook event (Email_SendGrid.ashx). @Key must match tblCtcLookup EmailWebhook/SendGrid.
CREATE PROCEDURE dbo.spCtc_SendGrid_ProcessEvent
    @Action nvarchar(50),
    @MessageID nvarchar(300),
    @EventTime bigint,
    @EmailTo nvarchar(300),
    @SmtpID nvarchar(300),
    @CIID int,
    @EmailCC nvarchar(300),
    @Reason nvarchar(max),
    @Key nvarchar(200),
    @Success bit = 0 OUTPUT,
    @RetMsg nvarchar(max) = '' OUTPUT
AS
BEGIN
    DECLARE @Expected nvarchar(200)
    SET @Success = 0
    SET @RetMsg = ''
    SELECT TOP 1 @Expected = Description FROM tblCtcLookup WHERE LookupCat = 'EmailWebhook' AND LookupKey = 'SendGrid'
    IF LEN(ISNULL(@Expected, '')) = 0 OR ISNULL(@Key, '') <> @Expected
    BEGIN
        SET @RetMsg = 'Invalid key.'
        RETURN
    END
    INSERT INTO tblCtcEmailEvents (Source, EventType, MessageID, EventTime, EmailTo, State, ContactInfoID, EmailCC, Reason)
    VALUES ('SendGrid', @Action, @MessageID, @EventTime, @EmailTo, @SmtpID,
            CASE WHEN ISNULL(@CIID, 0) > 0 THEN @CIID ELSE NULL END, @EmailCC, @Reason)
    EXEC dbo.spCtc_ApplyEmailEvent 'SendGrid', @Action, @CIID
    SET @Success = 1
END
GO
-- Builds the birthday greetings list of month @YearMth ("yyyyMM"): everyone born in that month who is not on the
-- list yet is added as a new generation (GenNo); pending rows get the current names and addresses. SendVia is
-- Email when the person's default (else personal) role has an e-mail address, Post when it has an address,
-- otherwise Invalid.
CREATE PROCEDURE dbo.spCtc_RecalcBirthdayGreetings
    @YearMth nvarchar(6),
    @LoginID int
AS
BEGIN
    DECLARE @Month int, @GenNo int
    IF LEN(ISNULL(@YearMth, '')) <> 6 OR ISNUMERIC(@YearMth) = 0 RETURN
    SET @Month = CAST(SUBSTRING(@YearMth, 5, 2) AS int)
    SELECT @GenNo = MAX(GenNo) FROM tblCtc_MiscBirthdayGreetings WHERE YearMth = @YearMth
    SET @GenNo = ISNULL(@GenNo, 0) + 1

    INSERT INTO tblCtc_MiscBirthdayGreetings (YearMth, GenNo, EntityID, OtherID, FullName, Salutation, Surname, PrintedName, Gender,
        BirthdayDD, BirthdayMM, BirthdayYY, Email, AddressType, Company, AddrLine1, AddrLine2, AddrLine3, AddrLine4, Country, PostCode,
        LangCode, ExclCode, SendVia, Status, StatusDate, CreatedBy, CreatedDate)
    SELECT @YearMth, @GenNo, P.PersonID, P.EntityKey, P.DisplayName, P.Title, P.LastName, dbo._fnCtc_GetPrintedName(R.RoleID), P.Sex,
           P.BirthdayDD, P.BirthdayMM, P.BirthdayYY, R.Email1,
           CASE WHEN LEN(ISNULL(R.Organisation, '')) = 0 THEN 'Personal' ELSE 'Office' END, R.Organisation,
           ISNULL(R.AddrP1, R.Address), R.AddrP2, R.AddrP3, LTRIM(ISNULL(R.AddrP4 + ' ', '') + ISNULL(R.City, '')), R.Country, R.PostalCode,
           P.Language, P.ExclusionList,
           CASE WHEN LEN(ISNULL(R.Email1, '')) > 0 THEN 'Email'
                WHEN LEN(ISNULL(R.AddrP1, '') + ISNULL(R.Address, '')) > 0 THEN 'Post' ELSE 'Invalid' END,
           'Pending', GETDATE(), @LoginID, GETDATE()
    FROM tblCtcPersons P
    INNER JOIN tblCtcRoles R ON R.RoleID = ISNULL(P.DefaultRoleID, (SELECT MIN(R2.RoleID) FROM tblCtcRoles R2 WHERE R2.PersonID = P.PersonID))
    WHERE P.BirthdayMM = @Month AND ISNULL(P.EntityType, 'I') = 'I'
      AND P.PersonID NOT IN (SELECT EntityID FROM tblCtc_MiscBirthdayGreetings WHERE YearMth = @YearMth AND EntityID IS NOT NULL)

    UPDATE tblCtc_MiscBirthdayGreetings SET
        FullName = (SELECT P.DisplayName FROM tblCtcPersons P WHERE P.PersonID = tblCtc_MiscBirthdayGreetings.EntityID),
        BirthdayDD = (SELECT P.BirthdayDD FROM tblCtcPersons P WHERE P.PersonID = tblCtc_MiscBirthdayGreetings.EntityID)
    WHERE YearMth = @YearMth AND Status = 'Pending'
      AND EntityID IN (SELECT PersonID FROM tblCtcPersons WHERE BirthdayMM = @Month)
    DELETE FROM tblCtc_MiscBirthdayGreetings
    WHERE YearMth = @YearMth AND Status = 'Pending'
      AND EntityID NOT IN (SELECT PersonID FROM tblCtcPersons WHERE BirthdayMM = @Month)
END
GO
