' Exposes session-enabled web methods that let a client download the current user's events, tasks
' and category list, and push back its own changes in batches. Reads go through CtcComms list
' queries filtered by role, status and modified date. Writes arrive as a DataSet whose first table
' holds one row per change, each with an Action code and a RowID made of a server id, a pipe and a
' client id. UpdateMyEventList and UpdateMyTaskList send each row to a private handler by its
' Action code, and each handler fills one result row. The handler either edits the server record
' through a CtcComms checkout, update and checkin sequence, or removes it through DelCR or
' RemoveMeFromCR.
Imports System.ComponentModel
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports IGWebAppSecure.Main


''' <summary>
''' Sync endpoints for one user's events and tasks. Each Update method answers every input row with
''' Action U (applied), F (not applied, Data holds the message), X (deleted or no longer on
''' the server for this role) or A (client should add it back).
''' </summary>
<System.Web.Services.WebService(Namespace:="http://www.vendor.example/Calendar/CtcMain")>
Public Class CtcMain
    Inherits System.Web.Services.WebService
#Region " Component Designer generated code "
    Public Sub New()
        MyBase.New()
        'This call is required by the Component Designer.
        InitializeComponent()
    End Sub
    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer
    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub
    ''' <summary>
    ''' Releases the designer container only when disposing explicitly, then lets the base web
    ''' service clean up in both cases.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
#End Region

    ''' <summary>
    ''' Runs GETDATE() on the database instead of reading the web server's clock, so the value
    ''' shares a time base with dates the database stores. Passing True to WebMethod turns on
    ''' session state for the call, as it does for every web method here.
    ''' </summary>
    <WebMethod(True)>
    Public Function GetServerDateTime() As Date
        Return modData.ExecSQLScalar("SELECT GETDATE()")
    End Function


    ''' <summary>
    ''' Fills DS with one table holding every row of tblCtcCategories and returns whatever ExecSQLDR
    ''' returns. On an error the message goes to ErrMsg and the log. If the failure comes before
    ''' Tables.Add, DS has no table, so a caller reading Tables(0) must check ErrMsg or the table
    ''' count first.
    ''' </summary>
    <WebMethod(True)>
    Public Function GetMasterCategories(ByRef DS As DataSet,
    ByRef ErrMsg As String) As Integer

        On Error GoTo L1

        DS = New DataSet
        Dim DT As New DataTable

        ' Elsewhere in this class, a result above zero from ExecSQLDR is treated as meaning rows
        ' came back.
        GetMasterCategories = ExecSQLDR("SELECT CategoryID, Scope, Category FROM tblCtcCategories", DT)

        DS.Tables.Add(DT)
' The normal path and the error path both end here; the error path jumps back after logging, so DT
' is released the same way.
L0:
        DT = Nothing
        Exit Function
L1:
        ErrMsg = "GetMasterCategories Error " & Err.Number & ": " & Err.Description
        draraVel.ModuleLog(ErrMsg, SeverityLvl.ErrorLogOnly)
        GoTo L0
    End Function

    ''' <summary>
    ''' Returns the current role's events from FromDate on, filtered by ModifiedDate and by the
    ''' OStatus include and exclude arguments, with the columns in SelectColumns. The integer result
    ''' and any ErrMsg text come from GetEventList3; this method overwrites ErrMsg only when it
    ''' raises an error itself.
    ''' </summary>
    <WebMethod(True)>
    Public Function GetMyEventListModified(ByVal FromDate As Date, ByVal ModifiedDate As Date, ByVal OStatus As String, ByVal ExcludeOStatus As String, ByRef DS As DataSet, ByRef ErrMsg As String) As Integer
        On Error GoTo L1

        ' The client receives exactly these columns, so renaming or dropping one changes the
        ' payload shape; unlike the task list, this one has no ActualEndDate.
        Dim SelectColumns As String = "tblCtcContact.ContactID, tblCtcContact.TargetDate, tblCtcContact.EndDate, tblCtcContact.Subject, tblCtcContact.Message, tblCtcContact.OStatus, tblCtcContact.Category, tblCtcContact.ModifiedDate"

        ' 999 is passed in GetEventList3's MaxRows position.
        Dim MaxRows = 999
        DS = New DataSet
        Dim DT As New DataTable
        ' The role comes from GetCurrentRoleID with the person picker type, while the update
        ' handlers look the role up through GetRoleID and the current login.
        GetMyEventListModified = CtcComms.GetEventList3(FromDate,
                                                        Nothing,
                                                        ModifiedDate,
                                                        GetCurrentRoleID(draraVelPickerTextBox.PickerType.PickPerson),
                                                        OStatus,
                                                        ExcludeOStatus,
                                                        Nothing,
                                                        DT,
                                                        SelectColumns,
                                                        "",
                                                        MaxRows,
                                                        ErrMsg)
        DS.Tables.Add(DT)
L0:
        DT = Nothing
        Exit Function
L1:
        ErrMsg = "GetMyEventListModified Error " & Err.Number & ": " & Err.Description
        draraVel.ModuleLog(ErrMsg, SeverityLvl.ErrorLogOnly)
        GoTo L0
    End Function

    ''' <summary>
    ''' Processes each client change in DSUpdates.Tables(0) in order and adds one result row per
    ''' input row, so the return value equals the input row count when nothing goes wrong. A row
    ''' whose Action is not X, D, U or Q, including null, still gets a result row, but every column
    ''' is left empty. If this method raises an error itself, such as a missing table or Action
    ''' column, L1 logs it, no results table is added, and the function returns 0.
    ''' </summary>
    <WebMethod(True)>
    Public Function UpdateMyEventList(ByVal DSUpdates As DataSet,
    ByRef DSUpdateResults As DataSet,
    ByVal SetServerModifiedDate As Date,
    ByRef ErrMsg As String) As Integer
        On Error GoTo L1

        UpdateMyEventList = 0
        DSUpdateResults = New DataSet

        Dim Row As DataRow
        Dim ResultRow As DataRow
        Dim DT As New DataTable
        ' ModuleRights is passed as the ErrMsg argument of every handler and is never reset
        ' between rows. A message set while handling one row is therefore still there for the
        ' next, and DelCR and RemoveMeFromCR append to whatever it already holds.
        Dim ModuleRights As String = ""

        'Setup the Results table and other stuff
        DT.Columns.Add("Action")
        ' Columns added by name alone are String columns, so ContactID and SynchID go back to the
        ' client as text.
        DT.Columns.Add("SynchID")
        DT.Columns.Add("ContactID")
        DT.Columns.Add("Data")

        'Process the updates
        For Each Row In DSUpdates.Tables(0).Rows
            ' The handler fills this row by reference, and the row is added below whether or not
            ' the handler finished, so a failure partway leaves some columns empty.
            ResultRow = DT.NewRow
            ' Upper-casing makes the codes case-insensitive, and a null Action becomes an empty
            ' string that matches no case.
            Select Case UCase(NZStr(Row("Action"), ""))
                ' X asks the server to delete the record or drop this role, D asks whether the
                ' server still has it for this role, U adds or updates, and Q updates only if this
                ' role still takes part.
                Case "X"
                    Process_ServerDelete(Row, ResultRow, ModuleRights)
                Case "D"
                    Process_QueryServerDeleted(Row, ResultRow, ModuleRights)
                Case "U"
                    Process_ServerAddUpdateEvent(Row, ResultRow, SetServerModifiedDate, ModuleRights)
                Case "Q"
                    Process_QueryServerNotDeletedUpdateEvent(Row, ResultRow, SetServerModifiedDate, ModuleRights)
            End Select

            DT.Rows.Add(ResultRow)
        Next
        DSUpdateResults.Tables.Add(DT)
        ' One result row per input row, including rows with unknown codes.
        UpdateMyEventList = DT.Rows.Count
