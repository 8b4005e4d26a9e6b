' Stores, lists, edits and cancels calendar events, tasks and reminders held in tblCtcContact,
' with participants in tblCtcContactInfo and permission targets in tblCtcContactSecurity. The
' listing functions build SELECT text from two choices. The security model decides whether the
' current user must take part in a record or hold View permission on it. The date filter comes
' from _GenDateFilter. Edits go through a checkout: the record and its child records are copied
' into the tblCtcTemp* tables, changed there by the Temp* functions, and written back by a
' check-in that rebuilds participants and security and then deletes the temp copy. An
' application-cache entry per record, set at checkout, lets a later checkout take over an expired
' checkout by another user.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Web
Imports Telerik.Web.UI
Imports BCShared
Imports PeterBlum.PetersDatePackage
Imports IGWebAppSecure
Imports EmailSettings
Imports GlobalSearch
Imports SMSSettings

''' <summary>
''' Members are module-level, so the lock duration and status keys below are read once and shared by
''' every request in the application domain.
''' </summary>
Public Module CtcComms

    ''' <summary>
    ''' Chooses how _CopyTempCR copies a temp record. All keeps dates, InfoID, creation date and
    ''' security targets as they are. NewFromTemplate clears the target and end dates and InfoID,
    ''' stamps the creation date with the current time and rewrites creator tokens in security
    ''' targets to the current user.
    ''' </summary>
    Enum CopyCRMode
      All
      NewFromTemplate
    End Enum

    ''' <summary>
    ''' Picks the joins the list builders use. TargetOnly = 1 and ParticipantNTarget = 2 are the
    ''' only distinct values. Every later member is an alias equal to ParticipantNTarget, so passing
    ''' any of them follows the ParticipantNTarget branch of each Select Case below.
    ''' </summary>
    Enum SecurityModel
      ''' <summary>
      ''' Security model where a record will be visible to CurrentRole only.
      ''' Participants will not be able to view the record.
      ''' </summary>
      TargetOnly = 1

      ''' <summary>
      ''' Default security model where a record will be visible to both the CurrentRole & Participants.
      ''' </summary>
      ParticipantNTarget
      ''' <summary>Names the calendar pages pass on the "view another person" path: the default model.</summary>
      Submission = ParticipantNTarget : FullCheck = ParticipantNTarget : CommonCal = ParticipantNTarget : FullActivityList = ParticipantNTarget : Role = ParticipantNTarget
      EmployeeOrg = ParticipantNTarget : Manager = ParticipantNTarget : CurUserHasAccessToRoleTeamMember = ParticipantNTarget : ExclusiveToMan_OrOwnerOrRecip = ParticipantNTarget
    End Enum

    ''' <summary>
    ''' Selects the WHERE fragment _GenDateFilter produces. Members count up from TargetDateOnly = 1
    ''' through CustomTaskUpcoming. The aliases on the last two lines all equal TgtNEndDtNULLStart,
    ''' so each of them produces its overlap test.
    ''' </summary>
    Enum DateFilterType
      ''' <summary>Query will filter on the Target Date only.</summary>
      TargetDateOnly = 1

      ''' <summary>Query will filter on the Target & End Date explicitly and will return all records in which the Target and End Date falls into the filtered range.</summary>
      TargetNEndDate

      ''' <summary>Query will filter on the Target & End Date explicitly and will return all records in which the Target and/or End Date fall into the filtered range, OR if the Target Date falls within the range and the End Date specified for the record is NULL.</summary>
      TgtNEndDtNULLForever

      ''' <summary>Query will filter on the Target & End Date explicitly and will return all records in which the Target and/or End Date fall into the filtered range. When the End Date is NULL, the Target Date is used instead.</summary>
      TgtNEndDtNULLStart

      ''' <summary>Query will filter on the Target & End Date implicitly and will return all records in which the Target Date falls into the filtered range.</summary>
      TgtDateOnly_Smart

      ''' <summary>Query will filter on the Target & End Date implicitly and will return all records in which the Target and/or End Date fall into the filtered range.</summary>
      TgtNEndDt_Smart

      ''' <summary>Query will filter on the Target & End Date implicitly and will return all records in which the Target and/or End Date fall into the filtered range, OR records that have no End Date but the Target Date falls within the filtered range.</summary>
      TgtNEndDtNULLForever_Smart

      ''' <summary>Query will filter on the Target & End Date implicitly and will return all records in which the Target and/or End Date fall into the filtered range. When no End Date is specified, the Target Date is used instead.</summary>
      TgtNEndDtNULLStart_Smart

      ''' <summary>
      '''  Query will filter on ActualStartDate and Actual/EndDate for CustomTasks.  
      ''' </summary>
      CustomTask

      ''' <summary>
      '''  Query will filter on tasks that are overdue.  ToDate must be specified and will be the baseline for the current date.
      ''' </summary>
      CustomTaskOverdue

      ''' <summary>
      '''  Query will filter on entries that end after FromDate (upcoming).
      ''' </summary>
      CustomTaskUpcoming

      ''' <summary>Names the calendar pages pass on the "view another person" path: the calendar default (GetCompleteEventCRList2's).</summary>
      ApplytoBoth = TgtNEndDtNULLStart : WhereStarts = TgtNEndDtNULLStart : Full = TgtNEndDtNULLStart : EventDate = TgtNEndDtNULLStart : TargetDate = TgtNEndDtNULLStart
      CreatedDate = TgtNEndDtNULLStart : Schedule_Management = TgtNEndDtNULLStart : LessThanOrIsNullByDay = TgtNEndDtNULLStart : [Default] = TgtNEndDtNULLStart
    End Enum

    ''' <summary>
    ''' Replaces the real subject in rows from GenCRPrivateListSQL. Records the user may not see
    ''' still fill their time slot, but show no content.
    ''' </summary>
    Public Const PrivateEventText As String = "Private "
    ''' <summary>
    ''' HTML form of the private label, wrapped in a span with class privateEvent for styling.
    ''' </summary>
    Public Const PrivateEventHTMLText As String = " <SPAN class='privateEvent'>Private</SPAN>"
    ''' <summary>
    ''' Sentinel meaning "leave this date unchanged": TempUpdCR skips any date parameter equal to
    ''' it. Only the time part is given, so its date part is DateTime's minimum date.
    ''' </summary>
    Public Const IgnoreDate As DateTime = #12:00:00 PM#
    ''' <summary>
    ''' Resolved once, by description, from the Status lookup when the module's fields initialise.
    ''' TempCancelCR stamps it on cancelled records, and _CheckinCR2 compares Email and SMS records
    ''' against it.
    ''' </summary>
    Public EventCancelledKey As String = GetStatusKey("Cancelled")
    ''' <summary>
    ''' Status key for pending records, resolved the same way. NewReminder sets it, and _CheckinCR2
    ''' derives reminder dates and recipients only for Email or SMS children that carry it.
    ''' </summary>
    Public EventPendingKey As String = GetStatusKey("Pending")
    Public StartHour As Short = 8
    ''' <summary>
    ''' Read once at initialisation from the CalendarConfig lookup, defaulting to 300000 ms (5
    ''' minutes). FlagAsAccessed adds it to the current time to set how long a checkout blocks other
    ''' users.
    ''' </summary>
    Public RecordLockDurationMSecs As Integer = GetRecordLockDurationInMSecs()
    Friend FullDayStartTime As DateTime
    ''' <summary>
    ''' Default end-of-day time. GetFullDayEndTime falls back to the same value when no valid config
    ''' row exists.
    ''' </summary>
    Friend FullDayEndTime As DateTime = #11:59:00 PM#

#Region " Events Related "

    ''' <summary>
    ''' Fetches calendar events of ForRoleID's person that the current user may see and that overlap
    ''' the range; a missing end date counts as the target date. Fills DT and returns ExecSQLDR's
    ''' result, which this module compares elsewhere as a row count.
    ''' </summary>
    Public Function GetEventList2(FromDate As DateTime, ToDate As DateTime, ForRoleID As Integer, OStatus As String, ExcludeOStatus As String, Category As String, ByRef DT As DataTable, _
                                Optional SelectFields As String = "tblCtcContact.ContactID, tblCtcContact.TargetDate, tblCtcContact.EndDate, tblCtcContact.Subject, tblCtcContact.OStatus", _
                                Optional OrderBy As String = "ISNULL(tblCtcContact.TargetDate, tblCtcContact.CreatedDate)", Optional MaxRecordsReturned As Integer = 500, _
                                Optional ByRef ErrMsg As String = "") As Integer
      Return GetCRList2(FromDate, ToDate, "Calendar", ForRoleID, Nothing, Nothing, Nothing, OStatus, ExcludeOStatus, Category, DT, SecurityModel.ParticipantNTarget, DateFilterType.TgtNEndDtNULLStart, SelectFields, OrderBy, MaxRecordsReturned, ErrMsg)
    End Function

    ''' <summary>
    ''' Same as GetEventList2, but GetCRList3 also keeps only records whose ModifiedDate is at or
    ''' after ModifiedSince.
    ''' </summary>
    Public Function GetEventList3(FromDate As DateTime, ToDate As DateTime, ModifiedSince As DateTime, ForRoleID As Integer, OStatus As String, ExcludeOStatus As String, Category As String, ByRef DT As DataTable, _
                                  Optional SelectFields As String = "tblCtcContact.ContactID, tblCtcContact.TargetDate, tblCtcContact.EndDate, tblCtcContact.Subject, tblCtcContact.OStatus", _
                                  Optional OrderBy As String = "ISNULL(tblCtcContact.TargetDate, tblCtcContact.CreatedDate)", Optional MaxRecordsReturned As Integer = 500, _
                                  Optional ByRef ErrMsg As String = "") As Integer
      Return GetCRList3(FromDate, ToDate, ModifiedSince, "Calendar", ForRoleID, Nothing, Nothing, Nothing, OStatus, ExcludeOStatus, Category, DT, SecurityModel.ParticipantNTarget, DateFilterType.TgtNEndDtNULLStart, SelectFields, OrderBy, MaxRecordsReturned, ErrMsg)
    End Function

    ''' <summary>
    ''' Returns placeholder rows for calendar records of ForRoleID's person that the current user
    ''' can neither view nor join, each with the subject replaced by PrivateEventText. When
    ''' ForRoleID is the current role, GenCRPrivateListSQL returns an empty string instead of a
    ''' query.
    ''' </summary>
    Public Function GetEventPrivateList(FromDate As DateTime, ToDate As DateTime, ForRoleID As Integer, OStatus As String, ExcludeOStatus As String, ByRef DT As DataTable,
                                        Optional OrderBy As String = "ISNULL(tblCtcContact.TargetDate, tblCtcContact.CreatedDate)", Optional MaxRecordsReturned As Integer = 500,
                                        Optional ByRef ErrMsg As String = "") As Integer
      Return GetCRPrivateList(FromDate, ToDate, "Calendar", ForRoleID, Nothing, Nothing, Nothing, OStatus, ExcludeOStatus, DT, SecurityModel.ParticipantNTarget, DateFilterType.TgtNEndDtNULLStart, OrderBy, MaxRecordsReturned, ErrMsg)
    End Function


    ''' <summary>
    ''' Hands back the FROM body, WHERE body, select list and order as separate strings, so a caller
    ''' can assemble its own query. The keywords FROM, WHERE and ORDER BY are not included. The
    ''' result is False only when GenSQLPartsForCRList rejects its input.
    ''' </summary>
    Friend Function GenSQLPartsForEventList(ByRef sqlFields As String, ByRef sqlFrom As String, ByRef sqlWhere As String, ByRef sqlOrderBy As String, FromDate As DateTime, ToDate As DateTime, ForRoleID As Integer, OStatus As String, ExcludeOStatus As String, _
                                            Optional DateFilter As DateFilterType = DateFilterType.TgtNEndDtNULLStart, _
                                            Optional SelectFields As String = "tblCtcContact.ContactID, tblCtcContact.TargetDate, tblCtcContact.EndDate, tblCtcContact.Subject, tblCtcContact.OStatus", _
                                            Optional OrderBy As String = "ISNULL(tblCtcContact.TargetDate, tblCtcContact.CreatedDate)", Optional MaxRecordsReturned As Integer = 500, _
                                            Optional ByRef ErrMsg As String = "") As Boolean
      Return GenSQLPartsForCRList(sqlFields, sqlFrom, sqlWhere, sqlOrderBy, FromDate, ToDate, "Calendar", ForRoleID, Nothing, Nothing, Nothing, OStatus, ExcludeOStatus, SecurityModel.ParticipantNTarget, DateFilter, SelectFields, OrderBy, MaxRecordsReturned, ErrMsg)
    End Function

#End Region

#Region " Tasks Related "

    ''' <summary>
    ''' Task counterpart of GetEventList2: uses the Task medium and the CustomTask filter. That
    ''' filter uses the actual start and end dates when they are set and also keeps tasks with no
    ''' end. The default ordering puts EndDate first.
    ''' </summary>
    Public Function GetTaskList2(FromDate As DateTime, ToDate As DateTime, ForRoleID As Integer, OStatus As String, ExcludeOStatus As String, Category As String, ByRef DT As DataTable, _
                                 Optional SelectFields As String = "tblCtcContact.ContactID, tblCtcContact.TargetDate, tblCtcContact.EndDate, tblCtcContact.Subject, tblCtcContact.OStatus", _
                                 Optional OrderBy As String = "tblCtcContact.EndDate, ISNULL(tblCtcContact.TargetDate, tblCtcContact.CreatedDate)", Optional MaxRecordsReturned As Integer = 500, _
                                 Optional ByRef ErrMsg As String = "") As Integer
      Return GetCRList2(FromDate, ToDate, "Task", ForRoleID, Nothing, Nothing, Nothing, OStatus, ExcludeOStatus, Category, DT, SecurityModel.ParticipantNTarget, DateFilterType.CustomTask, SelectFields, OrderBy, MaxRecordsReturned, ErrMsg)
    End Function

    ''' <summary>
    ''' GetTaskList2 with a ModifiedSince cutoff applied to ModifiedDate.
    ''' </summary>
    Public Function GetTaskList3(FromDate As DateTime, ToDate As DateTime, ModifiedSince As DateTime, ForRoleID As Integer, OStatus As String, ExcludeOStatus As String, Category As String, ByRef DT As DataTable, _
                                 Optional SelectFields As String = "tblCtcContact.ContactID, tblCtcContact.TargetDate, tblCtcContact.EndDate, tblCtcContact.Subject, tblCtcContact.OStatus", _
                                 Optional OrderBy As String = "tblCtcContact.EndDate, ISNULL(tblCtcContact.TargetDate, tblCtcContact.CreatedDate)", Optional MaxRecordsReturned As Integer = 500, _
                                 Optional ByRef ErrMsg As String = "") As Integer
      Return GetCRList3(FromDate, ToDate, ModifiedSince, "Task", ForRoleID, Nothing, Nothing, Nothing, OStatus, ExcludeOStatus, Category, DT, SecurityModel.ParticipantNTarget, DateFilterType.CustomTask, SelectFields, OrderBy, MaxRecordsReturned, ErrMsg)
    End Function


    ''' <summary>
    ''' Task counterpart of GenSQLPartsForEventList. The DateFilter can be overridden, for example
    ''' with CustomTaskOverdue, which raises an error unless ToDate is set.
    ''' </summary>
    Friend Function GenSQLPartsForTaskList(ByRef sqlFields As String, ByRef sqlFrom As String, ByRef sqlWhere As String, ByRef sqlOrderBy As String, FromDate As DateTime, ToDate As DateTime, ForRoleID As Integer, OStatus As String, ExcludeOStatus As String, _
                                           Optional DateFilter As DateFilterType = DateFilterType.CustomTask, _
                                           Optional SelectFields As String = "tblCtcContact.ContactID, tblCtcContact.TargetDate, tblCtcContact.EndDate, tblCtcContact.Subject, tblCtcContact.OStatus", _
                                           Optional OrderBy As String = "ISNULL(tblCtcContact.TargetDate, tblCtcContact.CreatedDate)", Optional MaxRecordsReturned As Integer = 500, _
                                           Optional ByRef ErrMsg As String = "") As Boolean
      Return GenSQLPartsForCRList(sqlFields, sqlFrom, sqlWhere, sqlOrderBy, FromDate, ToDate, "Task", ForRoleID, Nothing, Nothing, Nothing, OStatus, ExcludeOStatus, SecurityModel.ParticipantNTarget, DateFilter, SelectFields, OrderBy, MaxRecordsReturned, ErrMsg)
    End Function

#End Region


#Region " Manipulate Entries Related "

    ''' <summary>
    ''' Creates a calendar event in one pass. It checks out a new temp record from the DefaultEvent
    ''' template and writes the event fields. It adds the current role (picked as a person) as a
    ''' participant with status P, plus the project's flagged role for a project. It then checks the
    ''' record in to the live tables. Each failing step appends a message naming itself and returns
    ''' False.
    ''' </summary>
    Friend Function checkOutThenCheckInNewEvent(Subject As String, Message As String, StartDate As DateTime, EndDate As DateTime, Category As String, ProjectID As String, ByRef errMsg As String) As Boolean
      Dim currentRoleID As Integer = draraVel.GetCurrentRoleID(draraVelPickerTextBox.PickerType.PickPerson)
      ' A negative role stops before anything is checked out; the function then ends with its
      ' default value, False.
      If currentRoleID < 0 Then
        errMsg &= "<br>Error in 'GetCurrentRoleID()'."

      Else
        ' A result of 0 or less means no temp record was created from the template.
        Dim tmpCID = CheckoutNewCR("DefaultEvent", 5, errMsg)
        If tmpCID > 0 Then

          ' Passes Nothing for Job and InfoID. TempUpdEventR gives IgnoreDate for the actual start
          ' and end dates, so those columns keep the template's values.
          If TempUpdEventR(tmpCID, Subject, Message, StartDate, EndDate, Category, ProjectID, Nothing, Nothing, errMsg) Then

            ' TempAddCtcInfoCR returns the new participant row id. 0 means the insert or the Edit
            ' permission check failed.
            If TempAddCtcInfoCR(tmpCID, currentRoleID, Nothing, Nothing, "", "P", errMsg) > 0 Then

              'for project engagements
              If Len(ProjectID) > 0 Then
                Dim DT As New DataTable
                Dim dRows() As DataRow

                ' GetProjectRoles2 returns the project's roles. The Select keeps rows whose
                ' PrdraraVel column is 1.
                DT = iProject.iProject.GetProjectRoles2(ProjectID, "iProject")
                dRows = DT.Select("PrdraraVel = 1")

                ' Only the first row flagged PrdraraVel = 1 is added. A project with no such row
                ' adds no extra attendee.
                If dRows.Length > 0 AndAlso TempAddCtcInfoCR(tmpCID, NZInt(dRows(0)("RoleID"), 0), Nothing, Nothing, "", "P", errMsg) <= 0 Then
                  errMsg &= "<br>Error in 'TempUpdCtcInfoCR()'."
                  Return False
                End If
              End If

              ' Check-in copies the temp record, its participants and its security to the live
              ' tables, deletes the temp copy and returns the live ContactID.
              If CheckinCR(tmpCID, errMsg) > 0 Then
                Return True
              Else
                errMsg &= "<br>Error in 'CheckinCR()'."
                Return False
              End If
            Else
              errMsg &= "<br>Error in 'TempUpdCtcInfoCR()'."
              Return False
            End If

          Else
            errMsg &= "<br>Error in 'TempUpdEventR()'."
            Return False
          End If


        Else
          errMsg &= "<br>Error in 'CheckoutNewCR()'."
          Return False
        End If
      End If

    End Function

    ''' <summary>
    ''' Same flow as checkOutThenCheckInNewEvent, except the caller may pass the participant role. A
    ''' negative CurrentRoleID falls back to the current role picked as an organisation, not as a
    ''' person.
    ''' </summary>
    Friend Function checkOutThenCheckInNewEvent2(Subject As String, Message As String, StartDate As DateTime, EndDate As DateTime, Category As String, ProjectID As String, CurrentRoleID As Integer, ByRef errMsg As String) As Boolean
      If CurrentRoleID < 0 Then
        CurrentRoleID = draraVel.GetCurrentRoleID(draraVelPickerTextBox.PickerType.PickOrganisation)
        If CurrentRoleID < 0 Then
          errMsg &= "<br>Error in 'GetCurrentRoleID()'."
          Return False
        End If
      End If
      Dim tmpCID = CheckoutNewCR("DefaultEvent", 5, errMsg)
      If tmpCID > 0 Then

        If TempUpdEventR(tmpCID, Subject, Message, StartDate, EndDate, Category, ProjectID, Nothing, Nothing, errMsg) Then

          If TempAddCtcInfoCR(tmpCID, CurrentRoleID, Nothing, Nothing, "", "P", errMsg) > 0 Then

            'for project engagements
            If Len(ProjectID) > 0 Then
              Dim DT As New DataTable
              Dim dRows() As DataRow

              DT = iProject.iProject.GetProjectRoles2(ProjectID, "iProject")
              dRows = DT.Select("PrdraraVel = 1")

              ' As in the single-role version, only the first flagged project role is added, and a
              ' project with none adds no extra attendee.
              If dRows.Length > 0 AndAlso TempAddCtcInfoCR(tmpCID, NZInt(dRows(0)("RoleID"), 0), Nothing, Nothing, "", "P", errMsg) <= 0 Then
                errMsg &= "<br>Error in 'TempUpdCtcInfoCR()'."
                Return False
              End If
            End If

            If CheckinCR(tmpCID, errMsg) > 0 Then
              Return True
            Else
              errMsg &= "<br>Error in 'CheckinCR()'."
              Return False
            End If
          Else
            errMsg &= "<br>Error in 'TempUpdCtcInfoCR()'."
            Return False
          End If

        Else
          errMsg &= "<br>Error in 'TempUpdEventR()'."
          Return False
        End If

      Else
        errMsg &= "<br>Error in 'CheckoutNewCR()'."
        Return False
      End If

    End Function

    ''' <summary>
    ''' Updates an existing event through checkout and check-in. It resets the participant list to
    ''' exactly the login role plus the project's flagged role, when there is one. Checkout with
    ''' depth 5 also brings child records into the temp tables, and check-in writes them back.
    ''' </summary>
    Friend Function checkOutUpdateThenCheckInEvent(ContactID As Integer, Subject As String, Message As String, StartDate As DateTime, EndDate As DateTime, Category As String, ProjectID As String, ByRef errMsg As String) As Boolean
      Dim LoginRoleID As Integer = draraVel.GetCurrentRoleID(draraVelPickerTextBox.PickerType.PickPerson)
      If LoginRoleID < 0 Then
        errMsg &= "<br>Error in 'GetCurrentRoleID()'."
        Return False
      End If

      ' If another user holds an unexpired checkout, CheckoutCR returns 0 and puts the lock
      ' message in errMsg.
      Dim tmpCID = CheckoutCR(ContactID, 5, errMsg)
      If tmpCID <= 0 Then
        errMsg &= "<br>Error in 'CheckoutNewCR()'."
        Return False
      End If

      If TempUpdEventR(tmpCID, Subject, Message, StartDate, EndDate, Category, ProjectID, Nothing, Nothing, errMsg) = False Then
        errMsg &= "<br>Error in 'TempUpdEventR()'."
        Return False
      End If

      ' projPriRoleID stays 0 when there is no project or no flagged role. That disables both the
      ' insert and the exclusion for it below.
      Dim dRows() As DataRow
      Dim projPriRoleID As Integer
      'for project events 
      If Len(ProjectID) > 0 Then
        Dim DT As New DataTable
        DT = iProject.iProject.GetProjectRoles2(ProjectID, "iProject")
        dRows = DT.Select("PrdraraVel = 1")
        If dRows.Length > 0 Then
          projPriRoleID = NZInt(dRows(0)("RoleID"), 0)
        End If
        dRows = Nothing
        DT = Nothing
      End If

      ' Participants are read once, before any insert. Rows added below are therefore not in
      ' ctcInfoTable and cannot be picked up by the delete pass at the end.
      Dim ctcInfoTable As DataTable = New DataTable
      TempGetCRCtcInfo(tmpCID, ctcInfoTable, errMsg)
      ' The Select matches the exact RoleID. Another role of the same person counts as missing and
      ' gets its own row.
      dRows = ctcInfoTable.Select("RoleID = " & LoginRoleID)
      If dRows.Length = 0 Then
        'insert
        If TempAddCtcInfoCR(tmpCID, LoginRoleID, Nothing, Nothing, "", "P", errMsg) <= 0 Then
          errMsg &= "<br>Error in 'TempUpdCtcInfoCR()'."
          Return False
        End If
      End If
      dRows = Nothing

      If projPriRoleID > 0 Then
        dRows = ctcInfoTable.Select("RoleID = " & projPriRoleID)
        If dRows.Length = 0 Then
          'insert
          If TempAddCtcInfoCR(tmpCID, projPriRoleID, Nothing, Nothing, "", "P", errMsg) <= 0 Then
            errMsg &= "<br>Error in 'TempUpdCtcInfoCR()'."
            Return False
          End If
        End If
        dRows = Nothing
      End If

      'delete recipient
      dRows = ctcInfoTable.Select("RoleID <> " & LoginRoleID & IIf(projPriRoleID > 0, " AND RoleID <> " & projPriRoleID, ""))
      ' Every existing row whose role is neither the login role nor the project role is removed.
      ' Example: participants 10, 11 and 12, login role 10, project role 12 → the row for 11 is
      ' deleted and nothing is added.
      If dRows.Length > 0 Then
        For Each row As DataRow In dRows
          ' A failed delete returns before check-in, so the temp copy is not written back.
          If Not TempDelCtcInfoCR(row("TempContactInfoID"), errMsg) Then
            errMsg &= "<br>Error in 'TempUpdCtcInfoCR()'."
            Return False
          End If
        Next
      End If

      If CheckinCR(tmpCID, errMsg) > 0 Then
        Return True
      Else
        errMsg &= "<br>Error in 'CheckinCR()'."
        Return False
      End If

    End Function

    ''' <summary>
    ''' Same as checkOutUpdateThenCheckInEvent, except the kept participant role is supplied by the
    ''' caller. A negative value falls back to the current role picked as an organisation.
    ''' </summary>
    Friend Function checkOutUpdateThenCheckInEvent2(ContactID As Integer, Subject As String, Message As String, StartDate As DateTime, EndDate As DateTime, Category As String, ProjectID As String, CurrentRoleID As Integer, ByRef errMsg As String) As Boolean
      If CurrentRoleID < 0 Then
        CurrentRoleID = draraVel.GetCurrentRoleID(draraVelPickerTextBox.PickerType.PickOrganisation)
        If CurrentRoleID < 0 Then
          errMsg &= "<br>Error in 'GetCurrentRoleID()'."
          Return False
        End If
      End If

      Dim tmpCID = CheckoutCR(ContactID, 5, errMsg)
      If tmpCID <= 0 Then
        errMsg &= "<br>Error in 'CheckoutNewCR()'."
        Return False
      End If

      If TempUpdEventR(tmpCID, Subject, Message, StartDate, EndDate, Category, ProjectID, Nothing, Nothing, errMsg) = False Then
        errMsg &= "<br>Error in 'TempUpdEventR()'."
        Return False
      End If

      'for project events 
      Dim dRows() As DataRow
      Dim projPriRoleID As Integer
      If Len(ProjectID) > 0 Then
        Dim DT As New DataTable
        DT = iProject.iProject.GetProjectRoles2(ProjectID, "iProject")
        dRows = DT.Select("PrdraraVel = 1")
        If dRows.Length > 0 Then
          projPriRoleID = NZInt(dRows(0)("RoleID"), 0)
        End If
        dRows = Nothing
        DT = Nothing
      End If

      Dim ctcInfoTable As DataTable = New DataTable
      TempGetCRCtcInfo(tmpCID, ctcInfoTable, errMsg)
      dRows = ctcInfoTable.Select("RoleID = " & CurrentRoleID)
      If dRows.Length = 0 Then
        'insert
        If TempAddCtcInfoCR(tmpCID, CurrentRoleID, Nothing, Nothing, "", "P", errMsg) <= 0 Then
          errMsg &= "<br>Error in 'TempUpdCtcInfoCR()'."
          Return False
        End If
      End If
      dRows = Nothing

      If projPriRoleID > 0 Then
        dRows = ctcInfoTable.Select("RoleID = " & projPriRoleID)
        If dRows.Length = 0 Then
          'insert
          If TempAddCtcInfoCR(tmpCID, projPriRoleID, Nothing, Nothing, "", "P", errMsg) <= 0 Then
            errMsg &= "<br>Error in 'TempUpdCtcInfoCR()'."
            Return False
          End If
        End If
        dRows = Nothing
      End If

      'delete recipient
      dRows = ctcInfoTable.Select("RoleID <> " & CurrentRoleID & IIf(projPriRoleID > 0, " AND RoleID <> " & projPriRoleID, ""))
      ' Same reset as in the single-role version: only CurrentRoleID and the project role survive.
      If dRows.Length > 0 Then
        For Each row As DataRow In dRows
          If Not TempDelCtcInfoCR(row("TempContactInfoID"), errMsg) Then
            errMsg &= "<br>Error in 'TempUpdCtcInfoCR()'."
            Return False
          End If
        Next
      End If

      If CheckinCR(tmpCID, errMsg) > 0 Then
        Return True
      Else
        errMsg &= "<br>Error in 'CheckinCR()'."
        Return False
      End If

    End Function

    ''' <summary>
    ''' Cancels rather than removes. TempCancelCR sets the cancelled status key on the temp record
    ''' and its temp children, and check-in writes that status to the live records.
    ''' </summary>
    Friend Function checkOutThenDeleteEvent(ContactID As Integer, ByRef errMsg As String) As Boolean
      Dim tmpCID = CheckoutCR(ContactID, 5, errMsg)
      If tmpCID > 0 Then

        If TempCancelCR(tmpCID, 5, errMsg) Then

          ' Check-in returns the live ContactID. It returns 0 when the record is an Email or SMS
          ' that is already due; nothing is written then, and this reports False without adding a
          ' message.
          If CheckinCR(tmpCID, errMsg) <> 0 Then
            Return True

          Else
            Return False
          End If
        Else
          errMsg &= "<br>Error in 'deleteEvent()'."
          Return False
        End If

      Else
        errMsg &= "<br>Error in 'CheckoutCR()'."
        Return False
      End If

    End Function

#End Region


#Region "CID Related"

    '====================================================================
    'Purpose    : Get generic CR Events related
    '====================================================================
    Function GetCRList2(FromDate As DateTime, ToDate As DateTime, Medium As String, ForRoleID As Integer, ProjectID As String, Job As String, Misc As String, OStatus As String, ExcludeOStatus As String, Category As String, ByRef DT As DataTable, _
      Optional SecModel As SecurityModel = SecurityModel.ParticipantNTarget, _
      Optional DtFilter As DateFilterType = DateFilterType.TargetDateOnly, _
                        Optional SelectFields As String = "tblCtcContact.ContactID, tblCtcContact.TargetDate, tblCtcContact.EndDate, tblCtcContact.Subject, tblCtcContact.OStatus", _
                        Optional OrderBy As String = "ISNULL(tblCtcContact.TargetDate, tblCtcContact.CreatedDate)", Optional MaxRecordsReturned As Integer = 500, _
                        Optional ByRef ErrMsg As String = "") As Integer
      ' Nothing for ModifiedSince arrives as DateTime's default value. GenCRListSQL3 adds the
      ' ModifiedDate condition only when CheckNothing reports that argument as set.
      GetCRList2 = ExecSQLDR(GenCRListSQL3(FromDate, ToDate, Nothing, Medium, ForRoleID, ProjectID, Job, Misc, OStatus, ExcludeOStatus, Category, SecModel, DtFilter, SelectFields, OrderBy, MaxRecordsReturned, ErrMsg), DT)
    End Function

    ''' <summary>
    ''' Identical to GetCRList2 except for the ModifiedSince argument.
    ''' </summary>
    Function GetCRList3(FromDate As DateTime, ToDate As DateTime, ModifiedSince As DateTime, Medium As String, ForRoleID As Integer, ProjectID As String, Job As String, Misc As String, OStatus As String, ExcludeOStatus As String, Category As String, ByRef DT As DataTable, _
                        Optional SecModel As SecurityModel = SecurityModel.ParticipantNTarget, _
                        Optional DtFilter As DateFilterType = DateFilterType.TargetDateOnly, _
                        Optional SelectFields As String = "tblCtcContact.ContactID, tblCtcContact.TargetDate, tblCtcContact.EndDate, tblCtcContact.Subject, tblCtcContact.OStatus", _
                        Optional OrderBy As String = "ISNULL(tblCtcContact.TargetDate, tblCtcContact.CreatedDate)", Optional MaxRecordsReturned As Integer = 500, _
                        Optional ByRef ErrMsg As String = "") As Integer
      GetCRList3 = ExecSQLDR(GenCRListSQL3(FromDate, ToDate, ModifiedSince, Medium, ForRoleID, ProjectID, Job, Misc, OStatus, ExcludeOStatus, Category, SecModel, DtFilter, SelectFields, OrderBy, MaxRecordsReturned, ErrMsg), DT)
    End Function

    ''' <summary>
    ''' Builds the complete SELECT for a list of records: TOP limit, select list, FROM with the
    ''' joins the security model needs, and a WHERE clause. The WHERE combines the date filter, an
    ''' optional ModifiedDate cutoff, security conditions, medium, category, status lists, project,
    ''' job and misc. Returns an empty string with ErrMsg set when Medium is missing or no date
    ''' bound is given.
    ''' </summary>
    Friend Function GenCRListSQL3(FromDate As DateTime, ToDate As DateTime, ModifiedSince As DateTime, Medium As String, ForRoleID As Integer, ProjectID As String, Job As String, Misc As String, OStatus As String, ExcludeOStatus As String, Category As String, _
                                  Optional SecModel As SecurityModel = SecurityModel.ParticipantNTarget, _
                                  Optional DtFilter As DateFilterType = DateFilterType.TargetDateOnly, _
                                  Optional SelectFields As String = "tblCtcContact.ContactID, tblCtcContact.TargetDate, tblCtcContact.EndDate, tblCtcContact.Subject, tblCtcContact.OStatus", _
                                  Optional OrderBy As String = "ISNULL(tblCtcContact.TargetDate, tblCtcContact.CreatedDate)", Optional MaxRecordsReturned As Integer = 500, _
                                  Optional ByRef ErrMsg As String = "") As String
      Dim sqlStr As String = ""
      Dim sqlFrom As String = String.Empty
      Dim sqlWhere As String = String.Empty
      Dim dRows() As String
      Dim DateFilterStr As String = String.Empty
      Dim CurrentRoleID As Integer

      If Len(Medium) = 0 Then
        ErrMsg &= "Medium field is required."
        Return ""
      End If

      ' At least one of the three dates must be set. And is used on Booleans here, so all three
      ' CheckNothing calls run.
      If CheckNothing(FromDate, DBType.DBDateTime) And CheckNothing(ToDate, DBType.DBDateTime) And CheckNothing(ModifiedSince, DBType.DBDateTime) Then
        ErrMsg &= "Either FromDate, ToDate, or ModifiedSince date fields are required."
        Return ""
      End If

      ' Empty when both FromDate and ToDate are absent; the ModifiedDate test below then becomes
      ' the whole date filter.
      DateFilterStr = _GenDateFilter(FromDate, ToDate, DtFilter)
      ' Example: only ModifiedSince set → the filter is just tblCtcContact.ModifiedDate>= that
      ' value. With a date range as well, the two conditions are joined by AND.
      If Not CheckNothing(ModifiedSince, DBType.DBDateTime) Then DateFilterStr = IIf(Len(DateFilterStr) > 0, DateFilterStr & " AND ", "") & "tblCtcContact.ModifiedDate>=" & SQLQuotes(ModifiedSince, DBType.DBDateTime)

      ' SecChk, used in several branches, lists records whose View permission target satisfies the
      ' SQL condition held in the session's RecipientString. AnyRole1 matches every role of the
      ' person behind a participant row, so ForRoleID selects a person, not a single role.
      Select Case SecModel
        Case SecurityModel.TargetOnly
          ' TargetOnly with a role: the person must take part and the user must hold View through
          ' SecChk, which is an inner join here. Without a role, View alone decides, whoever takes
          ' part.
          If ForRoleID > 0 Then
            sqlStr = "FROM tblCtcContactInfo INNER JOIN tblCtcContact ON tblCtcContactInfo.ContactID = tblCtcContact.ContactID" & _
                        " INNER JOIN tblCtcRoles ON tblCtcContactInfo.RoleID = tblCtcRoles.RoleID" & _
                        " INNER JOIN tblCtcRoles AnyRole1 ON tblCtcRoles.PersonID = AnyRole1.PersonID" & _
                        " INNER JOIN (SELECT ContactID FROM tblCtcContactSecurity WHERE Permission=" & draraVel.Permission.View & " AND " & HttpContext.Current.Session("RecipientString") & ") SecChk ON tblCtcContact.ContactID = SecChk.ContactID"
            DateFilterStr &= " AND AnyRole1.RoleID=" & ForRoleID
          Else
            sqlStr = "FROM tblCtcContact INNER JOIN (SELECT ContactID FROM tblCtcContactSecurity WHERE Permission=" & draraVel.Permission.View & " AND " & HttpContext.Current.Session("RecipientString") & ") SecChk ON tblCtcContact.ContactID = SecChk.ContactID"
          End If

        Case SecurityModel.ParticipantNTarget
          ' ParticipantNTarget looks up the current role on each call; it is compared with
          ' ForRoleID and used inside RoleChk.
          CurrentRoleID = draraVel.GetCurrentRoleID(draraVelPickerTextBox.PickerType.PickOrganisation)
          If ForRoleID > 0 Then

            ' Own calendar: the person taking part is enough, with no permission check.
            If CurrentRoleID = ForRoleID Then
              sqlStr = "FROM tblCtcContactInfo INNER JOIN tblCtcContact ON tblCtcContactInfo.ContactID = tblCtcContact.ContactID" & _
                       " INNER JOIN tblCtcRoles ON tblCtcContactInfo.RoleID = tblCtcRoles.RoleID" & _
                       " INNER JOIN tblCtcRoles AnyRole1 ON tblCtcRoles.PersonID = AnyRole1.PersonID"
              DateFilterStr &= " AND AnyRole1.RoleID=" & ForRoleID
            Else
              ' Someone else's calendar: that person must take part. The current user must either
              ' take part through any of their own roles (RoleChk) or hold View (SecChk). Both are
              ' left joins, so the OR in the WHERE decides.
              sqlStr = "FROM tblCtcContactInfo INNER JOIN tblCtcContact ON tblCtcContactInfo.ContactID = tblCtcContact.ContactID" & _
                       " INNER JOIN tblCtcRoles ON tblCtcContactInfo.RoleID = tblCtcRoles.RoleID" & _
                       " INNER JOIN tblCtcRoles AnyRole1 ON tblCtcRoles.PersonID = AnyRole1.PersonID" & _
                              " LEFT OUTER JOIN (SELECT ContactID FROM tblCtcContactSecurity WHERE Permission=" & draraVel.Permission.View & " AND " & HttpContext.Current.Session("RecipientString") & ") SecChk ON tblCtcContact.ContactID = SecChk.ContactID " & _
                              "LEFT OUTER JOIN (SELECT tblCtcContactInfo.ContactID FROM tblCtcContactInfo INNER JOIN " & _
                              "tblCtcRoles ON tblCtcContactInfo.RoleID = tblCtcRoles.RoleID INNER JOIN " & _
                              "tblCtcRoles AnyRole ON tblCtcRoles.PersonID = AnyRole.PersonID WHERE AnyRole.RoleID=" & CurrentRoleID & ") RoleChk " & _
                              "ON tblCtcContact.ContactID = RoleChk.ContactID"
              ' The joins are not de-duplicated, so a record can appear once for each matching
              ' participant row.
              DateFilterStr &= " AND (RoleChk.ContactID IS NOT NULL OR SecChk.ContactID IS NOT NULL) AND AnyRole1.RoleID=" & ForRoleID
            End If

          Else
            ' No role given: every record the current user takes part in or may view, without
            ' limiting to a target person.
            sqlStr = "FROM tblCtcContact LEFT OUTER JOIN (SELECT ContactID FROM tblCtcContactSecurity WHERE Permission=" & draraVel.Permission.View & " AND " & HttpContext.Current.Session("RecipientString") & ") SecChk ON tblCtcContact.ContactID = SecChk.ContactID " & _
                     "LEFT OUTER JOIN (SELECT tblCtcContactInfo.ContactID FROM tblCtcContactInfo INNER JOIN " & _
                     "tblCtcRoles ON tblCtcContactInfo.RoleID = tblCtcRoles.RoleID INNER JOIN " & _
                     "tblCtcRoles AnyRole ON tblCtcRoles.PersonID = AnyRole.PersonID " & _
                     "WHERE AnyRole.RoleID=" & CurrentRoleID & ") RoleChk ON tblCtcContact.ContactID = RoleChk.ContactID"
            DateFilterStr &= " AND (RoleChk.ContactID IS NOT NULL OR SecChk.ContactID IS NOT NULL)"
          End If

      End Select

      ' Medium is required, so this condition is always present.
      DateFilterStr &= " AND tblCtcContact.Medium=" & SQLQuotes(Medium)

      ' The category condition is added only when a category is given.
      If Len(Category) > 0 Then DateFilterStr &= " AND Category = " & SQLQuotes(Category)

      Dim sb As String
      Dim i As Integer
      ' OStatus is a pipe-separated list, passed one value at a time through SQLQuotes. P|C
      ' becomes an IN list of those two values. Empty items, such as the one after a trailing
      ' pipe, are skipped. A list with only empty items adds no condition.
      If Len(OStatus) > 0 Then
        sb = String.Empty
        dRows = Split(OStatus, "|")
        For i = 0 To UBound(dRows)
          If Len(dRows(i)) > 0 Then
            sb &= SQLQuotes(dRows(i)) & ","
          End If
        Next
        ' Left drops the trailing comma left by the loop.
        If Len(sb) > 0 Then DateFilterStr &= " AND tblCtcContact.OStatus IN (" & Left(sb, Len(sb) - 1) & ") "
      End If

      Dim j As Integer
      ' Exclusion list, built the same way. The extra LEN test also drops records whose status is
      ' an empty string; NOT IN already drops NULL statuses, since the comparison yields unknown.
      If Len(ExcludeOStatus) > 0 Then
        sb = String.Empty
        dRows = Split(ExcludeOStatus, "|")
        For j = 0 To UBound(dRows)
          If Len(dRows(j)) > 0 Then
            sb &= SQLQuotes(dRows(j)) & ","
          End If
        Next
        If Len(sb) > 0 Then DateFilterStr &= " AND LEN(tblCtcContact.OStatus) > 0 AND tblCtcContact.OStatus NOT IN (" & Left(sb, Len(sb) - 1) & ") "
      End If

      If Len(ProjectID) > 0 Then DateFilterStr &= " AND tblCtcContact.ProjectID=" & SQLQuotes(ProjectID)
      If Len(Job) > 0 Then DateFilterStr &= " AND tblCtcContact.Job=" & SQLQuotes(Job)
      If Len(Misc) > 0 Then DateFilterStr &= " AND tblCtcContact.Misc=" & SQLQuotes(Misc)

      ' The select list and the order are passed through SanitizeField before being spliced into
      ' the SQL.
      SelectFields = SanitizeField(SelectFields)
      OrderBy = SanitizeField(OrderBy)

      ' Example with the defaults: SELECT TOP 500 tblCtcContact.ContactID, … FROM … WHERE <filter>
      ' ORDER BY ISNULL(tblCtcContact.TargetDate, tblCtcContact.CreatedDate). An empty OrderBy
      ' leaves ORDER BY out.
      sqlStr = "SELECT TOP " & MaxRecordsReturned & " " & SelectFields & " " & sqlStr & " WHERE " & DateFilterStr & IIf(Len(OrderBy) > 0, " ORDER BY " & OrderBy, "")

      Return sqlStr
    End Function

    ''' <summary>
    ''' Counts the participant rows of ContactID, joined through the participant rows that belong to
    ''' ForRoleID's person. When that person holds one participant row, the count is the number of
    ''' participants; two such rows double it. Returns 0 when ContactID is not positive or no group
    ''' matches.
    ''' </summary>
    Friend Function CountContactIDParticipants(ContactID As Integer, ForRoleID As Integer, Optional OStatus As String = "", Optional ExcludeOStatus As String = "X") As Integer

      If ContactID > 0 Then
        Dim sqlStr As String
        ' OStatus is in the GROUP BY so that the status conditions appended after HAVING may
        ' reference it.
        sqlStr = "SELECT COUNT(EventPersons.RoleID) AS PersonsCnt FROM tblCtcContactInfo INNER JOIN tblCtcRoles " & _
                  "ON tblCtcContactInfo.RoleID = tblCtcRoles.RoleID INNER JOIN " & _
                  "tblCtcRoles AS AnyRole1 ON tblCtcRoles.PersonID = AnyRole1.PersonID INNER JOIN " & _
                  "tblCtcContactInfo AS EventPersons ON tblCtcContactInfo.ContactID = EventPersons.ContactID INNER JOIN " & _
                  "tblCtcContact ON tblCtcContactInfo.ContactID = tblCtcContact.ContactID " & IIf(ForRoleID > 0, "WHERE (AnyRole1.RoleID = " & ForRoleID & ") ", "") & "GROUP BY tblCtcContactInfo.ContactID, tblCtcContact.OStatus " & _
                  "HAVING (tblCtcContactInfo.ContactID = " & ContactID & ")"

        Dim dRows() As String
        Dim sqlF As String = ""
        Dim i, j As Integer
        If Len(OStatus) > 0 Then
          Dim sb As String = ""
          dRows = Split(OStatus, "|")
          For i = 0 To UBound(dRows)
            If Len(dRows(i)) > 0 Then
              sb &= SQLQuotes(dRows(i)) & ","
            End If
          Next
          If Len(sb) > 0 Then sqlF = sqlF & " AND tblCtcContact.OStatus IN (" & Left(sb, Len(sb) - 1) & ") "
        End If

        If Len(ExcludeOStatus) > 0 Then
          Dim sb As String = ""
          dRows = Split(ExcludeOStatus, "|")
          For j = 0 To UBound(dRows)
            If Len(dRows(j)) > 0 Then
              sb &= SQLQuotes(dRows(j)) & ","
            End If
          Next
          If Len(sb) > 0 Then sqlF = sqlF & " AND tblCtcContact.OStatus NOT IN (" & Left(sb, Len(sb) - 1) & ") "
        End If

        ' The status conditions become part of the HAVING clause because they are appended after
        ' it. ExcludeOStatus defaults to X.
        sqlStr = sqlStr & sqlF

        ' ExecSQLScalar yields nothing when no group matches; NZInt turns that into 0.
        Return NZInt(ExecSQLScalar(sqlStr), 0)
      End If

    End Function

    ''' <summary>
    ''' Fills the four ByRef strings with the same security joins and conditions as GenCRListSQL3,
    ''' but without the FROM and WHERE keywords and without the ModifiedDate and Category filters.
    ''' Every security branch gives sqlWhere a first condition, so the clauses appended later can
    ''' start with AND.
    ''' </summary>
    Friend Function GenSQLPartsForCRList(ByRef sqlFields As String, ByRef sqlFrom As String, ByRef sqlWhere As String, ByRef sqlOrderBy As String, FromDate As DateTime, ToDate As DateTime, Medium As String, ForRoleID As Integer, ProjectID As String, Job As String, Misc As String, OStatus As String, ExcludeOStatus As String, _
                                         Optional SecModel As SecurityModel = SecurityModel.ParticipantNTarget, _
                                         Optional DtFilter As DateFilterType = DateFilterType.TargetDateOnly, _
                                         Optional SelectFields As String = "tblCtcContact.ContactID, tblCtcContact.TargetDate, tblCtcContact.EndDate, tblCtcContact.Subject, tblCtcContact.OStatus", _
                                         Optional OrderBy As String = "ISNULL(tblCtcContact.TargetDate, tblCtcContact.CreatedDate)", Optional MaxRecordsReturned As Integer = 500, _
                                         Optional ByRef ErrMsg As String = "") As Boolean
      Dim CurrentRoleID As Integer
      Dim DateFilterStr As String = String.Empty
      Dim dRows() As String
      Dim i As Integer
      Dim j As Integer

      If Len(Medium) = 0 Then
        ErrMsg &= "At least Medium field is required."
        Return False
      End If

      Select Case SecModel
        Case SecurityModel.TargetOnly
          If ForRoleID > 0 Then
            sqlFrom = "tblCtcContactInfo INNER JOIN tblCtcContact ON tblCtcContactInfo.ContactID = tblCtcContact.ContactID" & _
                        " INNER JOIN tblCtcRoles ON tblCtcContactInfo.RoleID = tblCtcRoles.RoleID" & _
                        " INNER JOIN tblCtcRoles AnyRole1 ON tblCtcRoles.PersonID = AnyRole1.PersonID" & _
                        " INNER JOIN (SELECT ContactID FROM tblCtcContactSecurity WHERE Permission=" & draraVel.Permission.View & " AND " & HttpContext.Current.Session("RecipientString") & ") SecChk ON tblCtcContact.ContactID = SecChk.ContactID"
            sqlWhere = "AnyRole1.RoleID=" & ForRoleID
          Else
            sqlFrom = "tblCtcContact INNER JOIN (SELECT ContactID FROM tblCtcContactSecurity WHERE Permission=" & draraVel.Permission.View & " AND " & HttpContext.Current.Session("RecipientString") & ") SecChk ON tblCtcContact.ContactID = SecChk.ContactID"
            ' The inner join already requires SecChk; this condition gives sqlWhere a first term
            ' for the AND clauses below to attach to.
            sqlWhere = "SecChk.ContactID IS NOT NULL"
          End If

        Case SecurityModel.ParticipantNTarget
          CurrentRoleID = draraVel.GetCurrentRoleID(draraVelPickerTextBox.PickerType.PickOrganisation)
          If ForRoleID > 0 Then

            If CurrentRoleID = ForRoleID Then
              sqlFrom = "tblCtcContactInfo INNER JOIN tblCtcContact ON tblCtcContactInfo.ContactID = tblCtcContact.ContactID" & _
                       " INNER JOIN tblCtcRoles ON tblCtcContactInfo.RoleID = tblCtcRoles.RoleID" & _
                       " INNER JOIN tblCtcRoles AnyRole1 ON tblCtcRoles.PersonID = AnyRole1.PersonID"
              sqlWhere = "AnyRole1.RoleID=" & ForRoleID
            Else
              sqlFrom = "tblCtcContactInfo INNER JOIN tblCtcContact ON tblCtcContactInfo.ContactID = tblCtcContact.ContactID" & _
                       " INNER JOIN tblCtcRoles ON tblCtcContactInfo.RoleID = tblCtcRoles.RoleID" & _
                       " INNER JOIN tblCtcRoles AnyRole1 ON tblCtcRoles.PersonID = AnyRole1.PersonID" & _
                              " LEFT OUTER JOIN (SELECT ContactID FROM tblCtcContactSecurity WHERE Permission=" & draraVel.Permission.View & " AND " & HttpContext.Current.Session("RecipientString") & ") SecChk ON tblCtcContact.ContactID = SecChk.ContactID " & _
                              "LEFT OUTER JOIN (SELECT tblCtcContactInfo.ContactID FROM tblCtcContactInfo INNER JOIN " & _
                              "tblCtcRoles ON tblCtcContactInfo.RoleID = tblCtcRoles.RoleID INNER JOIN " & _
                              "tblCtcRoles AnyRole ON tblCtcRoles.PersonID = AnyRole.PersonID WHERE AnyRole.RoleID=" & CurrentRoleID & ") RoleChk " & _
                              "ON tblCtcContact.ContactID = RoleChk.ContactID"
              sqlWhere = "(RoleChk.ContactID IS NOT NULL OR SecChk.ContactID IS NOT NULL) AND AnyRole1.RoleID=" & ForRoleID
            End If

          Else
            sqlFrom = "tblCtcContact LEFT OUTER JOIN (SELECT ContactID FROM tblCtcContactSecurity WHERE Permission=" & draraVel.Permission.View & " AND " & HttpContext.Current.Session("RecipientString") & ") SecChk ON tblCtcContact.ContactID = SecChk.ContactID " & _
                            "LEFT OUTER JOIN (SELECT tblCtcContactInfo.ContactID FROM tblCtcContactInfo INNER JOIN " & _
                            "tblCtcRoles ON tblCtcContactInfo.RoleID = tblCtcRoles.RoleID INNER JOIN " & _
                            "tblCtcRoles AnyRole ON tblCtcRoles.PersonID = AnyRole.PersonID " & _
                            "WHERE AnyRole.RoleID=" & CurrentRoleID & ") RoleChk ON tblCtcContact.ContactID = RoleChk.ContactID"
            sqlWhere = "(RoleChk.ContactID IS NOT NULL OR SecChk.ContactID IS NOT NULL)"
          End If

      End Select

      ' The date filter is prefixed with AND only when it is non-empty, so an open range adds
      ' nothing.
      DateFilterStr = _GenDateFilter(FromDate, ToDate, DtFilter)
      If Len(DateFilterStr) > 0 Then
        DateFilterStr = " AND " & DateFilterStr
      End If

      If Len(sqlWhere) > 0 Then
        sqlWhere &= DateFilterStr
      End If

      sqlWhere &= " AND tblCtcContact.Medium=" & SQLQuotes(Medium)

      If Len(OStatus) > 0 Then
        Dim sb As String = String.Empty
        dRows = Split(OStatus, "|")
        For i = 0 To UBound(dRows)
          If Len(dRows(i)) > 0 Then
            sb &= SQLQuotes(dRows(i)) & ","
          End If
        Next
        If Len(sb) > 0 Then sqlWhere &= " AND tblCtcContact.OStatus IN (" & Left(sb, Len(sb) - 1) & ") "
      End If

      If Len(ExcludeOStatus) > 0 Then
        Dim sb As String = String.Empty
        dRows = Split(ExcludeOStatus, "|")
        For j = 0 To UBound(dRows)
          If Len(dRows(j)) > 0 Then
            sb &= SQLQuotes(dRows(j)) & ","
          End If
        Next
        If Len(sb) > 0 Then sqlWhere &= " AND tblCtcContact.OStatus NOT IN (" & Left(sb, Len(sb) - 1) & ") "
      End If

      If Len(ProjectID) > 0 Then sqlWhere &= " AND tblCtcContact.ProjectID=" & SQLQuotes(ProjectID)
      If Len(Job) > 0 Then sqlWhere &= " AND tblCtcContact.Job=" & SQLQuotes(Job)
      If Len(Misc) > 0 Then sqlWhere &= " AND tblCtcContact.Misc=" & SQLQuotes(Misc)

      ' Outputs are passed through SanitizeField as in GenCRListSQL3.
      sqlFields = SanitizeField(SelectFields)
      sqlOrderBy = SanitizeField(OrderBy)

      Return True
    End Function

    ''' <summary>
    ''' Runs GenCRPrivateListSQL and fills DT. Unlike GetCRList2 it takes no select list, because
    ''' the private query fixes its own columns.
    ''' </summary>
    Function GetCRPrivateList(FromDate As DateTime, ToDate As DateTime, Medium As String, ForRoleID As Integer, ProjectID As String, Job As String, Misc As String, OStatus As String, ExcludeOStatus As String, ByRef DT As DataTable, _
                              Optional SecModel As SecurityModel = SecurityModel.ParticipantNTarget, _
                              Optional DtFilter As DateFilterType = DateFilterType.TargetDateOnly, _
                              Optional OrderBy As String = "ISNULL(tblCtcContact.TargetDate, tblCtcContact.CreatedDate)", Optional MaxRecordsReturned As Integer = 500, _
                              Optional ByRef ErrMsg As String = "") As Integer
      GetCRPrivateList = ExecSQLDR(GenCRPrivateListSQL(FromDate, ToDate, Medium, ForRoleID, ProjectID, Job, Misc, OStatus, ExcludeOStatus, SecModel, DtFilter, OrderBy, MaxRecordsReturned, ErrMsg), DT)
    End Function

    ''' <summary>
    ''' Builds the complement of the visible list: records of ForRoleID's person that the current
    ''' user neither takes part in nor may view. Each row carries PrivateEventText as Subject and
    ''' ZFlag 2. The column order matches the visible part of GetCompleteEventCRList2, so the two
    ''' queries can be combined with UNION ALL.
    ''' </summary>
    Friend Function GenCRPrivateListSQL(FromDate As DateTime, ToDate As DateTime, Medium As String, ForRoleID As Integer, ProjectID As String, Job As String, Misc As String, OStatus As String, ExcludeOStatus As String, _
                              Optional SecModel As SecurityModel = SecurityModel.ParticipantNTarget, _
                              Optional DtFilter As DateFilterType = DateFilterType.TargetDateOnly, _
                              Optional OrderBy As String = "ISNULL(tblCtcContact.TargetDate, tblCtcContact.CreatedDate)", Optional MaxRecordsReturned As Integer = 500, _
                              Optional ByRef ErrMsg As String = "") As String
      Dim sqlStr As String = ""

      ' Both dates are required here, unlike in GenCRListSQL3, so every filter type yields a date
      ' condition for the unconditional AND below.
      If CheckNothing(FromDate, DBType.DBDateTime) Or CheckNothing(ToDate, DBType.DBDateTime) Or Len(Medium) = 0 Then
        ErrMsg &= "FromDate, ToDate and Medium fields are required."
        Return ""
      End If

      Dim sqlFrom As String = String.Empty
      Dim sqlWhere As String = String.Empty
      Dim dRows() As String
      Dim DateFilterStr As String = String.Empty
      Dim CurrentRoleID As Integer
      Select Case SecModel
        Case SecurityModel.TargetOnly
          ' TargetOnly with a role: the person takes part and the user has no View permission.
          ' Without a role: any record without View permission.
          If ForRoleID > 0 Then
            sqlFrom = "FROM tblCtcContactInfo INNER JOIN tblCtcContact ON tblCtcContactInfo.ContactID = tblCtcContact.ContactID" & _
                        " INNER JOIN tblCtcRoles ON tblCtcContactInfo.RoleID = tblCtcRoles.RoleID" & _
                        " INNER JOIN tblCtcRoles AnyRole1 ON tblCtcRoles.PersonID = AnyRole1.PersonID" & _
                        " LEFT OUTER JOIN (SELECT ContactID FROM tblCtcContactSecurity WHERE Permission=" & draraVel.Permission.View & " AND " & HttpContext.Current.Session("RecipientString") & ") SecChk ON tblCtcContact.ContactID = SecChk.ContactID"
            DateFilterStr = "SecChk.ContactID IS NULL AND AnyRole1.RoleID=" & ForRoleID
          Else
            sqlFrom = "FROM tblCtcContact LEFT OUTER JOIN (SELECT ContactID FROM tblCtcContactSecurity WHERE Permission=" & draraVel.Permission.View & " AND " & HttpContext.Current.Session("RecipientString") & ") SecChk ON tblCtcContact.ContactID = SecChk.ContactID"
            DateFilterStr = "SecChk.ContactID IS NULL"
          End If

        Case SecurityModel.ParticipantNTarget
          CurrentRoleID = draraVel.GetCurrentRoleID(draraVelPickerTextBox.PickerType.PickOrganisation)
          If ForRoleID > 0 Then

            If CurrentRoleID = ForRoleID Then
              'can't have pvt event for own role.
              Return ""
            Else
              sqlFrom = "FROM tblCtcContactInfo INNER JOIN tblCtcContact ON tblCtcContactInfo.ContactID = tblCtcContact.ContactID" & _
                       " INNER JOIN tblCtcRoles ON tblCtcContactInfo.RoleID = tblCtcRoles.RoleID" & _
                       " INNER JOIN tblCtcRoles AnyRole1 ON tblCtcRoles.PersonID = AnyRole1.PersonID" & _
                              " LEFT OUTER JOIN (SELECT ContactID FROM tblCtcContactSecurity WHERE Permission=" & draraVel.Permission.View & " AND " & HttpContext.Current.Session("RecipientString") & ") SecChk ON tblCtcContact.ContactID = SecChk.ContactID " & _
                              "LEFT OUTER JOIN (SELECT tblCtcContactInfo.ContactID FROM tblCtcContactInfo INNER JOIN " & _
                              "tblCtcRoles ON tblCtcContactInfo.RoleID = tblCtcRoles.RoleID INNER JOIN " & _
                              "tblCtcRoles AnyRole ON tblCtcRoles.PersonID = AnyRole.PersonID WHERE AnyRole.RoleID=" & CurrentRoleID & ") RoleChk " & _
                              "ON tblCtcContact.ContactID = RoleChk.ContactID"
              ' Private means neither check passed: none of the current user's roles takes part,
              ' and the user has no View permission.
              DateFilterStr = "RoleChk.ContactID IS NULL AND SecChk.ContactID IS NULL AND AnyRole1.RoleID=" & ForRoleID
            End If

          Else
            sqlFrom = "FROM tblCtcContact LEFT OUTER JOIN (SELECT ContactID FROM tblCtcContactSecurity WHERE Permission=" & draraVel.Permission.View & " AND " & HttpContext.Current.Session("RecipientString") & ") SecChk ON tblCtcContact.ContactID = SecChk.ContactID " & _
                     "LEFT OUTER JOIN (SELECT tblCtcContactInfo.ContactID FROM tblCtcContactInfo INNER JOIN " & _
                     "tblCtcRoles ON tblCtcContactInfo.RoleID = tblCtcRoles.RoleID INNER JOIN " & _
                     "tblCtcRoles AnyRole ON tblCtcRoles.PersonID = AnyRole.PersonID " & _
                     "WHERE AnyRole.RoleID=" & CurrentRoleID & ") RoleChk ON tblCtcContact.ContactID = RoleChk.ContactID"
            DateFilterStr = "RoleChk.ContactID IS NULL AND SecChk.ContactID IS NULL"
          End If

      End Select
      DateFilterStr &= " AND " & _GenDateFilter(FromDate, ToDate, DtFilter)
      DateFilterStr &= " AND tblCtcContact.Medium=" & SQLQuotes(Medium)

      Dim sb As String
      Dim i As Integer
      If Len(OStatus) > 0 Then
        sb = String.Empty
        dRows = Split(OStatus, "|")
        For i = 0 To UBound(dRows)
          If Len(dRows(i)) > 0 Then
            sb &= SQLQuotes(dRows(i)) & ","
          End If
        Next
        If Len(sb) > 0 Then DateFilterStr &= " AND tblCtcContact.OStatus IN (" & Left(sb, Len(sb) - 1) & ") "
      End If

      Dim j As Integer
      If Len(ExcludeOStatus) > 0 Then
        sb = String.Empty
        dRows = Split(ExcludeOStatus, "|")
        For j = 0 To UBound(dRows)
          If Len(dRows(j)) > 0 Then
            sb &= SQLQuotes(dRows(j)) & ","
          End If
        Next
        If Len(sb) > 0 Then DateFilterStr &= " AND tblCtcContact.OStatus NOT IN (" & Left(sb, Len(sb) - 1) & ") "
      End If

      If Len(ProjectID) > 0 Then DateFilterStr &= " AND tblCtcContact.ProjectID=" & SQLQuotes(ProjectID)
      If Len(Job) > 0 Then DateFilterStr &= " AND tblCtcContact.Job=" & SQLQuotes(Job)
      If Len(Misc) > 0 Then DateFilterStr &= " AND tblCtcContact.Misc=" & SQLQuotes(Misc)

      OrderBy = SanitizeField(OrderBy)

      ' Fixed columns. CreatedDate is included so the list lines up with the visible query in
      ' GetCompleteEventCRList2, and ZFlag 2 marks these rows as placeholders.
      sqlStr = "SELECT TOP " & MaxRecordsReturned & " tblCtcContact.ContactID, " & _
               "tblCtcContact.TargetDate, tblCtcContact.CreatedDate, tblCtcContact.EndDate, " & _
               SQLQuotes(PrivateEventText) & " AS Subject, tblCtcContact.OStatus, 2 AS ZFlag " & _
               sqlFrom & " WHERE " & DateFilterStr & IIf(Len(OrderBy) > 0, " ORDER BY " & OrderBy, "")

      Return sqlStr
    End Function

    ''' <summary>
    ''' Returns visible and private calendar records in one result: the visible query tagged ZFlag
    ''' 1, then UNION ALL, then the private query tagged ZFlag 2, then one ORDER BY over both.
    ''' Category filters only the visible part.
    ''' </summary>
    Friend Function GetCompleteEventCRList2(FromDate As DateTime, ToDate As DateTime, ForRoleID As Integer, ProjectID As String, OStatus As String, ExcludeOStatus As String, Category As String, ByRef DT As DataTable, _
                                        Optional SecModel As SecurityModel = SecurityModel.ParticipantNTarget, _
                                        Optional DtFilter As DateFilterType = DateFilterType.TgtNEndDtNULLStart, _
                                        Optional OrderBy As String = "tblCtcContact.TargetDate, tblCtcContact.CreatedDate", Optional MaxRecordsReturned As Integer = 500, _
                                        Optional ByRef ErrMsg As String = "") As Integer
      Dim sql(4) As String
      ' The select list matches the private query's column order. OrderBy is Nothing for each
      ' half, so ordering is left to the ORDER BY added after the union.
      sql(0) = GenCRListSQL3(FromDate, ToDate, Nothing, "Calendar", ForRoleID, ProjectID, Nothing, Nothing, OStatus, ExcludeOStatus, Category, SecModel, DtFilter, _
                                  "tblCtcContact.ContactID, tblCtcContact.TargetDate, tblCtcContact.CreatedDate, tblCtcContact.EndDate, tblCtcContact.Subject, tblCtcContact.OStatus, 1 AS ZFlag", _
                              Nothing, MaxRecordsReturned, ErrMsg)
      sql(1) = " UNION ALL "
      ' TOP MaxRecordsReturned applies to each half separately, so up to twice that many rows can
      ' come back.
      sql(2) = GenCRPrivateListSQL(FromDate, ToDate, "Calendar", ForRoleID, ProjectID, Nothing, Nothing, OStatus, ExcludeOStatus, SecModel, DtFilter, Nothing, MaxRecordsReturned, ErrMsg)
      ' No private list (ForRoleID is the current user's own role): the visible records stand alone.
      If Len(sql(2)) = 0 Then sql(1) = ""
      ' The ORDER BY after the union sorts the combined rows; OrderBy defaults to target date,
      ' then created date.
      sql(3) = " ORDER BY "
      sql(4) = OrderBy
      Dim s As String = String.Concat(sql)
      Return ExecSQLDR(s, DT)
    End Function

    ''' <summary>
    ''' Returns the six-week grid around RefDate's month, with weeks starting on Monday. StartDate
    ''' is the Monday on or before the 1st, and EndDate is the grid's 42nd day. Example: a 31-day
    ''' month whose 1st is a Wednesday gives dow 2. StartDate is then two days before the 1st and
    ''' EndDate nine days after the last day, 42 days in all.
    ''' </summary>
    Friend Sub GetVisibleCalRange(RefDate As DateTime, ByRef StartDate As DateTime, ByRef Enddate As DateTime)
      Dim lastDay As DateTime
      Dim CMonth As Short
      Dim CYear As Short
      Dim dow As Short
      Dim MaxDays As Short
      Dim monday As DateTime

      CYear = Year(RefDate)
      CMonth = Month(RefDate)
      MaxDays = Date.DaysInMonth(CYear, CMonth)
      ' Holds the 1st of the month; the starting Monday is derived from it below.
      monday = DateSerial(CYear, CMonth, 1)
      lastDay = DateSerial(CYear, CMonth, MaxDays)
      ' Weekday with Monday as the first day returns 1 for Monday, so dow is the number of days
      ' from that Monday to the 1st, 0 to 6.
      dow = Weekday(monday, FirstDayOfWeek.Monday) - 1 'start week from Monday of given month - standard to display.

      StartDate = DateAdd(DateInterval.Day, -dow, monday)
      ' 42 - (MaxDays + dow) is the number of trailing days needed to fill six full weeks.
      Enddate = DateAdd(DateInterval.Day, 42 - (MaxDays + dow), lastDay)
    End Sub

    ''' <summary>
    ''' Sunday-start version of GetVisibleCalRange: the same 42-day arithmetic, with dow counted
    ''' from Sunday.
    ''' </summary>
    Friend Sub GetVisibleCalRange2(RefDate As DateTime, ByRef StartDate As DateTime, ByRef Enddate As DateTime)
      Dim lastDay As DateTime
      Dim CMonth As Short
      Dim CYear As Short
      Dim dow As Short
      Dim MaxDays As Short
      Dim Sunday As DateTime

      CYear = Year(RefDate)
      CMonth = Month(RefDate)
      MaxDays = Date.DaysInMonth(CYear, CMonth)
      Sunday = DateSerial(CYear, CMonth, 1)
      lastDay = DateSerial(CYear, CMonth, MaxDays)
      dow = Weekday(Sunday, FirstDayOfWeek.Sunday) - 1 'start week from Sunday of given month.

      StartDate = DateAdd(DateInterval.Day, -dow, Sunday)
      Enddate = DateAdd(DateInterval.Day, 42 - (MaxDays + dow), lastDay)
    End Sub

    ''' <summary>
    ''' Lists the distinct target and end date pairs of calendar records that ForRoleID's person
    ''' takes part in. No permission check is made, because only the person's own participation
    ''' counts. A ForRoleID below 1 means the current role. Returns 0 with ErrMsg set when either
    ''' date is missing.
    ''' </summary>
    Friend Function GetDatesWithEvents(ForRoleID As Integer, FromDate As DateTime, ToDate As DateTime, OStatus As String, ExcludeOStatus As String, ByRef dt As DataTable, Optional DateFilter As DateFilterType = DateFilterType.TgtNEndDtNULLStart, Optional ByRef ErrMsg As String = "") As Integer
      Dim Medium As String = "Calendar"
      If CheckNothing(FromDate, DBType.DBDateTime) Or CheckNothing(ToDate, DBType.DBDateTime) Then
        ErrMsg &= "FromDate, ToDate fields are required."
        Exit Function
      End If

      Dim sqlStr As String
      Dim sqlField As String
      Dim sqlOrderBy As String
      Dim dRows() As String
      Dim i, j As Integer

      ' IIf evaluates both branches, so GetCurrentRoleID runs even when ForRoleID is supplied.
      ForRoleID = IIf(ForRoleID < 1, draraVel.GetCurrentRoleID(draraVelPickerTextBox.PickerType.PickOrganisation), ForRoleID)
      Dim sqlBaseFrom, sqlBaseWhere As String
      sqlBaseFrom = "FROM tblCtcContactInfo INNER JOIN tblCtcContact ON tblCtcContactInfo.ContactID = tblCtcContact.ContactID INNER JOIN tblCtcRoles ON tblCtcContactInfo.RoleID = tblCtcRoles.RoleID INNER JOIN tblCtcRoles AnyRole1 ON tblCtcRoles.PersonID = AnyRole1.PersonID"
      sqlBaseWhere = "AnyRole1.RoleID=" & ForRoleID
      ' The role condition was set on the line above, so the date filter is always attached.
      If Len(sqlBaseWhere) > 0 Then
        sqlBaseWhere &= " AND " & _GenDateFilter(FromDate, ToDate, DateFilter)
      End If

      sqlBaseWhere &= " AND tblCtcContact.Medium=" & SQLQuotes(Medium)

      If Len(OStatus) > 0 Then
        Dim sb As String = String.Empty
        dRows = Split(OStatus, "|")
        For i = 0 To UBound(dRows)
          If Len(dRows(i)) > 0 Then
            sb &= SQLQuotes(dRows(i)) & ","
          End If
        Next
        If Len(sb) > 0 Then sqlBaseWhere &= " AND tblCtcContact.OStatus IN (" & Left(sb, Len(sb) - 1) & ") "
      End If

      If Len(ExcludeOStatus) > 0 Then
        Dim sb As String = String.Empty
        dRows = Split(ExcludeOStatus, "|")
        For j = 0 To UBound(dRows)
          If Len(dRows(j)) > 0 Then
            sb &= SQLQuotes(dRows(j)) & ","
          End If
        Next
        If Len(sb) > 0 Then sqlBaseWhere &= " AND tblCtcContact.OStatus NOT IN (" & Left(sb, Len(sb) - 1) & ") "
      End If

      ' DISTINCT over the pair merges records that share both dates. Two records on the same day
      ' at different times still give two rows.
      sqlField = "DISTINCT TargetDate, EndDate"
      sqlOrderBy = "TargetDate"
      sqlStr = "SELECT " & sqlField & " " & sqlBaseFrom & " WHERE " & sqlBaseWhere & IIf(Len(sqlOrderBy) > 0, " ORDER BY " & sqlOrderBy, "")

      Return ExecSQLDR(sqlStr, dt)
    End Function

    ''' <summary>
    ''' Builds a pipe-separated list of every day in the visible grid that has a calendar event with
    ''' status P for RoleID's person, each day formatted dd MMM yyyy. A multi-day event marks each
    ''' day from its target date to its end date.
    ''' </summary>
    Friend Function GenEventDatesList(RefDate As DateTime, RoleID As Integer, Optional ByRef ErrMsg As String = "") As String
      Dim DateList As String
      Dim dt As DataTable
      Dim i As Short
      Dim j As Short
      Dim Sdate As DateTime
      Dim Edate As DateTime
      Dim SD As String
      Dim SD1EDate As DateTime

      GenEventDatesList = ""
      dt = Nothing
      DateList = String.Empty
      ' SD1EDate receives the grid's end. Sdate is reused below as each row's start day.
      GetVisibleCalRange(RefDate, Sdate, SD1EDate)

      ' Only status P is requested, and no status is excluded.
      GetDatesWithEvents(RoleID, Sdate, SD1EDate, "P", Nothing, dt, DateFilter:=DateFilterType.TgtNEndDtNULLStart, ErrMsg:=ErrMsg)

      For i = 0 To (dt.Rows.Count - 1)
        ' Formatting and then converting back to DateTime strips the time, so the day count below
        ' uses whole dates. A missing EndDate falls back to the target day.
        Sdate = Format(NZDate(dt.Rows(i).Item("TargetDate"), Nothing), "dd MMM yyyy")
        Edate = Format(NZDate(dt.Rows(i).Item("EndDate"), Sdate), "dd MMM yyyy")

        ' Example: target on the 3rd at 15:00 and end on the 5th at 09:00 → DateDiff is 2, j runs
        ' 0 to 2, and the 3rd, 4th and 5th are listed.
        For j = 0 To DateDiff(DateInterval.Day, Sdate, Edate, FirstDayOfWeek.Sunday)
          SD = Format(DateAdd(DateInterval.Day, j, Sdate), "dd MMM yyyy")
          ' A day already present is skipped. The check searches the pipe-joined list for the
          ' formatted text.
          If InStr("|" & DateList, SD) < 1 Then DateList &= SD & "|"
        Next
      Next


      ' Left drops the trailing pipe; an empty list returns an empty string.
      If Len(DateList) > 0 Then GenEventDatesList = Left(DateList, Len(DateList) - 1)
    End Function

    ''' <summary>
    ''' Same as the RefDate overload, but over the fixed range set by the two literals below instead
    ''' of the visible grid.
    ''' </summary>
    Friend Function GenEventDatesList(RoleID As Integer, Optional ByRef ErrMsg As String = "") As String
      Dim DateList As String
      Dim dt As DataTable
      Dim i As Integer
      Dim j As Integer
      Dim Sdate As DateTime
      Dim Edate As DateTime
      Dim SD As String
      Dim SD1EDate As DateTime
      GenEventDatesList = ""
      Sdate = #1/1/2000#
      SD1EDate = #12/31/2010#
      dt = Nothing
      DateList = String.Empty
      GetDatesWithEvents(RoleID, Sdate, SD1EDate, "P", Nothing, dt, DateFilter:=DateFilterType.TgtNEndDtNULLStart, ErrMsg:=ErrMsg)

      For i = 0 To (dt.Rows.Count - 1)
        Sdate = Format(NZDate(dt.Rows(i).Item("TargetDate"), Nothing), "dd MMM yyyy")
        Edate = Format(NZDate(dt.Rows(i).Item("EndDate"), Sdate), "dd MMM yyyy")

        For j = 0 To DateDiff(DateInterval.Day, Sdate, Edate, FirstDayOfWeek.Sunday)
          SD = Format(DateAdd(DateInterval.Day, j, Sdate), "dd MMM yyyy")
          If InStr("|" & DateList, SD) < 1 Then DateList &= SD & "|"
        Next
      Next
      If Len(DateList) > 0 Then GenEventDatesList = Left(DateList, Len(DateList) - 1)
    End Function

    ''' <summary>
    ''' Adds a SpecialSingleDate with the HasEvents and HasEventsOM style names to spDates for each
    ''' entry of a pipe-separated list. Entries NZDate cannot turn into a date are skipped,
    ''' including the single empty entry produced by an empty list.
    ''' </summary>
    Friend Sub PopulateSPDates(DateList As String, ByRef spDates As SpecialDates)
      Dim d As Array
      Dim SpecDate As DateTime
      Dim i As Short

      ''Unselected Events
      d = Split(DateList, "|")
      For i = 0 To d.Length - 1
        SpecDate = NZDate(d(i), Nothing)
        If SpecDate <> Nothing Then
          spDates.xDates.Add(New SpecialSingleDate(SpecDate, Nothing, "", "HasEvents", "HasEventsOM", ""))
        End If
      Next

    End Sub

#End Region

#Region "Common & General"

    ''' <summary>
    ''' Turns a date range and a filter type into a WHERE fragment. strAnd is " AND " only when both
    ''' dates are set, so with one bound only that condition appears, and with neither the result is
    ''' empty. Starts must be before ToDate, while ends or starts must be on or after FromDate.
    ''' </summary>
    Private Function _GenDateFilter(FromDate As DateTime, ToDate As DateTime, DtFilter As DateFilterType) As String
      Dim sqlStr As String = ""
      Dim IsFromDate As Boolean = CheckNothing(FromDate, DBType.DBDateTime)
      Dim IsToDate As Boolean = CheckNothing(ToDate, DBType.DBDateTime)
      Dim strAnd As String = IIf(IsFromDate Or IsToDate, "", " AND ")

      Select Case DtFilter
        Case DateFilterType.TargetDateOnly 'time filter for target date only, most used for querying events.
          ' Example: FromDate the 1st, ToDate the 8th → TargetDate<the 8th AND TargetDate>=the
          ' 1st, which covers seven days.
          sqlStr = IIf(IsToDate, "", "tblCtcContact.TargetDate<" & SQLQuotes(ToDate, DBType.DBDateTime)) & strAnd & _
                      IIf(IsFromDate, "", "tblCtcContact.TargetDate>=" & SQLQuotes(FromDate, DBType.DBDateTime))

        Case DateFilterType.TargetNEndDate  'time filter for target & end dates explicitly, most used for querying tasks.
          ' Overlap test on the explicit dates: the record starts before ToDate and ends on or
          ' after FromDate. A NULL EndDate fails the comparison and drops the record.
          sqlStr = IIf(IsToDate, "", "tblCtcContact.TargetDate<" & SQLQuotes(ToDate, DBType.DBDateTime)) & strAnd & _
                      IIf(IsFromDate, "", "tblCtcContact.EndDate>=" & SQLQuotes(FromDate, DBType.DBDateTime))

        Case DateFilterType.TgtNEndDtNULLForever 'time filter for target & end dates explicitly or target date falls within the range and end date is NULL
          ' As above, but a NULL EndDate counts as open-ended, so a record that started before
          ' ToDate matches however long ago it began.
          sqlStr = IIf(IsToDate, "", "tblCtcContact.TargetDate<" & SQLQuotes(ToDate, DBType.DBDateTime)) & strAnd & _
                      IIf(IsFromDate, "", "(tblCtcContact.EndDate>=" & SQLQuotes(FromDate, DBType.DBDateTime) & " OR tblCtcContact.EndDate IS NULL)")

        Case DateFilterType.TgtNEndDtNULLStart 'time filter for target & end dates explicitly; an empty end date falls back to the target date
          ' A NULL EndDate is replaced by TargetDate, which turns the record into a single point.
          ' Example: for the range 1st to 8th, a record on the last day of the previous month with
          ' no end is excluded, while one ending on the 2nd is included.
          sqlStr = IIf(IsToDate, "", "tblCtcContact.TargetDate<" & SQLQuotes(ToDate, DBType.DBDateTime)) & strAnd & _
                      IIf(IsFromDate, "", "ISNULL(tblCtcContact.EndDate, tblCtcContact.TargetDate)>=" & SQLQuotes(FromDate, DBType.DBDateTime))

        'time filter on the actual start date, falling back to the target date
        Case DateFilterType.TgtDateOnly_Smart
          ' ActualStartDate, when set, replaces TargetDate on both bounds.
          sqlStr = IIf(IsToDate, "", "ISNULL(tblCtcContact.ActualStartDate, tblCtcContact.TargetDate)<" & SQLQuotes(ToDate, DBType.DBDateTime)) & strAnd & _
                      IIf(IsFromDate, "", "ISNULL(tblCtcContact.ActualStartDate, tblCtcContact.TargetDate)>=" & SQLQuotes(FromDate, DBType.DBDateTime))

        Case DateFilterType.TgtNEndDt_Smart 'time filter for target & end dates implicitly or either one of target & end date to be in the filtered range
          ' Actual dates override the planned ones on each side. A NULL in both end columns fails
          ' the FromDate test.
          sqlStr = IIf(IsToDate, "", "ISNULL(tblCtcContact.ActualStartDate, tblCtcContact.TargetDate)<" & SQLQuotes(ToDate, DBType.DBDateTime)) & strAnd & _
                      IIf(IsFromDate, "", "ISNULL(tblCtcContact.ActualEndDate, tblCtcContact.EndDate)>=" & SQLQuotes(FromDate, DBType.DBDateTime))

        Case DateFilterType.TgtNEndDtNULLForever_Smart 'time filter for target & end dates implicitly or either one of target & end dates in the filtered range or target date falls within the range and end date is NULL
          ' The open-ended test looks only at EndDate, so a record with an ActualEndDate but no
          ' EndDate also passes the FromDate bound.
          sqlStr = IIf(IsToDate, "", "ISNULL(tblCtcContact.ActualStartDate, tblCtcContact.TargetDate)<" & SQLQuotes(ToDate, DBType.DBDateTime)) & strAnd & _
                      IIf(IsFromDate, "", "(ISNULL(tblCtcContact.ActualEndDate, tblCtcContact.EndDate)>=" & SQLQuotes(FromDate, DBType.DBDateTime) & " OR tblCtcContact.EndDate IS NULL)")

        Case DateFilterType.TgtNEndDtNULLStart_Smart 'time filter for target & end dates implicitly; an empty end date falls back to the target date
          ' Ends fall back from ActualEndDate to EndDate to TargetDate.
          sqlStr = IIf(IsToDate, "", "ISNULL(tblCtcContact.ActualStartDate, tblCtcContact.TargetDate)<" & SQLQuotes(ToDate, DBType.DBDateTime)) & strAnd & _
                      IIf(IsFromDate, "", "ISNULL(tblCtcContact.ActualEndDate, ISNULL(tblCtcContact.EndDate, tblCtcContact.TargetDate))>=" & SQLQuotes(FromDate, DBType.DBDateTime))

        Case DateFilterType.CustomTask
          ' The start falls back through ActualStartDate, TargetDate and CreatedDate, so a task
          ' with no dates still has a start. A task with neither end column is open-ended.
          sqlStr = IIf(IsToDate, "", "ISNULL(tblCtcContact.ActualStartDate, ISNULL(tblCtcContact.TargetDate, tblCtcContact.CreatedDate))<" & SQLQuotes(ToDate, DBType.DBDateTime)) & strAnd & _
                      IIf(IsFromDate, "", "(ISNULL(tblCtcContact.ActualEndDate, tblCtcContact.EndDate)>=" & SQLQuotes(FromDate, DBType.DBDateTime) & " OR ISNULL(tblCtcContact.ActualEndDate, tblCtcContact.EndDate) IS NULL)")

        Case DateFilterType.CustomTaskOverdue
          If Not IsToDate Then
            ' Overdue means started and due before ToDate, with EndDate set. With a FromDate, only
            ' tasks whose ActualEndDate is on or after it, or absent, are kept. Example: with
            ' ToDate today, a task due yesterday and without an ActualEndDate matches.
            sqlStr = "ISNULL(tblCtcContact.ActualStartDate, ISNULL(tblCtcContact.TargetDate, tblCtcContact.CreatedDate))<" & SQLQuotes(ToDate, DBType.DBDateTime) & _
                      " AND tblCtcContact.EndDate<" & SQLQuotes(ToDate, DBType.DBDateTime) & " AND (tblCtcContact.EndDate IS NOT NULL)" & strAnd & _
                      IIf(IsFromDate, "", " (tblCtcContact.ActualEndDate>=" & SQLQuotes(FromDate, DBType.DBDateTime) & " OR tblCtcContact.ActualEndDate IS NULL)")
          Else
            ' Without ToDate there is no baseline, so an error is raised instead of a filter being
            ' returned.
            Err.Raise("1234", , "DateFilterType.CustomTaskOverdue requires ToDate to be specified")
          End If

        Case DateFilterType.CustomTaskUpcoming 'entries that end after FromDate
          ' Only FromDate is used; ToDate is ignored, and with no FromDate the filter is empty.
          sqlStr = IIf(IsFromDate, "", "tblCtcContact.EndDate>" & SQLQuotes(FromDate, DBType.DBDateTime))
      End Select

      Return sqlStr
    End Function

    ''' <summary>
    ''' Reads the permission rows of a temp record. With InclSecDescription, each permission is
    ''' joined to its description in the Permission lookup, and lookup key 3 is left out.
    ''' </summary>
    Function GetTempSecurity(TempCID As Integer, ByRef DT As DataTable, Optional InclSecDescription As Boolean = False) As Integer
      GetTempSecurity = ExecSQLDR(IIf(InclSecDescription, "SELECT Description, Permission, Target FROM tblCtcTempContactSecurity cts INNER JOIN tblCtcLookup cl ON LookupKey = Permission WHERE LookupCat = 'Permission' AND LookupKey <> 3 AND TempCID=" & TempCID & " ORDER BY Permission", "SELECT Permission, Target FROM tblCtcTempContactSecurity WHERE TempCID=" & TempCID & " ORDER BY Permission"), DT)
    End Function

    ''' <summary>
    ''' Sets the target of one permission on a temp record. It updates the existing row, or inserts
    ''' one when no row was updated. The caller needs Security permission on the temp record;
    ''' otherwise the result is False with a message.
    ''' </summary>
    Function TempSecurityUpdate(TempCID As Integer, Permission As draraVel.Permission, Target As String, Optional ByRef ErrMsg As String = "") As Boolean
      If CheckTempPermission(TempCID, draraVel.Permission.Security) Then
        ' ExecSQLNonQuery's affected-row count shows whether the permission row already existed.
        If ExecSQLNonQuery("UPDATE tblCtcTempContactSecurity SET Target=" & SQLQuotes(Target) & " WHERE TempCID=" & TempCID & " AND Permission=" & Permission) > 0 Then
          TempSecurityUpdate = True
        Else
          ' TempSecurityInsert repeats the permission check before inserting.
          TempSecurityUpdate = TempSecurityInsert(TempCID, Permission, Target, ErrMsg)
        End If
      Else
        ErrMsg &= "You do not have enough security privileges to change security."
      End If
    End Function

    Friend Function TempSecurityInsert(TempCID As Integer, Permission As draraVel.Permission, Target As String, Optional ByRef ErrMsg As String = "") As Boolean
      If CheckTempPermission(TempCID, draraVel.Permission.Security) Then
        If ExecSQLNonQuery("INSERT INTO tblCtcTempContactSecurity (TempCID, Permission, Target) VALUES (" & TempCID & ", " & Permission & ", " & SQLQuotes(Target) & ")") > 0 Then
          TempSecurityInsert = True
        End If
      Else
        ErrMsg &= "You do not have enough security privileges to change security."
      End If
    End Function

    ''' <summary>
    ''' Copies permission targets from one temp record onto the matching permission rows of another,
    ''' rewriting any creator token to the current user on the way. Only rows that already exist on
    ''' the target record are updated. CloneAll copies every permission; otherwise only Permission
    ''' is copied. Security permission is required on both records, and And evaluates both checks.
    ''' </summary>
    Friend Function TempCloneSecurity(FromTempCID As Integer, ToTempCID As Integer, Permission As draraVel.Permission, Optional CloneAll As Boolean = False, Optional ErrMsg As String = "") As Boolean
      If CheckTempPermission(FromTempCID, draraVel.Permission.Security) And CheckTempPermission(ToTempCID, draraVel.Permission.Security) Then
        ' tctcs is the target record's row and tctcsF the source row with the same permission.
        If ExecSQLNonQuery("UPDATE tctcs SET tctcs.Target = " & GenCreatorParserSQL("tctcsF.Target") & " FROM tblCtcTempContactSecurity tctcs INNER JOIN tblCtcTempContactSecurity tctcsF ON tctcs.Permission = tctcsF.Permission WHERE tctcsF.TempCID = " & FromTempCID & " AND tctcs.TempCID = " & ToTempCID & IIf(CloneAll, "", " AND tctcs.Permission = " & Permission)) > 0 Then
          TempCloneSecurity = True
        End If
      Else
        ErrMsg &= "You do not have enough security privileges to change security."
      End If
    End Function

    Private Function GetTempRecCnt(TempCID As Integer) As Integer
      'count the roles attached to the temp contact record, otherwise return zero
      Return NZInt(ExecSQLScalar("SELECT COUNT(TempContactInfoID) AS RecCnt FROM tblCtcTempContactInfo GROUP BY TempCID HAVING TempCID=" & TempCID), 0)
    End Function

    ''' <summary>
    ''' True when this exact role is listed on the temp record. Unlike IsTempParticipant, other
    ''' roles of the same person do not count.
    ''' </summary>
    Function TempIsRoleReminded(TempCID As Integer, RoleID As Integer, Optional ByRef ErrMsg As String = "") As Boolean
      Return NZInt(ExecSQLScalar("SELECT TOP 1 RoleID FROM tblCtcTempContactInfo WHERE TempCID = " & TempCID & " AND RoleID = " & RoleID), 0) > 0
    End Function

    ''' <summary>
    ''' Same check for a login, using the role condition that GetRolecipientString2 builds for it.
    ''' </summary>
    Function TempIsLoginIDReminded(TempCID As Integer, LoginID As Integer, Optional ByRef ErrMsg As String = "") As Boolean
      Return NZInt(ExecSQLScalar("SELECT TOP 1 RoleID FROM tblCtcTempContactInfo WHERE TempCID = " & TempCID & " AND " & draraVel.GetRolecipientString2(LoginID, -1)), 0) > 0
    End Function

    ''' <summary>
    ''' Returns the live record's status, or an empty string with ErrMsg set when the user neither
    ''' has View permission nor takes part.
    ''' </summary>
    Function GetCRStatus(CID As Integer, Optional ByRef ErrMsg As String = "") As String
      GetCRStatus = ""
      If Not CheckPermission(CID, draraVel.Permission.View) Then
        ErrMsg &= "You do not have the correct permissions to view this record (" & CID & ")"
      Else
        GetCRStatus = ExecSQLScalar("SELECT OStatus FROM tblCtcContact WHERE ContactID = " & CID)
      End If
    End Function

    ''' <summary>
    ''' Reads the live record's fields when the user may view it. Otherwise returns 0 with ErrMsg
    ''' set.
    ''' </summary>
    Function GetCR(CID As Integer, ByRef dt As DataTable, Optional ByRef ErrMsg As String = "") As Integer
      If Not CheckPermission(CID, draraVel.Permission.View) Then
        ErrMsg &= "You do not have the correct permissions to view this record (" & CID & ")"
      Else
        GetCR = ExecSQLDR("SELECT ContactID, Medium, Subject, Message, URL, Direction, ProjectID, Job, Amount, Misc, InfoID, FileID, ReportID, OStatus, RoleTag, FilterCond, FilterRoleTag, FromAddress, BCCAddress, TargetDate, EndDate, ActualStartDate, ActualEndDate, Category FROM tblCtcContact WHERE ContactID = " & CID, dt)
      End If
    End Function

    ''' <summary>
    ''' Returns the child records, whose OContactID points at CID; permission is checked on the
    ''' parent only.
    ''' </summary>
    Function GetCRsForParentCR(CID As Integer, ByRef dt As DataTable, Optional ByRef ErrMsg As String = "") As Integer
      If Not CheckPermission(CID, draraVel.Permission.View) Then
        ErrMsg &= "You do not have the correct permissions to view this record (" & CID & ")"
      Else
        GetCRsForParentCR = ExecSQLDR("SELECT ContactID, OContactID, Medium, Subject, Message, URL, Direction, ProjectID, Job, Amount, Misc, InfoID, FileID, ReportID, OStatus, RoleTag, FilterCond, FilterRoleTag, FromAddress, BCCAddress, TargetDate, EndDate, ActualStartDate, ActualEndDate, Category FROM tblCtcContact WHERE OContactID = " & CID, dt)
      End If
    End Function

    ''' <summary>
    ''' Returns the participants of a live record, with each role's person display name,
    ''' organisation, department and designation.
    ''' </summary>
    Function GetCRCtcInfo(CID As Integer, ByRef dt As DataTable, Optional ByRef ErrMsg As String = "") As Integer
      If Not CheckPermission(CID, draraVel.Permission.View) Then
        ErrMsg &= "You do not have the correct permissions to view this record (" & CID & ")"
      Else
        GetCRCtcInfo = ExecSQLDR("SELECT dbo.tblCtcContactInfo.ContactInfoID, dbo.tblCtcPersons.DisplayName, dbo.tblCtcRoles.RoleID, dbo.tblCtcRoles.Organisation, dbo.tblCtcRoles.Department, dbo.tblCtcRoles.Designation " & _
                                 "FROM dbo.tblCtcContactInfo INNER JOIN dbo.tblCtcRoles ON dbo.tblCtcContactInfo.RoleID = dbo.tblCtcRoles.RoleID INNER JOIN dbo.tblCtcPersons ON dbo.tblCtcRoles.PersonID = dbo.tblCtcPersons.PersonID " & _
                                 "WHERE ContactID = " & CID, dt)
      End If
    End Function

    ''' <summary>
    ''' Live-table counterpart of GetTempSecurity; no permission check is made here.
    ''' </summary>
    Function GetSecurity(CID As Integer, ByRef DT As DataTable, Optional InclSecDescription As Boolean = False) As Integer
      GetSecurity = ExecSQLDR(IIf(InclSecDescription, "SELECT Description, Permission, Target FROM tblCtcContactSecurity cts INNER JOIN tblCtcLookup cl ON LookupKey = Permission WHERE LookupCat = 'Permission' AND LookupKey <> 3 AND ContactID=" & CID & " ORDER BY Permission", "SELECT Permission, Target FROM tblCtcContactSecurity WHERE ContactID=" & CID & " ORDER BY Permission"), DT)
    End Function

    Private Function GetRecCnt(CID As Integer) As Integer
      'count the roles attached to the contact record, otherwise return zero
      Return NZInt(ExecSQLScalar("SELECT COUNT(ContactInfoID) AS RecCnt FROM tblCtcContactInfo GROUP BY ContactID HAVING ContactID=" & CID), 0)
    End Function

    ''' <summary>
    ''' Categories of one scope, ordered by SortOrder and then by name.
    ''' </summary>
    Function GetCategoriesForScope(Scope As String, ByRef dt As DataTable) As Short
      GetCategoriesForScope = ExecSQLDR("SELECT CategoryID, Category, TabCaption, RelativeURL, SortOrder FROM tblCtcCategories WHERE Scope = " & SQLQuotes(Scope) & " ORDER BY SortOrder, Category", dt)
    End Function

    Function GetAllCategories(ByRef dt As DataTable) As Short
      GetAllCategories = ExecSQLDR("SELECT CategoryID, Category, TabCaption, RelativeURL, SortOrder FROM tblCtcCategories ORDER BY SortOrder, Category", dt)
    End Function

    ''' <summary>
    ''' True while the lock time stored by FlagAsAccessed lies in the future. A missing cache entry
    ''' gives NZDate's Nothing, the minimum date, so the check is False.
    ''' </summary>
    Friend Function CheckIfStillAccessed(ContactID As Integer) As Boolean
      CheckIfStillAccessed = Now < NZDate(HttpContext.Current.Cache("CtcRecLock" & ContactID.ToString), Nothing)
    End Function

    ''' <summary>
    ''' Stores the time at which the checkout stops blocking others: now plus
    ''' RecordLockDurationMSecs. The cache drops the entry one minute after that time, with no
    ''' sliding expiration. Example: 300000 ms → the lock lapses in 5 minutes and the entry is gone
    ''' after 6. The application cache is shared by all sessions, so another user's checkout sees
    ''' it.
    ''' </summary>
    Friend Sub FlagAsAccessed(ContactID As Integer)
      Dim dateadded As DateTime = Date.Now.AddMilliseconds(RecordLockDurationMSecs)
      HttpContext.Current.Cache.Insert("CtcRecLock" & ContactID.ToString, dateadded, Nothing, DateAdd(DateInterval.Minute, 1, dateadded), TimeSpan.Zero)
    End Sub

    ''' <summary>
    ''' Removes the lock time, so CheckIfStillAccessed returns False at once.
    ''' </summary>
    Friend Sub UnflagAsAccessed(ContactID As Integer)
      HttpContext.Current.Cache.Remove("CtcRecLock" & ContactID.ToString)
    End Sub

    ''' <summary>
    ''' Adds RoleID as a participant with no date, channel, remarks or status, and returns the new
    ''' participant row id or 0.
    ''' </summary>
    Function AddAttendee(TempCID As Integer, RoleID As Integer, Optional ErrMsg As String = "") As Integer
      Return TempAddCtcInfoCR(TempCID, RoleID, Nothing, Nothing, Nothing, Nothing, ErrMsg)
    End Function

    ''' <summary>
    ''' Adds each row's RoleID to the temp record; a missing table adds nothing.
    ''' </summary>
    Function AddAttendees(TempCID As Integer, dt As DataTable, Optional ErrMsg As String = "") As Integer
      If dt Is Nothing Then Return 0

      For i = 0 To dt.Rows.Count - 1
        TempAddCtcInfoCR(TempCID, NZInt(dt.Rows(i)("RoleID"), 0), Nothing, Nothing, Nothing, Nothing, ErrMsg)
      Next
    End Function

    ''' <summary>
    ''' Returns the current role. When none exists, it first creates a person and a role, or only a
    ''' role for an existing person. If the role is still missing after that, the failure is logged
    ''' with ErrMsg and the value below 1 is returned.
    ''' </summary>
    Friend Function EnsureCurUserHasRole(Optional ByRef ErrMsg As String = "") As Integer
      EnsureCurUserHasRole = draraVel.GetCurrentRoleID(draraVelPickerTextBox.PickerType.PickOrganisation)
      If EnsureCurUserHasRole < 1 Then
        Dim currentPersonID As Integer = draraVel.GetCurrentPersonID()
        If currentPersonID < 1 Then
          'user is not in contact, add via place holder API
          draraVel.CreatePersonRoleContact2(Nothing, Nothing, Nothing, Nothing, Nothing, GetCurrentDispName(), Nothing, Nothing, Nothing, Nothing, Nothing, GetCurrentLoginID(), "Default", _
                                            Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, _
                                            ErrMsg, draraVel.PersonRoleContactReturn.PersonID)
        Else
          'add role contact for current person via place holder api
          draraVel.CreateRoleContact2(currentPersonID, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, ErrMsg)
        End If
        EnsureCurUserHasRole = draraVel.GetCurrentRoleID(draraVelPickerTextBox.PickerType.PickOrganisation)
        If EnsureCurUserHasRole < 1 Then
          draraVel.ModuleLog("Unable to create user's roleID for calendar. Reason from draraVel: " & ErrMsg, modLogging.SeverityLvl.ErrorLogOnly, False, False)
        End If
      End If
    End Function

    ''' <summary>
    ''' A positive RoleID is returned as it is. Otherwise returns the role id stored in the
    ''' Description of the MyCommonCalendar lookup entry named CommonCalendarName, with the name
    ''' defaulting to RoleID. No entry gives 0.
    ''' </summary>
    Function getCommonCalenderRoleID(RoleID As Integer, CommonCalendarName As String) As Integer
      'wrapper method for other modules 
      If RoleID > 0 Then Return RoleID
      If Len(CommonCalendarName) = 0 Then CommonCalendarName = "RoleID"
      Return NZInt(ExecSQLScalar("SELECT Description FROM tblCtcLookup WHERE LookupCat=N'MyCommonCalendar' AND LookupKey=" & SQLQuotes(CommonCalendarName, DBType.DBStringN)), 0)
    End Function

    ''' <summary>
    ''' Lookup-only form, with no RoleID pass-through.
    ''' </summary>
    Function getCommonCalenderRoleID(Optional CalendarName As String = "RoleID") As Integer
      'wrapper method for modules that need info on the selected calendar
      Return NZInt(ExecSQLScalar("SELECT Description FROM tblCtcLookup WHERE LookupCat=N'MyCommonCalendar' AND LookupKey=" & SQLQuotes(CalendarName, DBType.DBStringN)), 0)
    End Function

    ''' <summary>
    ''' Maps a status description to its lookup key; the module's status fields are initialised
    ''' through it.
    ''' </summary>
    Friend Function GetStatusKey(Description As String) As String
      Return ExecSQLScalar("SELECT TOP 1 LookupKey FROM tblCtcLookup WHERE LookupCat = 'Status' AND Description = " & SQLQuotes(Description, DBType.DBStringN))
    End Function

    ''' <summary>
    ''' Lock length in milliseconds, from the LockDuration entry of CalendarConfig.
    ''' </summary>
    Friend Function GetRecordLockDurationInMSecs() As Integer
      GetRecordLockDurationInMSecs = NZInt(ExecSQLScalar("SELECT TOP 1 Description FROM tblCtcLookup WHERE LookupCat = 'CalendarConfig' AND LookupKey = 'LockDuration'"), 0)
      'default to 5 mins
      GetRecordLockDurationInMSecs = IIf(GetRecordLockDurationInMSecs = 0, 300000, GetRecordLockDurationInMSecs)
    End Function

    ''' <summary>
    ''' Reads FullDayStartTime from CalendarConfig. When the entry is missing or not a date, a 00:00
    ''' entry is inserted for later calls, and this call returns DateTime's default value.
    ''' </summary>
    Function GetFullDayStartTime() As DateTime
      Dim Str As String = NZStr(ExecSQLScalar("SELECT TOP 1 Description FROM tblCtcLookup WHERE LookupCat=N'CalendarConfig' AND LookupKey=N'FullDayStartTime'"), "")
      If Len(Str) > 0 And IsDate(Str) Then
        Return CDate(Str)
      Else
        ExecSQLNonQuery("INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description) VALUES (N'CalendarConfig', N'FullDayStartTime', N'00:00')")
      End If
    End Function

    ''' <summary>
    ''' Same for the end time, except the fallback returns 23:59 and stores that value.
    ''' </summary>
    Function GetFullDayEndTime() As DateTime
      Dim Str As String = NZStr(ExecSQLScalar("SELECT TOP 1 Description FROM tblCtcLookup WHERE LookupCat=N'CalendarConfig' AND LookupKey=N'FullDayEndTime'"), "")
      If Len(Str) > 0 And IsDate(Str) Then
        Return CDate(Str)
      Else
        GetFullDayEndTime = #11:59:00 PM#
        ExecSQLNonQuery("INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description) VALUES (N'CalendarConfig', N'FullDayEndTime', N'23:59')")
      End If
    End Function

    ''' <summary>
    ''' Date format with a space as the separator: day, month number and year, as in d MM yyyy.
    ''' </summary>
    Friend Function GetDTFI() As DateTimeFormatInfo
      GetDTFI = New DateTimeFormatInfo()
      GetDTFI.DateSeparator = " "
      GetDTFI.ShortDatePattern = "d MM yyyy"
    End Function

    Friend Function GenTargetSpecialTagParserSQL(Fieldname As String, PrefixPattern As String, SuffixPattern As String) As String
      GenTargetSpecialTagParserSQL = Replace(" CASE WHEN CHARINDEX(" & SQLQuotes(PrefixPattern) & ", @fld) > 0 THEN REPLACE(@fld, SUBSTRING(@fld, CHARINDEX(" & SQLQuotes(PrefixPattern) & ", @fld), CHARINDEX(" & SQLQuotes(SuffixPattern) & ", SUBSTRING(@fld, CHARINDEX(" & SQLQuotes(PrefixPattern) & ", @fld), LEN(@fld)))), " & SQLQuotes(PrefixPattern & GetCurrentUserName() & SuffixPattern) & ")  ELSE @fld END", "@fld", Fieldname)
    End Function

    Friend Function GenCreatorParserSQL(Fieldname As String) As String
      ' Fixed form for creator tokens written c{…}. Example: a target reading role c{someone}
      ' becomes role c{<current user name>}. The SUBSTRING length is the position of } within the
      ' text starting at c{, so the closing brace is part of what gets replaced.
      GenCreatorParserSQL = Replace(" CASE WHEN CHARINDEX('c{', @fld) > 0 THEN REPLACE(@fld, SUBSTRING(@fld, CHARINDEX('c{', @fld), CHARINDEX('}', SUBSTRING(@fld, CHARINDEX('c{', @fld), LEN(@fld)))), " & SQLQuotes("c{" & GetCurrentUserName() & "}") & ") ELSE @fld END ", "@fld", Fieldname)
    End Function

    ''' <summary>
    ''' Returns the scheme, ://, the host, and a port only when it differs from the scheme's
    ''' default, followed by the application path. Example: https on port 8443 with application /app
    ''' gives the host followed by :8443/app; on port 443 the port is left out.
    ''' </summary>
    Friend Function GetAbsPath(Optional IncAppName As Boolean = True, Optional IncProtocolPortNumMachineAddr As Boolean = True) As String
      GetAbsPath = ""
      With HttpContext.Current.Request
        If IncProtocolPortNumMachineAddr Then
          GetAbsPath = .Url.Scheme & System.Uri.SchemeDelimiter & .Url.Host
          ' Default ports 443 and 80 are omitted from the result.
          If .Url.Scheme = "https" And .Url.Port <> 443 Then
            GetAbsPath &= ":" & .Url.Port
          ElseIf .Url.Scheme = "http" And .Url.Port <> 80 Then
            GetAbsPath &= ":" & .Url.Port
          End If
        End If
        ' Request.ApplicationPath begins with a slash, and is just / for the site root.
        If IncAppName Then GetAbsPath &= .ApplicationPath
      End With
    End Function

    ''' <summary>
    ''' The user may act on a live record when HaveContactPermission grants the permission or when
    ''' any role of the user's person takes part. Or does not short-circuit, so the participant
    ''' query runs every time.
    ''' </summary>
    Function CheckPermission(ContactID As Integer, HasPerm As draraVel.Permission) As Boolean
      Dim RoleID As Integer = draraVel.GetCurrentRoleID(draraVelPickerTextBox.PickerType.PickOrganisation)

      Return draraVel.HaveContactPermission(ContactID, HasPerm) Or IsParticipant(ContactID, RoleID)
    End Function

    ''' <summary>
    ''' Temp-record form: a security row for this permission whose target satisfies the session's
    ''' RecipientString, or participation by any role of the user's person.
    ''' </summary>
    Function CheckTempPermission(TempCID As Integer, HasPerm As draraVel.Permission) As Boolean
      Dim RoleID As Integer = draraVel.GetCurrentRoleID(draraVelPickerTextBox.PickerType.PickOrganisation)
      Return NZInt(ExecSQLScalar("SELECT TempCID FROM tblCtcTempContactSecurity WHERE TempCID=" & TempCID & " AND Permission=" & HasPerm & " AND " & HttpContext.Current.Session("RecipientString")), 0) > 0 Or IsTempParticipant(TempCID, RoleID)
    End Function

    ''' <summary>
    ''' Same check starting from a participant row id, resolved to its temp record through the join.
    ''' </summary>
    Private Function CheckTempCtcInfoPermission(TempCtcInfoID As Integer, HasPerm As draraVel.Permission) As Boolean
      Dim RoleID As Integer = draraVel.GetCurrentRoleID(draraVelPickerTextBox.PickerType.PickOrganisation)
      Return NZInt(ExecSQLScalar("SELECT tblCtcTempContactSecurity.TempCID FROM tblCtcTempContactInfo INNER JOIN tblCtcTempContactSecurity ON tblCtcTempContactInfo.TempCID = tblCtcTempContactSecurity.TempCID WHERE tblCtcTempContactInfo.TempContactInfoID=" & TempCtcInfoID & " AND Permission=" & HasPerm & " AND " & HttpContext.Current.Session("RecipientString")), 0) > 0 Or IsTempCtcInfoParticipant(TempCtcInfoID, RoleID)
    End Function

    ''' <summary>
    ''' Decides what check-in does. With a matching permission row, returns the live ContactID the
    ''' temp record was checked out from, or 0 when the temp record has no ContactID, as for a new
    ''' record. Returns -1 when no such row exists and the user does not take part.
    ''' </summary>
    Private Function CheckTempPermissionCID(TempCID As Integer, HasPerm As draraVel.Permission) As Integer
      Dim RoleID As Integer = draraVel.GetCurrentRoleID(draraVelPickerTextBox.PickerType.PickOrganisation)
      CheckTempPermissionCID = NZInt(ExecSQLScalar("SELECT ISNULL(tblCtcTempContact.ContactID, 0) FROM tblCtcTempContactSecurity INNER JOIN tblCtcTempContact ON tblCtcTempContactSecurity.TempCID = tblCtcTempContact.TempCID WHERE (tblCtcTempContactSecurity.TempCID=" & TempCID & ") AND (tblCtcTempContactSecurity.Permission=" & HasPerm & ") " & " AND " & HttpContext.Current.Session("RecipientString")), -1)
      'a participant of the temp record checks it in to the record it was checked out from (0 for a new one)
      If CheckTempPermissionCID < 0 AndAlso IsTempParticipant(TempCID, RoleID) Then
        ' A participant without a security row still needs the source id. ISNULL turns a new
        ' record's missing ContactID into 0.
        Using Conn As New SqlClient.SqlConnection(ConnStr), Cmd As New SqlClient.SqlCommand("SELECT ISNULL(ContactID, 0) FROM tblCtcTempContact WHERE TempCID = @TempCID", Conn)
          Cmd.Parameters.AddWithValue("@TempCID", TempCID)
          Conn.Open()
          CheckTempPermissionCID = NZInt(Cmd.ExecuteScalar(), 0)
        End Using
      End If
    End Function


#End Region

#Region " Checkout/in related "

    ''' <summary>
    ''' Checks out a live record for editing, with its children up to MaxDepth levels, and returns
    ''' the temp id or 0.
    ''' </summary>
    Function CheckoutCR(ContactID As Integer, Optional MaxDepth As Integer = 5, Optional ByRef ErrMsg As String = "") As Integer
      CheckoutCR = _CheckoutCR(ContactID, -1, False, MaxDepth, ErrMsg:=ErrMsg)
    End Function

    ''' <summary>
    ''' Checks out a copy. There is no lock check, and the temp record carries no ContactID or
    ''' InfoID, so its check-in creates a new live record.
    ''' </summary>
    Function CheckoutCopyCR(ContactID As Integer, Optional MaxDepth As Integer = 5, Optional ByRef ErrMsg As String = "") As Integer
      CheckoutCopyCR = _CheckoutCR(ContactID, -1, True, MaxDepth, ErrMsg:=ErrMsg)
    End Function

    ''' <summary>
    ''' Passes Nothing as ModifiedDate; _CheckinCR2 writes GETDATE() instead when CheckNothing
    ''' reports that argument as empty.
    ''' </summary>
    Function CheckinCR(TempCID As Integer, Optional ByRef ErrMsg As String = "") As Integer
      CheckinCR = _CheckinCR2(TempCID, -1, Nothing, ErrMsg:=ErrMsg)
    End Function

    ''' <summary>
    ''' Overload that stamps the given ModifiedDate on the live record.
    ''' </summary>
    Friend Function CheckinCR(TempCID As Integer, ModifiedDate As DateTime, Optional ByRef ErrMsg As String = "") As Integer
      CheckinCR = _CheckinCR2(TempCID, -1, ModifiedDate, ErrMsg:=ErrMsg)
    End Function

    ''' <summary>
    ''' Starts a new record from the temp record named TemplateName, copied with NewFromTemplate:
    ''' dates and InfoID are cleared and creator tokens point at the current user. When no template
    ''' matches, 0 is passed on as the source id.
    ''' </summary>
    Function CheckoutNewCR(TemplateName As String, Optional MaxDepth As Integer = 5, Optional ByRef ErrMsg As String = "") As Integer
      Dim TempID As Integer
      TempID = NZInt(ExecSQLScalar("SELECT TOP 1 TempCID FROM tblCtcTempContact WHERE TemplateName=" & SQLQuotes(TemplateName)), 0)
      CheckoutNewCR = _CopyTempCR(TempID, -1, MaxDepth, CopyCRMode.NewFromTemplate, ErrMsg:=ErrMsg)
    End Function

    ''' <summary>
    ''' Creates a reminder as a child of ForTempCID from a template. Misc holds RemindWho, the
    ''' status is pending and TargetDate is RemindOn. For email, the sender is the default SMTP
    ''' address followed by a pipe and a fixed label. At check-in, _CheckinCR2 reads Misc as
    ''' who|minutes for pending Email or SMS children. Returns the new temp id even if the update
    ''' fails.
    ''' </summary>
    Function NewReminder(ForTempCID As Integer, Medium As String, RemindWho As String, RemindOn As DateTime, ReminderMessage As String, Optional TemplateName As String = "DefaultEvent", Optional ByRef ErrMsg As String = "") As Integer
      NewReminder = CheckoutNewCR(TemplateName, ErrMsg:=ErrMsg)
      TempUpdCR(NewReminder, ForTempCID, Medium, "Reminder", ReminderMessage, Nothing, Nothing, Nothing, Nothing, -1, RemindWho, -1, -1, -1, EventPendingKey, Nothing, Nothing, Nothing, _
                IIf(LCase(Medium) = "email", draraVel.GetDefaultEmailSettings().SMTPEmailAddr & "|BizCube Reminder", Nothing), Nothing, RemindOn, IgnoreDate, IgnoreDate, IgnoreDate, Nothing, ErrMsg)
    End Function

    ''' <summary>
    ''' Reads the editable copy's fields, including OTempCID, which links it to its parent temp
    ''' record.
    ''' </summary>
    Function TempGetCR(TempCID As Integer, ByRef dt As DataTable, Optional ByRef ErrMsg As String = "") As Integer
      If Not CheckTempPermission(TempCID, draraVel.Permission.View) Then
        ErrMsg &= "You do not have the correct permissions to edit this record (" & TempCID & ")"
      Else
        TempGetCR = ExecSQLDR("SELECT OTempCID, Medium, Subject, Message, URL, Direction, ProjectID, Job, Amount, Misc, InfoID, FileID, ReportID, OStatus, RoleTag, FilterCond, FilterRoleTag, FromAddress, BCCAddress, TargetDate, EndDate, ActualStartDate, ActualEndDate, Category FROM tblCtcTempContact WHERE TempCID = " & TempCID, dt)
      End If
    End Function

    ''' <summary>
    ''' Returns the temp children of TempCID, optionally filtered by pipe-separated status lists
    ''' built as in GenCRListSQL3.
    ''' </summary>
    Function TempGetCRsForParentCR(TempCID As Integer, ByRef dt As DataTable, Optional OStatus As String = Nothing, Optional OExcludeStatus As String = Nothing, Optional ByRef ErrMsg As String = "") As Integer
      If Not CheckTempPermission(TempCID, draraVel.Permission.View) Then
        ErrMsg &= "You do not have the correct permissions to edit this record (" & TempCID & ")"
      Else
        Dim dRows() As String
        Dim sqlF As String = ""
        Dim i As Integer
        If Len(OStatus) > 0 Then
          Dim sb As String = String.Empty
          dRows = Split(OStatus, "|")
          For i = 0 To UBound(dRows)
            If Len(dRows(i)) > 0 Then
              sb &= SQLQuotes(dRows(i)) & ","
            End If
          Next
          If Len(sb) > 0 Then sqlF &= " AND OStatus IN (" & Left(sb, Len(sb) - 1) & ") "
        End If
        Dim j As Integer
        If Len(OExcludeStatus) > 0 Then
          Dim sb As String = String.Empty
          dRows = Split(OExcludeStatus, "|")
          For j = 0 To UBound(dRows)
            If Len(dRows(j)) > 0 Then
              sb &= SQLQuotes(dRows(j)) & ","
            End If
          Next
          If Len(sb) > 0 Then sqlF &= " AND OStatus NOT IN (" & Left(sb, Len(sb) - 1) & ") "
        End If

        TempGetCRsForParentCR = ExecSQLDR("SELECT TempCID, OTempCID, Medium, Subject, Message, URL, Direction, ProjectID, Job, Amount, Misc, InfoID, FileID, ReportID, OStatus, RoleTag, FilterCond, FilterRoleTag, FromAddress, BCCAddress, TargetDate, EndDate, ActualStartDate, ActualEndDate, Category FROM tblCtcTempContact WHERE OTempCID = " & TempCID & sqlF, dt)
      End If
    End Function

    ''' <summary>
    ''' Returns the participants of a temp record, with the TempContactInfoID needed for a later
    ''' update or delete.
    ''' </summary>
    Function TempGetCRCtcInfo(TempCID As Integer, ByRef dt As DataTable, Optional ByRef ErrMsg As String = "") As Integer
      If Not CheckTempPermission(TempCID, draraVel.Permission.View) Then
        ErrMsg &= "You do not have the correct permissions to view this record (" & TempCID & ")"
      Else
        TempGetCRCtcInfo = ExecSQLDR("SELECT dbo.tblCtcTempContactInfo.TempContactInfoID, dbo.tblCtcPersons.DisplayName, dbo.tblCtcRoles.RoleID, dbo.tblCtcRoles.Organisation, dbo.tblCtcRoles.Department, dbo.tblCtcRoles.Designation " & _
                                      "FROM dbo.tblCtcTempContactInfo INNER JOIN dbo.tblCtcRoles ON dbo.tblCtcTempContactInfo.RoleID = dbo.tblCtcRoles.RoleID INNER JOIN dbo.tblCtcPersons ON dbo.tblCtcRoles.PersonID = dbo.tblCtcPersons.PersonID " & _
                                      "WHERE TempCID = " & TempCID, dt)
      End If
    End Function

    ''' <summary>
    ''' Event update: the actual dates get IgnoreDate and stay unchanged. An InfoID below 1 becomes
    ''' -1, which TempUpdCR skips.
    ''' </summary>
    Function TempUpdEventR(TempCID As Integer, Subject As String, Message As String, TargetDate As DateTime, EndDate As DateTime, Category As String, ProjectID As String, Job As String, InfoID As Integer, Optional ByRef ErrMsg As String = "") As Boolean
      Return TempUpdCR(TempCID, -1, Nothing, Subject, Message, Nothing, Nothing, ProjectID, Job, -1, Nothing, IIf(InfoID < 1, -1, InfoID), -1, -1, _
                       Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, TargetDate, EndDate, IgnoreDate, IgnoreDate, Category, ErrMsg)
    End Function

    ''' <summary>
    ''' Task update: also writes the status and the actual start and end dates.
    ''' </summary>
    Function TempUpdTaskR(TempCID As Integer, Subject As String, Message As String, BeginOnDate As DateTime, DueDate As DateTime, Category As String, ProjectID As String, Job As String, Status As String, ActualStartDate As DateTime, ActualEndDate As DateTime, InfoID As Integer, Optional ByRef ErrMsg As String = "") As Boolean
      Return TempUpdCR(TempCID, -1, Nothing, Subject, Message, Nothing, Nothing, ProjectID, Job, -1, Nothing, IIf(InfoID < 1, -1, InfoID), -1, -1, _
                       Status, Nothing, Nothing, Nothing, Nothing, Nothing, BeginOnDate, DueDate, ActualStartDate, ActualEndDate, Category, ErrMsg)
    End Function

    ''' <summary>
    ''' Writes only the supplied fields of a temp record. Integer ids are skipped when they equal
    ''' IgnoreIntVal or are not positive; Amount is skipped only when it equals IgnoreIntVal; dates
    ''' are skipped when they equal IgnoreDateVal. String fields go to AddUpdField as given. Returns
    ''' True only when the UPDATE changed a row, and False when permission fails or nothing was set.
    ''' </summary>
    Function TempUpdCR(TempCID As Integer, Optional OTempCID As Integer = -1, Optional Medium As String = Nothing, Optional Subject As String = Nothing, Optional Message As String = Nothing, Optional URL As String = Nothing, Optional Direction As String = Nothing,
                              Optional ProjectID As String = Nothing, Optional Job As String = Nothing, Optional Amount As Double = -1, Optional Misc As String = Nothing,
                              Optional InfoID As Integer = -1, Optional FileID As Integer = -1, Optional ReportID As Integer = -1, Optional OStatus As String = Nothing,
                              Optional RoleTag As String = Nothing, Optional FilterCond As String = Nothing, Optional FilterRoleTag As String = Nothing, Optional FromAddress As String = Nothing, Optional BCCAddress As String = Nothing,
                              Optional TargetDate As DateTime = IgnoreDate, Optional EndDate As DateTime = IgnoreDate, Optional ActualStartDate As DateTime = IgnoreDate, Optional ActualEndDate As DateTime = IgnoreDate, Optional Category As String = Nothing,
                              Optional ByRef ErrMsg As String = "", Optional ByVal IgnoreIntVal As Integer = -1, Optional ByVal IgnoreDateVal As DateTime = IgnoreDate) As Boolean
      If Not CheckTempPermission(TempCID, draraVel.Permission.Edit) Then
        ErrMsg &= "You do not have the correct permissions to edit this record (" & TempCID & ")"
      Else
        Dim sqlStr As String
        sqlStr = String.Empty

        ' OTempCID links this temp record to a parent temp record; check-in turns that link into
        ' OContactID.
        If OTempCID <> IgnoreIntVal And OTempCID > 0 Then AddUpdField(sqlStr, OTempCID, "OTempCID", DBType.DBNumeric)
        AddUpdField(sqlStr, Medium, "Medium")
        AddUpdField(sqlStr, Subject, "Subject")
        AddUpdField(sqlStr, Message, "Message")
        AddUpdField(sqlStr, URL, "URL")
        AddUpdField(sqlStr, Direction, "Direction")
        AddUpdField(sqlStr, ProjectID, "ProjectID")
        AddUpdField(sqlStr, Job, "Job", , True)
        ' Amount is written whenever it differs from the ignore value, so 0 and negative amounts
        ' other than -1 are stored.
        If Amount <> IgnoreIntVal Then AddUpdField(sqlStr, Amount, "Amount", DBType.DBNumeric)
        AddUpdField(sqlStr, Misc, "Misc")
        If InfoID <> IgnoreIntVal And InfoID > 0 Then AddUpdField(sqlStr, InfoID, "InfoID", DBType.DBNumeric)
        If FileID <> IgnoreIntVal And FileID > 0 Then AddUpdField(sqlStr, FileID, "FileID", DBType.DBNumeric)
        If ReportID <> IgnoreIntVal And ReportID > 0 Then AddUpdField(sqlStr, ReportID, "ReportID", DBType.DBNumeric)
        AddUpdField(sqlStr, OStatus, "OStatus")
        AddUpdField(sqlStr, RoleTag, "RoleTag")
        AddUpdField(sqlStr, FilterCond, "FilterCond")
        AddUpdField(sqlStr, FilterRoleTag, "FilterRoleTag")
        AddUpdField(sqlStr, FromAddress, "FromAddress")
        AddUpdField(sqlStr, BCCAddress, "BCCAddress")
        If TargetDate <> IgnoreDateVal Then AddUpdField(sqlStr, TargetDate, "TargetDate", DBType.DBDateTime, True)
        If EndDate <> IgnoreDateVal Then AddUpdField(sqlStr, EndDate, "EndDate", DBType.DBDateTime, True)
        If ActualStartDate <> IgnoreDateVal Then AddUpdField(sqlStr, ActualStartDate, "ActualStartDate", DBType.DBDateTime, True)
        If ActualEndDate <> IgnoreDateVal Then AddUpdField(sqlStr, ActualEndDate, "ActualEndDate", DBType.DBDateTime, True)
        AddUpdField(sqlStr, Category, "Category")

        If Len(sqlStr) > 0 Then TempUpdCR = ExecSQLNonQuery("UPDATE tblCtcTempContact SET " & sqlStr & " WHERE TempCID=" & TempCID) > 0
      End If
    End Function

    ''' <summary>
    ''' Sets the cancelled status on a temp record after doing the same for its children, down to
    ''' MaxDepth levels. A child failure exits at once, so the parent keeps its status and the
    ''' result is False.
    ''' </summary>
    Function TempCancelCR(TempCID As Integer, Optional MaxDepth As Integer = 5, Optional ByRef ErrMsg As String = "") As Boolean
      If Not CheckTempPermission(TempCID, draraVel.Permission.Edit) Then
        ErrMsg &= "You do not have the correct permissions to delete this record (" & TempCID & ")"
      Else
        If MaxDepth > 0 Then
          Dim DT As DataTable = Nothing
          If ExecSQLDR("SELECT TempCID FROM tblCtcTempContact WHERE OTempCID=" & TempCID, DT) > 0 Then
            For Each row As DataRow In DT.Rows
              If Not TempCancelCR(row("TempCID"), MaxDepth - 1, ErrMsg) Then Exit Function
            Next
          End If
        End If

        TempCancelCR = ExecSQLNonQuery("UPDATE tblCtcTempContact SET OStatus = " & SQLQuotes(EventCancelledKey) & " WHERE TempCID=" & TempCID) > 0
      End If
    End Function

    ''' <summary>
    ''' Deletes a temp record after its children, down to MaxDepth levels; children deeper than that
    ''' remain in the table.
    ''' </summary>
    Function TempDelCR(TempCID As Integer, Optional MaxDepth As Integer = 5, Optional ByRef ErrMsg As String = "") As Boolean
      If Not CheckTempPermission(TempCID, draraVel.Permission.Edit) Then
        ErrMsg &= "You do not have the correct permissions to delete this record (" & TempCID & ")"
      Else
        If MaxDepth > 0 Then
          Dim DT As DataTable = Nothing
          If ExecSQLDR("SELECT TempCID FROM tblCtcTempContact WHERE OTempCID=" & TempCID, DT) > 0 Then
            For Each row As DataRow In DT.Rows
              If Not TempDelCR(row("TempCID"), MaxDepth - 1, ErrMsg) Then Exit Function
            Next
          End If
        End If

        TempDelCR = ExecSQLNonQuery("DELETE FROM tblCtcTempContact WHERE TempCID=" & TempCID) > 0
      End If
    End Function

    ''' <summary>
    ''' Inserts one participant row and returns its id, read with SCOPE_IDENTITY in the same batch,
    ''' or 0 on failure.
    ''' </summary>
    Function TempAddCtcInfoCR(TempCID As Integer, RoleID As Integer, ContactDate As DateTime, ContactedVia As String, Remarks As String, Status As String, Optional ByRef ErrMsg As String = "") As Integer
      If TempCID <= 0 Then
        ErrMsg &= "TempCID is a required field"
      ElseIf Not CheckTempPermission(TempCID, draraVel.Permission.Edit) Then
        ErrMsg &= "You do not have the correct permissions to edit this record"
      Else
        Dim ifields, ivalues As String
        ifields = String.Empty : ivalues = String.Empty

        AddInsertField(ifields, ivalues, TempCID, "TempCID", DBType.DBNumeric)
        AddInsertField(ifields, ivalues, RoleID, "RoleID", DBType.DBNumeric)
        AddInsertField(ifields, ivalues, ContactDate, "ContactDate", DBType.DBDateTime)
        AddInsertField(ifields, ivalues, ContactedVia, "ContactedVia")
        AddInsertField(ifields, ivalues, Remarks, "Remarks")
        AddInsertField(ifields, ivalues, Status, "Status")

        If Len(ifields) > 0 Then TempAddCtcInfoCR = NZInt(ExecSQLScalar("INSERT INTO tblCtcTempContactInfo (" & ifields & ") VALUES (" & ivalues & "); SELECT SCOPE_IDENTITY() AS TempCIID"), 0)
      End If
    End Function

    ''' <summary>
    ''' Updates a participant row; permission is checked through the row's temp record.
    ''' </summary>
    Function TempUpdCtcInfoCR(TempCtcInfoID As Integer, RoleID As Integer, ContactDate As DateTime, ContactedVia As String, Remarks As String, Status As String, Optional ByRef ErrMsg As String = "") As Boolean
      If Not CheckTempCtcInfoPermission(TempCtcInfoID, draraVel.Permission.Edit) Then
        ErrMsg &= "You do not have the correct permissions to edit this record"
      Else
        Dim sqlStr As String
        sqlStr = String.Empty

        AddUpdField(sqlStr, RoleID, "RoleID", DBType.DBNumeric)
        AddUpdField(sqlStr, ContactDate, "ContactDate", DBType.DBDateTime, True)
        AddUpdField(sqlStr, ContactedVia, "ContactedVia", , True)
        AddUpdField(sqlStr, Remarks, "Remarks", , True)
        AddUpdField(sqlStr, Status, "Status", , True)

        If Len(sqlStr) > 0 Then TempUpdCtcInfoCR = ExecSQLNonQuery("UPDATE tblCtcTempContactInfo SET " & sqlStr & " WHERE TempContactInfoID=" & TempCtcInfoID) > 0
      End If
    End Function

    ''' <summary>
    ''' Deletes one participant row after the same permission check.
    ''' </summary>
    Function TempDelCtcInfoCR(TempCtcInfoID As Integer, Optional ByRef ErrMsg As String = "") As Boolean
      If Not CheckTempCtcInfoPermission(TempCtcInfoID, draraVel.Permission.Edit) Then
        ErrMsg &= "You do not have the correct permissions to delete this record"
      Else
        TempDelCtcInfoCR = ExecSQLNonQuery("DELETE FROM tblCtcTempContactInfo WHERE TempContactInfoID=" & TempCtcInfoID) > 0
      End If
    End Function

    ''' <summary>
    ''' Checkout core. For an edit, CheckLock looks for an existing temp copy. The same user gets
    ''' that copy back; a copy whose cache lock has lapsed is deleted and replaced; a live lock held
    ''' by another user gives 0. A copy skips the lock check. Any successful checkout refreshes the
    ''' cache lock on ContactID.
    ''' </summary>
    Private Function _CheckoutCR(ContactID As Integer, OTempCID As Integer, Optional MakeACopy As Boolean = False, Optional MaxDepth As Integer = 5, Optional ByRef ErrMsg As String = "") As Integer
      _CheckoutCR = 0
      If CheckPermission(ContactID, draraVel.Permission.Edit) Then
        Dim TempCID As Integer
        Dim CheckoutID As Integer
        Dim tmpErrMsg As String = String.Empty

        ' TempCID stays 0 for copies, so they always take the fresh-copy branch.
        If Not MakeACopy Then TempCID = CheckLock(ContactID, CheckoutID, tmpErrMsg)
        If TempCID > 0 Then
          If GetCurrentLoginID() = CheckoutID Then
            'the checkedout is by the current user
            _CheckoutCR = TempCID
          ElseIf CheckIfStillAccessed(ContactID) = False Then
            'the checkedout temp record has expired and will be removed before checking out again
            TempDelCR(TempCID, 5)
            ' Replacing an expired checkout discards the other user's unsaved changes held in the
            ' temp tables.
            _CheckoutCR = CopyCRToTempTable(ContactID, OTempCID, MakeACopy, MaxDepth, ErrMsg:=ErrMsg)
          ElseIf OTempCID <= 0 Then
            'the record is locked by another user; report the lock for a top-level checkout
            ErrMsg = tmpErrMsg
          End If
        Else
          _CheckoutCR = CopyCRToTempTable(ContactID, OTempCID, MakeACopy, MaxDepth, ErrMsg:=ErrMsg)
        End If
      Else
        ErrMsg &= "You do not have the correct permissions to edit the record"
      End If
      ' Child records flag their own ContactID here too when they are checked out recursively.
      If _CheckoutCR > 0 Then FlagAsAccessed(ContactID)
    End Function

    ''' <summary>
    ''' Copies a live record into a new temp record and returns its id. An edit keeps ContactID and
    ''' InfoID; a copy leaves both out. OTempCID links a child to its parent temp record. CheckoutID
    ''' records the current login, for CheckLock. EditDate is set to now.
    ''' </summary>
    Private Function CopyCRToTempTable(ContactID As Integer, OTempCID As Integer, Optional MakeACopy As Boolean = False, Optional MaxDepth As Integer = 5, Optional ByRef ErrMsg As String = "") As Integer
      Dim TempCID As Integer
      Dim sqlStr As String
      Dim DT As DataTable
      Dim rws As DataRow

      sqlStr = "INSERT INTO tblCtcTempContact (" & IIf(MakeACopy, "", "ContactID, ") & "ContactPerson, RoleTag, FilterCond, FilterRoleTag, " & _
               "TargetDate, EndDate, FromAddress, Subject, Message, Medium, URL, CreatedDate, RecCount, Misc, Direction, " & _
               "BCCAddress, ProjectID, Amount, OTempCID, " & IIf(MakeACopy, "", "InfoID, ") & "FileID, ReportID, OStatus, ActualStartDate, ActualEndDate, " & _
               "Job, EditDate, CheckoutID, Category) " & _
               "SELECT " & IIf(MakeACopy, "", "ContactID, ") & "ContactPerson, RoleTag, FilterCond, FilterRoleTag, " & _
               "TargetDate, EndDate, FromAddress, Subject, Message, Medium, URL, CreatedDate, RecCount, Misc, Direction, " & _
               "BCCAddress, ProjectID, Amount, " & IIf(OTempCID > 0, OTempCID, "NULL") & ", " & IIf(MakeACopy, "", "InfoID, ") & "FileID, ReportID, OStatus, ActualStartDate, ActualEndDate, " & _
               "Job, GETDATE(), " & GetCurrentLoginID() & ", Category FROM tblCtcContact WHERE ContactID=" & ContactID & _
               "; SELECT SCOPE_IDENTITY()"
      CopyCRToTempTable = 0
      ' The INSERT and SCOPE_IDENTITY run in one batch so the new identity comes back. 0 means
      ' nothing was copied, for example when ContactID does not exist.
      TempCID = NZInt(ExecSQLScalar(sqlStr), 0)
      If TempCID > 0 Then
        ' For a copy, creator tokens in the security targets are rewritten to the current user. An
        ' edit keeps the targets exactly as stored.
        sqlStr = "INSERT INTO tblCtcTempContactInfo (TempCID, RoleID, ContactDate, Status, ContactedVia, Remarks) " & _
                 "SELECT " & TempCID & ", RoleID, ContactDate, Status, ContactedVia, Remarks FROM tblCtcContactInfo " & _
                 "WHERE ContactID = " & ContactID & "; " & _
                 "INSERT INTO tblCtcTempContactSecurity (TempCID, Permission, Target) " & _
                 "SELECT " & TempCID & ", Permission, " & IIf(MakeACopy, GenCreatorParserSQL("Target"), "Target") & " FROM tblCtcContactSecurity WHERE ContactID=" & ContactID
        ' Participants and security rows are copied in one batch under the new TempCID.
        Call ExecSQLNonQuery(sqlStr)

        If MaxDepth > 0 Then
          'checkout related crs, if any.
          DT = Nothing

          ' Children are live records whose OContactID equals ContactID. Each is checked out with
          ' this temp record as its parent and one less level of depth. A child locked by another
          ' user is skipped without an error message, because OTempCID is positive for it.
          If ExecSQLDR("SELECT ContactID FROM tblCtcContact WHERE OContactID=" & ContactID, DT) > 0 Then
            For Each rws In DT.Rows
              _CheckoutCR(rws("ContactID"), TempCID, MakeACopy, MaxDepth - 1, ErrMsg:=ErrMsg)
            Next
          End If
        End If
        CopyCRToTempTable = TempCID
      End If
    End Function

    ''' <summary>
    ''' Check-in core. CheckTempPermissionCID decides the mode: a positive id updates that live
    ''' record, 0 inserts a new one, and -1 fails. Participants and security are then written from
    ''' the temp tables, or derived from the parent for pending reminders. Temp children are checked
    ''' in with the new id as their parent, and the temp record is deleted. Returns the live
    ''' ContactID, or 0 otherwise.
    ''' </summary>
    Private Function _CheckinCR2(TempCID As Integer, OContactID As Integer, ModifiedDate As DateTime, Optional ByRef ErrMsg As String = "") As Integer
      Dim ContactID As Integer
      Dim sqlStr As String
      Dim TempRecCnt As Integer
      Dim DTCheck As DataTable
      Dim bEvent As Boolean
      Dim recMedium, recMisc, recOStatus As String
      Dim bEBackToUS As Boolean
      Dim oCRTargetDate As DateTime
      Dim rws As DataRow
      bEvent = False

      ContactID = CheckTempPermissionCID(TempCID, draraVel.Permission.Edit)
      If ContactID > 0 Then
        'an email or SMS record that is already due is not updated
        bEvent = ExecSQLScalar("SELECT ContactID FROM tblCtcContact WHERE (Medium = N'Email' OR Medium = N'SMS') AND (TargetDate <= GETDATE()) AND (ContactID=" & ContactID & ")") > 0

        ' An Email or SMS record whose target time has passed is left as it is. Skipping here also
        ' skips participants, security and children, and the temp record is still deleted at the
        ' end.
        If Not bEvent Then
          ' RecCount takes the number of temp participant rows.
          TempRecCnt = GetTempRecCnt(TempCID)

          'building up update statement
          sqlStr = "UPDATE tblCtcContact " & _
                    "SET ContactPerson=" & GetCurrentLoginID() & ", " & _
                    "RoleTag=tblCtcTempContact.RoleTag, " & _
                    "FilterCond=tblCtcTempContact.FilterCond, " & _
                    "FilterRoleTag=tblCtcTempContact.FilterRoleTag, " & _
                    "TargetDate=tblCtcTempContact.TargetDate, " & _
                    "EndDate=tblCtcTempContact.EndDate, " & _
                    "FromAddress=tblCtcTempContact.FromAddress, " & _
                    "Subject=tblCtcTempContact.Subject, " & _
                    "Message=tblCtcTempContact.Message, " & _
                    "Medium=tblCtcTempContact.Medium, " & _
                    "URL=tblCtcTempContact.URL, " & _
                    "RecCount=" & TempRecCnt & ", " & _
                    "Misc=tblCtcTempContact.Misc, " & _
                    "Direction=tblCtcTempContact.Direction, " & _
                    "BCCAddress=tblCtcTempContact.BCCAddress, " & _
                    "ProjectID=tblCtcTempContact.ProjectID, " & _
                    "Amount=tblCtcTempContact.Amount, " & _
                    "OContactID=" & IIf(OContactID > 0, OContactID, "tblCtcContact.OContactID") & ", " & _
                    "InfoID=tblCtcTempContact.InfoID, " & _
                    "FileID=tblCtcTempContact.FileID, " & _
                    "ReportID=tblCtcTempContact.ReportID, " & _
                    "OStatus=tblCtcTempContact.OStatus, " & _
                    "ActualEndDate=tblCtcTempContact.ActualEndDate, " & _
                    "ActualStartDate=tblCtcTempContact.ActualStartDate, " & _
                    "Job=tblCtcTempContact.Job, " & _
                    "Category=tblCtcTempContact.Category, " & _
                    "ModifiedDate=" & IIf(CheckNothing(ModifiedDate, DBType.DBDate), "GETDATE()", SQLQuotes(ModifiedDate, DBType.DBDateTime)) & " " & _
                    "FROM tblCtcContact " & _
                    "INNER JOIN tblCtcTempContact ON tblCtcContact.ContactID = tblCtcTempContact.ContactID " & _
                    "WHERE TempCID=" & TempCID
          ' An update that matches no row exits before the cleanup at the end, so the temp record
          ' stays in place.
          If ExecSQLNonQuery(sqlStr) <= 0 Then ErrMsg &= "Error 145 on updating record - please check with support for help" : Exit Function

          'Clean out the relational tables
          Call ExecSQLNonQuery("DELETE FROM tblCtcContactInfo WHERE ContactID=" & ContactID)
          ' Together with the participant delete just above, this clears the live lists; both are
          ' reinserted below from the temp tables, except for reminders.
          Call ExecSQLNonQuery("DELETE FROM tblCtcContactSecurity WHERE ContactID=" & ContactID)
        End If
      Else
        If ContactID = 0 Then
          ' New record: CreatedDate is now, OContactID is the parent passed in or NULL, and the
          ' new id is read back with SCOPE_IDENTITY.
          TempRecCnt = GetTempRecCnt(TempCID)

          'Insert fresh values
          sqlStr = "INSERT INTO tblCtcContact (ContactPerson, CreatedDate, RoleTag, FilterCond, FilterRoleTag, TargetDate, EndDate, FromAddress, Subject, Message, Medium, URL, RecCount, Misc, Direction, BCCAddress, ProjectID, Amount, OContactID, InfoID, FileID, ReportID, OStatus, " & _
                                      "ActualEndDate, " & _
                                      "ActualStartDate, Job, Category, ModifiedDate) " & _
                     "SELECT " & GetCurrentLoginID() & ", GETDATE(), RoleTag, FilterCond, FilterRoleTag, TargetDate, " & _
                            "EndDate, FromAddress, Subject, Message, Medium, URL, " & TempRecCnt & ", Misc, Direction, BCCAddress, ProjectID, " & _
                            "Amount, " & IIf(OContactID > 0, OContactID, "NULL") & ", InfoID, FileID, ReportID, OStatus, " & _
                            "ActualEndDate, " & _
                            "ActualStartDate, Job, Category, " & IIf(CheckNothing(ModifiedDate, DBType.DBDate), "GETDATE()", SQLQuotes(ModifiedDate, DBType.DBDateTime)) & " FROM tblCtcTempContact WHERE TempCID=" & TempCID & _
                            "; SELECT SCOPE_IDENTITY()"
          ContactID = NZInt(ExecSQLScalar(sqlStr), 0)
          If ContactID <= 0 Then ErrMsg &= "Error 146 on inserting record - please check with support for help" : Exit Function
        Else
          ' -1 means no matching permission row and no participation by the user.
          ErrMsg &= "You do not have the correct permissions to edit the record"
          Exit Function
        End If
      End If

      ' Medium, Misc and status are read back from the live row, which now holds the values copied
      ' from the temp record.
      If ContactID > 0 And Not bEvent Then
        DTCheck = Nothing
        recMedium = String.Empty : recMisc = String.Empty : recOStatus = String.Empty
        If ExecSQLDR("SELECT Medium, Misc, OStatus FROM tblCtcContact WHERE ContactID = " & ContactID, DTCheck) > 0 AndAlso DTCheck IsNot Nothing Then
          recMedium = NZStr(DTCheck.Rows(0)("Medium"), "")
          recMisc = NZStr(DTCheck.Rows(0)("Misc"), "")
          recOStatus = NZStr(DTCheck.Rows(0)("OStatus"), "")
        End If
        ' Email and SMS records get their recipients and a recomputed count below.
        bEBackToUS = recMedium = "Email" Or recMedium = "SMS"

        sqlStr = String.Empty

        ' Pending Email or SMS children are reminders. Their date and recipients come from the
        ' parent live record, not from the temp participants.
        If bEBackToUS And OContactID > 0 And recOStatus = EventPendingKey Then
          oCRTargetDate = NZDate(ExecSQLScalar("SELECT TargetDate FROM tblCtcContact WHERE ContactID=" & OContactID), Nothing)

          'if the parent CR has a date, derive the target date of a dateless reminder from it
          If Not CheckNothing(oCRTargetDate, DBType.DBDate) Then
            ' Misc has the form who|minutes. Example: Misc everyone|30 and parent TargetDate 10:00
            ' → TargetDate 09:30. A non-numeric minutes part gives 0, so the reminder takes the
            ' parent's time. The update applies only when Misc contains a pipe and the reminder
            ' has no TargetDate yet.
            sqlStr = "UPDATE tblCtcContact SET TargetDate = DATEADD(mi,-CASE WHEN ISNUMERIC(RIGHT(Misc,LEN(Misc) - CHARINDEX('|',Misc))) = 1 " & _
                        "THEN CAST(RIGHT(Misc,LEN(Misc) - CHARINDEX('|',Misc)) AS INTEGER) ELSE 0 END," & SQLQuotes(oCRTargetDate, DBType.DBDateTime) & _
                        ") WHERE ContactID = " & ContactID & _
                        " AND CHARINDEX('|',Misc) > 0 AND TargetDate IS NULL"

            Call ExecSQLNonQuery(sqlStr)
            sqlStr = String.Empty
          End If

          ' everyone copies the parent's participants and myself adds the current role, both with
          ' status F. Any other who adds no recipients. Parents write their participants before
          ' checking in their children, so everyone copies the parent's new list.
          Select Case LCase(Split(recMisc, "|")(0))
            Case "everyone"
              sqlStr = "INSERT INTO tblCtcContactInfo (RoleID, ContactID, ContactDate, Status, ContactedVia) " & _
              "SELECT RoleID, " & ContactID & ", NULL, 'F', NULL FROM tblCtcContactInfo WHERE ContactID=" & OContactID & ";"
            Case "myself"
              sqlStr = "INSERT INTO tblCtcContactInfo (RoleID, ContactID, ContactDate, Status, ContactedVia) " & _
               "VALUES (" & draraVel.GetCurrentRoleID(draraVelPickerTextBox.PickerType.PickOrganisation) & ", " & ContactID & ", NULL, 'F', NULL);"
          End Select

        ElseIf Not (bEBackToUS And recOStatus = EventCancelledKey) Then
          ' Every other record gets the temp participants, except a cancelled Email or SMS record,
          ' which gets none.
          sqlStr = "INSERT INTO tblCtcContactInfo (RoleID, ContactID, ContactDate, Status, ContactedVia, Remarks) " & _
                   "SELECT RoleID, " & ContactID & ", ContactDate, Status, ContactedVia, Remarks FROM tblCtcTempContactInfo " & _
                   "WHERE TempCID=" & TempCID & ";"
        End If

        ' Security rows are always copied, appended to whatever participant insert was built; with
        ' an empty sqlStr only the security insert runs.
        Call ExecSQLNonQuery(sqlStr & _
                             " INSERT INTO tblCtcContactSecurity (ContactID, Permission, Target) " & _
                             "SELECT " & ContactID & ", Permission, Target FROM tblCtcTempContactSecurity WHERE TempCID=" & TempCID)

        If bEBackToUS Then
          ' RecCount is recounted from the live participant rows, since reminder recipients need
          ' not match the temp count.
          Call ExecSQLNonQuery("UPDATE tblCtcContact SET RecCount=" & GetRecCnt(ContactID) & " WHERE ContactID = " & ContactID)
          draraVel.UpdateContactViaCID2(ContactID, recMedium, ErrMsg)
        End If

        'check if temprec has children and then updates child crs to relate to the parent.
        DTCheck = Nothing
        ' Temp children carry OTempCID equal to this TempCID, and each is checked in with
        ' ContactID as its OContactID. The depth here depends only on the temp rows present, which
        ' checkout limited to MaxDepth.
        If ExecSQLDR("SELECT TempCID FROM tblCtcTempContact WHERE OTempCID=" & TempCID, DTCheck) > 0 Then
          For Each rws In DTCheck.Rows
            _CheckinCR2(rws("TempCID"), ContactID, ModifiedDate, ErrMsg:=ErrMsg)
          Next
        End If

        _CheckinCR2 = ContactID
      End If
      'delete tempcr after updating
      Call TempDelCR(TempCID, ErrMsg:=ErrMsg)
    End Function

    ''' <summary>
    ''' Copies a temp record, its participants, its security rows and its temp children down to
    ''' MaxDepth levels. ContactID is not copied, so the new temp record checks in as a new live
    ''' record. NewFromTemplate clears the target and end dates and InfoID, sets CreatedDate to now
    ''' and rewrites creator tokens. Children are always copied with All.
    ''' </summary>
    Private Function _CopyTempCR(TempCID As Integer, OTempCID As Integer, Optional MaxDepth As Integer = 5, Optional CopyMode As CopyCRMode = CopyCRMode.All, Optional ByRef ErrMsg As String = "") As Integer
      Dim NewTempCID As Integer
      Dim sqlStr As String
      Dim DTCheck As DataTable
      Dim rws As DataRow
      If CheckTempPermission(TempCID, draraVel.Permission.Edit) Then
        sqlStr = "INSERT INTO tblCtcTempContact (ContactPerson, RoleTag, FilterCond, FilterRoleTag, " & _
                             "TargetDate, EndDate, FromAddress, Subject, Message, Medium, URL, CreatedDate, RecCount, Misc, Direction, " & _
                             "BCCAddress, ProjectID, Amount, OTempCID, InfoID, FileID, ReportID, OStatus, " & _
                             "ActualStartDate, " & _
                             "ActualEndDate, " & _
                             "Job, EditDate, CheckoutID, Category) " & _
                 "SELECT ContactPerson, RoleTag, FilterCond, FilterRoleTag, " & _
                        IIf(CopyMode = CopyCRMode.All, "TargetDate, EndDate", "NULL, NULL") & ", " & _
                        "FromAddress, Subject, Message, Medium, URL, " & _
                        IIf(CopyMode = CopyCRMode.All, "CreatedDate", "GetDate()") & ", " & _
                        "RecCount, Misc, Direction, " & _
                        "BCCAddress, ProjectID, Amount, " & IIf(OTempCID > 0, OTempCID, "NULL") & ", " & IIf(CopyMode = CopyCRMode.All, "InfoID", "NULL") & ", FileID, ReportID, OStatus, " & _
                        "ActualStartDate, " & _
                        "ActualEndDate, " & _
                        "Job, GETDATE(), " & GetCurrentLoginID() & ", Category FROM tblCtcTempContact WHERE TempCID=" & TempCID & _
                "; SELECT SCOPE_IDENTITY()"

        _CopyTempCR = 0
        ' 0 means the source temp record was not found and nothing was inserted.
        NewTempCID = NZInt(ExecSQLScalar(sqlStr), 0)
        If NewTempCID > 0 Then
          sqlStr = "INSERT INTO tblCtcTempContactInfo (TempCID, RoleID, ContactDate, Status, ContactedVia, Remarks) " & _
                               "SELECT " & NewTempCID & ", RoleID, ContactDate, Status, ContactedVia, Remarks FROM tblCtcTempContactInfo " & _
                               "WHERE TempCID = " & TempCID & "; " & _
                               "INSERT INTO tblCtcTempContactSecurity (TempCID, Permission, Target) " & _
                               "SELECT " & NewTempCID & ", Permission, " & IIf(CopyMode = CopyCRMode.NewFromTemplate, GenCreatorParserSQL("Target"), "Target") & " FROM tblCtcTempContactSecurity WHERE TempCID=" & TempCID
          Call ExecSQLNonQuery(sqlStr)

          If MaxDepth > 0 Then
            'create cloned child crs, if any.
            DTCheck = Nothing

            ' Children are copied with the new temp record as their parent.
            If ExecSQLDR("SELECT TempCID FROM tblCtcTempContact WHERE OTempCID=" & TempCID, DTCheck) > 0 Then
              For Each rws In DTCheck.Rows
                _CopyTempCR(rws("TempCID"), NewTempCID, MaxDepth - 1, CopyCRMode.All, ErrMsg:=ErrMsg)
              Next
            End If
          End If
          _CopyTempCR = NewTempCID
        End If
      Else
        ErrMsg &= "You do not have the correct permissions to copy this record"
      End If
    End Function

    ''' <summary>
    ''' Reports a checkout. When exactly one temp record exists for ContactID, it returns that
    ''' record's TempCID, sets OwnerID to its CheckoutID and appends a lock message with that user's
    ''' display name. Otherwise it returns 0 and leaves OwnerID unchanged.
    ''' </summary>
    Function CheckLock(ContactID As Integer, ByRef OwnerID As Integer, ByRef ErrMsg As String) As Integer
      Dim sqlStr As String = "SELECT TempCID, CheckoutID FROM tblCtcTempContact WHERE ContactID=" & ContactID
      Dim DT As DataTable = Nothing

      If ExecSQLDR(sqlStr, DT) = 1 Then
        'record is currently locked by another user.
        OwnerID = NZInt(DT.Rows(0)("CheckoutID"), 0)
        ErrMsg &= "The requested record has been locked by " & GetDisplayName(OwnerID)
        Return NZInt(DT.Rows(0)("TempCID"), 0)
      End If
    End Function

#End Region

#Region " Contact person related   "

    ''' <summary>
    ''' True when any role of RoleID's person takes part. Example: a person with roles 10 and 11 and
    ''' a record listing role 11 → IsParticipant(record, 10) is True.
    ''' </summary>
    Function IsParticipant(ContactID As Integer, RoleID As Integer) As Boolean
      IsParticipant = NZInt(ExecSQLScalar("SELECT TOP 1 tblCtcContactInfo.ContactInfoID FROM tblCtcContactInfo INNER JOIN tblCtcRoles ON tblCtcContactInfo.RoleID = tblCtcRoles.RoleID INNER JOIN tblCtcRoles AnyRole ON tblCtcRoles.PersonID = AnyRole.PersonID WHERE (AnyRole.RoleID=" & RoleID & ") AND (tblCtcContactInfo.ContactID=" & ContactID & ")"), 0) > 0
    End Function

    ''' <summary>
    ''' Same test against a temp record's participants.
    ''' </summary>
    Function IsTempParticipant(TempCID As Integer, RoleID As Integer) As Boolean
      IsTempParticipant = NZInt(ExecSQLScalar("SELECT TOP 1 tblCtcTempContactInfo.TempContactInfoID FROM tblCtcTempContactInfo INNER JOIN tblCtcRoles ON tblCtcTempContactInfo.RoleID = tblCtcRoles.RoleID INNER JOIN tblCtcRoles AnyRole ON tblCtcRoles.PersonID = AnyRole.PersonID WHERE (AnyRole.RoleID=" & RoleID & ") AND (tblCtcTempContactInfo.TempCID=" & TempCID & ")"), 0) > 0
    End Function

    ''' <summary>
    ''' Same test for one temp participant row: True when that row's role belongs to RoleID's
    ''' person.
    ''' </summary>
    Private Function IsTempCtcInfoParticipant(TempCtcInfoID As Integer, RoleID As Integer) As Boolean
      IsTempCtcInfoParticipant = NZInt(ExecSQLScalar("SELECT TOP 1 tblCtcTempContactInfo.TempContactInfoID FROM tblCtcTempContactInfo INNER JOIN tblCtcRoles ON tblCtcTempContactInfo.RoleID = tblCtcRoles.RoleID INNER JOIN tblCtcRoles AnyRole ON tblCtcRoles.PersonID = AnyRole.PersonID WHERE (AnyRole.RoleID=" & RoleID & ") AND (tblCtcTempContactInfo.TempContactInfoID=" & TempCtcInfoID & ")"), 0) > 0
    End Function

#End Region

End Module
