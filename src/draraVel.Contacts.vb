Partial Public Module draraVel

#Region "Permission"

    ''' <summary>
    ''' Users always pass for their own login record, so they can open their own details even
    ''' without a person-level grant; any other LoginID is settled by HavePersonPermission with the
    ''' requested permission.
    ''' </summary>
    Public Function HaveLoginPersonPermission(ByVal LoginID As Integer, ByVal PermissionType As draraVel.Permission) As Boolean
        If IGWebAppSecure.Main.GetCurrentLoginID = LoginID Then
            Return True
        Else
            ' Only reached when LoginID differs from the signed-in login, so the result depends
            ' entirely on the person permission check.
            Return HavePersonPermission(LoginID, PermissionType)
        End If
    End Function

    Public Function HaveTemplatePermission(ByVal TemplateID As String, ByVal PermissionType As draraVel.Permission, ByVal Type As draraVel.PermissionType) As Boolean
        ' Nobody signed in (sign-up, its verification link): no template Target can name such a caller, and sign-up must still make its person by the Default template.
        If IGWebAppSecure.Main.GetCurrentLoginID <= 0 Then Return True
        ' GetTemplateIDs fills this table through a ByRef parameter, so it starts as Nothing and
        ' stays Nothing if nothing was loaded.
        Dim dt As DataTable = Nothing
        ' Builds the list of templates the signed-in login may use for this kind of record (Type)
        ' at this permission level; the requested TemplateID is then looked up in that list.
        GetTemplateIDs(dt, Type, PermissionType)
        ' With no table at all, no template can be matched, so the answer is a refusal rather than
        ' an error.
        If dt Is Nothing Then Return False
        For Each dr As DataRow In dt.Rows
            ' The match ignores case and culture, so a request for "default" is granted by a row
            ' holding "Default". The first matching row ends the search, and duplicate rows change
            ' nothing.
            If String.Equals(NZStr(dr("TemplateID")), TemplateID, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        ' An empty table, or one without the requested ID, ends here as a refusal.
        Return False
    End Function

    Public Function HaveTemplateTempPermission(ByVal TemplateID As String, ByVal PermissionType As draraVel.Permission, ByVal Type As draraVel.PermissionType) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' PermissionType defaults to Edit, so callers that only pass the record kind get the templates
    ''' usable for editing. The module's own ConnStr is supplied here.
    ''' </summary>
    Public Sub GetTemplateIDs(ByRef dt As DataTable, ByVal Type As draraVel.PermissionType, Optional ByVal PermissionType As draraVel.Permission = draraVel.Permission.Edit)
        _GetTemplateIDs(ConnStr, dt, Type, PermissionType)
    End Sub

#End Region

#Region "URLCount"

    ''' <summary>
    ''' The result is assigned to the function name, so the Nothing check below inspects what the
    ''' lookup returned.
    ''' </summary>
    Public Function GetURLCountDetails(ByVal ContactID As Integer, Optional ByRef strError As String = Nothing) As DataTable
        GetURLCountDetails = _GetURLCountDetails(ConnStr, ContactID, strError)

        ' strError is only appended to, never replaced, so messages from the lookup stay in front
        ' of this one. If strError was Nothing, the & operator treats it as empty and the result
        ' is just this message.
        If GetURLCountDetails Is Nothing Then strError = strError & "Error retrieving URLCountDetails data."
    End Function

    ''' <summary>
    ''' This variant takes an explicit connection string and has no permission check of its own. It
    ''' therefore only runs outside a web request.
    ''' </summary>
    Public Function GetURLCountDetailsWithConnStr(ByVal _ConnStr As String, ByVal ContactID As Integer, Optional ByRef strError As String = Nothing) As DataTable
        Dim dt As DataTable = Nothing

        ' HttpContext.Current is Nothing only when no ASP.NET request is being served, for example
        ' in a background job. Any call made during a web request is refused.
        If System.Web.HttpContext.Current Is Nothing Then
            dt = _GetURLCountDetails(_ConnStr, ContactID, strError)
        Else
            ' On refusal dt stays Nothing, so callers must check both the returned table and
            ' strError.
            strError = strError & "You do not have sufficient permission to view details of this record."
        End If

        Return dt
    End Function


    ''' <summary>
    ''' Unlike the other URL-count wrappers, this one passes no connection string; URL, ContactID
    ''' and the error text go through unchanged.
    ''' </summary>
    Public Function CreateURLCount(ByVal URL As String, ByVal ContactID As Integer, Optional ByRef strError As String = Nothing) As Integer
        CreateURLCount = _CreateURLCount(URL, ContactID, strError)
    End Function

    ''' <summary>
    ''' Uses the module's ConnStr; CreateURLCountRolesWithConnStr is the same call for a caller that
    ''' supplies its own connection string.
    ''' </summary>
    Public Function CreateURLCountRoles(ByVal URLID As Integer, ByVal RoleID As Integer) As Integer
        CreateURLCountRoles = _CreateURLCountRoles(ConnStr, URLID, RoleID)
    End Function

    Public Function CreateURLCountRolesWithConnStr(ByVal _ConnStr As String, ByVal URLID As Integer, ByVal RoleID As Integer) As Integer
        CreateURLCountRolesWithConnStr = _CreateURLCountRoles(_ConnStr, URLID, RoleID)
    End Function

    ''' <summary>
    ''' Returns whatever _GetRedirectURL yields for URLID using the module's connection string; the
    ''' WithConnStr variant below differs only in taking the connection string as an argument.
    ''' </summary>
    Public Function GetRedirectURL(ByVal URLID As Integer) As String
        Dim strURL As String = _GetRedirectURL(ConnStr, URLID)
        Return strURL
    End Function

    Public Function GetRedirectURLWithConnStr(ByVal _ConnStr As String, ByVal URLID As Integer) As String
        Dim strURL As String = _GetRedirectURL(_ConnStr, URLID)
        Return strURL
    End Function

#End Region

#Region "draraVel2"

    ''' <summary>
    ''' All IDs arrive as strings and are forwarded in the same order. TemplateID defaults to
    ''' "Default", so a new reminder gets that security template unless the caller names another.
    ''' </summary>
    Public Function CreateReminderFromLoginID(ByVal FromLoginID As String, ByVal TargetRoleID As String, ByVal strSubject As String, ByVal strReminderMsg As String, _
        ByVal strMedium As String, ByVal strURL As String, ByVal strTargetDate As String, Optional ByVal FromAddress As String = Nothing, Optional ByVal InfoID As String = Nothing, _
        Optional ByVal FileID As String = Nothing, Optional ByVal OContactID As String = Nothing, Optional ByVal strProjectID As String = Nothing, Optional ByVal TemplateID As String = "Default", _
        Optional ByRef strError As String = "") As Integer

        CreateReminderFromLoginID = _CreateReminderFromLoginID(FromLoginID, TargetRoleID, strSubject, strReminderMsg, _
        strMedium, strURL, strTargetDate, FromAddress, InfoID, FileID, OContactID, strProjectID, TemplateID, strError)
    End Function

    ''' <summary>
    ''' Same as CreateReminderFromLoginID, except that the target is a login and PickRoleType tells
    ''' the callee what kind of picker value ToLoginID holds.
    ''' </summary>
    Public Function CreateReminderToLoginID(ByVal ToLoginID As String, ByVal PickRoleType As draraVelPickerTextBox.PickerType, ByVal strSubject As String, ByVal strReminderMsg As String, _
        ByVal strMedium As String, ByVal strURL As String, ByVal strTargetDate As String, Optional ByVal FromAddress As String = Nothing, Optional ByVal InfoID As String = Nothing, _
        Optional ByVal FileID As String = Nothing, Optional ByVal OContactID As String = Nothing, Optional ByVal strProjectID As String = Nothing, _
        Optional ByVal TemplateID As String = "Default", Optional ByRef strError As String = "") As Integer
        CreateReminderToLoginID = _CreateReminderToLoginID(ToLoginID, PickRoleType, strSubject, strReminderMsg, _
        strMedium, strURL, strTargetDate, FromAddress, InfoID, FileID, OContactID, strProjectID, TemplateID, strError)
    End Function

    ''' <summary>
    ''' This overload takes ContactedVia as a string. The overload below takes a Boolean in that
    ''' position, so the type of that argument decides which one a positional call reaches.
    ''' </summary>
    Public Function CreateSingleContact2(ByVal ContactPersonLoginID As String, ByVal RoleTag As String, ByVal FilterCond As String, ByVal FilterRoleTag As String, _
        ByVal TargetDate As String, ByVal FromAddress As String, ByVal Subject As String, ByVal Message As String, _
        ByVal Medium As String, ByVal URL As String, ByVal Misc As String, ByVal Direction As String, _
        ByVal BCCAddress As String, ByVal RoleID As String, ByVal ContactDate As String, ByVal Status As String, ByVal Remarks As String, ByVal ContactedVia As String, _
        Optional ByVal scr As draraVel.SingleContactReturn = draraVel.SingleContactReturn.ContactID, Optional ByVal Amount As String = Nothing, Optional ByVal InfoID As String = Nothing, _
        Optional ByVal FileID As String = Nothing, Optional ByVal OContactID As String = Nothing, Optional ByVal strProjectID As String = Nothing, Optional ByVal TemplateID As String = "Default", Optional ByRef strError As String = "") As Integer

        ' scr chooses what the returned integer identifies; by default that is the contact ID.
        CreateSingleContact2 = _CreateSingleContact(ContactPersonLoginID, RoleTag, FilterCond, FilterRoleTag, TargetDate, FromAddress, Subject, Message, Medium, URL, Misc, Direction, BCCAddress, RoleID, ContactDate, Status, Remarks, ContactedVia, scr, Amount, InfoID, FileID, OContactID, strProjectID, TemplateID, strError)
    End Function

    Public Function CreateSingleContact2(ByVal ContactPersonLoginID As String, ByVal RoleTag As String, ByVal FilterCond As String, ByVal FilterRoleTag As String, _
        ByVal TargetDate As String, ByVal FromAddress As String, ByVal Subject As String, ByVal Message As String, _
        ByVal Medium As String, ByVal URL As String, ByVal Misc As String, ByVal Direction As String, _
        ByVal BCCAddress As String, ByVal RoleID As String, ByVal ContactDate As String, ByVal Status As String, ByVal Remarks As String, _
        Optional ByVal defaultContactVia As Boolean = True, Optional ByVal scr As draraVel.SingleContactReturn = draraVel.SingleContactReturn.ContactID, Optional ByVal Amount As String = Nothing, Optional ByVal InfoID As String = Nothing, _
        Optional ByVal FileID As String = Nothing, Optional ByVal OContactID As String = Nothing, Optional ByVal strProjectID As String = Nothing, Optional ByVal TemplateID As String = "Default", Optional ByRef strError As String = "") As Integer

        ' Same forwarding as the overload above, but defaultContactVia (True unless the caller
        ' says otherwise) is passed where the other passes an explicit address.
        CreateSingleContact2 = _CreateSingleContact(ContactPersonLoginID, RoleTag, FilterCond, FilterRoleTag, TargetDate, FromAddress, Subject, Message, Medium, URL, Misc, Direction, BCCAddress, RoleID, ContactDate, Status, Remarks, defaultContactVia, scr, Amount, InfoID, FileID, OContactID, strProjectID, TemplateID, strError)
    End Function

    ''' <summary>
    ''' Records an incoming SMS as a completed inbound contact, with no permission check in this
    ''' method.
    ''' </summary>
    Public Function ReceiveSMSContact2(ByVal ReceiveDate As String, ByVal Subject As String, ByVal Message As String, ByVal RoleID As String, ByVal ContactedVia As String, _
        Optional ByVal TemplateID As String = "Default", Optional ByRef strError As String = "") As Integer

        ' Matched by position against the _CreateContact call in CreateContact2: ReceiveDate fills
        ' TargetDate, Medium is "SMS", Direction is "I", RecCount is 1, Status is "C". The person,
        ' tag, filter and address arguments are all left Nothing.
        ReceiveSMSContact2 = _CreateContact(Nothing, Nothing, Nothing, Nothing, ReceiveDate, Nothing, Subject, Message, "SMS", Nothing, Nothing, "I", Nothing, 1, Nothing, Nothing, Nothing, Nothing, Nothing, "C", TemplateID, strError)
        ' This call must follow the create, because it uses the new contact's returned ID to
        ' attach the recipient row. RoleID, ReceiveDate as contact date, status "C" and
        ' ContactedVia go into that detail record; Remarks is Nothing.
        _CreateContactInfo(ReceiveSMSContact2, RoleID, ReceiveDate, "C", ContactedVia, Nothing, strError)
    End Function

    ''' <summary>
    ''' Status defaults to "P" and RecCount to 1, so a plain call creates one pending contact under
    ''' the "Default" template.
    ''' </summary>
    Public Function CreateContact2(ByVal ContactPersonLoginID As String, ByVal RoleTag As String, ByVal FilterCond As String, ByVal FilterRoleTag As String, _
        ByVal TargetDate As String, ByVal FromAddress As String, ByVal Subject As String, ByVal Message As String, _
        ByVal Medium As String, ByVal URL As String, ByVal Misc As String, ByVal Direction As String, _
        ByVal BCCAddress As String, _
        Optional ByVal RecCount As Integer = 1, Optional ByVal Amount As String = Nothing, _
        Optional ByVal InfoID As String = Nothing, Optional ByVal FileID As String = Nothing, _
        Optional ByVal OContactID As String = Nothing, Optional ByVal strProjectID As String = Nothing, _
        Optional ByVal Status As String = "P", _
        Optional ByVal TemplateID As String = "Default", Optional ByRef strError As String = "") As Integer

        CreateContact2 = _CreateContact(ContactPersonLoginID, RoleTag, FilterCond, FilterRoleTag, TargetDate, FromAddress, Subject, Message, Medium, URL, Misc, Direction, BCCAddress, _
            RecCount, Amount, InfoID, FileID, OContactID, strProjectID, Status, TemplateID, strError)
    End Function

    ''' <summary>
    ''' Adds one detail row under an existing contact identified by draraVelID, with no permission
    ''' check at this layer.
    ''' </summary>
    Public Function CreateContactInfo2(ByVal draraVelID As Integer, ByVal RoleID As String, ByVal ContactDate As String, _
        ByVal Status As String, ByVal ContactedVia As String, ByVal Remarks As String, ByRef strError As String) As Integer

        CreateContactInfo2 = _CreateContactInfo(draraVelID, RoleID, ContactDate, Status, ContactedVia, Remarks, strError)
    End Function

    ''' <summary>
    ''' Unlike the create variants, TemplateID defaults to Nothing here, and strStatus defaults to
    ''' "P".
    ''' </summary>
    Public Function UpdateReminderFromLoginID(ByVal ContactInfoID As Integer, ByVal FromLoginID As String, ByVal TargetRoleID As String, ByVal strSubject As String, ByVal strReminderMsg As String, _
        ByVal strMedium As String, ByVal strURL As String, ByVal strTargetDate As String, Optional ByVal strStatus As String = "P", Optional ByVal FromAddress As String = Nothing, Optional ByVal InfoID As String = Nothing, _
        Optional ByVal FileID As String = Nothing, Optional ByVal OContactID As String = Nothing, Optional ByVal strProjectID As String = Nothing, Optional ByVal TemplateID As String = Nothing, _
        Optional ByRef strError As String = "") As Integer

        UpdateReminderFromLoginID = _UpdateReminderFromLoginID(ContactInfoID, FromLoginID, TargetRoleID, strSubject, strReminderMsg, _
        strMedium, strURL, strTargetDate, strStatus, FromAddress, InfoID, FileID, OContactID, strProjectID, TemplateID, strError)
    End Function

    Public Function UpdateReminderToLoginID(ByVal ContactInfoID As Integer, ByVal ToLoginID As String, ByVal PickRoleType As draraVelPickerTextBox.PickerType, ByVal strSubject As String, ByVal strReminderMsg As String, _
        ByVal strMedium As String, ByVal strURL As String, ByVal strTargetDate As String, Optional ByVal strStatus As String = "P", Optional ByVal FromAddress As String = Nothing, Optional ByVal InfoID As String = Nothing, _
        Optional ByVal FileID As String = Nothing, Optional ByVal OContactID As String = Nothing, Optional ByVal strProjectID As String = Nothing, Optional ByVal TemplateID As String = Nothing, Optional ByRef strError As String = "") As Integer
        UpdateReminderToLoginID = _UpdateReminderToLoginID(ContactInfoID, ToLoginID, PickRoleType, strSubject, strReminderMsg, _
        strMedium, strURL, strTargetDate, strStatus, FromAddress, InfoID, FileID, OContactID, strProjectID, TemplateID, strError)
    End Function

    ''' <summary>
    ''' A Sub, so the caller learns of problems only through strError.
    ''' </summary>
    Public Sub UpdateContactViaCID2(ByVal draraVelID As Integer, ByVal strMedium As String, Optional ByRef strError As String = "")
        _UpdateContactViaCID(draraVelID, strMedium, strError)
    End Sub

    Public Function UpdateContactViaCIID2(ByVal draraVelInfoID As Integer, ByVal strMedium As String, Optional ByRef strError As String = "") As Integer
        UpdateContactViaCIID2 = _UpdateContactViaCIID(draraVelInfoID, strMedium, strError)
    End Function

    ''' <summary>
    ''' RetVar starts at 0 and is only set when both checks pass, so a refusal returns 0 and adds a
    ''' message to strError.
    ''' </summary>
    Public Function UpdateSingleContact2(ByVal ContactInfoID As Integer, ByVal ContactPersonLoginID As String, ByVal RoleTag As String, ByVal FilterCond As String, ByVal FilterRoleTag As String, _
        ByVal TargetDate As String, ByVal FromAddress As String, ByVal Subject As String, ByVal Message As String, _
        ByVal Medium As String, ByVal URL As String, ByVal Misc As String, ByVal Direction As String, _
        ByVal BCCAddress As String, ByVal RoleID As String, ByVal ContactDate As String, ByVal Status As String, ByVal Remarks As String, _
        Optional ByVal defaultContactVia As Boolean = True, Optional ByVal Amount As String = Nothing, Optional ByVal InfoID As String = Nothing, _
        Optional ByVal FileID As String = Nothing, Optional ByVal OContactID As String = Nothing, Optional ByVal strProjectID As String = Nothing, Optional ByVal TemplateID As String = Nothing, Optional ByRef strError As String = "") As Integer

        Dim RetVar As Integer
        ' The edit right is checked on the detail row identified by ContactInfoID.
        If HaveContactInfoPermission(ContactInfoID, draraVel.Permission.Edit) Then
            ' A Nothing TemplateID skips the template check. A named template must be usable for
            ' editing contacts by the signed-in login; for example, naming a template absent from
            ' that login's list stops the update even though the record itself may be edited.
            If (Not TemplateID Is Nothing) AndAlso (Not HaveTemplatePermission(TemplateID, draraVel.Permission.Edit, draraVel.PermissionType.Contact)) Then
                strError = strError & "You do not have sufficient permissin to use that security template.<br>"
            Else
                RetVar = _UpdateSingleContact(ContactInfoID, ContactPersonLoginID, RoleTag, FilterCond, FilterRoleTag, TargetDate, _
                FromAddress, Subject, Message, Medium, URL, Misc, Direction, BCCAddress, RoleID, ContactDate, Status, Remarks, defaultContactVia, Amount, InfoID, FileID, OContactID, strProjectID, TemplateID, strError)
            End If
        Else
            strError = strError & "You do not have sufficient permission to update this communication record.<br>"
        End If
        ' Reached on every path, so the caller always gets 0 or the callee's result.
        UpdateSingleContact2 = RetVar
    End Function

    ' The same with the contacted-via address given (SngContact passes the chosen address).
    Public Function UpdateSingleContact2(ByVal ContactInfoID As Integer, ByVal ContactPersonLoginID As String, ByVal RoleTag As String, ByVal FilterCond As String, ByVal FilterRoleTag As String, _
        ByVal TargetDate As String, ByVal FromAddress As String, ByVal Subject As String, ByVal Message As String, ByVal Medium As String, ByVal URL As String, ByVal Misc As String, ByVal Direction As String, _
        ByVal BCCAddress As String, ByVal RoleID As String, ByVal ContactDate As String, ByVal Status As String, ByVal Remarks As String, ByVal ContactedVia As String, _
        ByVal Amount As String, ByVal InfoID As String, ByVal FileID As String, ByVal OContactID As String, ByVal strProjectID As String, ByVal TemplateID As String, ByRef strError As String) As Integer
        ' Same checks in the same order as the overload above, with early returns of 0.
        ' ContactedVia is forwarded as given rather than as a default flag.
        If Not HaveContactInfoPermission(ContactInfoID, draraVel.Permission.Edit) Then
            strError = strError & "You do not have sufficient permission to update this communication record.<br>"
            Return 0
        ElseIf (Not TemplateID Is Nothing) AndAlso (Not HaveTemplatePermission(TemplateID, draraVel.Permission.Edit, draraVel.PermissionType.Contact)) Then
            strError = strError & "You do not have sufficient permissin to use that security template.<br>"
            Return 0
        End If
        Return _UpdateSingleContact(ContactInfoID, ContactPersonLoginID, RoleTag, FilterCond, FilterRoleTag, TargetDate, FromAddress, Subject, Message, Medium, URL, Misc, Direction, BCCAddress, RoleID, ContactDate, Status, Remarks, ContactedVia, Amount, InfoID, FileID, OContactID, strProjectID, TemplateID, strError)
    End Function

    ''' <summary>
    ''' RecCount is a string here, unlike the Integer in CreateContact2, and it defaults to Nothing.
    ''' </summary>
    Public Function UpdateContact2(ByVal ContactID As Integer, ByVal ContactPersonLoginID As String, ByVal RoleTag As String, ByVal FilterCond As String, ByVal FilterRoleTag As String, _
        ByVal TargetDate As String, ByVal FromAddress As String, ByVal Subject As String, ByVal Message As String, _
        ByVal Medium As String, ByVal URL As String, ByVal Misc As String, ByVal Direction As String, _
        ByVal BCCAddress As String, Optional ByVal RecCount As String = Nothing, Optional ByVal Amount As String = Nothing, _
        Optional ByVal InfoID As String = Nothing, Optional ByVal FileID As String = Nothing, _
        Optional ByVal OContactID As String = Nothing, Optional ByVal strProjectID As String = Nothing, _
        Optional ByVal Status As String = Nothing, _
        Optional ByVal TemplateID As String = Nothing, Optional ByRef strError As String = "") As Integer

        Dim RetVar As Integer

        ' This is checked against the whole contact (ContactID), not a single detail row, before
        ' any change is made.
        If HaveContactPermission(ContactID, draraVel.Permission.Edit) Then
            ' As in UpdateSingleContact2, the template check is skipped when TemplateID is
            ' Nothing.
            If (Not TemplateID Is Nothing) AndAlso (Not HaveTemplatePermission(TemplateID, draraVel.Permission.Edit, draraVel.PermissionType.Contact)) Then
                strError = strError & "You do not have sufficient permissin to use that security template.<br>"
            Else
                RetVar = _UpdateContact(ContactID, ContactPersonLoginID, RoleTag, FilterCond, FilterRoleTag, TargetDate, _
                    FromAddress, Subject, Message, Medium, URL, Misc, Direction, BCCAddress, RecCount, Amount, InfoID, FileID, OContactID, strProjectID, Status, TemplateID, strError)
            End If
        Else
            strError = strError & "You do not have sufficient permission to update this communication record.<br>"
        End If

        ' Returns 0 whenever either check refused the update.
        UpdateContact2 = RetVar
    End Function

    Public Function UpdateContactInfo2(ByVal ContactInfoID As Integer, ByVal RoleID As String, ByVal ContactDate As String, ByVal Status As String, _
        ByVal ContactedVia As String, ByVal Remarks As String, ByRef strError As String) As Integer

        ' On refusal the function name is never assigned, so it returns 0.
        If HaveContactInfoPermission(ContactInfoID, draraVel.Permission.Edit) Then
            UpdateContactInfo2 = _UpdateContactInfo(ContactInfoID, RoleID, ContactDate, Status, ContactedVia, Remarks, strError)
        Else
            strError = strError & "You do not have sufficient permission to update this communication record details.<br>"
        End If
    End Function

    Public Function DeleteContactInfo2(ByVal ContactInfoID As Integer, Optional ByRef strError As String = "") As Integer

        ' Deleting a detail row only needs Edit on that row, while deleting the whole contact
        ' below needs Security.
        If HaveContactInfoPermission(ContactInfoID, draraVel.Permission.Edit) Then
            DeleteContactInfo2 = _DeleteContactInfo(ContactInfoID, strError)
        Else
            strError = strError & "You do not have sufficient permission to delete this communication record details.<br>"
        End If
    End Function

    Public Function DeleteAllContactInfo2(ByVal ContactID As Integer, Optional ByRef strError As String = "") As Integer

        ' All detail rows of the contact go through a single Edit check on the parent contact.
        If HaveContactPermission(ContactID, draraVel.Permission.Edit) Then
            DeleteAllContactInfo2 = _DeleteAllContactInfo(ContactID, strError)
        Else
            strError = strError & "You do not have sufficient permission to delete these communication record details.<br>"
        End If
    End Function

    Public Function DeleteContact3(ByVal ContactID As Integer, Optional ByRef strError As String = "") As Integer

        ' Security is needed here, so a login that may edit a contact cannot necessarily delete
        ' it.
        If HaveContactPermission(ContactID, draraVel.Permission.Security) Then
            DeleteContact3 = _DeleteContact(ContactID, strError)
        Else
            strError = strError & "You do not have sufficient permission to delete this communication record.<br>"
        End If

    End Function

    ''' <summary>
    ''' CurrentLoginID defaults to 0 and is forwarded unchanged, along with ContactID and strError.
    ''' </summary>
    Public Function InsertMassContactInfo2(ByVal ContactID As Integer, Optional ByRef strError As String = "", Optional ByVal CurrentLoginID As Integer = 0) As Integer

        InsertMassContactInfo2 = _InsertMassContactInfo(ContactID, strError, CurrentLoginID)
    End Function

    Public Function CreateSchedule2(ByVal ContactID As Integer, ByVal DateMod As Integer, ByVal DateFrom As String, _
        ByVal DateTo As String, ByVal RepeatType As String, ByVal TableName As String, _
        Optional ByVal FieldName As String = Nothing, Optional ByVal Cond As String = Nothing, Optional ByRef strError As String = "") As Integer

        ' A new schedule has no SDID yet, so the right is checked on the contact it will repeat.
        If HaveContactPermission(ContactID, draraVel.Permission.Edit) Then
            CreateSchedule2 = _CreateSchedule(ContactID, DateMod, DateFrom, DateTo, RepeatType, TableName, FieldName, Cond, strError)
        Else
            strError = strError & "You do not have sufficient permission to schedule recurring communication.<br>"
        End If
    End Function

    Public Function UpdateSchedule2(ByVal SDID As Integer, ByVal Description As String, ByVal DateMod As Integer, ByVal DateFrom As String, _
        ByVal DateTo As String, ByVal RepeatType As String, ByVal TableName As String, _
        Optional ByVal FieldName As String = Nothing, Optional ByVal Cond As String = Nothing, Optional ByRef strError As String = "") As Integer
        Dim RetVar As Integer

        ' Existing schedules are checked by SDID through HaveSchedulePermission rather than
        ' through the contact.
        If HaveSchedulePermission(SDID, draraVel.Permission.Edit) Then
            ' DateMod arrives as an Integer but is passed on as text, so 7 is passed as "7".
            RetVar = _UpdateSchedule(SDID, Description, CStr(DateMod), DateFrom, DateTo, RepeatType, TableName, FieldName, Cond, strError)
        Else
            strError = strError & "You do not have sufficient permission to update recurring communication schedule.<br>"
        End If

        UpdateSchedule2 = RetVar
    End Function

    Public Function DeleteSchedule3(ByVal SDID As Integer, Optional ByVal DeleteContactToo As Boolean = True, Optional ByRef strError As String = "") As Integer
        ' Deleting a schedule needs Security, while changing it or its roles needs only Edit.
        ' DeleteContactToo defaults to True and is passed on unchanged.
        If HaveSchedulePermission(SDID, draraVel.Permission.Security) Then
            DeleteSchedule3 = _DeleteSchedule(SDID, DeleteContactToo, strError)
        Else
            strError = strError & "You do not have sufficient permission to delete recurring communication schedule.<br>"
        End If
    End Function

    Public Function DeleteScheduleRoles2(ByVal SDID As Integer, Optional ByRef strError As String = Nothing) As Integer
        If HaveSchedulePermission(SDID, draraVel.Permission.Edit) Then
            DeleteScheduleRoles2 = _DeleteScheduleRoles(SDID, strError)
        Else
            strError = strError & "You do not have sufficient permission to delete roles from communication schedule.<br>"
        End If
    End Function

    ''' <summary>
    ''' Takes a single RoleID, while DeleteScheduleRoles2 above passes only SDID; both need Edit on
    ''' the schedule.
    ''' </summary>
    Public Function DeleteScheduleRole(ByVal SDID As Integer, ByVal RoleID As Integer, Optional ByRef strError As String = Nothing) As Integer
        If HaveSchedulePermission(SDID, draraVel.Permission.Edit) Then
            DeleteScheduleRole = _DeleteScheduleRole(SDID, RoleID, strError)
        Else
            strError = strError & "You do not have sufficient permission to delete role from communication schedule.<br>"
        End If
    End Function