L0:
        DT = Nothing
        Exit Function
L1:
        ErrMsg = "UpdateMyEventList Error " & Err.Number & ": " & Err.Description
        draraVel.ModuleLog(ErrMsg, SeverityLvl.ErrorLogOnly)
        GoTo L0
    End Function

    ''' <summary>
    ''' Same as GetMyEventListModified but through GetTaskList3, with the task column list.
    ''' </summary>
    <WebMethod(True)>
    Public Function GetMyTaskListModified(ByVal FromDate As Date, ByVal ModifiedDate As Date, ByVal OStatus As String, ByVal ExcludeOStatus As String, ByRef DS As DataSet, ByRef ErrMsg As String) As Integer
        On Error GoTo L1

        ' Adds ActualEndDate to the event columns; Process_ServerAddUpdateTask reads that column
        ' back on upload.
        Dim SelectColumns As String = "tblCtcContact.ContactID, tblCtcContact.TargetDate, tblCtcContact.EndDate, tblCtcContact.ActualEndDate, tblCtcContact.Subject, tblCtcContact.Message, tblCtcContact.OStatus, tblCtcContact.Category, tblCtcContact.ModifiedDate"

        Dim MaxRows = 999
        DS = New DataSet
        Dim DT As New DataTable
        GetMyTaskListModified = CtcComms.GetTaskList3(FromDate,
                                                        Nothing,
                                                        ModifiedDate,
                                                        GetCurrentRoleID(draraVelPickerTextBox.PickerType.PickPerson),
                                                        OStatus,
                                                        ExcludeOStatus,
                                                        Nothing,
                                                        DT,
                                                        SelectColumns,
                                                        "",
                                                        MaxRows,
                                                        ErrMsg)
        DS.Tables.Add(DT)
L0:
        DT = Nothing
        Exit Function
L1:
        ErrMsg = "GetMyTaskListModified Error " & Err.Number & ": " & Err.Description
        draraVel.ModuleLog(ErrMsg, SeverityLvl.ErrorLogOnly)
        GoTo L0
    End Function

    ''' <summary>
    ''' Same dispatch and result shape as UpdateMyEventList. Only U and Q go to task-specific
    ''' handlers, while X and D use the same handlers as events.
    ''' </summary>
    <WebMethod(True)>
    Public Function UpdateMyTaskList(ByVal DSUpdates As DataSet,
    ByRef DSUpdateResults As DataSet,
    ByVal SetServerModifiedDate As Date,
    ByRef ErrMsg As String) As Integer

        On Error GoTo L1

        UpdateMyTaskList = 0
        DSUpdateResults = New DataSet

        Dim Row As DataRow
        Dim ResultRow As DataRow
        Dim DT As New DataTable
        ' Shared message string for all rows, as in UpdateMyEventList.
        Dim ModuleRights As String = ""

        'Setup the Results table and other stuff
        DT.Columns.Add("Action")
        DT.Columns.Add("SynchID")
        DT.Columns.Add("ContactID")
        DT.Columns.Add("Data")

        'Process the updates
        For Each Row In DSUpdates.Tables(0).Rows
            ResultRow = DT.NewRow
            Select Case UCase(NZStr(Row("Action"), ""))
                Case "X"
                    Process_ServerDelete(Row, ResultRow, ModuleRights)
                Case "D"
                    Process_QueryServerDeleted(Row, ResultRow, ModuleRights)
                Case "U"
                    Process_ServerAddUpdateTask(Row, ResultRow, SetServerModifiedDate, ModuleRights)
                Case "Q"
                    Process_QueryServerNotDeletedUpdateTask(Row, ResultRow, SetServerModifiedDate, ModuleRights)
            End Select

            DT.Rows.Add(ResultRow)
        Next
        DSUpdateResults.Tables.Add(DT)
        UpdateMyTaskList = DT.Rows.Count
L0:
        DT = Nothing
        Exit Function
L1:
        ErrMsg = "UpdateMyTaskList Error " & Err.Number & ": " & Err.Description
        draraVel.ModuleLog(ErrMsg, SeverityLvl.ErrorLogOnly)
        GoTo L0
    End Function

    ''' <summary>
    ''' Applies one client add or edit, then reports CheckinCR's ContactID and the record's stored
    ''' ModifiedDate. A server id of 0 or less always creates a record from the DefaultEvent
    ''' template and adds the role as attendee. A known id that the role already takes part in is
    ''' checked out, updated and checked in. A known id without the role starts from the template
    ''' when GetCRStatus gives an empty or X status, and checks out the existing record otherwise;
    ''' either way the role is added as attendee.
    ''' </summary>
    Private Sub Process_ServerAddUpdateEvent(ByRef Row As DataRow, ByRef ResultRow As DataRow, ByVal SetServerModifiedDate As Date, ByRef ErrMsg As String)
        On Error GoTo L0

        'Split the row id into the real CID and the Synch ID
        Dim RowIDParts() As String = Split(Row("RowID"), "|")
        Dim ServerContactID As Integer = NZInt(RowIDParts(0))
        Dim ClientContactID As Integer = NZInt(RowIDParts(1))
        Dim CurrentRoleID As Integer = GetRoleID(GetCurrentLoginID(), draraVelPickerTextBox.PickerType.PickPerson)
        Dim CategoryID As String = Nothing
        ' CategoryID stays Nothing when the client sent no CategoryID column, and becomes an empty
        ' string when the column exists but holds null; TempUpdCR receives it either way.
        If Row.Table.Columns.Contains("CategoryID") Then CategoryID = NZStr(Row("CategoryID"), "")
        If (ServerContactID > 0) Then ' Server already has a Contact ID
            ' The same participant count drives the Q and delete handlers, so any count above zero
            ' means the role takes part.
            If (CtcComms.CountContactIDParticipants(ServerContactID, CurrentRoleID, "", "X") > 0) Then 'Already been added before
                ' Only an id above zero counts as a usable checkout; any other value reports F
                ' with whatever CheckoutCR put in ErrMsg.
                Dim NewCID = CtcComms.CheckoutCR(ServerContactID, , ErrMsg)
                If NewCID > 0 Then
                    ' TempUpdCR writes to the checked-out id, not to ServerContactID. Subject and
                    ' Message fall back to empty strings, and both dates use Now as the NZDate
                    ' fallback. The event path passes Nothing where the task path passes OStatus
                    ' and ActualEndDate.
                    CtcComms.TempUpdCR(NewCID, -1, Nothing, NZStr(Row("Subject"), ""), NZStr(Row("Message"), ""), Nothing, Nothing, Nothing, Nothing, 0, Nothing, -1, -1, -1, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, NZDate(Row("StartDate"), Now), NZDate(Row("EndDate"), Now), Nothing, Nothing, CategoryID, ErrMsg, -1, Nothing)
                    ' CheckinCR's return value replaces ServerContactID, and that value is written
                    ' to the result row at the end. The client therefore has to store it even when
                    ' it differs from the id it sent.
                    ServerContactID = CtcComms.CheckinCR(NewCID, SetServerModifiedDate, ErrMsg)
                    ResultRow("Action") = "U"
                    ' The format uses a 12-hour clock, so the tt designator is what tells morning
                    ' from afternoon. The value is read from tblCtcContact after checkin.
                    ResultRow("Data") = Format(GetCRModifiedDate(ServerContactID, ErrMsg), "d MMM yyyy hh:mm:ss tt")
                Else
                    ResultRow("Action") = "F"
                    ResultRow("Data") = ErrMsg
                End If
            Else 'New to current role
                Dim NewCID As Integer
                Dim OStatus As String = ""
                ' The status is upper-cased before matching, so a lowercase x also selects the
                ' template branch.
                Select Case UCase(CtcComms.GetCRStatus(ServerContactID, OStatus))
                    Case "", "X"
                        ' A record that is missing or marked X is not reused; a new one is made
                        ' from the template, so the client gets a different ContactID back.
                        NewCID = CtcComms.CheckoutNewCR("DefaultEvent", , ErrMsg)
                    Case Else
                        'We have a live one. Lets create a new Child.
                        NewCID = CtcComms.CheckoutCR(ServerContactID, , ErrMsg)
                End Select
                If NewCID > 0 Then
                    CtcComms.TempUpdCR(NewCID, -1, Nothing, NZStr(Row("Subject"), ""), NZStr(Row("Message"), ""), Nothing, Nothing, Nothing, Nothing, 0, Nothing, -1, -1, -1, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, NZDate(Row("StartDate"), Now), NZDate(Row("EndDate"), Now), Nothing, Nothing, CategoryID, ErrMsg, -1, Nothing)
                    ' AddAttendee runs on the checked-out id before checkin, here and in the
                    ' no-server-id path. The already-participant path skips it.
                    CtcComms.AddAttendee(NewCID, CurrentRoleID, ErrMsg)
                    ServerContactID = CtcComms.CheckinCR(NewCID, SetServerModifiedDate, ErrMsg)
                    ResultRow("Action") = "U"
                    ResultRow("Data") = Format(GetCRModifiedDate(ServerContactID, ErrMsg), "d MMM yyyy hh:mm:ss tt")
                Else
                    ResultRow("Action") = "F"
                    ResultRow("Data") = ErrMsg
                End If
            End If
        Else
            ' No server id yet: always a new record from the template, with the role added as
            ' attendee.
            Dim NewCID = CtcComms.CheckoutNewCR("DefaultEvent", , ErrMsg)
            If NewCID > 0 Then
                CtcComms.TempUpdCR(NewCID, -1, Nothing, NZStr(Row("Subject"), ""), NZStr(Row("Message"), ""), Nothing, Nothing, Nothing, Nothing, 0, Nothing, -1, -1, -1, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, NZDate(Row("StartDate"), Now), NZDate(Row("EndDate"), Now), Nothing, Nothing, CategoryID, ErrMsg, -1, Nothing)
                CtcComms.AddAttendee(NewCID, CurrentRoleID, ErrMsg)
                ServerContactID = CtcComms.CheckinCR(NewCID, SetServerModifiedDate, ErrMsg)
                ResultRow("Action") = "U"
                ResultRow("Data") = Format(GetCRModifiedDate(ServerContactID, ErrMsg), "d MMM yyyy hh:mm:ss tt")
            Else
                ResultRow("Action") = "F"
                ResultRow("Data") = ErrMsg
            End If
        End If

        ' The IDs are written only here, so an error raised earlier leaves ContactID and SynchID
        ' empty in the result row.
        ResultRow("ContactID") = ServerContactID
        ResultRow("SynchID") = ClientContactID
        Exit Sub
L0:
        ' The error is logged and written to the shared message string, but the result row gets no
        ' F, so the client sees an empty Action for that row.
        ErrMsg = "Process_ServerAddUpdateEvent Error " & Err.Number & ": " & Err.Description
        draraVel.ModuleLog(ErrMsg, SeverityLvl.ErrorLogOnly)
    End Sub

    ''' <summary>
    ''' Updates the record only if the current role still takes part, and otherwise reports X
    ''' without writing anything. Unlike the U handler, it never creates a record and never adds an
    ''' attendee.
    ''' </summary>
    Private Sub Process_QueryServerNotDeletedUpdateEvent(ByRef Row As DataRow, ByRef ResultRow As DataRow, ByVal SetServerModifiedDate As Date, ByRef ErrMsg As String)
        On Error GoTo L0

        'Split the row id into the real CID and the Synch ID
        Dim RowIDParts() As String = Split(Row("RowID"), "|")
        Dim ServerContactID As Integer = NZInt(RowIDParts(0))
        Dim ClientContactID As Integer = NZInt(RowIDParts(1))
        Dim CurrentRoleID As Integer = GetRoleID(GetCurrentLoginID(), draraVelPickerTextBox.PickerType.PickPerson)
        Dim CategoryID As String = Nothing
        If Row.Table.Columns.Contains("CategoryID") Then CategoryID = NZStr(Row("CategoryID"), "")

        Dim CountOfMatch As Integer

        ' These IDs are written before the update. The result therefore keeps the ContactID the
        ' client sent even when CheckinCR returns a different one, and both IDs are present even
        ' if a later step fails.
        ResultRow("ContactID") = ServerContactID
        ResultRow("SynchID") = ClientContactID

        CountOfMatch = CtcComms.CountContactIDParticipants(ServerContactID, CurrentRoleID, "", "X")
        If (CountOfMatch > 0) Then
            Dim NewCID = CtcComms.CheckoutCR(ServerContactID, , ErrMsg)
            If NewCID > 0 Then
                ' Same field mapping as the event U path: Now as the date fallback and no status.
                CtcComms.TempUpdCR(NewCID, -1, Nothing, NZStr(Row("Subject"), ""), NZStr(Row("Message"), ""), Nothing, Nothing, Nothing, Nothing, 0, Nothing, -1, -1, -1, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, NZDate(Row("StartDate"), Now), NZDate(Row("EndDate"), Now), Nothing, Nothing, CategoryID, ErrMsg, -1, Nothing)
                ServerContactID = CtcComms.CheckinCR(NewCID, SetServerModifiedDate, ErrMsg)
                ResultRow("Action") = "U"
                ResultRow("Data") = Format(GetCRModifiedDate(ServerContactID, ErrMsg), "d MMM yyyy hh:mm:ss tt")
            Else
                ResultRow("Action") = "F"
                ResultRow("Data") = ErrMsg
            End If
        Else
            ' Nothing is written; X tells the client that this role no longer takes part in the
            ' record on the server.
            ResultRow("Action") = "X"
        End If
        Exit Sub
