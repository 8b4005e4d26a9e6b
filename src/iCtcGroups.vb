' Manages groups and their roles, memberships, hierarchy and tabs, all kept in database tables and
' reached through SQL text built here and run by shared helpers. Groups live in tblCtcGroups. Each
' group role has a flag bitmask and a tag name, and a person joins a role by holding that tag in
' tblCtcRoleTags. Parent links with path labels sit in tblCtcGroupHierarchy, and
' tblCtcGroupsLayout holds every ancestor/descendant pair with its depth in Matrix. After
' structural changes the layout is rebuilt first, then the role GDA data, then group role
' permissions, because each rebuild reads the one before it. Most write methods check edit
' permission for the current login and append "<br>"-terminated messages to a ByRef strError.
Imports System.Web

''' <summary>
''' Module-level functions only; all state is in the database, so the order of calls matters only
''' through what each call leaves in the tables.
''' </summary>
Public Module iCtcGroups
    ''' <summary>
    ''' Prefixed to a GroupType to form the Module key used by tblMainTabs and tblMainTabAC, so tabs
    ''' for GroupType "Staff" are stored under "Group.Staff".
    ''' </summary>
    Const ModulePrefix As String = "Group."
        ''' <summary>
        ''' Determine whether a person can access a group based on permissiontype
        ''' </summary>
        ''' <param name="LoginID">LoginID to be checked against</param>
        ''' <param name="GroupID">Usually InfoID = Company.aspx?ID=xx, ID=xx is InfoID. URL dropped from Roles should pass ID into InfoID</param>
        ''' <param name="Permissiontype">See draraVel.Permission for enumerated list</param>
        Public Function CanAccessGroup(ByVal LoginID As Integer, _
                    GroupID As Integer, _
                    Permissiontype As Permission) As Boolean
            ' The permission decision is made by a database scalar function; the Permission enum
            ' is concatenated as its numeric value, and NZBool turns its result into the Boolean
            ' returned.
            Return NZBool(ExecSQLScalar("SELECT dbo.fnCtc_CanAccessGroupID(" & LoginID & "," & GroupID & ", " & Permissiontype & " )", 240))
        End Function
#Region "Group Methods"
        ''' <summary>
        ''' Creates a new group record
        ''' </summary>
        ''' <param name="GroupName">Name of the Group</param>
        ''' <param name="GroupDescription">Description of the group</param>
        ''' <param name="GroupCode">A short code of the group starting from the easily identifiable name such as Staff for Staff - then followed by a sequence e.g. Staff01 etc. to 99 max</param>
        ''' <param name="GroupType">The type of group - this should correspond to the group's short code followed by 0s upto 5 digits e.g. Support Group should have CCC00000, where CCC is the short code e.g. Staff</param>
        ''' <param name="CustomGroupDataTable">Any custom data table for the group - these tables should be of the same structure as tblCtcGroups and referred with the Group Type</param>
    Public Function CreateGroup(GroupName As String, _
                ByVal GroupDescription As String, _
                ByVal GroupCode As String, _
                ByVal GroupType As String, _
                Optional ByVal CustomGroupDataTable As String = Nothing, _
                Optional ByRef strError As String = Nothing) As Integer
        ' The field list and value list are built in step by AddInsertField, so the Nth column
        ' name always lines up with the Nth value.
        Dim strFields As String = ""
        Dim strInsert As String = ""
        Dim Sql As String = ""

        AddInsertField(strFields, strInsert, GroupName, "GroupName", DBType.DBStringN)
        AddInsertField(strFields, strInsert, GroupDescription, "GroupDescription", DBType.DBStringN)
        AddInsertField(strFields, strInsert, GroupCode, "GroupCode", DBType.DBStringN)
        AddInsertField(strFields, strInsert, GroupType, "GroupType", DBType.DBStringN)
        AddInsertField(strFields, strInsert, CustomGroupDataTable, "CustomGroupDataTable", DBType.DBStringN)

        ' Insert into main group table
        Sql = "INSERT INTO tblCtcGroups(" & strFields & ") VALUES(" & strInsert & ");SELECT SCOPE_IDENTITY()"
        ' The batch returns SCOPE_IDENTITY from the INSERT, so NewGroupID is the new tblCtcGroups
        ' key; NZInt turns a missing result into 0, which the check below treats as failure.
        Dim NewGroupID As Integer = NZInt(ExecSQLScalar(Sql, 240))

        ' Only a positive ID gets its layout row, so a failed insert leaves nothing behind in
        ' tblCtcGroupsLayout.
        If NewGroupID <= 0 Then
            strError = strError & "Error creating group record.<br>"
        Else
            ' Create a new record in the group layout table
            strFields = ""
            strInsert = ""
            ' Every group gets a self pair (ParentGroupID = ChildGroupID, Matrix 0) in the layout
            ' table. IsParentOf in layout mode and the branch build both rely on this depth-0 row
            ' existing.
            AddInsertField(strFields, strInsert, NewGroupID, "ParentGroupID", DBType.DBStringN)
            AddInsertField(strFields, strInsert, NewGroupID, "ChildGroupID", DBType.DBStringN)
            AddInsertField(strFields, strInsert, 0, "Matrix", DBType.DBStringN)

            Sql = "INSERT INTO tblCtcGroupsLayout(" & strFields & ") VALUES(" & strInsert & ")"
            ExecSQLNonQuery(Sql, 240)
        End If
        ' Callers get the new GroupID on success, or 0 or less, with a message appended to
        ' strError, on failure.
        Return NewGroupID
    End Function

    ''' <summary>
    ''' Updates the group's columns after an edit-permission check on the current login. It returns
    ''' the result of the UPDATE, and when permission is refused the Integer return is left at its
    ''' default of 0.
    ''' </summary>
    Public Function UpdateGroup(GroupID As Integer, _
                       Optional ByVal GroupName As String = Nothing, _
                       Optional ByVal GroupDescription As String = Nothing, _
                       Optional ByVal GroupCode As String = Nothing, _
                       Optional ByVal GroupType As String = Nothing, _
                       Optional ByVal CustomGroupDataTable As String = Nothing, _
                       Optional ByVal InfoID As Integer = 0, _
                       Optional ByRef strError As String = Nothing) As Integer
        If CanAccessGroup(IGWebAppSecure.Main.GetCurrentLoginID, GroupID, Permission.Edit) Then
            Dim Sql As String = String.Empty
            Dim strUpdate As String = String.Empty

            ' Each AddUpdField call appends one "column = value" part to strUpdate for the single
            ' UPDATE statement built below.
            AddUpdField(strUpdate, GroupName, "GroupName", DBType.DBStringN)
            AddUpdField(strUpdate, GroupDescription, "GroupDescription", DBType.DBStringN)
            AddUpdField(strUpdate, GroupCode, "GroupCode", DBType.DBStringN)
            AddUpdField(strUpdate, GroupType, "GroupType", DBType.DBStringN)
            AddUpdField(strUpdate, CustomGroupDataTable, "CustomGroupDataTable", DBType.DBStringN)
            AddUpdField(strUpdate, InfoID, "InfoID", DBType.DBStringN)

            Sql = "UPDATE tblCtcGroups SET " & strUpdate & " WHERE GroupID = " & GroupID
            ' Assigning to the function name sets the return value; the code treats 0 as no row
            ' updated, for example a GroupID that does not exist.
            UpdateGroup = ExecSQLNonQuery(Sql, 240)

            If UpdateGroup = 0 Then
                strError = strError & "Error updating group record.<br>"
            End If
        Else
            strError = strError & "You do not have sufficient permission to update group record.<br>"
        End If
    End Function

    ''' <summary>
    ''' Deletes a group through a stored procedure that reports problems in an output message. The
    ''' return is 1 when that message is empty, -1 when it has text, and 0 when no row came back or
    ''' permission was refused.
    ''' </summary>
    Public Function DeleteGroup(GroupID As Integer, _
                       Optional ByRef strError As String = Nothing) As Integer
        If CanAccessGroup(IGWebAppSecure.Main.GetCurrentLoginID, GroupID, Permission.Edit) Then
            ' The batch declares the output variable, runs the procedure and selects the message,
            ' so the result set has one ReturnMsg column to read below.
            Dim Sql As String = "DECLARE @ReturnMsg nvarchar(200);" & _
                 "EXEC dbo.spCtc_DeleteGroup " & SQLQuotes(GroupID) & " ,@ReturnMsg OUTPUT;" & _
                 "SELECT @ReturnMsg AS ReturnMsg;"
            Dim DTErr As New DataTable
            ExecSQLDR(Sql, DTErr, 240)

            If DTErr.Rows.Count > 0 Then
                ' A non-empty ReturnMsg is taken as the procedure's refusal or error text, which
                ' is passed on to the caller through strError.
                If Len(NZStr(DTErr.Rows(0)("ReturnMsg"))) > 0 Then
                    DeleteGroup = -1
                    strError = strError & NZStr(DTErr.Rows(0)("ReturnMsg")) & "<br>"
                Else
                    DeleteGroup = 1
                End If
            Else
                DeleteGroup = 0
                strError = strError & "Error deleting group record.<br>"
            End If
        Else
            strError = strError & "You do not have sufficient permission to update group record.<br>"
        End If
    End Function

        ' Get group detail into datatable
    Public Function GetGroupDetails(ByRef DT As DataTable, _
                       GroupID As Integer, _
                       Optional ByRef strError As String = Nothing) As Integer
        ' Returns the row count from ExecSQLDR. A GroupID that matches no group gives 0 and
        ' appends the retrieval error.
        Dim Sql As String = "SELECT GroupID, GroupName, GroupDescription, GroupType, GroupCode, CustomGroupDataTable" & _
            " FROM tblCtcGroups WHERE GroupID = " & GroupID

        GetGroupDetails = ExecSQLDR(Sql, DT, 240)
        If GetGroupDetails = 0 Then
            strError = strError & "Error retrieving group record.<br>"
        End If
    End Function

        ' Get groups of a type into datatable
    Public Function GetGroupsByType(ByRef DT As DataTable, _
                       GroupType As String, _
                       Optional ByRef strError As String = Nothing) As Integer
        ' GroupType is quoted through SQLQuotes2 and matched exactly, so every group sharing that
        ' type string lands in DT.
        Dim Sql As String = "SELECT GroupID, GroupName, GroupDescription, GroupType, GroupCode, CustomGroupDataTable" & _
            " FROM tblCtcGroups WHERE GroupType = " & SQLQuotes2(GroupType)

        GetGroupsByType = ExecSQLDR(Sql, DT, 240)
        If GetGroupsByType = 0 Then
            strError = strError & "Error retrieving group record(s).<br>"
        End If
    End Function

    ''' <summary>
    ''' Invalidates the two cache dependencies keyed by the GroupID, so anything cached under either
    ''' key is dropped together. CreateGroupRole3 calls this after adding a role.
    ''' </summary>
    Public Sub ClearGroupCache(GroupID As Integer)
        ' Two separate keys are cleared; clearing only one would leave entries under the other in
        ' place.
        InvalidateCacheFileDependency("CTCG", GroupID)
        InvalidateCacheFileDependency("CTCG2", GroupID)
    End Sub