#End Region

#Region "TagName"

    ''' <summary>
    ''' The check runs in the database function fnCtc_CanAccessTagName. LoginID and the integer
    ''' value of Permissiontype are placed directly into the statement text, and TagName goes
    ''' through SQLQuotes2 as an N-string literal.
    ''' </summary>
    Public Function CanAccessTagName(ByVal LoginID As Integer, ByVal TagName As String, ByVal Permissiontype As draraVel.Permission) As Boolean
        Dim sSQL As String = "SELECT dbo.fnCtc_CanAccessTagName(" & LoginID & "," & SQLQuotes2(TagName, DBType.DBStringN) & ", " & CInt(Permissiontype) & " )"

        ' NZBool turns the scalar into a Boolean, with False as the fallback, so a NULL result
        ' counts as no access.
        CanAccessTagName = NZBool(ExecSQLScalar(sSQL, 240, False, ""), False)
    End Function

    Public Function HaveTagPermission(ByVal TagName As String, ByVal PermissionType As draraVel.Permission) As Boolean
        ' Wraps CanAccessTagName for the signed-in login, so every tag check below is made for
        ' whoever is currently logged in.
        HaveTagPermission = CanAccessTagName(IGWebAppSecure.Main.GetCurrentLoginID, TagName, PermissionType)
    End Function

    Public Sub GetTagPermissions(ByVal TagName As String, ByRef dt As System.Data.DataTable, Optional ByRef strError As String = Nothing)
        ' Viewing who holds rights on a contact group needs Security on that group. On refusal dt
        ' is left as the caller passed it.
        If HaveTagPermission(TagName, draraVel.Permission.Security) Then
            _GetTagPermissions(TagName, dt)
        Else
            strError = strError & "You do not have sufficient permission to view security permission of this contact group.<br>"
        End If
    End Sub

    Public Function UpdateTagPermission(ByVal TagName As String, ByVal PermissionType As draraVel.Permission, ByVal Target As String, Optional ByRef strError As String = Nothing) As Integer
        Dim RetVar As Integer = Nothing

        ' Changing a group's permissions needs Security on the group itself. RetVar was set to
        ' Nothing, which is 0 for an Integer, so a refusal returns 0.
        If HaveTagPermission(TagName, draraVel.Permission.Security) Then
            RetVar = _UpdateTagPermission(TagName, PermissionType, Target, strError)
        Else
            strError = strError & "You do not have sufficient permission to update security permission of this contact group.<br>"
        End If

        UpdateTagPermission = RetVar
    End Function

    Public Sub GetFieldPermissions(ByVal FieldName As String, ByRef dt As System.Data.DataTable, Optional ByRef strError As String = Nothing)
        ' Same rule as for contact groups, applied to a field through HaveFieldPermission.
        If HaveFieldPermission(FieldName, draraVel.Permission.Security) Then
            _GetFieldPermissions(FieldName, dt)
        Else
            strError = strError & "You do not have sufficient permission to view security permission of this field.<br>"
        End If
    End Sub

    Public Function UpdateFieldPermission(ByVal FieldName As String, ByVal PermissionType As draraVel.Permission, ByVal Target As String, Optional ByRef strError As String = Nothing) As Integer
        Dim RetVar As Integer = Nothing

        If HaveFieldPermission(FieldName, draraVel.Permission.Security) Then
            RetVar = _UpdateFieldPermission(FieldName, PermissionType, Target, strError)
        Else
            strError = strError & "You do not have sufficient permission to update security permission of this field.<br>"
        End If

        UpdateFieldPermission = RetVar
    End Function

    Public Function AddNewTags2(ByVal TagName As String, Optional ByVal DispOrder As Integer = 3, Optional ByVal TemplateID As String = "Default", Optional ByRef strError As String = Nothing) As Integer
        Dim RetVar As Integer

        'shortlist cannot be used as a contact group name
        If TagName = "Shortlist" Then
            strError = strError & "You cannot use ""Shortlist"" as a contact group name.<br>"
            Return Nothing
        End If

        'Everyone can add new contact group
        If HaveTemplatePermission(TemplateID, draraVel.Permission.Edit, draraVel.PermissionType.TagName) Then
            RetVar = _AddNewTags(TagName, DispOrder, TemplateID, strError)
        Else
            strError = strError & "You do not have sufficient permission to use that security template.<br>"
        End If

        AddNewTags2 = RetVar
    End Function

    Public Function UpdateTags(ByVal TagName As String, Optional ByVal DispOrder As Integer = 3, Optional ByVal TemplateID As String = Nothing, Optional ByRef strError As String = Nothing) As Integer
        Dim RetVar As Integer

        If HaveTagPermission(TagName, draraVel.Permission.Edit) Then
            ' Renaming rights come from Edit on the group. A new TemplateID must also be usable
            ' for contact groups, while Nothing leaves the template question aside.
            If (Not TemplateID Is Nothing) AndAlso (Not HaveTemplatePermission(TemplateID, draraVel.Permission.Edit, draraVel.PermissionType.TagName)) Then
                strError = strError & "You do not have sufficient permissin to use that security template.<br>"
            Else
                RetVar = _UpdateTags(TagName, DispOrder, TemplateID, strError)
            End If
        Else
            strError = strError & "You do not have sufficient permission to edit this contact group.<br>"
        End If

        UpdateTags = RetVar
    End Function

    Public Function DeleteTags(ByVal TagName As String, Optional ByRef strError As String = Nothing) As Integer
        Dim RetVar As Integer

        ' Deleting a contact group needs Security, not just Edit.
        If HaveTagPermission(TagName, draraVel.Permission.Security) Then
            RetVar = _DeleteTags(TagName, strError)
        Else
            strError = strError & "You do not have sufficient permission to delete this contact group.<br>"
        End If

        DeleteTags = RetVar
    End Function

    Public Function AddTagField(ByVal TagName As String, ByVal FieldName As String, Optional ByRef strError As String = Nothing) As Integer
        Dim RetVar As Integer

        ' And does not short-circuit, so both the group check and the field check are made even
        ' when the first fails, and both must pass.
        If HaveTagPermission(TagName, draraVel.Permission.Security) And HaveFieldPermission(FieldName, draraVel.Permission.Edit) Then
            RetVar = _AddTagField(TagName, FieldName, strError)
        Else
            strError = strError & "You do not have sufficient permission to configure this contact group.<br>"
        End If

        AddTagField = RetVar
    End Function

    Public Function DeleteTagField(ByVal TagName As String, Optional ByVal FieldName As String = Nothing, Optional ByRef strError As String = Nothing) As Integer
        Dim RetVar As Integer

        If HaveTagPermission(TagName, draraVel.Permission.Security) Then
            ' Nothing selects the _DeleteTagField overload that takes only the group name; a given
            ' FieldName is passed on to the two-name overload.
            If FieldName Is Nothing Then
                RetVar = _DeleteTagField(TagName, strError)
            Else
                RetVar = _DeleteTagField(TagName, FieldName, strError)
            End If
        Else
            strError = strError & "You do not have sufficient permission to configure this contact group.<br>"
        End If

        DeleteTagField = RetVar
    End Function

    ''' <summary>
    ''' RebuildSecurity is ByRef and defaults to True, so the callee receives the caller's variable
    ''' and any change it makes is seen by the caller.
    ''' </summary>
    Public Function AddTagSecurityMod(ByVal TagName As String, ByVal SecGroupID As Integer, Optional ByRef strError As String = Nothing, Optional ByRef RebuildSecurity As Boolean = True) As Integer
        Dim RetVar As Integer

        ' Linking a security group to a contact group is a security change, so Security on the
        ' contact group is needed.
        If HaveTagPermission(TagName, draraVel.Permission.Security) Then
            RetVar = _AddTagSecurityMod(TagName, SecGroupID, strError, RebuildSecurity)
        Else
            strError = strError & "You do not have sufficient permission to configure this contact group.<br>"
        End If

        AddTagSecurityMod = RetVar
    End Function

#End Region

End Module