L0:
        ErrMsg = "Process_QueryServerNotDeletedUpdateEvent Error " & Err.Number & ": " & Err.Description
        draraVel.ModuleLog(ErrMsg, SeverityLvl.ErrorLogOnly)
    End Sub

    ''' <summary>
    ''' Follows the same three paths as Process_ServerAddUpdateEvent. New records come from the
    ''' DefaultWrkTask template, and each update also carries OStatus, TargetDate and ActualEndDate.
    ''' </summary>
    Private Sub Process_ServerAddUpdateTask(ByRef Row As DataRow, ByRef ResultRow As DataRow, ByVal SetServerModifiedDate As Date, ByRef ErrMsg As String)
        On Error GoTo L0

        'Split the row id into the real CID and the Synch ID
        Dim RowIDParts() As String = Split(Row("RowID"), "|")
        Dim ServerContactID As Integer = NZInt(RowIDParts(0))
        Dim ClientContactID As Integer = NZInt(RowIDParts(1))
        Dim CurrentRoleID As Integer = GetRoleID(GetCurrentLoginID(), draraVelPickerTextBox.PickerType.PickPerson)
        Dim CategoryID As String = Nothing
        If Row.Table.Columns.Contains("CategoryID") Then CategoryID = NZStr(Row("CategoryID"), "")
        If (ServerContactID > 0) Then ' Server already has a Contact ID
            If (CtcComms.CountContactIDParticipants(ServerContactID, CurrentRoleID, "", "X") > 0) Then 'Already been added before
                Dim NewCID = CtcComms.CheckoutCR(ServerContactID, , ErrMsg)
                If NewCID > 0 Then
                    ' Task dates use Nothing, not Now, as the NZDate fallback. TargetDate fills
                    ' the position that StartDate fills for events, and OStatus and ActualEndDate
                    ' take positions the event path leaves as Nothing.
                    CtcComms.TempUpdCR(NewCID, -1, Nothing, NZStr(Row("Subject"), ""), NZStr(Row("Message"), ""), Nothing, Nothing, Nothing, Nothing, 0, Nothing, -1, -1, -1, NZStr(Row("OStatus"), ""), Nothing, Nothing, Nothing, Nothing, Nothing, NZDate(Row("TargetDate"), Nothing), NZDate(Row("EndDate"), Nothing), Nothing, NZDate(Row("ActualEndDate"), Nothing), CategoryID, ErrMsg, -1, Nothing)
                    ServerContactID = CtcComms.CheckinCR(NewCID, SetServerModifiedDate, ErrMsg)
                    ResultRow("Action") = "U"
                    ResultRow("Data") = Format(GetCRModifiedDate(ServerContactID, ErrMsg), "d MMM yyyy hh:mm:ss tt")
                Else
                    ResultRow("Action") = "F"
                    ResultRow("Data") = ErrMsg
                End If
            Else 'New to current role
                Dim NewCID As Integer
                Dim OStatus As String = ""
                Select Case UCase(CtcComms.GetCRStatus(ServerContactID, OStatus))
                    Case "", "X"
                        ' Template for new tasks, used whenever the server record is missing or
                        ' marked X.
                        NewCID = CtcComms.CheckoutNewCR("DefaultWrkTask", , ErrMsg)
                    Case Else
                        'We have a live one. Lets create a new Child.
                        NewCID = CtcComms.CheckoutCR(ServerContactID, , ErrMsg)
                End Select
                If NewCID > 0 Then
                    CtcComms.TempUpdCR(NewCID, -1, Nothing, NZStr(Row("Subject"), ""), NZStr(Row("Message"), ""), Nothing, Nothing, Nothing, Nothing, 0, Nothing, -1, -1, -1, NZStr(Row("OStatus"), ""), Nothing, Nothing, Nothing, Nothing, Nothing, NZDate(Row("TargetDate"), Nothing), NZDate(Row("EndDate"), Nothing), Nothing, NZDate(Row("ActualEndDate"), Nothing), CategoryID, ErrMsg, -1, Nothing)
                    CtcComms.AddAttendee(NewCID, CurrentRoleID, ErrMsg)
                    ServerContactID = CtcComms.CheckinCR(NewCID, SetServerModifiedDate, ErrMsg)
                    ResultRow("Action") = "U"
                    ResultRow("Data") = Format(GetCRModifiedDate(ServerContactID, ErrMsg), "d MMM yyyy hh:mm:ss tt")
                Else
                    ResultRow("Action") = "F"
                    ResultRow("Data") = ErrMsg
                End If
            End If
        Else
            ' No server id yet: a new task from the template, with the role added as attendee.
            Dim NewCID = CtcComms.CheckoutNewCR("DefaultWrkTask", , ErrMsg)
            If NewCID > 0 Then
                CtcComms.TempUpdCR(NewCID, -1, Nothing, NZStr(Row("Subject"), ""), NZStr(Row("Message"), ""), Nothing, Nothing, Nothing, Nothing, 0, Nothing, -1, -1, -1, NZStr(Row("OStatus"), ""), Nothing, Nothing, Nothing, Nothing, Nothing, NZDate(Row("TargetDate"), Nothing), NZDate(Row("EndDate"), Nothing), Nothing, NZDate(Row("ActualEndDate"), Nothing), CategoryID, ErrMsg, -1, Nothing)
                CtcComms.AddAttendee(NewCID, CurrentRoleID, ErrMsg)
                ServerContactID = CtcComms.CheckinCR(NewCID, SetServerModifiedDate, ErrMsg)
                ResultRow("Action") = "U"
                ResultRow("Data") = Format(GetCRModifiedDate(ServerContactID, ErrMsg), "d MMM yyyy hh:mm:ss tt")
            Else
                ResultRow("Action") = "F"
                ResultRow("Data") = ErrMsg
            End If
        End If

        ResultRow("ContactID") = ServerContactID
        ResultRow("SynchID") = ClientContactID
        Exit Sub