#End Region

#Region "Group Role Methods"

        ' Create the group role record
    Public Function CreateGroupRole2(GroupID As Integer, _
                       RoleName As String, _
                       Optional ByVal GroupRoleBitMask As GroupBitMask = 0, _
                       Optional ByVal GroupDepthAccess As Integer = 99, _
                       Optional ByRef strError As String = Nothing) As Integer
        ' The public entry point always runs with CheckSecurity True; only code inside the
        ' assembly can reach CreateGroupRole3 with the check turned off.
        CreateGroupRole2 = CreateGroupRole3(GroupID, RoleName, GroupRoleBitMask, GroupDepthAccess, True, strError)
    End Function

    ''' <summary>
    ''' Creates a role row for a group, reads back the tag name the database built for it, registers
    ''' that tag with AddNewTags2, and clears the group cache. It returns the insert count, or 0
    ''' when permission is refused.
    ''' </summary>
    Friend Function CreateGroupRole3(GroupID As Integer, _
                       RoleName As String, _
                       ByVal GroupRoleBitMask As GroupBitMask, _
                       ByVal GroupDepthAccess As Integer, _
                       ByVal CheckSecurity As Boolean, _
                       ByRef strError As String) As Integer
        ' The role is created when security is off, or when HaveNoGroupRole reports no roles yet
        ' for the group, or when the current login has edit permission. Only if all three fail is
        ' the request refused.
        If CheckSecurity AndAlso Not HaveNoGroupRole(GroupID) AndAlso Not CanAccessGroup(IGWebAppSecure.Main.GetCurrentLoginID, GroupID, Permission.Edit) Then
            strError = strError & "You do not have sufficient permission to create group role record.<br>"
        Else
            Dim strFields As String = String.Empty
            Dim strInsert As String = String.Empty
            Dim Sql As String = String.Empty
            ' TagName is worked out in SQL from the group's own GroupCode: code "Staff01" with
            ' role "Leader" gives "Staff01 (Leader)". DBFunction passes the expression through as
            ' SQL rather than as a quoted value.
            AddInsertField(strFields, strInsert, "GroupCode + ' (' + " & SQLQuotes2(RoleName) & " + ')'", "TagName", DBType.DBFunction)
            AddInsertField(strFields, strInsert, NZInt(GroupID), "GroupID", DBType.DBNumeric)
            AddInsertField(strFields, strInsert, NZStr(RoleName), "RoleName", DBType.DBStringN)
            AddInsertField(strFields, strInsert, NZInt(GroupRoleBitMask), "GroupRoleBitMask", DBType.DBNumeric)
            AddInsertField(strFields, strInsert, NZInt(GroupDepthAccess), "GroupDepthAccess", DBType.DBNumeric)

            ' INSERT ... SELECT FROM tblCtcGroups inserts nothing when GroupID has no group row,
            ' so a missing group shows up as a count of 0 and the error below.
            Sql = "INSERT INTO tblCtcGroupRoles (" & strFields & ") SELECT " & strInsert & _
                " FROM tblCtcGroups WHERE GroupID = " & SQLQuotes2(GroupID, DBType.DBNumeric)

            CreateGroupRole3 = ExecSQLNonQuery(Sql, 240)
            If CreateGroupRole3 <= 0 Then
                strError = strError & "Error creating group role record.<br>"
            Else
                ' retrieve tagname
                Sql = "SELECT TagName FROM tblCtcGroupRoles" & _
                    " WHERE GroupID = " & SQLQuotes2(GroupID, DBType.DBNumeric) & _
                    " AND RoleName = " & SQLQuotes2(RoleName)
                ' The tag name is read back because it was computed in the database and is not
                ' known here. The lookup is by GroupID and RoleName.
                Dim TagName As String = NZStr(ExecSQLScalar(Sql, 240))
                AddNewTags2(TagName, 3, "Default", strError)
                ' The group cache is cleared only after the role and its tag exist, so cached
                ' group data is rebuilt with the new role in it.
                ClearGroupCache(GroupID)
            End If
        End If
        Return CreateGroupRole3
    End Function

    ''' <summary>
    ''' Changes the role's bitmask and depth access, then runs a full role GDA rebuild with no
    ''' RoleID. That rebuild happens only when the update touched a row.
    ''' </summary>
    Public Function UpdateGroupRole2(GroupID As Integer, _
                       RoleName As String, _
                       ByVal GroupRoleBitMask As GroupBitMask, _
                       Optional ByVal GroupDepthAcess As Integer = 99, _
                       Optional ByRef strError As String = Nothing) As Integer
        If CanAccessGroup(IGWebAppSecure.Main.GetCurrentLoginID, GroupID, Permission.Edit) Then
            Dim strUpdate As String = String.Empty
            Dim Sql As String = String.Empty

            ' Only the two numeric columns are updated. RoleName and TagName stay as they are, so
            ' existing tag holders keep the role.
            AddUpdField(strUpdate, NZInt(GroupRoleBitMask), "GroupRoleBitMask", DBType.DBNumeric)
            AddUpdField(strUpdate, NZInt(GroupDepthAcess), "GroupDepthAccess", DBType.DBNumeric)

            Sql = "UPDATE tblCtcGroupRoles SET " & strUpdate & _
                  " WHERE GroupID = " & GroupID & _
                  " AND RoleName = " & SQLQuotes2(RoleName)

            ' The code treats 0 as no matching GroupID/RoleName pair.
            UpdateGroupRole2 = ExecSQLNonQuery(Sql, 240)
            If UpdateGroupRole2 = 0 Then
                strError = strError & "Error updating group role record.<br>"
            Else
                ' regenerate the group default access information
                BuildRoleGDA()
            End If
        Else
            strError = strError & "You do not have sufficient permission to update group role record.<br>"
        End If
    End Function

        ' Delete a group role and the corresponding group role records
    Public Function DeleteGroupRole(GroupID As Integer, _
                       RoleName As String, _
                       Optional ByRef strError As String = Nothing) As Integer
        ' Deletes a role only when no person holds its tag, then rebuilds group role permissions
        ' for all logins. An in-use role is left in place and reported.
        If CanAccessGroup(IGWebAppSecure.Main.GetCurrentLoginID, GroupID, Permission.Edit) Then
            ' The guarded block deletes the tag names first, because the subquery finds them
            ' through the role row that the second DELETE removes. When the IF NOT EXISTS test
            ' fails, neither DELETE runs.
            Dim Sql As String = "IF NOT EXISTS(SELECT GroupID FROM tblCtcRoleTags RT" & _
                " INNER JOIN tblCtcGroupRoles GR ON RT.TagName = GR.TagName" & _
                " WHERE GroupID = " & GroupID & " AND RoleName = " & SQLQuotes2(RoleName) & _
                ") BEGIN" & _
                " DELETE FROM tblCtcTagNames WHERE TagName IN (SELECT tblCtcGroupRoles.TagName FROM tblCtcGroupRoles WHERE tblCtcGroupRoles.GroupID=" & GroupID & " AND RoleName=" & SQLQuotes2(RoleName) & "); DELETE FROM tblCtcGroupRoles WHERE GroupID = " & GroupID & " AND RoleName = " & SQLQuotes2(RoleName) & " END "
            DeleteGroupRole = ExecSQLNonQuery(Sql, 240)
            ' The code takes -1 as the case where the guarded block did not run, meaning the role
            ' is still held by someone.
            If DeleteGroupRole = 0 Then
                strError = strError & "Error deleting group role record.<br>"
            ElseIf DeleteGroupRole = -1 Then
                strError = strError & "Cannot delete group role record as it is in use - remove all records from the role first.<br>"
            Else
                ' Runs with the default LoginID of -1, so permissions are rebuilt for every login
                ' and not just the current one.
                BuildGroupRolesPermissions()
            End If
        Else
            strError = strError & "You do not have sufficient permission to delete group role record.<br>"
        End If
    End Function
        ' Check to see if Group has any role name defined
    Public Function HaveNoGroupRole(GroupID As Integer) As Boolean
        ' The role count for the group comes from GetNextNo2 over COUNT(RoleName), and the group
        ' counts as having no roles when that call returns 1.
        Return GetNextNo2("COUNT(RoleName)", "tblCtcGroupRoles", "WHERE GroupID = " & GroupID) = 1
    End Function

        ' Check user permission on a specific group
    Public Function CheckUserGroupRoleBitMask(GroupID As Integer, _
                       GroupRoleBitMask As GroupBitMask) As Boolean
        ' RoleStr is a SQL condition limiting RoleID to the current user's roles; it is pasted
        ' into both queries below.
        Dim RoleStr As String = GetRolecipientString2("RoleID")
        Dim Sql As String = ""

        ' SysAdmin is checked apart from the other bits because it can come from an ancestor
        ' group: the user needs a SysAdmin-flagged role in some group whose layout reaches
        ' GroupID, the self pair included.
        If (GroupRoleBitMask And GroupBitMask.SysAdmin) = GroupBitMask.SysAdmin Then
            Sql = "SELECT TOP 1 1 FROM tblCtcRoleTags RT" & _
                  " INNER JOIN tblCtcGroupRoles GR ON RT.TagName = GR.TagName AND " & RoleStr & _
                  " AND GR.GroupRoleBitMask & " & CType(GroupBitMask.SysAdmin, Integer) & " = " & CType(GroupBitMask.SysAdmin, Integer) & _
                  " INNER JOIN tblCtcRoleGDA RG ON RG.RoleID = RT.RoleID AND RG.GroupID = GR.GroupID" & _
                  " INNER JOIN tblCtcGroupsLayout GL ON GL.ParentGroupID = RG.GroupID AND GL.ChildGroupID = " & _
                  GroupID
            ' The whole check fails as soon as SysAdmin is requested and not found; the remaining
            ' bits are not looked at.
            If NZInt(ExecSQLScalar(Sql, 240), 0) <= 0 Then Return False

            ' remove sysadmin from check list
            GroupRoleBitMask = CType(GroupRoleBitMask - GroupBitMask.SysAdmin, GroupBitMask)
        End If

        ' After SysAdmin is removed, the remaining bits must all be set in the user's
        ' ConsolidatedBitMask for this exact group. For example, a request of 12 (Leader+SysAdmin)
        ' checks SysAdmin above and then 4 here. A request of 0 skips both queries and returns
        ' True.
        If GroupRoleBitMask > 0 Then
            ' Any one matching RoleGDA row is enough. The & test demands every requested bit, so 6
            ' passes against a stored 7 but fails against a stored 4.
            Sql = "SELECT TOP 1 1 FROM tblCtcRoleGDA" & _
                  " WHERE " & RoleStr & _
                  " AND GroupID = " & GroupID & _
                  " AND ConsolidatedBitMask & " & CType(GroupRoleBitMask, Integer) & " = " & CType(GroupRoleBitMask, Integer)
            If NZInt(ExecSQLScalar(Sql, 240), 0) <= 0 Then Return False
        End If
        Return True
    End Function

    ' Check user permission on a specific group for a specific person
    Public Function CheckUserGroupRoleBitMask(PersonID As Integer, GroupID As Integer, _
                       GroupRoleBitMask As GroupBitMask) As Boolean
        ' Same check as the overload above, but the role condition is built from the given
        ' PersonID instead of the current login.
        Dim RoleStr As String = GetRolecipientStringFromPersonID(PersonID, "RoleID")
        Dim Sql As String = ""

        ' SysAdmin has to hold on an ancestor-or-self group through the layout join before the
        ' other bits are tested.
        If (GroupRoleBitMask And GroupBitMask.SysAdmin) = GroupBitMask.SysAdmin Then
            Sql = "SELECT TOP 1 1 FROM tblCtcRoleTags RT" & _
                  " INNER JOIN tblCtcGroupRoles GR ON RT.TagName = GR.TagName AND " & RoleStr & _
                  " AND GR.GroupRoleBitMask & " & CType(GroupBitMask.SysAdmin, Integer) & " = " & CType(GroupBitMask.SysAdmin, Integer) & _
                  " INNER JOIN tblCtcRoleGDA RG ON RG.RoleID = RT.RoleID AND RG.GroupID = GR.GroupID" & _
                  " INNER JOIN tblCtcGroupsLayout GL ON GL.ParentGroupID = RG.GroupID AND GL.ChildGroupID = " & _
                   GroupID
            If NZInt(ExecSQLScalar(Sql, 240), 0) <= 0 Then Return False

            ' remove sysadmin from check list
            GroupRoleBitMask = CType(GroupRoleBitMask - GroupBitMask.SysAdmin, GroupBitMask)
        End If

        ' A mask that was only SysAdmin is 0 at this point, so only the SysAdmin query above
        ' decides the result.
        If GroupRoleBitMask > 0 Then
            Sql = "SELECT TOP 1 1 FROM tblCtcRoleGDA" & _
                  " WHERE " & RoleStr & _
                  " AND GroupID = " & GroupID & _
                  " AND ConsolidatedBitMask & " & CType(GroupRoleBitMask, Integer) & " = " & CType(GroupRoleBitMask, Integer)
            If NZInt(ExecSQLScalar(Sql, 240), 0) <= 0 Then Return False
        End If
        Return True
    End Function

   
        ' Checks to see if the group role has permission
    Public Function CheckGroupRoleBitMask(GroupID As Integer, _
                      RoleName As String, _
                      GroupRoleBitMask As GroupBitMask) As Boolean
        ' Reads the role's own stored bitmask; nothing is inherited from parent groups here.
        Dim Sql As String = "SELECT GroupRoleBitMask FROM tblCtcGroupRoles" & _
            " WHERE GroupID = " & GroupID & _
            " AND RoleName = " & SQLQuotes2(RoleName)
        ' A missing role reads as 0, so it passes only when the requested mask is also 0.
        Dim BitMask As GroupBitMask = NZInt(ExecSQLScalar(Sql, 240), 0)

        ' Every requested bit must be set: stored 6 with request 2 gives 2 = 2 and True, while
        ' request 5 gives 4 ≠ 5 and False.
        CheckGroupRoleBitMask = (BitMask And GroupRoleBitMask) = GroupRoleBitMask
    End Function

        ' get the default group role
    Public Function GetDefaultGroupRole(ByRef DT As DataTable, _
                     GroupID As Integer, _
                     Optional ByVal strError As String = Nothing) As Integer
        ' Selects the group's roles whose bitmask has the DefaultRole bit (1). A group can have
        ' more than one, and AddPersonToDefaultRole adds a person to all of them.
        Dim Sql As String = "SELECT TagName, RoleName, GroupRoleBitMask" & _
          " FROM tblCtcGroupRoles WHERE GroupID = " & GroupID & " AND GroupRoleBitMask & " & CType(GroupBitMask.DefaultRole, Integer) & " = " & CType(GroupBitMask.DefaultRole, Integer)
        ' The return is the row count; 0 means the group has no default role, and a message is
        ' appended.
        GetDefaultGroupRole = ExecSQLDR(Sql, DT, 240)

        If GetDefaultGroupRole = 0 Then
            strError = strError & "Group " & GroupID & " does not have default role defined.<br>"
        End If
    End Function

    Public Function GetGroupRoleNames(ByRef DT As DataTable, _
                     GroupID As Integer, _
                     Optional ByVal GroupRoleBitMask As GroupBitMask = -1, _
                     Optional ByRef strError As String = Nothing) As Integer
        ' The default -1 (All) adds no filter. Any value of 0 or above adds a filter that requires
        ' all of its bits, so 4 lists only Leader roles and 0 still matches every role.
        Dim Sql As String = "SELECT RoleName, GroupRoleBitMask, TagName" & _
          " FROM tblCtcGroupRoles WHERE GroupID = " & GroupID & _
          IIf(GroupRoleBitMask > -1, " AND GroupRoleBitMask & " & CType(GroupRoleBitMask, Integer) & " = " & CType(GroupRoleBitMask, Integer), "")
        ' The return is the row count, and a group with no matching roles gives 0 and the error
        ' text.
        GetGroupRoleNames = ExecSQLDR(Sql, DT, 240)

        If GetGroupRoleNames = 0 Then
            strError = strError & "Error retrieving group roles.<br>"
        End If
    End Function


    Public Function GetGroupLeaders(ByRef Dt As DataTable, ByVal GroupID As Integer, Optional ByRef strError As String = Nothing) As Integer
        ' Lists people from vwCtcPRoles who hold the tag of any role of this group with the Leader
        ' bit (4). The flag test is in the join, so roles without the bit add no rows.
        Dim Sql As String = "SELECT PR.DisplayName, PR.Organisation, PR.RoleID" & _
            " FROM vwCtcPRoles PR INNER JOIN tblCtcRoleTags RT ON PR.RoleID = RT.RoleID" & _
            " INNER JOIN tblCtcGroupRoles GR ON RT.TagName = GR.TagName AND GR.GroupID = " & GroupID & _
            " AND GroupRoleBitMask & " & CType(GroupBitMask.Leader, Integer) & " = " & CType(GroupBitMask.Leader, Integer)

        ' The row count is returned, and 0 also covers a group that simply has no leaders.
        GetGroupLeaders = ExecSQLDR(Sql, Dt, 240)
        If GetGroupLeaders = 0 Then
            strError = strError & "Error retrieving group admin.<br>"
        End If
    End Function

    Public Function GetGroupSysAdmins(ByRef Dt As DataTable, ByVal GroupID As Integer, Optional ByRef strError As String = Nothing) As Integer
        ' Same query shape as GetGroupLeaders, with the SysAdmin bit (8) as the filter.
        Dim Sql As String = "SELECT PR.DisplayName, PR.Organisation, PR.RoleID" & _
            " FROM vwCtcPRoles PR INNER JOIN tblCtcRoleTags RT ON PR.RoleID = RT.RoleID" & _
            " INNER JOIN tblCtcGroupRoles GR ON RT.TagName = GR.TagName AND GR.GroupID = " & GroupID & _
            " AND GroupRoleBitMask & " & CType(GroupBitMask.SysAdmin, Integer) & " = " & CType(GroupBitMask.SysAdmin, Integer)

        GetGroupSysAdmins = ExecSQLDR(Sql, Dt, 240)
        If GetGroupSysAdmins = 0 Then
            strError = strError & "Error retrieving group admin.<br>"
        End If
    End Function

#End Region

#Region "Group Hierarchy Methods"
    ' to create a group hierarchy
    ' insert group delegations - person with parent GDA will automatically insert for Child as well
    Public Function CreateGroupHierarchy(ParentGroupID As Integer, ChildGroupID As Integer, Optional ByRef strError As String = Nothing) As Integer
        ' The layout table holds every ancestor pair plus each group's self pair. Any existing
        ' path from the child down to the parent, or ParentGroupID equal to ChildGroupID, is
        ' rejected as circular.
        If IsParentOf(ChildGroupID, ParentGroupID, False) Then
            strError = strError & "Cannot create circular reference for group hierarchy.<br>"
        Else
            Dim strFields As String = String.Empty
            Dim strInsert As String = String.Empty
            Dim Sql As String = String.Empty

            ' ISNULL falls back to the parent's own ID and name when the parent has no hierarchy
            ' row of its own. In that case the parent is a root and the child's label starts with
            ' the parent's name.
            AddInsertField(strFields, strInsert, "ISNULL(PH.ChildGroupID,PG.GroupID)", "ParentGroupID", DBType.DBFunction)
            AddInsertField(strFields, strInsert, "CG.GroupID", "ChildGroupID", DBType.DBFunction)
            ' Labels hold the full path: a parent labelled "Company/Sales" and a child "East" give
            ' "Company/Sales/East". A parent with two hierarchy rows gets two rows, one label per
            ' path.
            AddInsertField(strFields, strInsert, "ISNULL(PH.ChildLabel,PG.GroupName) + '/' + CG.GroupName", "ChildLabel", DBType.DBFunction)

            ' insert hierarchy
            Sql = "INSERT INTO tblCtcGroupHierarchy (" & strFields & ") SELECT " & strInsert & _
                " FROM tblCtcGroups PG" & _
                " LEFT OUTER JOIN tblCtcGroupHierarchy PH ON PG.GroupID = PH.ChildGroupID" & _
                " CROSS JOIN tblCtcGroups CG" & _
                " WHERE CG.GroupID = " & SQLQuotes2(ChildGroupID) & _
                " AND (PH.ChildGroupID = " & SQLQuotes2(ParentGroupID) & _
                " OR PG.GroupID = " & SQLQuotes2(ParentGroupID) & ")"

            ' The code treats 0 inserted rows as failure, for example when the child GroupID does
            ' not exist.
            CreateGroupHierarchy = ExecSQLNonQuery(Sql, 240)

            ' A failed hierarchy insert stops here, so no layout row is added for a link that was
            ' not recorded.
            If CreateGroupHierarchy = 0 Then
                strError = strError & "Error creating group hierarchy.<br>"
            Else
                strFields = String.Empty
                strInsert = String.Empty
                ' The direct pair is stored at depth 1. BuildGroupsLayoutBranches then extends it
                ' to the parent's ancestors.
                AddInsertField(strFields, strInsert, NZInt(ParentGroupID), "ParentGroupID", DBType.DBNumeric)
                AddInsertField(strFields, strInsert, NZInt(ChildGroupID), "ChildGroupID", DBType.DBNumeric)
                AddInsertField(strFields, strInsert, 1, "Matrix", DBType.DBNumeric)

                ' **** NO need to build group hierarchy as layout table is used

                Sql = "INSERT INTO tblCtcGroupsLayout (" & strFields & ") VALUES(" & strInsert & ")"
                ' The layout must be complete before the label update below, because that update
                ' finds the child's descendants through the layout rows.
                If ExecSQLNonQuery(Sql, 240) > 0 Then
                    ' upline all children's ChildLabel
                    BuildGroupsLayoutBranches()
                    ' Prefixes each descendant's label with the new parent's path. If "East" was a
                    ' root with child label "East/Team1" and is linked under root "Sales", the
                    ' child becomes "Sales/East/Team1". The child's own row is left out because
                    ' its label was built correctly by the insert above.
                    Sql = "UPDATE CH SET ChildLabel = ISNULL(GPH.ChildLabel,GPG.GroupName) + '/' + CH.ChildLabel" & _
                        " FROM tblCtcGroupsLayout GL" & _
                        " INNER JOIN tblCtcGroupHierarchy PH ON PH.ChildGroupID = GL.ParentGroupID" & _
                        " LEFT OUTER JOIN tblCtcGroupHierarchy GPH ON GPH.ChildGroupID = PH.ParentGroupID" & _
                        " INNER JOIN tblCtcGroups GPG ON GPG.GroupID = PH.ParentGroupID" & _
                        " INNER JOIN tblCtcGroupHierarchy CH ON CH.ChildGroupID = GL.ChildGroupID" & _
                        " WHERE PH.ChildGroupID = " & SQLQuotes2(ChildGroupID, DBType.DBNumeric) & _
                        " AND CH.ChildGroupID <> PH.ChildGroupID"
                    ' The result of this update is not checked, so the method's return stays the
                    ' hierarchy insert count.
                    ExecSQLNonQuery(Sql, 240)
                Else
                    strError = strError & "Error creating groups layout.<br>"
                End If
            End If
        End If
    End Function
    ' to remove an immediate parent link from the group hierarchy
    Public Function DeleteGroupHierarchy(ParentGroupID As Integer, ChildGroupID As Integer, _
                  Optional ByRef strError As String = Nothing) As Integer
        ' Only a direct link, a row in tblCtcGroupHierarchy, can be removed; a deeper ancestor
        ' link is refused with the message below.
        If Not IsParentOf(ParentGroupID, ChildGroupID, True) Then
            strError = strError & "Cannot delete group hierarchy as GroupID:" & ParentGroupID & " is not immediate parent of GroupID:" & ChildGroupID & ".<br>"
        Else
            ' uplines all immediate parent to reflect name changes
            Dim Sql As String = "UPDATE CH" & _
                " SET ChildLabel = REPLACE(CH.ChildLabel, PH.ChildLabel + '/', PG.GroupName + '/')" & _
                " FROM tblCtcGroupHierarchy CH" & _
                " INNER JOIN tblCtcGroupsLayout GL ON CH.ChildGroupID = GL.ChildGroupID" & _
                " INNER JOIN tblCtcGroupHierarchy PH ON PH.ChildGroupID = GL.ParentGroupID" & _
                " INNER JOIN tblCtcGroups PG ON PG.GroupID = PH.ChildGroupID" & _
                " WHERE CH.ChildLabel IS NOT NULL" & _
                " AND GL.ParentGroupID = " & SQLQuotes2(ChildGroupID, DBType.DBNumeric) & _
                " AND CH.ChildGroupID <> PH.ChildGroupID;"

            ' Delete immediate parent path from hierarchy
            Sql = Sql & "DELETE FROM tblCtcGroupHierarchy" & _
                " WHERE ParentGroupID = " & SQLQuotes2(ParentGroupID, DBType.DBNumeric) & _
                " AND ChildGroupID = " & SQLQuotes2(ChildGroupID, DBType.DBNumeric)
            ' The label update and the DELETE go in one batch. The update must run first because
            ' it reads the child's hierarchy label, and the DELETE removes that row. The replace
            ' turns "Sales/East/Team1" into "East/Team1".
            DeleteGroupHierarchy = ExecSQLNonQuery(Sql, 240)
            ' The layout is derived from the hierarchy, so it is rebuilt from scratch after the
            ' link is gone. That rebuild also reruns the role GDA and permission builds.
            If DeleteGroupHierarchy > 0 Then
                ' regenerate the group default access information
                RebuildGroupsLayout(strError)
            Else
                strError = strError & "Error deleting group hierarchy.<br>"
            End If
        End If

    End Function


    ''' <summary>
    ''' In immediate mode this looks only at direct links. Otherwise it uses the layout table, which
    ''' also matches deeper ancestors and a group paired with itself.
    ''' </summary>
    Private Function IsParentOf(GroupID1 As Integer, GroupID2 As Integer, Optional ByVal ImmediateParentOnly As Boolean = True) As Boolean
        ' The SELECT 1 returns nothing when the pair is absent, and NZInt turns that into 0, so
        ' the result is False.
        Return NZInt(ExecSQLScalar("SELECT 1 FROM " & IIf(ImmediateParentOnly, "tblCtcGroupHierarchy", "tblCtcGroupsLayout") & _
            " WHERE ParentGroupID = " & SQLQuotes2(GroupID1, DBType.DBStringN) & _
            " AND ChildGroupID = " & SQLQuotes2(GroupID2, DBType.DBStringN), 240), 0) = 1
    End Function

    ' Delete and rebuild group layout table
    Public Function RebuildGroupsLayout(Optional ByRef strError As String = Nothing) As Integer
        ' Clears the whole layout before building it again; between this DELETE and the inserts
        ' below the table is empty.
        Dim Sql As String = "DELETE FROM tblCtcGroupsLayout"
        ExecSQLNonQuery(Sql, 240)

        ' clear all matrice
        Dim strFields As String = ""
        Dim strInsert As String = ""
        ' One self pair per group at Matrix 0, mirroring what CreateGroup adds for a single group.
        AddInsertField(strFields, strInsert, "GroupID", "ParentGroupID", DBType.DBFunction)
        AddInsertField(strFields, strInsert, "GroupID", "ChildGroupID", DBType.DBFunction)
        AddInsertField(strFields, strInsert, 0, "Matrix", DBType.DBStringN)
        Sql = "INSERT INTO tblCtcGroupsLayout(" & strFields & ") SELECT " & strInsert & " FROM tblCtcGroups"
        ExecSQLNonQuery(Sql, 240)

        strFields = ""
        strInsert = ""
        ' Depth-1 rows come straight from tblCtcGroupHierarchy. The NOT IN test compares
        ' "parent|child" strings such as "12|34" against rows already present, so a pair is never
        ' inserted twice.
        AddInsertField(strFields, strInsert, "ParentGroupID", "ParentGroupID", DBType.DBFunction)
        AddInsertField(strFields, strInsert, "ChildGroupID", "ChildGroupID", DBType.DBFunction)
        AddInsertField(strFields, strInsert, 1, "Matrix", DBType.DBNumeric)
        ' building the immediate parents of group
        Sql = "INSERT INTO tblCtcGroupsLayout (" & strFields & ") SELECT " & strInsert & _
            " FROM tblCtcGroupHierarchy" & _
            " WHERE CAST(ParentGroupID AS NVARCHAR)+'|'+CAST(ChildGroupID AS NVARCHAR)" & _
            " NOT IN (SELECT CAST(GL.ParentGroupID AS NVARCHAR)+'|'+CAST(GL.ChildGroupID AS NVARCHAR)" & _
            " FROM tblCtcGroupsLayout GL)"

        ' The result is the number of direct links added in this step.
        RebuildGroupsLayout = ExecSQLNonQuery(Sql, 240)
        ' This holds the number of direct links inserted. With no hierarchy rows it is 0, no
        ' error is reported and the branch build, with its RoleGDA and permission rebuild, still
        ' runs.
        If RebuildGroupsLayout > 0 OrElse NZInt(ExecSQLScalar("SELECT COUNT(*) FROM tblCtcGroupHierarchy", 240), 0) = 0 Then
            ' building all children branches
            BuildGroupsLayoutBranches()
        Else
            strError = strError & "Error recreating groups layout.<br>"
        End If
    End Function

    ''' <summary>
    ''' Adds depth rows until no new ancestor pair turns up, then rebuilds the role GDA and group
    ''' role permissions for everyone. It returns the number of passes that inserted rows.
    ''' </summary>
    Private Function BuildGroupsLayoutBranches() As Integer
        Dim intCount As Integer = 0
        Dim strFields As String = ""
        Dim strInsert As String = ""
        Dim Sql As String = ""

        ' Each pass joins a direct link (GH) to an existing layout row that starts at GH's child.
        ' It adds the pair (GH's parent, that row's descendant) one level deeper.
        AddInsertField(strFields, strInsert, "GH.ParentGroupID", "ParentGroupID", DBType.DBFunction)
        AddInsertField(strFields, strInsert, "GL.ChildGroupID", "ChildGroupID", DBType.DBFunction)
        AddInsertField(strFields, strInsert, "GL.Matrix+1", "Matrix", DBType.DBFunction)
        ' building the immediate parents of group
        ' building layer 2,3,4 ... ?
        Do
            ' With links A→B and B→C, the first pass adds (A,C) at Matrix 2 from (B,C,1), and the
            ' second pass adds nothing, so the loop stops and the count is 1. The NOT IN test is
            ' what stops repeats from inserting forever.
            Sql = "INSERT INTO tblCtcGroupsLayout (" & strFields & ") SELECT " & strInsert & _
               " FROM tblCtcGroupHierarchy GH" & _
               " INNER JOIN tblCtcGroupsLayout GL ON GH.ChildGroupID = GL.ParentGroupID" & _
               " WHERE CAST(GH.ParentGroupID AS NVARCHAR)+'|'+CAST(GL.ChildGroupID AS NVARCHAR)" & _
               " NOT IN (SELECT CAST(GL.ParentGroupID AS NVARCHAR)+'|'+CAST(GL.ChildGroupID AS NVARCHAR)" & _
               " FROM tblCtcGroupsLayout GL)"
            ' The counter goes up before the INSERT runs in the loop condition, so the final pass
            ' with no inserts is also counted; the decrement below removes it.
            intCount = intCount + 1
        Loop While ExecSQLNonQuery(Sql, 240) <> 0
        ' -1 because the first time when no insert, intCount had already increased by one
        intCount = intCount - 1

        ' needs to rebuild Role GDA
        BuildRoleGDA()
        ' build group roles permissions
        BuildGroupRolesPermissions()

        ' The rebuilds above run after the layout is final because both read the layout; running
        ' them earlier would leave them on an old tree.
        Return intCount
    End Function

    ' rename the group's part in the child labels of all its descendants
    Public Function renameGroupsChildLabel(GroupID As Integer, NewName As String, OldName As String) As Boolean
        ' The layout rows with ParentGroupID = GroupID include the group's self pair. So the
        ' group's own label and every descendant's label are rewritten, with REPLACE swapping
        ' every place OldName appears in the label text.
        Dim Sql As String = " UPDATE tblCtcGroupHierarchy SET ChildLabel = Replace(tblCtcGroupHierarchy.ChildLabel," & _
            SQLQuotes(OldName, DBType.DBStringN) & "," & SQLQuotes(NewName, DBType.DBStringN) & _
            ")  FROM  tblCtcGroupHierarchy INNER JOIN  tblCtcGroupsLayout ON tblCtcGroupHierarchy.ChildGroupID = tblCtcGroupsLayout.ChildGroupID " & _
            " WHERE     (tblCtcGroupsLayout.ParentGroupID = " & GroupID & ")"
        ' NZBool turns the update count into a Boolean, so any updated row gives True.
        Return NZBool(ExecSQLNonQuery(Sql, 240))
    End Function

#End Region

#Region "Group And Role"

    ' Check if current is in GroupID
    Public Function IsInGroup2(GroupID As Integer, Optional ByVal IncludeChildren As Boolean = False) As Boolean
        ' Membership comes from the role GDA data. Without IncludeChildren only Depth 0 rows
        ' count, so the user must belong to this group itself rather than reach it through a
        ' related group.
        Dim Sql As String = "SELECT Top 1 RoleID FROM tblCtcRoleGDA WHERE GroupID = " & GroupID & " AND " & GetRolecipientString2("RoleID") & _
            IIf(IncludeChildren, "", " AND Depth = 0")
        Return NZInt(ExecSQLScalar(Sql, 240), 0) >= 1
    End Function

    'check if LoginID is in Group & Role
    Public Function IsInGroupAndRole(GroupID As Integer, RoleName As String) As Boolean
        ' Checks for the role tag itself, not the GDA data, so only a direct hold of that group's
        ' named role counts.
        Dim Sql As String = "SELECT 1 FROM tblCtcGroupRoles GR INNER JOIN tblCtcRoleTags RT ON GR.TagName = RT.TagName AND " & GetRolecipientString2("RT.RoleID") & _
           " AND GR.RoleName = " & SQLQuotes2(RoleName) & " AND GroupID = " & GroupID
        Return NZInt(ExecSQLScalar(Sql, 240), 0) = 1
    End Function

    ''' <summary>
    ''' Same test as IsInGroup2, with the role condition built from PersonID instead of the current
    ''' login.
    ''' </summary>
    Public Function IsInGroupByPersonID(PersonID As Integer, GroupID As Integer, Optional ByVal IncludeChildren As Boolean = False) As Boolean
        Dim Sql As String = "SELECT Top 1 RoleID FROM tblCtcRoleGDA WHERE GroupID = " & GroupID & " AND " & GetRolecipientStringFromPersonID(PersonID, "RoleID") & _
            IIf(IncludeChildren, "", " AND Depth = 0")
        Return NZInt(ExecSQLScalar(Sql, 240), 0) >= 1
    End Function

    ''' <summary>
    ''' Same as the overload above, with the role condition built from PersonID.
    ''' </summary>
    Public Function IsInGroupAndRole(PersonID As Integer, GroupID As Integer, RoleName As String) As Boolean
        Dim Sql As String = "SELECT 1 FROM tblCtcGroupRoles GR INNER JOIN tblCtcRoleTags RT ON GR.TagName = RT.TagName AND " & GetRolecipientStringFromPersonID(PersonID, "RT.RoleID") & _
          " AND GR.RoleName = " & SQLQuotes2(RoleName) & " AND GroupID = " & GroupID
        Return NZInt(ExecSQLScalar(Sql, 240), 0) = 1
    End Function

    ' Add Person to a role name belonging to GroupID
    Public Function AddPersonToGroupRole(ByVal RoleID As Integer, ByVal GroupID As Integer, RoleName As String, Optional ByRef strError As String = Nothing) As Integer
        ' The public wrapper always passes CheckSecurity True.
        Return AddPersonToGroupRole2(RoleID, GroupID, RoleName, True, strError)
    End Function

    ''' <summary>
    ''' Gives the person the role's tag. For roles flagged PartOfGroup it also adds the group's
    ''' default roles, then rebuilds that person's GDA and permissions. It returns the AddRoleTags2
    ''' result, or 0 when no tag name was found.
    ''' </summary>
    Friend Function AddPersonToGroupRole2(ByVal RoleID As Integer, ByVal GroupID As Integer, RoleName As String, ByVal CheckSecurity As Boolean, ByRef strError As String) As Integer
        ' retrieve the tagname for group and role
        Dim TagName = GetGroupRoleTagName(GroupID, RoleName, strError)

        ' An empty tag name means the role lookup failed; the error is already in strError and
        ' nothing is added.
        If Len(TagName) > 0 Then
            AddPersonToGroupRole2 = AddRoleTags2(RoleID, TagName, True, False, strError)

            ' if rdp, add the default role as well in the database to avoid having to rebuild
            'AllGroupData for all roles in organisations
            If AddPersonToGroupRole2 > 0 And CheckGroupRoleBitMask(GroupID, RoleName, GroupBitMask.PartOfGroup) Then
                ' RebuildRoleGDA is False here so the GDA rebuild runs once, below, after both the
                ' role tag and the default tags are in place.
                AddPersonToDefaultRole(RoleID, GroupID, False, strError)
                ' The rebuild is limited to this RoleID, so other people's GDA rows are untouched.
                BuildRoleGDA(RoleID)
                ' Permissions are rebuilt per login, so the login behind this RoleID is looked up.
                ' A role with no login gives 0 and skips that rebuild.
                Dim LoginID As Integer = NZInt(ExecSQLScalar("SELECT TOP 1 LoginID FROM vwCtcPRoles WHERE RoleID=" & RoleID, 240))

                If LoginID > 0 Then
                    BuildGroupRolesPermissions(LoginID)
                End If
            End If
        End If
    End Function


    ' automatically add a person to the default role of a group
    Public Function AddPersonToDefaultRole(ByVal RoleID As Integer, ByVal GroupID As Integer, Optional ByVal RebuildRoleGDA As Boolean = True, Optional ByRef strError As String = Nothing) As Integer

        ' Adds the person to every default role of the group and returns the sum of the
        ' AddRoleTags2 results. A group without a default role returns 0 and leaves a message in
        ' strError.
        Dim intRet As Integer = 0
        Dim DTDefault As New DataTable
        Dim DRDefault As DataRow

        ' Only a positive row count from GetDefaultGroupRole leads on to adding tags and to the
        ' optional GDA rebuild.
        If GetDefaultGroupRole(DTDefault, GroupID, strError) > 0 Then
            For Each DRDefault In DTDefault.Rows
                ' NOTE :: the add person to role will also add the same person to all parent groups matching the parent TagName with same role
                intRet = intRet + AddRoleTags2(RoleID, NZStr(DRDefault("TagName")), True, False, strError)
            Next
            ' Batch callers pass False and rebuild once themselves, rather than once per person.
            If RebuildRoleGDA Then BuildRoleGDA(RoleID)
        End If
        Return intRet
    End Function
    ' check if the group have role name(s) defined and if not attempt to auto-create the default role
    Public Function EnsureDefaultRole(Optional ByRef strError As String = Nothing) As Integer

        ' Goes through every group and adds each person who holds a PartOfGroup role to that
        ' group's default roles. It then runs one full role GDA rebuild and returns the sum of the
        ' adds.
        Dim Sql As String = "SELECT GroupID FROM tblCtcGroups"
        Dim DTGroups As New DataTable
        Dim GroupID As Integer
        Dim RoleID As Integer
        Dim DRGroup As DataRow
        Dim DRRole As DataRow
        Dim DTRoles As DataTable
        Dim intRet As Integer = 0
        If ExecSQLDR(Sql, DTGroups, 240) > 0 Then
            ' All (RoleID, GroupID) pairs are loaded in one query and split per group in memory
            ' below, so there is no query per group. DISTINCT stops a person with two such roles
            ' in one group from being processed twice.
            Sql = "SELECT DISTINCT RoleID, G.GroupID" & _
                " FROM tblCtcGroups G" & _
                " INNER JOIN tblCtcGroupRoles GR ON G.GroupID = GR.GroupID" & _
                " INNER JOIN tblCtcRoleTags RT ON GR.TagName = RT.TagName" & _
                " WHERE GR.GroupRoleBitMask & " & CType(GroupBitMask.PartOfGroup, Integer) & " = " & CType(GroupBitMask.PartOfGroup, Integer)
            DTRoles = New DataTable
            If ExecSQLDR(Sql, DTRoles, 240) > 0 Then
                For Each DRGroup In DTGroups.Rows
                    GroupID = NZInt(DRGroup("GroupID"))
                    ' DataTable.Select filters the loaded pairs by GroupID; a group with no
                    ' PartOfGroup holders gives no rows and is skipped.
                    For Each DRRole In DTRoles.Select("GroupID = " & GroupID)
                        ' Column 0 is RoleID because it is listed first in the SELECT above.
                        RoleID = NZInt(DRRole(0))
                        intRet = intRet + AddPersonToDefaultRole(RoleID, GroupID, False, strError)
                    Next
                Next
            End If
            ' The full rebuild runs whenever at least one group exists, even when no roles were
            ' found.
            BuildRoleGDA()
        End If
        Return intRet
    End Function

    ' refresh person in group role records
    Public Sub RefreshGroupRoleGDA(GroupID As Integer, Optional ByRef strError As String = Nothing)
        ' Collects each distinct person holding any role of the group and regenerates their data
        ' with RegenUserAll. Rows with PersonID 0 are skipped.
        Dim Sql As String = "SELECT DISTINCT CtcR.PersonID" & _
          " FROM tblCtcGroups AS G" & _
          " INNER JOIN tblCtcGroupRoles AS GR ON G.GroupID = GR.GroupID" & _
          " INNER JOIN tblCtcRoleTags AS RT ON GR.TagName = RT.TagName" & _
          " INNER JOIN tblCtcRoles CtcR ON RT.RoleID = CtcR.RoleID" & _
          " INNER JOIN tblCtcPersons CtcP ON CtcR.PersonID = CtcP.PersonID" & _
          " WHERE G.GroupID=" & GroupID
        Dim DT As DataTable = Nothing
        Dim DR As DataRow
        Dim PersonID As Integer
        ' Only a positive row count leads to the loop, so a group with no members does nothing.
        If ExecSQLDR(Sql, DT, 240) > 0 Then
            For Each DR In DT.Rows
                PersonID = NZInt(DR("PersonID"))
                If PersonID > 0 Then RegenUserAll(PersonID, strError)
            Next
        End If
    End Sub

    Public Function RebuildAllGroupData() As Integer
        ' Delegates the whole rebuild to a stored procedure and returns its ExecSQLNonQuery
        ' result.
        Return ExecSQLNonQuery("EXEC [dbo].[spCtc_RebuildAllRGDA]", 240)
    End Function

    'Modified for Performance: This is a stored procedure version
    ' RoleID = 0 to even remove group default access
    Public Function BuildRoleGDA(Optional ByVal RoleID As Integer = 0) As Integer
        ' A positive RoleID rebuilds just that role with flag 0. Any RoleID of 0 or below goes to
        ' the second branch, which passes the same value with flag 1.
        If RoleID > 0 Then
            Return ExecSQLNonQuery("EXEC [dbo].[spCtc_RebuildRGDA] " & RoleID & ",0", 240)
        Else
            Return ExecSQLNonQuery("EXEC [dbo].[spCtc_RebuildRGDA] " & RoleID & ",1", 240)
        End If
    End Function

    ' Build group roles permissions - related to BuildRoleGDA
    ' LoginID = -1 to update all, or pass in a specific user to update
    Public Function BuildGroupRolesPermissions(Optional ByVal LoginID As Integer = -1) As Integer
        ' A positive LoginID rebuilds that login only with flag 0. The default -1, and any value
        ' of 0 or below, goes to the all-logins branch with flag 1.
        Dim Sql As String = ""
        If LoginID > 0 Then
            Return ExecSQLNonQuery("EXEC [dbo].[spCtc_RebuildGroupRolesPermissions] " & LoginID & ",0", 240)
        Else
            Return ExecSQLNonQuery("EXEC [dbo].[spCtc_RebuildGroupRolesPermissions] " & LoginID & ",1", 240)
        End If
    End Function

    ''' <summary>
    ''' Asks a stored procedure to handle removal for the current login and returns its Success
    ''' flag. Its ReturnMsg replaces strError rather than being added to it.
    ''' </summary>
    Public Function RequestRemovePersonFromGroupRole(RoleID As Integer, GroupID As Integer, RoleName As String, Optional ByRef strError As String = Nothing) As Boolean
        ' Both output parameters are selected back as one row, so the result is read from
        ' DT.Rows(0) below.
        Dim Sql As String = "DECLARE @Success bit, @ReturnMsg nvarchar(500); EXEC dbo.spCtc_RoleTag_RequestDelete " & _
            RoleID & ", " & GroupID & ", " & SQLQuotes(RoleName) & ", " & IGWebAppSecure.Main.GetCurrentLoginID & _
             ", @Success OUTPUT, @ReturnMsg OUTPUT; SELECT @Success AS Success, @ReturnMsg AS ReturnMsg;"
        Dim DT As DataTable = Nothing
        If ExecSQLDR(Sql, DT, 240) > 0 Then
            ' strError is overwritten here, so earlier messages in it are lost whenever the
            ' procedure returns a row.
            strError = NZStr(DT.Rows(0)("ReturnMsg"))
            ' NZInt of the bit is used as a Boolean, so any non-zero Success returns True, even
            ' when a message was also set.
            If NZInt(DT.Rows(0)("Success")) Then
                Return True
            Else
                ' A failure with no message from the procedure is logged with the SQL and reported
                ' with a generic text.
                If Len(strError) = 0 Then
                    ModuleLog("!!! Err in draraVel.vb RequestRemovePersonFromGroupRole SQL:" & Sql, SeverityLvl.ErrorNotify)
                    strError = strError & "Unexpected error occurred when calling RequestRemovePersonFromGroupRole - this error has been logged.<br>"
                End If
            End If
        Else
            ' No row at all means the batch did not return its output values, which is logged as a
            ' separate case.
            ModuleLog("!!! Err in draraVel.vb RequestRemovePersonFromGroupRole (2) SQL:" & Sql, SeverityLvl.ErrorNotify)
            strError = strError & "Unexpected error occurred when calling RequestRemovePersonFromGroupRole - this error has been logged (2).<br>"
        End If
        Return False
    End Function

    ' Remove a person from group role
    Public Function RemovePersonFromGroupRole(RoleID As Integer, GroupID As Integer, RoleName As String, Optional ByRef strError As String = Nothing, Optional ByVal RemovalReason As String = Nothing) As Integer
        ' retrieve tagname
        Return DeleteRoleTags2(RoleID, _
            GetGroupRoleTagName(GroupID, RoleName, strError), strError, RemovalReason)
    End Function

    ' remove a person from the group delegation (and all roles)
    Public Function RemovePersonFromGroup(RoleID As Integer, GroupID As Integer, Optional ByRef strError As String = Nothing, Optional ByVal RemovalReason As String = Nothing) As Integer

        'To avoid breaking compatibility for V3 / V4, we retain this procedure, but add a reference to GroupID to
        'ensure that only role entries specific to GroupID are removed

        Dim ReturnValue As Integer = 0
        ' Finds the role names this RoleID holds within this group only, so tags for the same
        ' person in other groups are not removed.
        Dim Sql As String = "SELECT RoleName FROM tblCtcRoleTags RT INNER JOIN tblCtcGroupRoles GR ON RT.TagName = GR.TagName AND RT.RoleID =  " & _
            RoleID & " AND GR.GroupID = " & GroupID
        Dim DT As New DataTable
        Dim DR As DataRow
        If ExecSQLDR(Sql, DT, 240) > 0 Then
            For Each DR In DT.Rows
                ' Each role's tag is looked up again by name, removed with DeleteRoleTags2, and
                ' the results are summed into the return value.
                ReturnValue = ReturnValue + DeleteRoleTags2(RoleID, GetGroupRoleTagName(GroupID, NZStr(DR("RoleName")), strError), strError, RemovalReason)
            Next
        End If
        Return ReturnValue
    End Function


    ''' <summary>
    ''' Maps GroupID and RoleName to the tag name. An empty result, for a missing role or an empty
    ''' stored tag, appends an error and returns the empty string.
    ''' </summary>
    Public Function GetGroupRoleTagName(GroupID As Integer, RoleName As String, Optional ByRef strError As String = Nothing) As String
        Dim Sql As String = "SELECT TagName FROM tblCtcGroupRoles WHERE GroupID = " & GroupID & " AND RoleName = " & SQLQuotes2(RoleName)
        GetGroupRoleTagName = NZStr(ExecSQLScalar(Sql, 240))
        If Len(GetGroupRoleTagName) = 0 Then
            strError = strError & "Error retrieving TagName for group:" & GroupID & " and role:" & RoleName & ".<br>"
        End If
    End Function

        ' to retrieve the group type
    Public Function GetGroupType(GroupID As Integer) As String
        ' Returns the group's type string through NZStr, so an unknown GroupID gives NZStr's value
        ' for no result.
        Dim Sql As String = "SELECT GroupType FROM tblCtcGroups WHERE GroupID=" & GroupID
        Return NZStr(ExecSQLScalar(Sql, 240))
    End Function

    Public Function GetGroupInfoID(GroupID As Integer) As Integer
        ' An unknown GroupID, or a row with no InfoID, gives the NZInt default.
        Dim Sql As String = "SELECT InfoID FROM tblCtcGroups WHERE GroupID=" & GroupID
        Return NZInt(ExecSQLScalar(Sql, 240))
    End Function

    ' return the role's all involved group and role name
    Public Function GetInvolvedGroupAndRoles(RoleID As Integer) As String
        ' RoleID is converted to text and passed to a database scalar function, which builds the
        ' whole result string.
        Return NZStr(ExecSQLScalar("SELECT dbo.ufn_GetInvolvedGroupAndRoles(" & NZStr(RoleID) & ")", 240))
    End Function

    ' get parent group id from childgroupid
    Public Function getParentGroupID(GroupID As Integer) As Integer
        ' Returns the first ParentGroupID for the child. With more than one parent and no ORDER
        ' BY, which one comes back is not fixed; a root group returns 0.
        Return NZInt(ExecSQLScalar("SELECT tblCtcGroupHierarchy.ParentGroupID" & _
            " FROM tblCtcGroupHierarchy WHERE tblCtcGroupHierarchy.ChildGroupID=" & _
            GroupID, 240), 0)
    End Function

#End Region


#Region "GroupTabs"
    'Function to create a new group tab
    Public Function CreateGroupTabs(GroupType As String, _
                                ByVal TabName As String, _
                                ByVal URL As String, _
                                Optional ByVal Disabled As Boolean = False, _
                                Optional ByVal Css As String = Nothing, _
                                Optional ByVal Js As String = Nothing, _
                                Optional ByVal DispOrder As Integer = 1, _
                                Optional ByRef strError As String = Nothing) As Integer
        ' intResults is passed ByRef to IsInfiniteLoop, which decides when the retry loop must
        ' give up.
        Dim intResults As Integer = 0
        Dim TabKey As Integer = 0
        Dim strFields As String = ""
        Dim strInsert As String = ""
        Dim Sql As String = ""


        ' Takes a TabKey from GetNextNo2 for this module and tries the insert, repeating until an
        ' insert succeeds or IsInfiniteLoop ends the loop. It returns the TabKey used, or 0 if
        ' none was stored.
        Do
            ' The key is taken again on each pass, so a retry does not reuse the TabKey that just
            ' failed.
            TabKey = GetNextNo2("TabKey", "tblMainTabs", "WHERE Module = " & SQLQuotes2(ModulePrefix & GroupType))
            strFields = ""
            strInsert = ""

            AddInsertField(strFields, strInsert, ModulePrefix & GroupType, "Module", DBType.DBStringN)
            AddInsertField(strFields, strInsert, NZInt(TabKey), "TabKey", DBType.DBNumeric)
            AddInsertField(strFields, strInsert, NZStr(TabName), "TabName", DBType.DBStringN)
            AddInsertField(strFields, strInsert, NZStr(URL), "Url", DBType.DBStringN)
            ' Disabled is stored as 1 or 0 in a numeric column.
            AddInsertField(strFields, strInsert, IIf(Disabled, 1, 0), "Disabled", DBType.DBNumeric)
            AddInsertField(strFields, strInsert, NZStr(Css), "Css", DBType.DBStringN)
            AddInsertField(strFields, strInsert, NZStr(Js), "Js", DBType.DBStringN)
            AddInsertField(strFields, strInsert, NZStr(DispOrder), "DispOrder", DBType.DBNumeric)

            Sql = "INSERT INTO tblMainTabs (" & strFields & ") VALUES(" & strInsert & ")"

            ' Before the first success the function's return value is still 0, so the Until test
            ' keeps the loop going.
            If ExecSQLNonQuery(Sql, 240) > 0 Then
                CreateGroupTabs = TabKey
            End If
        Loop Until IsInfiniteLoop(intResults, strError) Or CreateGroupTabs > 0

    End Function

    'Function to Create a Group Tab Access Control
    Public Function CreateGroupTabAccessControl(GroupType As String, _
                                         TabKey As Integer, _
                                         Optional ByVal GroupName As String = "", _
                                         Optional ByVal RoleName As String = "", _
                                         Optional ByRef strError As String = Nothing) As Boolean
        ' Inserts one access-control row linking a group type's tab to a group name and role name.
        ' GetGroupTabs reads these rows.
        Dim strFields As String = ""
        Dim strInsert As String = ""
        Dim ReturnValue As Boolean
        Dim Sql As String = ""

        AddInsertField(strFields, strInsert, ModulePrefix & GroupType, "Module", DBType.DBStringN)
        AddInsertField(strFields, strInsert, NZInt(TabKey), "TabKey", DBType.DBNumeric)
        ' GroupName is stored as given. In GetGroupTabs a zero-length GroupName means the row
        ' applies to every group of the type.
        AddInsertField(strFields, strInsert, NZStr(GroupName), "GroupName", DBType.DBStringN)
        AddInsertField(strFields, strInsert, NZStr(RoleName), "RoleName", DBType.DBStringN)

        Sql = "INSERT INTO tblMainTabAC (" & strFields & ") VALUES(" & strInsert & ")"
        ' The insert count is converted to Boolean, so any non-zero count is True.
        ReturnValue = ExecSQLNonQuery(Sql, 240)

        If -ReturnValue = 0 Then
            strError = strError & "Error creating Group Tab Access Control.<br>"
        End If
        Return ReturnValue
    End Function

    'Function to check if a Group Tab AC exists
    Public Function CheckGroupTabAccessControl(GroupType As String, _
                                         TabKey As Integer, _
                                         Optional ByVal RoleName As String = Nothing) As Boolean
        ' Counts access-control rows for module, tab and role; any non-zero count means one
        ' exists. GroupName is not part of the match.
        Dim Sql As String = ""
        Sql = "SELECT Count(*) FROM tblMainTabAC WHERE Module=" & _
            SQLQuotes(ModulePrefix & GroupType, DBType.DBStringN) & _
            " AND TabKey=" & TabKey & _
            " AND RoleName=" & SQLQuotes(RoleName, DBType.DBStringN)
        Return NZInt(ExecSQLScalar(Sql, 240), 0) <> 0

    End Function

    ' Function used to retrieve the desired tabs
    Public Function GetGroupTabs(ByRef DT As DataTable, _
                                  ByVal GroupID As Integer, _
                                Optional ByRef strError As String = Nothing) As Integer

        ' Lists tabs for the group's type whose access rows match this group and one of the user's
        ' role names. The function returns the row count, and 0 means no visible tabs.
        Dim Sql As String

        ' NOTE: cannot add ordering as the list must come from ParentGroupLabel, ChildGroupLabel ???

        Sql = "SELECT DISTINCT MT.TabKey, TabName, Url, Disabled, Js, Css FROM tblMainTabs MT INNER JOIN tblMainTabAC MTAC ON MT.Module = MTAC.Module AND MT.TabKey = MTAC.TabKey INNER JOIN tblCtcGroups CG ON MT.Module = " & SQLQuotes2(ModulePrefix) & " + CG.GroupType AND GroupID = " & GroupID & " WHERE CASE WHEN LEN(MTAC.GroupName) = 0 THEN CG.GroupName ELSE MTAC.GroupName END = CG.GroupName AND " & GetGroupRolecipientString2(GroupID, "MTAC.RoleName", "", True, True, strError)

        ' A Nothing DataTable is replaced so ExecSQLDR always gets a table to fill.
        If DT Is Nothing Then
            DT = New DataTable
        End If

        ' When the user is not in the group, GetGroupRolecipientString2 returns a condition that
        ' no row meets, so this count is 0 and the permission message is added.
        GetGroupTabs = ExecSQLDR(Sql, DT, 240)
        If GetGroupTabs = 0 Then
            strError = strError & "You do not have sufficient permission to view any tabs.<br>"
        End If
    End Function

    ''' <summary>
    ''' Builds a SQL condition that limits FieldName to the role names the current user holds in
    ''' this group, and in related groups when IncludeChildGroup is set. GetGroupTabs pastes the
    ''' result into its WHERE clause.
    ''' </summary>
    Public Function GetGroupRolecipientString2(GroupID As Integer, _
                        Optional ByVal FieldName As String = "Role", _
                        Optional ByVal DefaultRoleName As String = "", _
                        Optional ByVal IncludeDefaultRoleName As Boolean = True, _
                        Optional ByVal IncludeChildGroup As Boolean = True, _
                        Optional ByRef strError As String = Nothing) As String
        Dim Return_GetGroupRolecipientString2 As String = ""
        ' FieldName goes straight into the SQL text, so it is passed through MakeFieldNameSafe
        ' first.
        Dim FieldNameSafe As String = IGWebAppSecure.Main.MakeFieldNameSafe(FieldName)
        Dim DT As DataTable
        Dim Sql As String
        Dim DR As DataRow

        ' Users outside the group skip the role query and get a condition that matches nothing.
        If IsInGroup2(GroupID, IncludeChildGroup) Then
            ' Takes the user's role names through their role tags; the branch below decides which
            ' groups' roles count.
            Sql = "SELECT RoleName FROM tblCtcGroupRoles CGR" & _
                  " INNER JOIN tblCtcRoleTags CRT ON CGR.TagName = CRT.TagName AND " & GetRolecipientString2("RoleID")

            ' With IncludeChildGroup, roles come from every group the user has GDA in whose layout
            ' reaches GroupID, so roles held in an ancestor apply to its descendants.
            If IncludeChildGroup Then
                ' if the group is a child group, need to compare if it's in a parent group
                ' and include group roles associated to parent
                Sql = Sql & " INNER JOIN tblCtcRoleGDA RG ON CGR.GroupID = RG.GroupID AND RG.RoleID = CRT.RoleID" & _
                        " INNER JOIN tblCtcGroupsLayout GL ON RG.GroupID = GL.ParentGroupID" & _
                        " AND GL.ChildGroupID = " & SQLQuotes2(GroupID, DBType.DBStringN)
            Else
                ' Without child groups only roles of this exact group are used.
                Sql = Sql & " WHERE GroupID = " & SQLQuotes2(GroupID, DBType.DBStringN)
            End If
            DT = New DataTable
            If ExecSQLDR(Sql, DT, 240) > 0 Then
                For Each DR In DT.Rows
                    ' Each name is added with a leading comma, and Mid(…, 2) below drops the first
                    ' one: roles A and B give "Field IN (Default,'A','B')", with DefaultRoleName
                    ' first when included.
                    Return_GetGroupRolecipientString2 = Return_GetGroupRolecipientString2 & "," & SQLQuotes2(DR("RoleName"), DBType.DBStringN)
                Next
                Return_GetGroupRolecipientString2 = FieldNameSafe & " IN (" & _
                      IIf(IncludeDefaultRoleName, SQLQuotes2(DefaultRoleName, DBType.DBStringN) & ",", "") & _
                      Mid(Return_GetGroupRolecipientString2, 2) & ")"
            Else
                ' No role rows leaves only DefaultRoleName in the list. This happens even when
                ' IncludeDefaultRoleName is False.
                Return_GetGroupRolecipientString2 = FieldNameSafe & " IN (" & SQLQuotes2(DefaultRoleName, DBType.DBStringN) & ")"
            End If
        Else
            ' A field compared with itself using <> is never true for any row, so queries using
            ' this condition return nothing.
            Return_GetGroupRolecipientString2 = FieldNameSafe & " <> " & FieldNameSafe
            strError = strError & "User does not belong to the group.<br>"
        End If

        Return Return_GetGroupRolecipientString2
    End Function

    Public Function GetGroupName(GroupID As Integer) As String
        ' Returns "type: name", for example "Staff: Support". An unknown GroupID gives NZStr's
        ' value for no result.
        Dim Sql = "SELECT GroupType + ': ' + GroupName FROM tblCtcGroups WHERE GroupID = " & SQLQuotes(NZInt(GroupID))
        Return NZStr(ExecSQLScalar(Sql, 240))
    End Function

    Public Function GetGroupTypeChild(ByRef DT As DataTable, GroupType As String, Optional ByRef strError As String = Nothing) As Integer
        ' Lists the group types allowed as children of GroupType in the type template hierarchy,
        ' as LookupKey/Description pairs ordered by the child template's DispOrder.
        Dim Sql = "SELECT tblCtcGroupTypeHierarchy.ChildGroupType as LookupKey, CH.Description as Description" & _
            " FROM tblCtcGroupTypeTemplate " & _
            " INNER JOIN tblCtcGroupTypeHierarchy ON tblCtcGroupTypeTemplate.GroupType = tblCtcGroupTypeHierarchy.ParentGroupType " & _
            " INNER JOIN tblCtcGroupTypeTemplate AS CH ON tblCtcGroupTypeHierarchy.ChildGroupType = CH.GroupType " & _
            " WHERE tblCtcGroupTypeTemplate.GroupType = " & SQLQuotes(GroupType) & _
            " ORDER BY CH.DispOrder"
        ' Returns the row count; a type with no child types gives 0 and the error text.
        GetGroupTypeChild = ExecSQLDR(Sql, DT, 240)
        If GetGroupTypeChild = 0 Then
            strError = strError & "Error retrieving group record.<br>"
        End If
    End Function
#End Region

    ''' <summary>
    ''' Flag values are combined bit by bit in stored masks and tested in SQL with "mask &amp; bit =
    ''' bit". DefaultRole, PartOfGroup, Leader and SysAdmin are separate bits, so a value such as 6
    ''' means PartOfGroup plus Leader.
    ''' </summary>
    Public Enum GroupBitMask As Integer
        DefaultRole = 1
        PartOfGroup = 2
        Leader = 4
        SysAdmin = 8
        ''' <summary>
        ''' Zero has no bits set; any mask test against it passes, and CheckUserGroupRoleBitMask
        ''' returns True for it without querying.
        ''' </summary>
        None = 0 'no flag (CreateGroupRole2's default)
        ''' <summary>
        ''' The -1 here is a filter value, not a real flag; GetGroupRoleNames adds a bitmask filter
        ''' only for values above it.
        ''' </summary>
        All = -1 'no bitmask filter (GetGroupRoleNames' default)
    End Enum

End Module