L0:
        ErrMsg = "Process_ServerAddUpdateTask Error " & Err.Number & ": " & Err.Description
        draraVel.ModuleLog(ErrMsg, SeverityLvl.ErrorLogOnly)
    End Sub

    ''' <summary>
    ''' Task counterpart of Process_QueryServerNotDeletedUpdateEvent with the task field mapping. It
    ''' reports the client's own ContactID and never creates a record.
    ''' </summary>
    Private Sub Process_QueryServerNotDeletedUpdateTask(ByRef Row As DataRow, ByRef ResultRow As DataRow, ByVal SetServerModifiedDate As Date, ByRef ErrMsg As String)
        On Error GoTo L0

        'Split the row id into the real CID and the Synch ID
        Dim RowIDParts() As String = Split(Row("RowID"), "|")
        Dim ServerContactID As Integer = NZInt(RowIDParts(0))
        Dim ClientContactID As Integer = NZInt(RowIDParts(1))
        Dim CurrentRoleID As Integer = GetRoleID(GetCurrentLoginID(), draraVelPickerTextBox.PickerType.PickPerson)
        Dim CategoryID As String = Nothing
        If Row.Table.Columns.Contains("CategoryID") Then CategoryID = NZStr(Row("CategoryID"), "")

        Dim CountOfMatch As Integer

        ResultRow("ContactID") = ServerContactID
        ResultRow("SynchID") = ClientContactID

        CountOfMatch = CtcComms.CountContactIDParticipants(ServerContactID, CurrentRoleID, "", "X")
        If (CountOfMatch > 0) Then
            Dim NewCID = CtcComms.CheckoutCR(ServerContactID, , ErrMsg)
            If NewCID > 0 Then
                CtcComms.TempUpdCR(NewCID, -1, Nothing, NZStr(Row("Subject"), ""), NZStr(Row("Message"), ""), Nothing, Nothing, Nothing, Nothing, 0, Nothing, -1, -1, -1, NZStr(Row("OStatus"), ""), Nothing, Nothing, Nothing, Nothing, Nothing, NZDate(Row("TargetDate"), Nothing), NZDate(Row("EndDate"), Nothing), Nothing, NZDate(Row("ActualEndDate"), Nothing), CategoryID, ErrMsg, -1, Nothing)
                ServerContactID = CtcComms.CheckinCR(NewCID, SetServerModifiedDate, ErrMsg)
                ResultRow("Action") = "U"
                ResultRow("Data") = Format(GetCRModifiedDate(ServerContactID, ErrMsg), "d MMM yyyy hh:mm:ss tt")
            Else
                ResultRow("Action") = "F"
                ResultRow("Data") = ErrMsg
            End If
        Else
            ResultRow("Action") = "X"
        End If
        Exit Sub
L0:
        ErrMsg = "Process_QueryServerNotDeletedUpdateTask Error " & Err.Number & ": " & Err.Description
        draraVel.ModuleLog(ErrMsg, SeverityLvl.ErrorLogOnly)
    End Sub

    ''' <summary>
    ''' The participant count for this role decides what happens. A count of one marks the whole
    ''' record tree X through DelCR, and more than one removes only this role's participant rows
    ''' through RemoveMeFromCR. The IDs are written first, so they appear even when a later step
    ''' fails.
    ''' </summary>
    Private Sub Process_ServerDelete(ByRef Row As DataRow, ByRef ResultRow As DataRow, ByRef ErrMsg As String)
        On Error GoTo L0

        'Split the row id into the real CID and the Synch ID
        Dim RowIDParts() As String = Split(Row("RowID"), "|")
        Dim ServerContactID As Integer = NZInt(RowIDParts(0))
        Dim ClientContactID As Integer = NZInt(RowIDParts(1))
        Dim CurrentRoleID As Integer = GetRoleID(GetCurrentLoginID(), draraVelPickerTextBox.PickerType.PickPerson)

        ResultRow("ContactID") = ServerContactID
        ResultRow("SynchID") = ClientContactID
        'Remove our record from Server
        Dim CountOfMatch As Integer = CtcComms.CountContactIDParticipants(ServerContactID, CurrentRoleID, "", "X")
        ' Each branch below overwrites this flag with the result of the function it calls.
        Dim Removed As Boolean = True
        ' The string from GetRolecipientString2 is placed after AND in RemoveMeFromCR's DELETE, so
        ' it has to be a SQL condition on tblCtcContactInfo.
        If (CountOfMatch = 1) Then
            ' Only one participant, so safe to mark as deleted
            Removed = DelCR(ServerContactID, , ErrMsg)
        ElseIf CountOfMatch > 1 Then
            'More than 1 participant, so remove current role from Participants
            Removed = RemoveMeFromCR(ServerContactID, GetRolecipientString2("RoleID", -1), , ErrMsg)
        End If
        ' X is reported only when DelCR or RemoveMeFromCR succeed; otherwise F with the message.
        ' It is also reported when the count is zero and nothing was done.
        If Removed Then
            ResultRow("Action") = "X"
        Else
            ' This is the shared message string, so it can also hold text left over from earlier
            ' rows.
            ResultRow("Action") = "F"
            ResultRow("Data") = ErrMsg
        End If
        Exit Sub
L0:
        ErrMsg = "Process_ServerDelete Error " & Err.Number & ": " & Err.Description
        draraVel.ModuleLog(ErrMsg, SeverityLvl.ErrorLogOnly)
    End Sub

    ''' <summary>
    ''' Reads only the participant count and never writes: A while the role still takes part, X
    ''' otherwise.
    ''' </summary>
    Private Sub Process_QueryServerDeleted(ByRef Row As DataRow, ByRef ResultRow As DataRow, ByRef ErrMsg As String)
        On Error GoTo L0

        'Split the row id into the real CID and the Synch ID
        Dim RowIDParts() As String = Split(Row("RowID"), "|")
        Dim ServerContactID As Integer = NZInt(RowIDParts(0))
        Dim ClientContactID As Integer = NZInt(RowIDParts(1))
        Dim CurrentRoleID As Integer = GetRoleID(GetCurrentLoginID(), draraVelPickerTextBox.PickerType.PickPerson)

        ResultRow("ContactID") = ServerContactID
        ResultRow("SynchID") = ClientContactID

        ' Same count call and arguments as the other handlers, so the A and X answers agree with
        ' how U, Q and X treat the record.
        Dim CountOfMatch As Integer = CtcComms.CountContactIDParticipants(ServerContactID, CurrentRoleID, "", "X")
        If CountOfMatch > 0 Then
            ' We have another user who may still have this record.
            ' We do nothing and inform Client to add it back (if necessary)
            ResultRow("Action") = "A"
        Else
            ResultRow("Action") = "X"
        End If
        Exit Sub
L0:
        ErrMsg = "Process_QueryServerDeleted Error " & Err.Number & ": " & Err.Description
        draraVel.ModuleLog(ErrMsg, SeverityLvl.ErrorLogOnly)
    End Sub

    ''' <summary>
    ''' Soft-deletes a record and its descendants by setting OStatus to X, handling children first.
    ''' Each record visited must pass CheckPermission with Edit. MaxDepth limits the recursion:
    ''' called with 5, a child gets 4 and so on, so a descendant five levels down is still marked
    ''' but its own children are not visited.
    ''' </summary>
    Private Function DelCR(ByVal ContactID As Integer,
                           Optional ByVal MaxDepth As Integer = 5,
                           Optional ByRef ErrMsg As String = "") As Boolean
        Dim DT As DataTable
        Dim Row As DataRow
        On Error GoTo L0

        ' Every exit keeps this False except a successful final UPDATE, which returns True only
        ' when it touches at least one row.
        DelCR = False

        ' Check the current user has permission to Delete this record
        If CtcComms.CheckPermission(ContactID, draraVel.Permission.Edit) Then
            'Delete the Child COntactIDs, i.e. those with OContactID = the Current ContactID
            If MaxDepth > 0 Then
                DT = Nothing
                ' Children are the records whose OContactID equals this ContactID.
                If ExecSQLDR("SELECT ContactID FROM tblCtcContact WHERE OContactID=" & ContactID, DT) > 0 Then
                    For Each Row In DT.Rows
                        ' Delete child
                        If DelCR(Row("ContactID"), MaxDepth - 1, ErrMsg) = False Then
                            ' The first failing child stops the loop and leaves this record
                            ' unmarked. Children already marked stay X, because nothing is rolled
                            ' back.
                            Exit Function
                        End If
                    Next
                End If
            End If

            'Delete the ContactID
            DelCR = ExecSQLNonQuery("UPDATE tblCtcContact SET OStatus=N'X' WHERE ContactID=" & ContactID) > 0
        Else
            ' Need to report a failure here
            ErrMsg = ErrMsg & "You do not have the correct permissions to delete this record (" & ContactID & ")"
        End If
        Exit Function
L0:
        ' The error path overwrites ErrMsg instead of appending, so text added by earlier calls is
        ' lost.
        ErrMsg = "DelCR Error " & Err.Number & ": " & Err.Description
        draraVel.ModuleLog(ErrMsg, SeverityLvl.ErrorLogOnly)
    End Function

    ''' <summary>
    ''' Deletes the tblCtcContactInfo rows that match ContactID and the RolecipientString condition,
    ''' for this record and its descendants down to the same MaxDepth as DelCR. Each record visited
    ''' must pass CheckPermission with Edit. Children are handled first and their results are
    ''' ignored, so the return value covers only this record: True when at least one row was
    ''' deleted.
    ''' </summary>
    Private Function RemoveMeFromCR(ByVal ContactID As Integer,
                                    ByVal RolecipientString As String,
                                    Optional ByVal MaxDepth As Integer = 5,
                                    Optional ByRef ErrMsg As String = "") As Boolean
        On Error GoTo L0

        Dim DT As DataTable
        Dim Row As DataRow
        RemoveMeFromCR = False
        ' Check the current user has permission to Delete this record
        If CtcComms.CheckPermission(ContactID, draraVel.Permission.Edit) Then

            'Delete the Child COntactIDs, i.e. those with OContactID = the Current ContactID
            If MaxDepth > 0 Then
                DT = Nothing
                ' Same child lookup as DelCR.
                If ExecSQLDR("SELECT ContactID FROM tblCtcContact WHERE OContactID=" & ContactID, DT) > 0 Then
                    For Each Row In DT.Rows
                        'We don't care if this fails, otherwise a high level contribution will fail
                        RemoveMeFromCR(Row("ContactID"), RolecipientString, MaxDepth - 1, ErrMsg)
                    Next
                End If
            End If

            'Delete self from contact
            RemoveMeFromCR = ExecSQLNonQuery("DELETE FROM tblCtcContactInfo WHERE ContactID=" & ContactID & " AND " & RolecipientString) > 0
        Else
            ' Appends with no separator, so messages from several records or rows run together.
            ErrMsg = ErrMsg & "You do not have the correct permissions to remove yourself from this record (" & ContactID & ")"
        End If
        Exit Function
L0:
        ' Overwrites ErrMsg, as in DelCR.
        ErrMsg = "RemoveMeFromCR Error " & Err.Number & ": " & Err.Description
        draraVel.ModuleLog(ErrMsg, SeverityLvl.ErrorLogOnly)
    End Function

    ''' <summary>
    ''' Reads ModifiedDate for one record and passes Nothing to NZDate as the fallback, which for a
    ''' Date is the type's default value. The function has no error handler, so a failure goes to
    ''' the caller's On Error handler and skips the rest of that caller.
    ''' </summary>
    Private Function GetCRModifiedDate(ByVal CID As Integer, Optional ByRef ErrMsg As String = "") As Date
        Return NZDate(ExecSQLScalar("SELECT ModifiedDate FROM tblCtcContact WHERE ContactID = " & CID), Nothing)
    End Function

End Class
