Option Explicit On

Imports IGWebAppSecure
Imports System.Web
Imports System.Web.SessionState
Imports System.Dynamic


''' <summary>
''' Serves AJAX calls as an HTTP handler. Each request names an Action, and the request body becomes
''' a late-bound object. A private method reads that object, runs SQL or library calls, and answers
''' through SendJSON or SendJSON_Dynamic. IReadOnlySessionState lets the handler read session values
''' such as recipientstring without holding the session's write lock. Failures are reported as
''' ValidationBaseError plus a small offset, so each method's outcomes differ by offset and message
''' text.
''' </summary>
Public Class JSON
    Implements System.Web.IHttpHandler, IReadOnlySessionState

    '**************************************
    '*** NOTE : This Class is DEPRECATED. ***
    '*** DO NOT ADD FUTURE CODE IN HERE ***
    '**************************************

    Sub ProcessRequest(ByVal context As HttpContext) _
                       Implements IHttpHandler.ProcessRequest
        ' Any runtime error in the dispatch below jumps to ErrHandler, which logs it and replies
        ' with a generic message. This includes a late-bound read of a member the posted object
        ' lacks, so no exception reaches ASP.NET from here.
        On Error GoTo ErrHandler
        Dim myWebPart As Object = Nothing
        ' PreprocessWebPart fills myWebPart from the request. When it returns False, this handler
        ' sends nothing further. myWebPart is declared As Object, so every member read below is
        ' resolved at run time and may raise an error if the client did not post it.
        If Not PreprocessWebPart(context, myWebPart, True, False, False) Then
            Exit Sub
        End If

        Dim CriteriaStr As String = String.Empty
        Dim ErrMsg As String = String.Empty
        Dim ProjectID As Integer = 0

        ' Action is matched after LCase, so 'GetGroupTabs' and 'getgrouptabs' route alike. A
        ' missing Action becomes an empty string, matches no Case, and produces no reply from this
        ' Select. Paired names such as getgrouptabs and gengrouptabs are aliases for one method.
        Select Case LCase(context.Request.Params("Action"))
                Case "getgrouptabs", "gengrouptabs"
                    GetGroupTabs(myWebPart.GroupID)
                Case "getcontacttabs", "gencontacttabs"
                    GetContactsTabs(myWebPart.PID, myWebPart.RID, myWebPart.GID)
                Case "getgrouprolepermissions"
                    GetGroupRolePermissions(myWebPart.GroupID)
                Case "getgrouproles"
                    GetGroupRoles(myWebPart.GroupID)
                Case "searchgrouproles"
                    SearchGroupRoles(NZStr(myWebPart, ""))
                Case "registernewlogin"
                    RegisterNewLogin(myWebPart)
                Case "registernewloginsms"
                    RegisterNewLoginSMS(myWebPart)
                Case "checkforexistinglogin"
                    Dim username2 As String = ""
                    ' IIf evaluates both branches, so myWebPart.UserName is read even when
                    ' CheckNothing reports it empty. An absent member therefore raises an error
                    ' and ends in ErrHandler rather than in the 'Please fill in' reply.
                    username2 = IIf(CheckNothing(myWebPart.UserName, DBType.DBStringN), "", myWebPart.UserName)
                    If (Len(username2) > 0) Then
                        If (IsExistingLogin(username2) = True) Then
                            ' Offset +1 means the name is taken. IsExistingLogin also returns True
                            ' for a name it finds invalid, so such a name gets this same reply.
                            ' Offset +2 means nothing was supplied.
                            SendJSON(ResultCodes.ValidationBaseError + 1, "Email already exists")
                        Else
                            SendJSON(ResultCodes.Success)
                        End If
                    Else
                        SendJSON(ResultCodes.ValidationBaseError + 2, "Please fill in Email Address")
                    End If
                Case "getcurrentlogindetails"
                    ' Works on the signed-in person, ignoring any PersonID in the request, and
                    ' always uses the personal-role filter selected by PickPerson.
                    Dim Personid As Integer = NZInt(GetCurrentPersonID())
                    GetContactDetails(Personid, "PickPerson")
                Case "getentitydetails"
                    Dim PickerType As String = "PickPerson"
                    ' PickerType is optional; when posted it chooses between the personal role and
                    ' an organisation role, otherwise PickPerson is used.
                    If (HasProperty(myWebPart, "PickerType") = True) Then
                        PickerType = myWebPart.PickerType
                    End If
                    ' The View permission is tested on the requested PersonID before any details
                    ' leave the server; NZInt maps a null id to 0 for the test.
                    If draraVel.HavePersonPermission(NZInt(myWebPart.PersonID, 0), draraVel.Permission.View) Then
                        GetContactDetails(myWebPart.PersonID, PickerType)
                    Else
                        SendJSON(ResultCodes.ValidationBaseError + 2, "No permission to view person information.")
                    End If
                Case "updatecurrentlogindetails"
                    Dim CurrentPersonID As Integer = NZInt(GetCurrentPersonID())
                    UpdateEntityDetails(myWebPart, CurrentPersonID, "PickPerson")
                Case "updateentitydetails"
                    Dim PickerType As String = "PickPerson"
                    If (HasProperty(myWebPart, "PickerType") = True) Then
                        PickerType = myWebPart.PickerType
                    End If
                    ' Updating an arbitrary person needs Edit access for the current login,
                    ' whereas updatecurrentlogindetails above has no such check because it always
                    ' targets the signed-in person.
                    If Not CanAccessPerson(GetCurrentLoginID, myWebPart.PersonID, Permission.Edit) Then
                        SendJSON(ResultCodes.ValidationBaseError + 1, "No permission to update data.")
                    Else
                        UpdateEntityDetails(myWebPart, myWebPart.PersonID, PickerType)
                    End If
                Case "getentityotherdetails"
                    Dim PickerType As String = "PickPerson"
                    If (HasProperty(myWebPart, "PickerType") = True) Then
                        PickerType = myWebPart.PickerType
                    End If
                    ' A PersonID of 0 stands for the signed-in person, so a client can fetch its
                    ' own extra fields without knowing its id.
                    If myWebPart.PersonID = 0 Then
                        GetEntityOtherDetails(GetCurrentPersonID(), PickerType)
                    Else
                        GetEntityOtherDetails(myWebPart.PersonID, PickerType)
                    End If
                Case "insertupdateotherdetails"
                    ' The raw posted data is logged at debug level before processing, so a failed
                    ' update can be compared with exactly what the client sent.
                    ModuleLog("otherdetails " & context.Request.Form("data"), SeverityLvl.DebugInfo, False)
                    Dim PickerType As String = "PickPerson"
                    If (HasProperty(myWebPart, "PickerType") = True) Then
                        PickerType = myWebPart.PickerType
                    End If
                    ' Only a positive result counts as failure. For example, ['Industry:IT'] leads
                    ' to 'Updated', while an empty list leads to the +1 reply.
                    Dim ret1 As Integer = InsertUpdateOtherDetails(myWebPart.OtherDetails, myWebPart.PersonID, PickerType)
                    If (ret1 > 0) Then
                        SendJSON(ResultCodes.ValidationBaseError + 1, "Unable to update other details")
                    Else
                        SendJSON(ResultCodes.Success, "Updated")
                    End If
                Case "getcontactlist"
                    GetContactList(myWebPart)
                Case "resetpassword"
                    ' Only a personal role, meaning one with no Organisation text, whose Email1
                    ' matches is used; TOP 1 picks a single row when several share the address.
                    Dim Sql As String = _
                        "SELECT TOP 1 * FROM vwCtcPRoles " & _
                        "WHERE LEN(ISNULL(Organisation,''))=0 AND Email1=" & SQLQuotes(myWebPart.Email, DBStringN)
                    Dim dt As DataTable = Nothing
                    ' ExecSQLDR's return is treated as a row count. No row gives +2; a row whose
                    ' addresses could not be mailed gives +1.
                    If (ExecSQLDR(Sql, dt) > 0) Then
                        If (SendPassword(NZInt(dt.Rows(0)("PersonID")), _
                                   NZInt(dt.Rows(0)("RoleID")), _
                                   NZInt(dt.Rows(0)("LoginID")), _
                                   NZStr(dt.Rows(0)("DisplayName")), _
                                   NZStr(dt.Rows(0)("Email1")), _
                                   NZStr(dt.Rows(0)("Email2"))) = True) Then
                            SendJSON(ResultCodes.Success, "password sent")
                        Else
                            SendJSON(ResultCodes.ValidationBaseError + 1, "Error on sending password")
                        End If
                    Else
                        SendJSON(ResultCodes.ValidationBaseError + 2, "Unable to send password")
                    End If
                Case "subscribemailinglist"
                    subscribemailinglist(myWebPart)
                Case ("unsubscribemailinglist")
                    unsubscribemailinglist(myWebPart.Email)
                Case ("updatepersondetails")
                    updatepersondetails(myWebPart, context.Request.Form("data"))
                Case ("creategrouprole2")
                    CreateGroupRole2(myWebPart)
                Case ("getaddressfrompostalcode")
                    GetAddressFromPostalCode(myWebPart)
                Case ("loadfields")
                    LoadFields(myWebPart)
                Case ("insupdroledata")
                    InsUpdRoleData(myWebPart)
                Case ("insupdentityotherdata")
                    InsUpdEntityOtherData(myWebPart)
                Case ("createcommlog")
                    ''---Comm log---
                    Dim newContactID As String = ""
                    ' These locals are the positional arguments for CreateContact2. They carry the
                    ' current login, 'Communication via' plus the posted Medium as the log line,
                    ' and the posted Content as data. Contact type O, person flag P and role name
                    ' Default are fixed; several audit fields are passed empty. LogAudit_timestamp
                    ' holds Now() converted to text in the server's culture.
                    Dim LogAudit_UserProfileID As String = IGWebAppSecure.Main.GetCurrentLoginID()
                    Dim LogAudit_ApplicationName As String = ""
                    Dim LogAudit_IP As String = ""
                    Dim LogAudit_Username As String = ""
                    Dim LogAudit_timestamp As String = Now()
                    Dim LogAudit_isAnon As String = ""
                    Dim LogAudit_strLog As String = "Communication via " & myWebPart.Medium
                    Dim LogAudit_strData As String = myWebPart.Content
                    Dim Medium As String = myWebPart.Medium
                    Dim Text1 As String = ""
                    Dim Text2 As String = ""
                    Dim ContactType As String = "O"
                    Dim ContactType2 As String = ""
                    Dim ContactID As Integer = 1
                    Dim CommProjectID As String = myWebPart.ProjectID
                    Dim ContactPerson As String = "P"
                    Dim RoleName As String = "Default"
                    Dim RetMsg As String = ""
                    'insert communication log
                    newContactID = draraVel.CreateContact2(LogAudit_UserProfileID, LogAudit_ApplicationName, LogAudit_IP, LogAudit_Username, LogAudit_timestamp, LogAudit_isAnon, LogAudit_strLog, LogAudit_strData, Medium, Text1, Text2, ContactType, ContactType2,
                      ContactID, Nothing, Nothing, Nothing, Nothing, CommProjectID, ContactPerson, RoleName, RetMsg)
                    'insert project's entity info record
                    If (newContactID > 0) Then
                        'retrieve CRoleID of the project
                        Dim getCROleID As String = "SELECT TOP 1 CRoleID FROM tblPJTProjects " & _
                        "WHERE ProjectID=" & SQLQuotes(myWebPart.ProjectID, DBStringN)
                        ' The project's CRoleID is read as text. With no matching project, NZStr
                        ' yields an empty string, which is then handed to CreateContactInfo2 as it
                        ' is.
                        Dim GetCRoleIDValue As String = NZStr(ExecSQLScalar(getCROleID), "")

                        'insert project's entity info
                        CreateContactInfo2(newContactID, GetCRoleIDValue, "", "P", "", "", RetMsg)
                    End If

                    ''---End of Comm log---
                Case "getentitydetails"
                    GetEntityDetails(myWebPart)
                Case "getentityphotoinfo"
                    GetEntityPhotoInfo(myWebPart)
                Case "wakeemailservice"
                    ' _WakeEmailSvc swallows its own errors, so Success is sent whether or not the
                    ' local service answered; the reply only confirms the request was made.
                    _WakeEmailSvc()
                    SendJSON(ResultCodes.Success)
                Case "wakesmsservice"
                    _WakeSMSSvc()
                    SendJSON(ResultCodes.Success)
                Case "cleargroupcache"
                    ' NZInt turns a null or missing GroupID into 0. Any id that is not positive is
                    ' refused with +1 and no cache is touched.
                    Dim GID As Integer = NZInt(myWebPart.GroupID, 0)
                    If (GID > 0) Then
                        iCtcGroups.ClearGroupCache(GID)
                        SendJSON(ResultCodes.Success)
                    Else
                        SendJSON(ResultCodes.ValidationBaseError + 1, "Unable to clear cache for GroupID")
                    End If
        End Select


        ' Ends normal flow here so a handled request never falls into ErrHandler and sends a
        ' second, error reply.
        Exit Sub

ErrHandler:
        ' Err.Number and Err.Description identify the failing step only in the log; the client
        ' always receives the same message with offset +2.
        ModuleLog("Error in DraraVel.JSON.ashx.ProcessRequest() : " & Err.Number & ", Description: " & Err.Description & ", Error: " & Err.ToString, SeverityLvl.ErrorNotify)
        SendJSON(ResultCodes.ValidationBaseError + 2, "AJAX Error-Please retry. If this happens again, please inform support.")
    End Sub
    Public ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            ' False makes ASP.NET create a new instance per request; the class holds no fields, so
            ' nothing carries over between requests either way.
            Return False
        End Get
    End Property
    Private Sub _WakeEmailSvc()
        On Error Resume Next
        Dim GenEmailSvc As New BizCubeMain.clsGenericBizSenseSvc(BizCubeMain.clsGenericBizSenseSvc.GetServiceName("EmailService.exe"), "127.0.0.1")
        GenEmailSvc.WakeService()
        GenEmailSvc = Nothing
    End Sub
    ''' <summary>
    ''' Same pattern as _WakeEmailSvc for the SMS executable. It is used by the wakesmsservice
    ''' action and after an SMS signup queues its message.
    ''' </summary>
    Private Sub _WakeSMSSvc()
        On Error Resume Next
        Dim GenSMSSvc As New BizCubeMain.clsGenericBizSenseSvc(BizCubeMain.clsGenericBizSenseSvc.GetServiceName("SMSService.exe"), "127.0.0.1")
        GenSMSSvc.WakeService()
        GenSMSSvc = Nothing
    End Sub
    ''' <summary>
    ''' Asks iCtcGroupRoles.GetGroupRolePgPermissions to fill every flag, URL, size and list through
    ''' ByRef arguments, for the current person and the given group. It then returns them together
    ''' as one dynamic object. Unless the page-view flag comes back True, the only reply is +1.
    ''' </summary>
    Private Sub GetGroupRolePermissions(GroupID As Integer)
        Dim bCanViewPg As Boolean = False
        Dim bCanAddGroupRole As Boolean = False
        Dim bCanEditDelGroupRole As Boolean = False
        Dim bCanRemoveAllGroupRolesFrPerson As Boolean = False
        Dim bCanSelectPerson As Boolean = False


        Dim bCanRequestRemoveAllGroupRolesFrPerson As Boolean = False

        Dim vEditPersonURL As String = ""
        ' Height has no initialiser, but an Integer starts at 0, the same as Width.
        Dim iEditPersonURL_Height As Integer
        Dim iEditPersonURL_Width As Integer = 0

        Dim vAllowedRoleAssgn() As String
        ' The arrays start empty rather than Nothing. If the permission call leaves them
        ' untouched, the JSON still carries empty lists the client can iterate.
        vAllowedRoleAssgn = {}

        Dim vRoleDelRequestDesc As String = ""

        Dim vAllowedRoleDelRequest() As String
        vAllowedRoleDelRequest = {}

        iCtcGroupRoles.GetGroupRolePgPermissions(GetCurrentPersonID(), _
                                                         GroupID, _
                                                         bCanViewPg, _
                                                         bCanAddGroupRole, _
                                                         bCanEditDelGroupRole, _
                                                         bCanRemoveAllGroupRolesFrPerson, _
                                                         bCanSelectPerson, _
                                                         vEditPersonURL, _
                                                         iEditPersonURL_Width, _
                                                         iEditPersonURL_Height, _
                                                         vAllowedRoleAssgn, _
                                                         vRoleDelRequestDesc, _
                                                         bCanRequestRemoveAllGroupRolesFrPerson, _
                                                         vAllowedRoleDelRequest)


        If (bCanViewPg = True) Then

            ' ExpandoObject accepts new members at run time, so each assignment below adds one
            ' JSON property. The property names form the reply the client reads, so renaming one
            ' changes the reply format.
            Dim vRetData As Object = New ExpandoObject()
            vRetData.CanAddGroupRole = bCanAddGroupRole
            vRetData.CanEditDelGroupRole = bCanEditDelGroupRole
            vRetData.CanRemoveAllGroupRolesFrPerson = bCanRemoveAllGroupRolesFrPerson
            vRetData.CanSelectPerson = bCanSelectPerson
            vRetData.EditPersonURL = vEditPersonURL
            vRetData.EditPersonURL_Width = iEditPersonURL_Width
            vRetData.EditPersonURL_Height = iEditPersonURL_Height
            vRetData.AllowedRoleAssgn = vAllowedRoleAssgn
            vRetData.RoleDelRequestDesc = vRoleDelRequestDesc
            vRetData.CanRequestRemoveAllGroupRolesFrPerson = bCanRequestRemoveAllGroupRolesFrPerson
            vRetData.AllowedRoleDelRequest = vAllowedRoleDelRequest
            SendJSON_Dynamic(ResultCodes.Success, String.Empty, vRetData)
        Else
            SendJSON(ResultCodes.ValidationBaseError + 1, "No permission to view Group")
        End If

    End Sub
    ''' <summary>
    ''' Runs the same permission call as GetGroupRolePermissions and sends the same fields, plus Tbl
    ''' holding the group's roles and tag names sorted by RoleName. Keeping the permission block
    ''' identical keeps both replies in one shape.
    ''' </summary>
    Private Sub GetGroupRoles(GroupID As Integer)
        Dim bCanViewPg As Boolean = False
        Dim bCanAddGroupRole As Boolean = False
        Dim bCanEditDelGroupRole As Boolean = False
        Dim bCanRemoveAllGroupRolesFrPerson As Boolean = False
        Dim bCanSelectPerson As Boolean = False

        Dim bCanRequestRemoveAllGroupRolesFrPerson As Boolean = False

        Dim vEditPersonURL As String = ""
        Dim iEditPersonURL_Height As Integer
        Dim iEditPersonURL_Width As Integer = 0

        Dim vAllowedRoleAssgn() As String
        vAllowedRoleAssgn = {}


        Dim vRoleDelRequestDesc As String = ""

        Dim vAllowedRoleDelRequest() As String
        vAllowedRoleDelRequest = {}

        iCtcGroupRoles.GetGroupRolePgPermissions(GetCurrentPersonID(), _
                                                              GroupID, _
                                                              bCanViewPg, _
                                                              bCanAddGroupRole, _
                                                              bCanEditDelGroupRole, _
                                                              bCanRemoveAllGroupRolesFrPerson, _
                                                              bCanSelectPerson, _
                                                              vEditPersonURL, _
                                                              iEditPersonURL_Width, _
                                                              iEditPersonURL_Height, _
                                                              vAllowedRoleAssgn, _
                                                              vRoleDelRequestDesc, _
                                                              bCanRequestRemoveAllGroupRolesFrPerson, _
                                                              vAllowedRoleDelRequest)
        If (bCanViewPg = True) Then
            Dim vRetData As Object = New ExpandoObject()
            vRetData.CanAddGroupRole = bCanAddGroupRole
            vRetData.CanEditDelGroupRole = bCanEditDelGroupRole
            vRetData.CanRemoveAllGroupRolesFrPerson = bCanRemoveAllGroupRolesFrPerson
            vRetData.CanSelectPerson = bCanSelectPerson
            vRetData.EditPersonURL = vEditPersonURL
            vRetData.EditPersonURL_Width = iEditPersonURL_Width
            vRetData.EditPersonURL_Height = iEditPersonURL_Height
            vRetData.AllowedRoleAssgn = vAllowedRoleAssgn
            vRetData.RoleDelRequestDesc = vRoleDelRequestDesc
            vRetData.CanRequestRemoveAllGroupRolesFrPerson = bCanRequestRemoveAllGroupRolesFrPerson
            vRetData.AllowedRoleDelRequest = vAllowedRoleDelRequest

            ' GroupID arrives as an Integer, so the concatenation inserts digits only. A group
            ' without roles still gives Success.
            Dim Sql As String = "SELECT RoleName,TagName FROM tblCtcGroupRoles WHERE GroupID=" & GroupID & " ORDER BY RoleName"
            Dim dt As DataTable = Nothing
            Call ExecSQLDR(Sql, dt)

            vRetData.Tbl = New JSONRetTbl(dt)

            SendJSON_Dynamic(ResultCodes.Success, String.Empty, vRetData)
        Else
            SendJSON(ResultCodes.ValidationBaseError + 1, "No permission to view Group")
        End If
    End Sub
    Private Sub SearchGroupRoles(SearchStr As String)
        Dim curLoginID As Integer = GetCurrentLoginID()
        Dim dt As DataTable = Nothing
        ' tfCtc_SearchGroupRoles receives the current login ID and the quoted search text; the
        ' reply is Success whatever the number of rows returned.
        Call ExecSQLDR("SELECT GroupRoleDescription,TagName FROM dbo.tfCtc_SearchGroupRoles(" & GetCurrentLoginID() & "," & SQLQuotes(SearchStr, DBStringN) & ")", dt)
        Dim vRetData As Object = New ExpandoObject()
        vRetData.Tbl = New JSONRetTbl(dt)
        SendJSON_Dynamic(ResultCodes.Success, String.Empty, vRetData)
    End Sub


    ''' <summary>
    ''' Data is expected to be an array of objects each holding FieldName and FieldData. The loop
    ''' copies known names into locals, ignores unknown names, and lets a later duplicate overwrite
    ''' an earlier one. It then updates the person and, when one exists, the person's role with a
    ''' blank Organisation. Both calls share ErrMsg. AddrP1 to AddrP5 land in Address1 to Address5.
    ''' </summary>
    Private Sub updatepersondetails(ByRef Data As Object, RAW_JSON As String)
        Dim PersonID, CheckedRoleID As Integer
        Dim EntityKey, EntityKeyType, Title, FirstName, MiddleName, LastName, Suffix, DisplayName, OtherName, Sex, _
                                            BirthdayDD, BirthdayMM, BirthdayYY, Remarks, RoleType, OrgType, Organisation, _
                                             Designation, Department, Address, Address1, Address2, Address3, Address4, _
                                             Address5, City, State, Country, PostalCode, Tel1, Tel2, Fax, Mobile, _
                                             Email1, Email2, Website1, Website2, InfoID As String
        ' Nothing converts to False for a Boolean, so both update calls below receive False here.
        Dim SecurityCheck As Boolean = Nothing
        Dim ErrMsg As String = ""

        ' UBound requires an array; a Data value that is not one raises an error handled by
        ' ProcessRequest's error handler.
        For intLoop As Integer = 0 To UBound(Data)
            Select Case NZStr(Data(intLoop).FieldName, "")
                Case "PersonID"
                    ' NZStr returns text but PersonID is an Integer, so the value is converted
                    ' implicitly. Non-numeric text raises a conversion error that ends in
                    ' ErrHandler.
                    PersonID = NZStr(Data(intLoop).FieldData, "")
                Case "Title"
                    Title = NZStr(Data(intLoop).FieldData, "")
                Case "FirstName"
                    FirstName = NZStr(Data(intLoop).FieldData, "")
                Case "MiddleName"
                    MiddleName = NZStr(Data(intLoop).FieldData, "")
                Case "LastName"
                    LastName = NZStr(Data(intLoop).FieldData, "")
                Case "DisplayName"
                    DisplayName = NZStr(Data(intLoop).FieldData, "")
                Case "OtherName"
                    OtherName = NZStr(Data(intLoop).FieldData, "")
                Case "Suffix"
                    Suffix = NZStr(Data(intLoop).FieldData, "")
                Case "EntityKey"
                    EntityKey = NZStr(Data(intLoop).FieldData, "")
                Case "EntityKeyType"
                    EntityKeyType = NZStr(Data(intLoop).FieldData, "")

                Case "BirthdayDD"
                    BirthdayDD = NZStr(Data(intLoop).FieldData, "")
                Case "BirthdayMM"
                    BirthdayMM = NZStr(Data(intLoop).FieldData, "")
                Case "BirthdayYY"
                    BirthdayYY = NZStr(Data(intLoop).FieldData, "")
                Case "Sex"
                    Sex = NZStr(Data(intLoop).FieldData, "")
                Case "Organisation"
                    Organisation = NZStr(Data(intLoop).FieldData, "")
                Case "Designation"
                    Designation = NZStr(Data(intLoop).FieldData, "")
                Case "Department"
                    Department = NZStr(Data(intLoop).FieldData, "")
                Case "Address"
                    Address = NZStr(Data(intLoop).FieldData, "")
                Case "City"
                    City = NZStr(Data(intLoop).FieldData, "")
                Case "State"
                    State = NZStr(Data(intLoop).FieldData, "")
                Case "Country"
                    Country = NZStr(Data(intLoop).FieldData, "")
                Case "PostalCode"
                    PostalCode = NZStr(Data(intLoop).FieldData, "")
                Case "Tel1"
                    Tel1 = NZStr(Data(intLoop).FieldData, "")
                Case "Tel2"
                    Tel2 = NZStr(Data(intLoop).FieldData, "")
                Case "Fax"
                    Fax = NZStr(Data(intLoop).FieldData, "")
                Case "Mobile"
                    Mobile = NZStr(Data(intLoop).FieldData, "")
                Case "Email1"
                    Email1 = NZStr(Data(intLoop).FieldData, "")
                Case "Email2"
                    Email2 = NZStr(Data(intLoop).FieldData, "")
                Case "Website1"
                    Website1 = NZStr(Data(intLoop).FieldData, "")
                Case "Website2"
                    Website2 = NZStr(Data(intLoop).FieldData, "")
                Case "AddrP1"
                    Address1 = NZStr(Data(intLoop).FieldData, "")
                Case "AddrP2"
                    Address2 = NZStr(Data(intLoop).FieldData, "")
                Case "AddrP3"
                    Address3 = NZStr(Data(intLoop).FieldData, "")
                Case "AddrP4"
                    Address4 = NZStr(Data(intLoop).FieldData, "")
                Case "AddrP5"
                    Address5 = NZStr(Data(intLoop).FieldData, "")
            End Select
        Next

        Dim SqlWhereAdd As String = ""
        Dim sql As String = ""
        ModuleLog("Update person raw json for Person ID, " & PersonID & ": " & RAW_JSON, SeverityLvl.InfoOnly, False)
        SqlWhereAdd = " LEN(ISNULL(Organisation,''))=0"
        sql = "SELECT RoleID FROM tblCtcRoles WHERE PersonID=" & SQLQuotes(PersonID, DBType.DBStringN) & " AND " & SqlWhereAdd
        ' The role update below needs a positive CheckedRoleID, so a person without a personal
        ' role receives only the person update.
        CheckedRoleID = ExecSQLScalar(sql)
        If (PersonID > 0) Then

            UpdatePersonEntity(PersonID, EntityKey, EntityKeyType, Title, FirstName, MiddleName, LastName, Suffix, _
                           DisplayName, OtherName, Sex, _
                           BirthdayDD, BirthdayMM, BirthdayYY, Remarks, RoleType, _
                           SecurityCheck, ErrMsg)
        End If
        If (CheckedRoleID > 0) Then
            UpdateRoleEntity(CheckedRoleID, OrgType, Organisation, Designation, Department, Address, Address1, Address2, Address3, Address4, _
                           Address5, City, State, Country, PostalCode, Tel1, Tel2, Fax, Mobile, Email1, Email2, Website1, Website2, InfoID, _
                           SecurityCheck, ErrMsg)
        End If

        ' Success depends only on ErrMsg being empty. If neither a PersonID nor a role is found,
        ' nothing is written and the reply is still 'Updated'.
        If (Len(ErrMsg) = 0) Then
            SendJSON(ResultCodes.Success, "Updated")
        Else
            SendJSON(ResultCodes.ValidationBaseError + 1, ErrMsg)
        End If
    End Sub
    ''' <summary>
    ''' Creates a role in a group in four stages. It inserts the role row, reads back the tag name
    ''' the insert derived, and registers that tag. Optionally it creates a security group tied to
    ''' the tag. Each stage has its own failure offset: +1 insert, +2 permission, +3 tag
    ''' registration, +4 security group.
    ''' </summary>
    Private Sub CreateGroupRole2(Data As Object)
        Dim GroupID As Integer
        Dim GroupRoleBitMask As iCtcGroups.GroupBitMask = Nothing
        ' Defaults apply only when a member is absent. GroupDepthAccess stays 99 if not posted,
        ' but a posted null becomes 0 through NZInt.
        Dim GroupDepthAccess As Integer = 99
        Dim ErrMsg As String = String.Empty
        Dim NewSecGroup As Boolean = False
        Dim RoleName As String = String.Empty
        Dim SecGroupName As String = String.Empty

        GroupID = NZInt(Data.GroupID, 0)
        RoleName = NZStr(Data.RoleName, "")

        If (HasProperty(Data, "GroupRoleBitMask")) Then GroupRoleBitMask = NZInt(Data.GroupRoleBitMask, 0)
        If (HasProperty(Data, "GroupDepthAccess")) Then GroupDepthAccess = NZInt(Data.GroupDepthAccess, 0)
        If (HasProperty(Data, "NewSecGroup")) Then NewSecGroup = NZBool(Data.NewSecGroup, False)
        If (HasProperty(Data, "GroupRoleBitMask")) Then GroupRoleBitMask = NZInt(Data.GroupRoleBitMask, 0)
        If (HasProperty(Data, "SecGroupName")) Then SecGroupName = NZStr(Data.SecGroupName, "")

        ' Allowed when the group has no roles yet or the login has Edit access to it. Or, unlike
        ' OrElse, evaluates both checks every time.
        If (iCtcGroups.HaveNoGroupRole(GroupID) = True Or iCtcGroups.CanAccessGroup(GetCurrentLoginID(), GroupID, draraVel.Permission.Edit) = True) Then
            Dim Sql As String = String.Empty
            Dim SqlInsFields As String = String.Empty
            Dim SqlSelFields As String = String.Empty
            Dim strTagName As String = String.Empty
            Dim intCount As Integer

            ' TagName is computed inside the INSERT from the group's GroupCode. For example,
            ' GroupCode ABC and RoleName Member give 'ABC (Member)'.
            AddInsertField(SqlInsFields, SqlSelFields, _
                             "GroupCode + ' (' + " & SQLQuotes2(RoleName, DBStringN) & " + ')'", _
                             "TagName", DBType.DBFunction)
            AddInsertField(SqlInsFields, SqlSelFields, NZInt(GroupID, 0), "GroupID", DBType.DBNumeric)
            AddInsertField(SqlInsFields, SqlSelFields, NZStr(RoleName, ""), "RoleName", DBType.DBStringN)
            AddInsertField(SqlInsFields, SqlSelFields, NZInt(GroupRoleBitMask, 0), "GroupRoleBitMask", DBType.DBNumeric)
            AddInsertField(SqlInsFields, SqlSelFields, NZInt(GroupDepthAccess, 0), "GroupDepthAccess", DBType.DBNumeric)

            ' INSERT ... SELECT reads tblCtcGroups, so nothing is inserted when the GroupID does
            ' not exist. That case returns a count of 0 and the +1 reply.
            Sql = "INSERT INTO tblCtcGroupRoles (" & SqlInsFields & ") SELECT " & SqlSelFields & _
                      " FROM tblCtcGroups WHERE GroupID = " & SQLQuotes2(GroupID, DBType.DBNumeric)

            intCount = ExecSQLNonQuery(Sql)

            If (intCount = 0) Then
                ModuleLog("draraVel.JSON.ashx.CreateGroupRole2() - Error creating group role record. Query:" & Sql, SeverityLvl.DebugInfo, False)
                SendJSON(ResultCodes.ValidationBaseError + 1, "Error creating group role record.")
            Else
                Dim GroupCode As String = String.Empty
                ' The tag name was produced in SQL, so it is read back by GroupID and RoleName. If
                ' the group has two roles with that name, ExecSQLScalar returns the first row's
                ' value.
                Sql = "SELECT TagName FROM tblCtcGroupRoles WHERE GroupID = " & SQLQuotes2(GroupID, DBType.DBNumeric) & " AND " & _
                     "RoleName = " & SQLQuotes2(RoleName, DBType.DBStringN)
                strTagName = NZStr(ExecSQLScalar(Sql), "")
                ' AddNewTags2 reports problems only through ErrMsg, which is tested next. The role
                ' row already exists by then and stays in place when tagging fails.
                AddNewTags2(strTagName, 3, "Default", ErrMsg)

                If (Not String.IsNullOrEmpty(ErrMsg)) Then
                    ModuleLog("draraVel.JSON.ashx.CreateGroupRole2() - " & ErrMsg, SeverityLvl.DebugInfo, False)
                    SendJSON(ResultCodes.ValidationBaseError + 3, ErrMsg)
                Else

                    If (NewSecGroup = True) Then
                        GroupCode = String.Empty
                        Sql = "SELECT GroupCode FROM tblCtcGroups WHERE GroupID = " & GroupID
                        GroupCode = ExecSQLScalar(Sql)

                        ' One batch checks the name and does both inserts. If the security group
                        ' name is free, it inserts the group, takes the new id with
                        ' SCOPE_IDENTITY, and links the role's tag to it; otherwise it sets a
                        ' message. The closing SELECT always returns RetMsg, which stays '' when
                        ' every step worked, so an empty ErrMsg means success.
                        Sql = "DECLARE @SecGroupID int, @RetMsg nvarchar(500) = ''; " & _
                                "IF NOT EXISTS(SELECT * FROM tblSecGroups WHERE SecGroupName = " & SQLQuotes(SecGroupName, DBStringN) & ") " & _
                                "BEGIN " & _
                                "INSERT INTO tblSecGroups (SecGroupName, DefaultStartPagePriority, ModifiedBy) VALUES (" & _
                                SQLQuotes(SecGroupName, DBStringN) & ", 0, " & GetCurrentLoginID() & "); " & _
                                "SELECT @SecGroupID = SCOPE_IDENTITY(); " & _
                                "IF @SecGroupID > 0 " & _
                                "BEGIN " & _
                                "INSERT INTO tblCtcTagNamesSecurityMod (TagName, SecGroupID) VALUES (" & _
                                SQLQuotes(strTagName, DBStringN) & ", @SecGroupID); " & _
                                "IF @@ROWCOUNT = 0 " & _
                                "BEGIN " & _
                                "SET @RetMsg = 'Error creating security group for role name'; " & _
                                "END " & _
                                "END " & _
                                "ELSE " & _
                                "SET @RetMsg = 'Error creating security group'; " & _
                                "END " & _
                                "ELSE " & _
                                "BEGIN " & _
                                "SET @RetMsg = 'There is already exists a same security group in the system'; " & _
                                "END " & _
                                "SELECT @RetMsg AS 'RetMsg';"

                        ErrMsg = ExecSQLScalar(Sql)

                        If (String.IsNullOrEmpty(ErrMsg)) Then
                            SendJSON(ResultCodes.Success, "Group role created successfully.")
                        Else
                            ModuleLog("draraVel.JSON.ashx.CreateGroupRole2() - " & ErrMsg, SeverityLvl.DebugInfo, False)
                            SendJSON(ResultCodes.ValidationBaseError + 4, ErrMsg)
                        End If
                    Else
                        SendJSON(ResultCodes.Success, "Group role created successfully.")
                    End If
                End If
            End If
        Else
            ModuleLog("draraVel.JSON.ashx.CreateGroupRole2() - You do not have sufficient permission to create group role record.", SeverityLvl.DebugInfo, False)
            SendJSON(ResultCodes.ValidationBaseError + 2, "You do not have sufficient permission to create group role record.")
        End If
    End Sub
    ''' <summary>
    ''' Reads the group's GroupType and asks BizCubeMain.modTabs.GetTabs for tabs of that type. It
    ''' then adds a FullPath column holding a ready-to-open URL that carries the GroupID.
    ''' </summary>
    Private Sub GetGroupTabs(GroupID As Integer)
        Dim Sql As String = "SELECT GroupType FROM tblCtcGroups " & _
        "WHERE GroupID=" & NZInt(GroupID, 0)
        Dim GroupType As String = ExecSQLScalar(Sql)
        Dim dt As New DataTable
        Dim ErrMsg As String = String.Empty

        Call BizCubeMain.modTabs.GetTabs(dt, "Group", GroupType, GroupID, False, ErrMsg)
        Dim vRetData As Object = New ExpandoObject()
        If (dt.Rows.Count > 0) Then
            dt.Columns.Add("FullPath")
            For Each dr As DataRow In dt.Rows
                ' InStr is 1-based and returns 0 when the text is absent, so any tilde sends the
                ' URL through VirtualPathUtility.ToAbsolute. The id is joined with & if a query
                ' already exists, else with ?. With the application at /app, '~/G/Tab.aspx' and
                ' GroupID 12 give '/app/G/Tab.aspx?GroupID=12'. 'Tab.aspx?x=1' gives
                ' 'Tab.aspx?x=1&GroupID=12'.
                Dim value As Integer = InStr(dr("Url").ToString, "~")
                If (value > 0) Then
                    dr("FullPath") = VirtualPathUtility.ToAbsolute(dr("Url").ToString) & IIf(InStr(dr("Url"), "?") > 0, "&GroupID=", "?GroupID=") & NZStr(GroupID, "")
                Else
                    dr("FullPath") = dr("Url").ToString & IIf(InStr(dr("Url"), "?") > 0, "&GroupID=", "?GroupID=") & NZStr(GroupID, "")
                End If

            Next

            vRetData.GroupName = iCtcGroups.GetGroupName(NZInt(GroupID, 0))
            vRetData.Tbl = New JSONRetTbl(dt)
            SendJSON_Dynamic(ResultCodes.Success, ErrMsg, vRetData)
            ' FullPath is removed after the reply is written, so the table returns to the columns
            ' GetTabs produced.
            dt.Columns.Remove("FullPath")
        Else
            ' No tabs gives +2, carrying whatever message GetTabs left in ErrMsg and an empty
            ' payload object.
            SendJSON_Dynamic(ResultCodes.ValidationBaseError + 2, ErrMsg, vRetData)
        End If

    End Sub
    ''' <summary>
    ''' Resolves the person from PID, or from RID through draraVel.GetPersonID when PID is not
    ''' positive, and loads display text through GetPersonDetails. It then lists the tabs the
    ''' session may view for that entity type. A Login tab is appended for callers with Security
    ''' permission, and every row gets a FullPath carrying the PID.
    ''' </summary>
    Private Sub GetContactsTabs(Optional PID As Integer = 0, Optional RID As Integer = 0, Optional GID As Integer = 0)
        Dim PersonalInfo As String = ""
        If (PID <= 0) Then
            PID = draraVel.GetPersonID(NZInt(RID, 0), Nothing)
        End If
        Dim DisplayName As String = Nothing
        Dim FullName As String = Nothing
        Dim FirstName As String = Nothing
        Dim MiddleName As String = Nothing
        Dim LastName As String = Nothing
        Dim DispPersonalInfo As String = Nothing
        Dim DispOrganisation As String = Nothing
        Dim Department As String = Nothing
        Dim Designation As String = Nothing
        Dim Organisation As String = Nothing
        Dim Tel1 As String = Nothing
        Dim Tel2 As String = Nothing
        Dim Mobile As String = Nothing
        Dim Email1 As String = Nothing
        Dim Email2 As String = Nothing
        Dim DefaultCountry As String = Nothing

        ' PersonalInfo, filled here by reference, becomes DispName in the reply.
        GetPersonDetails(NZInt(PID, 0), DisplayName, FullName, FirstName, MiddleName, LastName, _
                   PersonalInfo, DispPersonalInfo, DispOrganisation, _
                   Department, Designation, Organisation, Tel1, Tel2, Mobile, Email1, Email2, _
                   DefaultCountry)


        Dim Sql As String = ""
        Dim RetMsg As String = ""
        Dim EntityType As String = GetEntityType(NZInt(PID, 0))
        Dim dt As New DataTable

        Dim vRetData As Object = New ExpandoObject()

        ' Organisations (entity type O) get every tab except type I; other entities get every tab
        ' except type O. Permission 4 is the level matched in tblCtcTabsSecurity. The session's
        ' recipientstring is spliced in as an extra SQL condition, so it must hold a complete
        ' predicate or the query fails.
        If (EntityType = "O") Then
            Sql = "SELECT T.TabName, TabKey, URL, Disabled, Css, Js FROM tblCtcTabs T " & _
                                   "INNER JOIN tblCtcTabsSecurity TS ON T.TabName = TS.TabName " & _
                                   "AND T.EntityType = TS.EntityType " & _
                                   "AND T.EntityType!='I' " & _
                                   "AND Permission = " & 4 & " " & _
                                   "AND " & System.Web.HttpContext.Current.Session("recipientstring") & " ORDER BY DispOrder"
        Else
            Sql = "SELECT T.TabName, TabKey, URL, Disabled, Css, Js FROM tblCtcTabs T " & _
                                   "INNER JOIN tblCtcTabsSecurity TS ON T.TabName = TS.TabName " & _
                                   "AND T.EntityType = TS.EntityType " & _
                                   "AND T.EntityType!='O' " & _
                                   "AND Permission = " & 4 & " " & _
                                   "AND " & System.Web.HttpContext.Current.Session("recipientstring") & " ORDER BY DispOrder"
        End If


        Call ExecSQLDR(Sql, dt)
        ' The Login tab is added after the query, so it follows the DispOrder-sorted rows and
        ' receives a FullPath like them.
        If draraVel.HavePersonPermission(NZInt(PID, 0), draraVel.Permission.Security) Then
            AddLoginTab(dt)
        End If
        If (dt.Rows.Count > 0) Then
            dt.Columns.Add("FullPath")
            For Each dr As DataRow In dt.Rows
                ' DataTable column lookup falls back to a case-insensitive match when no exact
                ' match exists, so 'Url' finds the URL column of both the query and AddLoginTab.
                Dim value As Integer = InStr(dr("Url").ToString, "~")
                If (value > 0) Then
                    dr("FullPath") = VirtualPathUtility.ToAbsolute(dr("Url").ToString) & IIf(InStr(dr("Url"), "?") > 0, "&PID=", "?PID=") & NZStr(PID, "")
                Else
                    dr("FullPath") = dr("Url").ToString & IIf(InStr(dr("Url"), "?") > 0, "&PID=", "?PID=") & NZStr(PID, "")
                End If

            Next
            vRetData.DispName = PersonalInfo
            vRetData.Tbl = New JSONRetTbl(dt)
            SendJSON_Dynamic(ResultCodes.Success, RetMsg, vRetData)
        Else
            SendJSON_Dynamic(ResultCodes.ValidationBaseError + 2, RetMsg, vRetData)
        End If
    End Sub
    ''' <summary>
    ''' Appends a synthetic tab row. dt must already have TabName, TabKey, URL, Disabled, Css and Js
    ''' columns, as the GetContactsTabs query provides. TabKey -1 marks a row that did not come from
    ''' tblCtcTabs, and the tilde URL is resolved later by the FullPath step.
    ''' </summary>
    Private Sub AddLoginTab(ByRef dt As DataTable)
        Dim dr As DataRow
        dr = dt.NewRow()
        dr("TabName") = "Login"
        dr("TabKey") = -1
        dr("URL") = "~/draraVel/Contacts/LoginDetails.aspx"
        dr("Disabled") = 0
        dr("Css") = ""
        dr("Js") = ""
        dt.Rows.Add(dr)
        dr = Nothing
    End Sub
    ''' <summary>
    ''' Signs up a login. It refuses a name already in use, then reuses a person found by email or
    ''' creates a person and a personal role. It tags the role with the default subscription tag and
    ''' any requested ones, stores OtherDetails, creates the login, links it to the person, and runs
    ''' spCtc_SignupSuccess. The welcome email is sent when SendNotificationEmail is Y, which is the
    ''' default the dispatcher relies on.
    ''' </summary>
    Private Sub RegisterNewLogin(Data As Object, Optional SendNotificationEmail As String = "Y")
        Dim i As Int16
        Dim loginid As Integer = 0

        Dim roletag1 As String
        Dim personid As Integer
        Dim roleid As Integer
        Dim UserPassword As String = ""
        Dim Status As String = "A"
        Dim RoleTags As Object = Nothing
        Dim OtherDetails As Object = Nothing
        Dim username As String

        Dim vRetData As Object = New ExpandoObject()
        If (HasProperty(Data, "RoleTags")) Then RoleTags = Data.RoleTags
        If (HasProperty(Data, "OtherDetails")) Then OtherDetails = Data.OtherDetails

        ' Username takes precedence; without it, Email1 serves as the login name, and both the
        ' duplicate check and the person search use that value.
        If (HasProperty(Data, "Username")) Then

            username = Data.Username
            ModuleLog("new registration -username : " & username, SeverityLvl.DebugInfo, False)
        Else
            username = Data.Email1
            ModuleLog("new registration -email1 : " & username, SeverityLvl.DebugInfo, False)
        End If
        ModuleLog("new registration - username: " + username, SeverityLvl.DebugInfo, False)
        ' For a name already in use, the existing LoginID is still returned in the payload
        ' alongside the +2 code.
        If (IsExistingLogin(username) = True) Then

            Dim Sql As String = "SELECT LoginID FROM tblSecLogins WHERE Username=" & SQLQuotes(username, DBStringN)
            loginid = NZInt(ExecSQLScalar(Sql), 0)
            vRetData.LoginID = loginid
            SendJSON_Dynamic(ResultCodes.ValidationBaseError + 2, "Email already exists", vRetData)
        Else
            Dim emailbodyfile As String
            personid = 0
            ' Any role whose Email1 or Email2 equals the name finds the person. The role used
            ' afterwards must be personal, so a person with only organisation roles ends with
            ' roleid 0 and 'Signup fail'.
            Dim Sql As String = "SELECT TOP 1 PersonID FROM vwCtcPRoles WHERE Email1 =" & SQLQuotes(username, DBStringN) & _
                                " OR Email2=" & SQLQuotes(username, DBStringN)


            personid = ExecSQLScalar(Sql)

            If (personid > 0) Then
                Sql = "SELECT TOP 1 RoleID FROM vwCtcPRoles WHERE LEN(ISNULL(Organisation,''))=0 AND PersonID=" & SQLQuotes(personid, DBStringN)

                roleid = ExecSQLScalar(Sql)

            Else

                ' A new person gets a person row and a role built from the same posted object;
                ' InsertEntity and InsertRoleEntity each read only the members they know.
                personid = InsertEntity(Data)
                ModuleLog("new registration -personid : " & personid, SeverityLvl.DebugInfo, False)
                roleid = InsertRoleEntity(Data, personid)
                ModuleLog("new registration - roleid : " & roleid, SeverityLvl.DebugInfo, False)
            End If

            If (personid > 0) Then

                If (roleid > 0) Then


                    ' The lookup maps subscription keys to tag names. These tag rows are written
                    ' while loginid is still 0, so their CreatedBy and ModifiedBy are 0. The TOP 1
                    ' 1 probe makes a repeated signup add each tag only once.
                    Sql = "SELECT Description FROM tblCtcLookup WHERE LookupCat='SubscriptionRoles' AND LookupKey='DefaultRole'"

                    roletag1 = ExecSQLScalar(Sql)
                    Sql = "SELECT TOP 1 1 FROM tblCtcRoleTags WHERE RoleID=" & SQLQuotes(roleid, DBStringN) & " AND TagName=" & SQLQuotes(roletag1, DBStringN)


                    If (NZBool(ExecSQLScalar(Sql)) = False) Then
                        Sql = "INSERT INTO tblCtcRoleTags (RoleID,TagName,CreatedBy,CreatedDate,ModifiedBy,ModifiedDate) VALUES (" & _
                        SQLQuotes(roleid, DBStringN) & "," & SQLQuotes(roletag1, DBStringN) & "," & SQLQuotes(loginid, DBStringN) & ",GETDATE()," & _
                         SQLQuotes(loginid, DBStringN) & ",GETDATE())"

                        ExecSQLNonQuery(Sql)
                    End If

                    If (Not (RoleTags Is Nothing)) Then

                        If (RoleTags.Length > 0) Then
                            ' Each requested entry goes through the SubscriptionRoles lookup, so
                            ' clients post lookup keys rather than tag names.
                            For i = 0 To RoleTags.Length - 1 Step 1
                                Sql = "SELECT Description FROM tblCtcLookup WHERE LookupCat='SubscriptionRoles' AND LookupKey=" & SQLQuotes(RoleTags(i), DBStringN)

                                roletag1 = ExecSQLScalar(Sql)
                                Sql = "SELECT TOP 1 1 FROM tblCtcRoleTags WHERE RoleID=" & SQLQuotes(roleid, DBStringN) & " AND TagName=" & SQLQuotes(roletag1, DBStringN)


                                If (NZBool(ExecSQLScalar(Sql)) = False) Then
                                    Sql = "INSERT INTO tblCtcRoleTags (RoleID,TagName,CreatedBy,CreatedDate,ModifiedBy,ModifiedDate) VALUES (" & _
                                    SQLQuotes(roleid, DBStringN) & "," & SQLQuotes(roletag1, DBStringN) & "," & SQLQuotes(loginid, DBStringN) & ",GETDATE()," & _
                                     SQLQuotes(loginid, DBStringN) & ",GETDATE())"

                                    ExecSQLNonQuery(Sql)
                                End If

                                ModuleLog("new registration -roletag : " & RoleTags(i), SeverityLvl.DebugInfo, False)
                            Next

                        End If
                    End If

                    If (Not (OtherDetails Is Nothing)) Then
                        ModuleLog("otherdetail ", SeverityLvl.DebugInfo, False)
                        InsertUpdateOtherDetails(OtherDetails, personid, "PickPerson")
                    End If

                    ' A posted Password is used as given; otherwise GenRandomPassword(8) makes
                    ' one. The plain value stays in UserPassword because the welcome email needs
                    ' it later.
                    If (HasProperty(Data, "Password") = True) Then
                        UserPassword = Data.Password
                        ModuleLog("password : provided", SeverityLvl.DebugInfo, False)
                    Else
                        UserPassword = IGWebAppSecure.Main.GenRandomPassword(8)
                        ModuleLog("Randompassword : generated", SeverityLvl.DebugInfo, False)
                    End If

                    If (HasProperty(Data, "Status") = True) Then
                        Status = Data.Status
                    End If

                    ' AddNewUser returns the new LoginID, which the next statement writes into
                    ' tblCtcPersons to link the person to the login.
                    loginid = IGWebAppSecure.Main.AddNewUser(username, _
                                                             Data.DisplayName, _
                                                             Status, _
                                                             UserPassword, _
                                                             "")


                    ModuleLog("registration - loginid :" & loginid, SeverityLvl.DebugInfo, False)


                    Sql = "UPDATE tblCtcPersons SET LoginID=" & NZInt(loginid, 0) & " WHERE PersonID=" & NZInt(personid, 0)
                    ExecSQLScalar(Sql)

                    ' spCtc_SignupSuccess receives the role id only after the login exists and is
                    ' linked, making it the last database step of the signup.
                    Sql = "EXEC dbo.spCtc_SignupSuccess " & SQLQuotes(roleid, DBStringN)
                    ExecSQLNonQuery(Sql)

                    vRetData.LoginID = loginid

                    ' SendUserSignupMessage's Boolean result is not consulted. The reply reports
                    ' Success with the confirmation-email text whatever the send outcome.
                    If (SendNotificationEmail = "Y") Then
                        SendUserSignupMessage(loginid, UserPassword, Data.Email1, emailbodyfile)
                        SendJSON_Dynamic(ResultCodes.Success, _
"Signup Success - you will receive a confirmation email shortly", _
                                         vRetData)
                    Else
                        SendJSON_Dynamic(ResultCodes.Success, _
                                         "Signup Success", _
                                         vRetData)
                    End If
                Else
                    SendJSON(ResultCodes.ValidationBaseError + 1, "Signup fail")
                End If
            Else
                SendJSON(ResultCodes.ValidationBaseError + 1, "Signup fail")
            End If

        End If
    End Sub

    ''' <summary>
    ''' Follows RegisterNewLogin step for step, with differences for mobile signups. A duplicate
    ''' name gets a different message, and generated passwords have 6 characters. AddNewUser also
    ''' hands back an error text, logged as ANUErrMsg. The notice goes out by SMS through
    ''' spCtc_SendSMS: an empty RetMsg yields Success, a message yields +2, and no result row yields
    ''' +3.
    ''' </summary>
    Private Sub RegisterNewLoginSMS(Data As Object, Optional SendNotificationSMS As String = "Y")
        Dim i As Int16
        Dim loginid As Integer = 0

        Dim roletag1 As String
        Dim personid As Integer
        Dim roleid As Integer
        Dim UserPassword As String = ""
        Dim Status As String = "A"
        Dim RoleTags As Object = Nothing
        Dim OtherDetails As Object = Nothing
        Dim username As String

        Dim vRetData As Object = New ExpandoObject()
        If (HasProperty(Data, "RoleTags")) Then RoleTags = Data.RoleTags
        If (HasProperty(Data, "OtherDetails")) Then OtherDetails = Data.OtherDetails

        If (HasProperty(Data, "Username")) Then

            username = Data.Username
            ModuleLog("new registration -username : " & username, SeverityLvl.DebugInfo, False)
        Else
            username = Data.Email1
            ModuleLog("new registration -email1 : " & username, SeverityLvl.DebugInfo, False)
        End If
        ModuleLog("new registration - username: " + username, SeverityLvl.DebugInfo, False)
        If (IsExistingLogin(username) = True) Then

            Dim Sql As String = "SELECT LoginID FROM tblSecLogins WHERE Username=" & SQLQuotes(username, DBStringN)
            loginid = NZInt(ExecSQLScalar(Sql), 0)
            vRetData.LoginID = loginid
            SendJSON_Dynamic(ResultCodes.ValidationBaseError + 2, "A similar username already exists. Please try another username.", vRetData)
        Else
            personid = 0
            Dim Sql As String = "SELECT TOP 1 PersonID FROM vwCtcPRoles WHERE Email1 =" & SQLQuotes(username, DBStringN) & _
                                " OR Email2=" & SQLQuotes(username, DBStringN)


            personid = ExecSQLScalar(Sql)

            If (personid > 0) Then
                Sql = "SELECT TOP 1 RoleID FROM vwCtcPRoles WHERE LEN(ISNULL(Organisation,''))=0 AND PersonID=" & SQLQuotes(personid, DBStringN)

                roleid = ExecSQLScalar(Sql)

            Else

                personid = InsertEntity(Data)
                ModuleLog("new registration -personid : " & personid, SeverityLvl.DebugInfo, False)
                roleid = InsertRoleEntity(Data, personid)
                ModuleLog("new registration - roleid : " & roleid, SeverityLvl.DebugInfo, False)
            End If

            If (personid > 0) Then

                If (roleid > 0) Then


                    Sql = "SELECT Description FROM tblCtcLookup WHERE LookupCat='SubscriptionRoles' AND LookupKey='DefaultRole'"

                    roletag1 = ExecSQLScalar(Sql)
                    Sql = "SELECT TOP 1 1 FROM tblCtcRoleTags WHERE RoleID=" & SQLQuotes(roleid, DBStringN) & " AND TagName=" & SQLQuotes(roletag1, DBStringN)


                    If (NZBool(ExecSQLScalar(Sql)) = False) Then
                        Sql = "INSERT INTO tblCtcRoleTags (RoleID,TagName,CreatedBy,CreatedDate,ModifiedBy,ModifiedDate) VALUES (" & _
                        SQLQuotes(roleid, DBStringN) & "," & SQLQuotes(roletag1, DBStringN) & "," & SQLQuotes(loginid, DBStringN) & ",GETDATE()," & _
                         SQLQuotes(loginid, DBStringN) & ",GETDATE())"

                        ExecSQLNonQuery(Sql)
                    End If

                    If (Not (RoleTags Is Nothing)) Then

                        If (RoleTags.Length > 0) Then
                            For i = 0 To RoleTags.Length - 1 Step 1
                                Sql = "SELECT Description FROM tblCtcLookup WHERE LookupCat='SubscriptionRoles' AND LookupKey=" & SQLQuotes(RoleTags(i), DBStringN)

                                roletag1 = ExecSQLScalar(Sql)
                                Sql = "SELECT TOP 1 1 FROM tblCtcRoleTags WHERE RoleID=" & SQLQuotes(roleid, DBStringN) & " AND TagName=" & SQLQuotes(roletag1, DBStringN)


                                If (NZBool(ExecSQLScalar(Sql)) = False) Then
                                    Sql = "INSERT INTO tblCtcRoleTags (RoleID,TagName,CreatedBy,CreatedDate,ModifiedBy,ModifiedDate) VALUES (" & _
                                    SQLQuotes(roleid, DBStringN) & "," & SQLQuotes(roletag1, DBStringN) & "," & SQLQuotes(loginid, DBStringN) & ",GETDATE()," & _
                                     SQLQuotes(loginid, DBStringN) & ",GETDATE())"

                                    ExecSQLNonQuery(Sql)
                                End If

                                ModuleLog("new registration -roletag : " & RoleTags(i), SeverityLvl.DebugInfo, False)
                            Next

                        End If
                    End If

                    If (Not (OtherDetails Is Nothing)) Then
                        ModuleLog("otherdetail ", SeverityLvl.DebugInfo, False)
                        InsertUpdateOtherDetails(OtherDetails, personid, "PickPerson")
                    End If

                    If (HasProperty(Data, "Password") = True) Then
                        UserPassword = Data.Password
                        ModuleLog("password : provided", SeverityLvl.DebugInfo, False)
                    Else
                        UserPassword = IGWebAppSecure.Main.GenRandomPassword(6)
                        ModuleLog("Randompassword : generated", SeverityLvl.DebugInfo, False)
                    End If

                    If (HasProperty(Data, "Status") = True) Then
                        Status = Data.Status
                    End If

                    ' Sql is reused as the ByRef error-text argument of AddNewUser, so it is
                    ' cleared first and logged right after the call.
                    Sql = ""
                    loginid = IGWebAppSecure.Main.AddNewUser(username,
                                                             Data.DisplayName,
                                                             Status,
                                                             UserPassword,
                                                             "",
                                                             Sql)

                    ModuleLog("registration - loginid:" & loginid & " ANUErrMsg:" & Sql, SeverityLvl.DebugInfo, False)


                    Sql = "UPDATE tblCtcPersons SET LoginID=" & NZInt(loginid, 0) & " WHERE PersonID=" & NZInt(personid, 0)
                    ExecSQLScalar(Sql)

                    Sql = "EXEC dbo.spCtc_SignupSuccess " & SQLQuotes(roleid, DBStringN)
                    ExecSQLNonQuery(Sql)

                    vRetData.LoginID = loginid

                    If (SendNotificationSMS = "Y") Then
                        'send the login information by SMS
                        Dim dtEnquiry As DataTable = Nothing
                        Dim strTxt As String = String.Empty
                        ' A posted Message is a template in which {{Username}} and {{Password}}
                        ' are replaced. For example, 'Use {{Username}} / {{Password}}' with user1
                        ' and x7k2pq becomes 'Use user1 / x7k2pq'. Without a Message, a fixed
                        ' welcome text built from DisplayName is sent.
                        If (HasProperty(Data, "Message") = True) Then
                            strTxt = NZStr(Data.Message, "")
                            strTxt = strTxt.Replace("{{Username}}", username)
                            strTxt = strTxt.Replace("{{Password}}", UserPassword)
                        Else
                            strTxt = "Welcome " & Data.DisplayName & "! Login with Username: " & username & " and Password: " & UserPassword
                        End If

                        ' The procedure's output parameters come back as one row through the
                        ' trailing SELECT, which ExecSQLDR reads. The text goes to the posted
                        ' Mobile number.
                        Sql = "DECLARE @ContactID int, @ContactInfoID int, @RetMsg nvarchar(500); " & _
                        "EXEC spCtc_SendSMS 1, '', 'Account Created', " & SQLQuotes(strTxt, DBStringN) & ", " & _
                        SQLQuotes(Data.Mobile, DBStringN) & ", '', @ContactID OUTPUT, @ContactInfoID OUTPUT, @RetMsg OUTPUT; " & _
                        "SELECT @ContactID AS ContactID, @ContactInfoID AS ContactInfoID, @RetMsg AS RetMsg;"
                        Call ExecSQLDR(Sql, dtEnquiry)

                        If (dtEnquiry.Rows.Count > 0) Then
                            If (String.IsNullOrEmpty(NZStr(dtEnquiry.Rows(0).Item("RetMsg"), ""))) Then
                                ' Only after the procedure reports no error is the local SMS
                                ' service woken, and then Success is sent; a failed wake-up stays
                                ' silent.
                                _WakeSMSSvc()
                                SendJSON_Dynamic(ResultCodes.Success,
"Success - you will receive a confirmation SMS with your login information shortly",
                                 vRetData)
                            Else
                                Dim strErr As String = "Signup failed. ContactID: " & NZStr(dtEnquiry.Rows(0).Item("ContactID"), "") & ". ContactInfoID: " & _
                                    NZStr(dtEnquiry.Rows(0).Item("ContactInfoID"), "") & ". RetMsg: " & dtEnquiry.Rows(0).Item("RetMsg")
                                ModuleLog(strErr, SeverityLvl.DebugInfo, False)
                                SendJSON(ResultCodes.ValidationBaseError + 2, "Signup fail.")
                            End If
                        Else
                            SendJSON(ResultCodes.ValidationBaseError + 3, "Signup fail.")
                        End If
                    Else
                        SendJSON_Dynamic(ResultCodes.Success,
                                         "Signup Success",
                                         vRetData)
                    End If
                Else
                    SendJSON(ResultCodes.ValidationBaseError + 1, "Signup fail")
                End If
            Else
                SendJSON(ResultCodes.ValidationBaseError + 1, "Signup fail")
            End If

        End If
    End Sub
    ''' <summary>
    ''' Returns True when a name is unusable or taken. A name IsValidUsername rejects counts as
    ''' existing. Otherwise the name is taken if a role with a login has a matching Email1 or
    ''' Email2, or if a login has exactly that UserName. Callers therefore reject invalid names
    ''' through the same 'already exists' path.
    ''' </summary>
    Private Function IsExistingLogin(ByVal Username As String) As Boolean
        Dim blnFind As Boolean
        blnFind = False

        If IsValidUsername(Username, -1) Then
            'Check existing Login
            Dim Sql As String = "SELECT Top 1 1 FROM vwCtcPRoles WHERE ISNULL(LoginID,0)>0 AND " & _
                "(Email1=" & SQLQuotes(Username, DBStringN) & " OR Email2=" & SQLQuotes(Username, DBStringN) & ")"

            ' The probe selects the constant 1 when a row exists. CBool relies on ExecSQLScalar
            ' giving a value that converts to False when no row matches.
            If CBool(ExecSQLScalar(Sql)) Then
                blnFind = True

            Else
                Sql = "SELECT TOP 1 1 FROM tblSecLogins WHERE UserName = " & SQLQuotes(Username, DBStringN)

                If CBool(ExecSQLScalar(Sql)) Then
                    blnFind = True
                End If
            End If

        Else
            blnFind = True
        End If

        Return (blnFind)
    End Function

    ''' <summary>
    ''' Loads the subject and sender address from tblCtcLookup, finds the person and username for
    ''' LoginID, and mails the EmailWelcome.html template. {{Email}} is replaced with the login name
    ''' and {{Password}} with the plain password. EmailSentTo is overwritten with the Email1 found.
    ''' The function returns True only when sending succeeds, and sets ErrMsg only when no record is
    ''' found.
    ''' </summary>
    Friend Function SendUserSignupMessage(ByVal LoginID As Integer, ByVal Password As String, ByRef EmailSentTo As String, ByRef ErrMsg As String) As Boolean

        Dim EmailFromAddress As String

        Dim dtEnquiry As DataTable = Nothing
        Dim SubjectValue As String
        Dim Body As String
        Dim SQLMKT As String = "SELECT Description FROM tblCtcLookup WHERE LookupCat='Signup' AND LookupKey='SuccessEmailSubject'"
        ' A missing lookup row yields an empty subject or sender through NZStr instead of an
        ' error.
        SubjectValue = NZStr(ExecSQLScalar(SQLMKT), "")
        Dim SqlMkt2 As String = "SELECT Description FROM tblCtcLookup WHERE LookupCat='Signup' AND LookupKey='FromAddress'"
        EmailFromAddress = NZStr(ExecSQLScalar(SqlMkt2), "")

        Dim Sql As String = "SELECT Displayname,Email1,UserName FROM vwCtcPRoles PR " & _
                                "LEFT JOIN tblSecLogins SL ON PR.LoginID=SL.LoginID " & _
                                "WHERE PR.LoginID=" & LoginID

        ' The LEFT JOIN keeps the person row even without a matching login. In that case UserName
        ' is null and {{Email}} is replaced with an empty string by NZStr.
        If (ExecSQLDR(Sql, dtEnquiry) > 0) Then
            Body = ""

            EmailSentTo = NZStr(dtEnquiry.Rows(0)("Email1"), "")

            If (SendEmailFromTemplateFile(SubjectValue, _
                "draraVel\EmailWelcome.html", _
                New String() {"{{Email}}", "{{Password}}"}, _
                New String() {NZStr(dtEnquiry.Rows(0)("UserName"), ""), Password}, _
                Body, _
                "", _
                EmailFromAddress, _
                EmailSentTo, _
                "", _
                "") = True) Then
                ModuleLog("Email Sent", SeverityLvl.DebugInfo, False)
                Return True
            Else
                ModuleLog("Error sending email", SeverityLvl.ErrorNotify, False)
            End If
        Else
            ErrMsg = "Could not locate record to send signup confirmation email."
            Return False
        End If
        Return False
    End Function
    ''' <summary>
    ''' Adds the MailingList subscription tag to the personal role with the posted Email1, first
    ''' creating the person and role when none exists. A role that already has the tag still gets
    ''' Success, so repeated subscribes add no second row.
    ''' </summary>
    Private Sub subscribemailinglist(ByVal Data As Object)

        Dim roletag1 As String
        Dim personid As Integer = 0
        Dim roleid As Integer = 0
        Dim Sql As String


        ' Both lookups filter on Email1 and a blank Organisation, and NZInt turns a missing result
        ' into 0 so the creation branch runs.
        Sql = "SELECT TOP 1 PersonID FROM vwCtcPRoles WHERE Email1=" & SQLQuotes(Data.Email1, DBStringN) & " AND LEN(ISNULL(Organisation,''))=0"

        personid = NZInt(ExecSQLScalar(Sql), 0)
        Sql = "SELECT TOP 1 RoleID FROM vwCtcPRoles WHERE Email1=" & SQLQuotes(Data.Email1, DBStringN) & " AND LEN(ISNULL(Organisation,''))=0"

        roleid = NZInt(ExecSQLScalar(Sql), 0)
        If (personid <= 0) Then

            personid = InsertEntity(Data)
            roleid = InsertRoleEntity(Data, personid)

        End If
        If (personid > 0) AndAlso (roleid > 0) Then

            Sql = "SELECT Description FROM tblCtcLookup WHERE LookupCat='SubscriptionRoles' AND LookupKey='MailingList'"

            roletag1 = ExecSQLScalar(Sql)
            Sql = "SELECT TOP 1 1 FROM tblCtcRoleTags WHERE RoleID=" & SQLQuotes(roleid, DBStringN) & " AND TagName=" & SQLQuotes(roletag1, DBStringN)


            If (NZBool(ExecSQLScalar(Sql)) = False) Then
                ' CreatedBy and ModifiedBy are the literal 0 here, not the current login.
                Sql = "INSERT INTO tblCtcRoleTags (RoleID,TagName,CreatedBy,CreatedDate,ModifiedBy,ModifiedDate) VALUES (" & _
                SQLQuotes(roleid, DBStringN) & "," & SQLQuotes(roletag1, DBStringN) & ", 0,GETDATE(),0,GETDATE())"
                If (ExecSQLNonQuery(Sql) > 0) Then
                    SendJSON(ResultCodes.Success, "success")
                Else
                    SendJSON(ResultCodes.ValidationBaseError + 1, "failed")
                End If
            Else
                SendJSON(ResultCodes.Success, "success")
            End If
        Else
            SendJSON(ResultCodes.ValidationBaseError + 1, "failed")
        End If
    End Sub

    ''' <summary>
    ''' Records an opt-out by adding the Unsubscribe tag to the personal role matching Email1 or
    ''' Email2. The MailingList tag is left in place. No person is created for an unknown address,
    ''' which gives +2.
    ''' </summary>
    Private Sub unsubscribemailinglist(ByVal email As String)
        Dim roleid As Integer = 0
        Dim Sql As String

        Sql = "SELECT TOP 1 RoleID FROM tblCtcRoles WHERE LEN(ISNULL(Organisation,''))=0 AND (Email1=" & SQLQuotes(email, DBStringN) & " OR " & _
                 "Email2=" & SQLQuotes(email, DBStringN) & ")"

        roleid = NZInt(ExecSQLScalar(Sql), 0)
        If (roleid > 0) Then

            Sql = "SELECT Description FROM tblCtcLookup WHERE LookupCat='SubscriptionRoles' AND LookupKey='Unsubscribe'"

            Dim roletag1 As String = ExecSQLScalar(Sql)
            Sql = "SELECT TOP 1 1 FROM tblCtcRoleTags WHERE RoleID=" & SQLQuotes(roleid, DBStringN) & " AND TagName=" & SQLQuotes(roletag1, DBStringN)


            If (NZBool(ExecSQLScalar(Sql)) = False) Then
                Sql = "INSERT INTO tblCtcRoleTags (RoleID,TagName,CreatedBy,CreatedDate,ModifiedBy,ModifiedDate) VALUES (" & _
                SQLQuotes(roleid, DBStringN) & "," & SQLQuotes(roletag1, DBStringN) & ", 0,GETDATE(),0,GETDATE())"
                If (ExecSQLNonQuery(Sql) > 0) Then
                    SendJSON(ResultCodes.Success, "success")
                Else
                    SendJSON(ResultCodes.ValidationBaseError + 1, "failed")
                End If
            Else
                SendJSON(ResultCodes.Success, "success")
            End If
        Else
            SendJSON(ResultCodes.ValidationBaseError + 2, "failed")
        End If
    End Sub
    ''' <summary>
    ''' if PickRoleType = "PickOrganisation", filter by Organisation<>''
    '''  else, Organisation=''
    ''' </summary>
    ''' <param name="PersonID"></param>
    ''' <param name="PickRoleType"></param>
    ''' <remarks></remarks>
    Private Sub GetContactDetails(PersonID As Integer, PickRoleType As String)

        ' Only the exact text 'PickOrganisation' selects organisation roles; PickPerson or any
        ' other value gets the personal filter. A PersonID that is not positive gives +3, and no
        ' matching row gives +2. Every view column is returned, one row per matching role.
        Dim SqlWhereAdd As String = ""
        If (PickRoleType = "PickOrganisation") Then
            SqlWhereAdd = "LEN(ISNULL(Organisation,''))>0"
        Else
            SqlWhereAdd = "LEN(ISNULL(Organisation,''))=0"
        End If

        Dim dt As DataTable = New DataTable
        Dim ErrMsg As String = ""
        Dim vRetData As Object = New ExpandoObject()

        If (PersonID > 0) Then

            Dim str As String = "SELECT * FROM vwCtcPRoles WHERE PersonID=" & SQLQuotes(PersonID, DBStringN) & " AND " & SqlWhereAdd
            Call ExecSQLDR(str, dt)
            If (dt.Rows.Count > 0) Then
                vRetData.Tbl = New JSONRetTbl(dt)
                SendJSON_Dynamic(ResultCodes.Success, ErrMsg, vRetData)
            Else
                ErrMsg = "Record not found"
                SendJSON_Dynamic(ResultCodes.ValidationBaseError + 2, ErrMsg, vRetData)
            End If
        Else
            SendJSON_Dynamic(ResultCodes.ValidationBaseError + 3, "Contact not found", vRetData)
        End If
    End Sub

    ''' <summary>
    ''' return new person id
    ''' </summary>
    ''' <param name="Data"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function InsertEntity(ByVal Data As Object) As Integer

        ' Absent text members stay Nothing and absent birthday parts stay 0, so a sparse signup
        ' form still creates a person.
        Dim EntityKey As String = Nothing
        Dim EntityKeyType As String
        Dim DisplayName As String = Nothing
        Dim Title As String = Nothing
        Dim FirstName As String = Nothing
        Dim LastName As String = Nothing
        Dim Suffix As String = Nothing
        Dim MiddleName As String = Nothing
        Dim OtherName As String = Nothing
        Dim Sex As String = Nothing
        Dim BirthdayDD, BirthdayMM, BirthdayYY As Integer
        Dim Remarks As String = Nothing
        Dim SecurityCheck As Boolean = True
        Dim RolePrefix As String
        Dim ErrMsg As String = ""

        'defaultvalue
        RolePrefix = "Default"

        ' EntityKeyType is always '0' and RolePrefix always 'Default' here; neither can be set
        ' from the request.
        EntityKeyType = "0"


        If (HasProperty(Data, "EntityKey") = True) Then
            EntityKey = Data.EntityKey
        End If


        If (HasProperty(Data, "Title") = True) Then
            Title = Data.Title
        End If
        If (HasProperty(Data, "FirstName") = True) Then
            FirstName = Data.FirstName
        End If
        If (HasProperty(Data, "MiddleName") = True) Then
            MiddleName = Data.MiddleName
        End If
        If (HasProperty(Data, "LastName") = True) Then
            LastName = Data.LastName
        End If
        If (HasProperty(Data, "Suffix") = True) Then
            Suffix = Data.Suffix
        End If
        If (HasProperty(Data, "DisplayName") = True) Then
            DisplayName = Data.DisplayName
        End If
        If (HasProperty(Data, "OtherName") = True) Then
            OtherName = Data.OtherName
        End If
        If (HasProperty(Data, "Sex") = True) Then
            Sex = Data.Sex
        End If
        If (HasProperty(Data, "BirthdayDD") = True) Then
            ' Birthday parts are Integers, so a non-numeric posted value raises a conversion error
            ' that ends in the caller's error handler.
            BirthdayDD = Data.BirthdayDD
        End If
        If (HasProperty(Data, "BirthdayMM") = True) Then
            BirthdayMM = Data.BirthdayMM
        End If
        If (HasProperty(Data, "BirthdayYY") = True) Then
            BirthdayYY = Data.BirthdayYY
        End If
        If (HasProperty(Data, "Remarks") = True) Then
            Remarks = Data.Remarks
        End If
        ' SecurityCheck starts True here, unlike InsertRoleEntity where it starts False.
        If (HasProperty(Data, "SecurityCheck") = True) Then
            SecurityCheck = Data.SecurityCheck
        End If
        ' The creator is the current login ID. The ErrMsg filled by CreatePersonEntity is not
        ' passed back, so callers judge success only by a positive id.
        Return draraVel2.CreatePersonEntity(EntityKey, Title, FirstName, MiddleName, LastName, OtherName, Suffix, DisplayName, Sex, BirthdayDD, BirthdayMM, BirthdayYY, Remarks, IGWebAppSecure.Main.GetCurrentLoginID(), SecurityCheck, RolePrefix, ErrMsg, EntityKeyType)

    End Function
    ''' <summary>
    ''' Creates the role for EntityID from optional posted members and returns the new RoleID from
    ''' draraVel2.CreateRoleEntity. Posted AddrP1 to AddrP5 map to Address1 to Address5. Absent
    ''' members stay Nothing, InfoID stays 0, SecurityCheck stays False, and ErrMsg is not passed
    ''' back.
    ''' </summary>
    Private Function InsertRoleEntity(ByVal Data As Object, ByVal EntityID As Integer) As Integer

        Dim OrgType As String = Nothing
        Dim Organisation As String = Nothing
        Dim Designation As String = Nothing
        Dim Department As String = Nothing
        Dim Address As String = Nothing
        Dim Address1 As String = Nothing
        Dim Address2 As String = Nothing
        Dim Address3 As String = Nothing
        Dim Address4 As String = Nothing
        Dim Address5 As String = Nothing
        Dim City As String = Nothing
        Dim State As String = Nothing
        Dim Country As String = Nothing
        Dim PostalCode As String = Nothing
        Dim Tel1 As String = Nothing
        Dim Tel2 As String = Nothing
        Dim Fax As String = Nothing
        Dim Mobile As String = Nothing
        Dim Email1 As String = Nothing
        Dim Email2 As String = Nothing
        Dim Website1 As String = Nothing
        Dim Website2 As String = Nothing
        Dim InfoID As Integer = Nothing
        Dim SecurityCheck As Boolean = Nothing
        Dim ErrMsg As String = ""


        'Org Details
        If (HasProperty(Data, "OrgType") = True) Then
            OrgType = Data.OrgType
        End If
        If (HasProperty(Data, "Organisation") = True) Then
            Organisation = Data.Organisation
        End If
        If (HasProperty(Data, "Designation") = True) Then
            Designation = Data.Designation
        End If
        If (HasProperty(Data, "Department") = True) Then
            Department = Data.Department
        End If

        'Contactinfo
        If (HasProperty(Data, "Address") = True) Then
            Address = Data.Address
        End If
        If (HasProperty(Data, "AddrP1") = True) Then
            Address1 = Data.AddrP1
        End If
        If (HasProperty(Data, "AddrP2") = True) Then
            Address2 = Data.AddrP2
        End If
        If (HasProperty(Data, "AddrP3") = True) Then
            Address3 = Data.AddrP3
        End If
        If (HasProperty(Data, "AddrP4") = True) Then
            Address4 = Data.AddrP4
        End If
        If (HasProperty(Data, "AddrP5") = True) Then
            Address5 = Data.AddrP5
        End If
        If (HasProperty(Data, "City") = True) Then
            City = Data.City
        End If
        If (HasProperty(Data, "State") = True) Then
            State = Data.State
        End If
        If (HasProperty(Data, "Country") = True) Then
            Country = Data.Country
        End If
        If (HasProperty(Data, "PostalCode") = True) Then
            PostalCode = Data.PostalCode
        End If

        If (HasProperty(Data, "Tel1") = True) Then
            Tel1 = Data.Tel1
        End If
        If (HasProperty(Data, "Tel2") = True) Then
            Tel2 = Data.Tel2
        End If
        If (HasProperty(Data, "Fax") = True) Then
            Fax = Data.Fax
        End If
        If (HasProperty(Data, "Mobile") = True) Then
            Mobile = Data.Mobile
        End If
        If (HasProperty(Data, "Email1") = True) Then
            Email1 = Data.Email1
        End If
        If (HasProperty(Data, "Email2") = True) Then
            Email2 = Data.Email2
        End If
        If (HasProperty(Data, "Website1") = True) Then
            Website1 = Data.Website1
        End If
        If (HasProperty(Data, "Website2") = True) Then
            Website2 = Data.Website2
        End If

        If (HasProperty(Data, "InfoID") = True) Then
            InfoID = Data.InfoID
        End If
        If (HasProperty(Data, "SecurityCheck") = True) Then
            SecurityCheck = Data.SecurityCheck
        End If
        Return draraVel2.CreateRoleEntity(EntityID, Organisation, Designation, Department, Address, _
        City, State, Country, PostalCode, Tel1, Tel2, Fax, Mobile, Email1, Email2, Website1, Website2, _
        InfoID, Address1, Address2, Address3, Address4, Address5, OrgType, 0, SecurityCheck, ErrMsg)


    End Function
    ''' <summary>
    ''' Copies the posted person fields and updates the person when EntityID is positive. It then
    ''' finds the role chosen by PickRoleType and updates it with the posted organisation and
    ''' contact fields. Absent members are passed as Nothing, and how Nothing is handled is left to
    ''' draraVel2's update routines. Both calls share ErrMsg, whose emptiness alone decides the
    ''' reply.
    ''' </summary>
    Private Sub UpdateEntityDetails(ByVal Data As Object, ByVal EntityID As Integer, PickRoleType As String)
        Dim EntityKey As String = Nothing
        Dim EntityKeyType As String = Nothing
        Dim Title As String = Nothing
        Dim FirstName As String = Nothing
        Dim LastName As String = Nothing
        Dim Suffix As String = Nothing
        Dim MiddleName As String = Nothing
        Dim DisplayName As String = Nothing
        Dim OtherName As String = Nothing
        Dim Sex As String = Nothing
        Dim BirthdayDD As String = Nothing
        Dim BirthdayMM As String = Nothing
        Dim BirthdayYY As String = Nothing
        Dim Remarks As String = Nothing
        Dim RoleType As String = Nothing
        Dim SecurityCheck As Boolean = Nothing
        Dim SqlWhereAdd As String = ""
        Dim ContactPerson As String = ""
        Dim ErrMsg As String = ""

        If (HasProperty(Data, "EntityKey")) Then
            EntityKey = Data.EntityKey
        End If
        If (HasProperty(Data, "EntityKeyType")) Then
            EntityKeyType = Data.EntityKeyType
        End If
        If (HasProperty(Data, "Title")) Then
            Title = Data.Title
        End If
        If (HasProperty(Data, "FirstName")) Then
            FirstName = Data.FirstName
        End If
        If (HasProperty(Data, "MiddleName")) Then
            MiddleName = Data.MiddleName
        End If
        If (HasProperty(Data, "LastName")) Then
            LastName = Data.LastName
        End If
        If (HasProperty(Data, "Suffix")) Then
            Suffix = Data.Suffix
        End If
        If (HasProperty(Data, "DisplayName")) Then
            DisplayName = Data.DisplayName
        End If
        If (HasProperty(Data, "OtherName")) Then
            OtherName = Data.OtherName
        End If
        If (HasProperty(Data, "Sex")) Then
            Sex = Data.Sex
        End If
        If (HasProperty(Data, "BirthdayDD")) Then
            BirthdayDD = Data.BirthdayDD
        End If
        If (HasProperty(Data, "BirthdayMM")) Then
            BirthdayMM = Data.BirthdayMM
        End If
        If (HasProperty(Data, "BirthdayYY")) Then
            BirthdayYY = Data.BirthdayYY
        End If
        If (HasProperty(Data, "Remarks")) Then
            Remarks = Data.Remarks
        End If
        If (HasProperty(Data, "SecurityCheck")) Then
            SecurityCheck = Data.SecurityCheck
        End If

        SqlWhereAdd = ""
        ContactPerson = ""
        ' Here only the exact text 'PickPerson' selects the personal role, and anything else means
        ' an organisation role. This is the reverse default of GetContactDetails, where only
        ' 'PickOrganisation' selects organisations.
        If (PickRoleType = "PickPerson") Then
            SqlWhereAdd = " LEN(ISNULL(Organisation,''))=0"
        Else
            SqlWhereAdd = " LEN(ISNULL(Organisation,''))>0"
        End If

        Dim sql As String = "SELECT RoleID FROM tblCtcRoles WHERE PersonID=" & SQLQuotes(EntityID, DBType.DBStringN) & " AND " & SqlWhereAdd
        ' With several matching roles, the first row's RoleID is used; the role update runs only
        ' for a positive id.
        Dim roleid As Integer = ExecSQLScalar(sql)

        If (EntityID > 0) Then
            draraVel2.UpdatePersonEntity(EntityID, EntityKey, EntityKeyType, Title, FirstName, MiddleName, LastName, Suffix, _
                           DisplayName, OtherName, Sex, _
                           BirthdayDD, BirthdayMM, BirthdayYY, Remarks, RoleType, _
                           SecurityCheck, ErrMsg)
        End If
        If (roleid > 0) Then
            Dim OrgType As String = Nothing
            Dim Organisation As String = Nothing
            Dim Designation As String = Nothing
            Dim Department As String = Nothing
            Dim Address As String = Nothing
            Dim Address1 As String = Nothing
            Dim Address2 As String = Nothing
            Dim Address3 As String = Nothing
            Dim Address4 As String = Nothing
            Dim Address5 As String = Nothing
            Dim City As String = Nothing
            Dim State As String = Nothing
            Dim Country As String = Nothing
            Dim PostalCode As String = Nothing
            Dim Tel1 As String = Nothing
            Dim Tel2 As String = Nothing
            Dim Fax As String = Nothing
            Dim Mobile As String = Nothing
            Dim Email1 As String = Nothing
            Dim Email2 As String = Nothing
            Dim Website1 As String = Nothing
            Dim Website2 As String = Nothing
            Dim InfoID As String = Nothing

            If (HasProperty(Data, "OrgType")) Then
                OrgType = Data.OrgType
            End If
            If (HasProperty(Data, "Organisation")) Then
                Organisation = Data.Organisation
            End If
            If (HasProperty(Data, "Designation")) Then
                Designation = Data.Designation
            End If
            If (HasProperty(Data, "Department")) Then
                Department = Data.Department
            End If


            If (HasProperty(Data, "Address")) Then
                Address = Data.Address
            End If
            If (HasProperty(Data, "AddrP1")) Then
                Address1 = Data.AddrP1
            End If
            If (HasProperty(Data, "AddrP2")) Then
                Address2 = Data.AddrP2
            End If
            If (HasProperty(Data, "AddrP3")) Then
                Address3 = Data.AddrP3
            End If
            If (HasProperty(Data, "AddrP4")) Then
                Address4 = Data.AddrP4
            End If
            If (HasProperty(Data, "AddrP5")) Then
                Address5 = Data.AddrP5
            End If
            If (HasProperty(Data, "City")) Then
                City = Data.City
            End If

            If (HasProperty(Data, "State")) Then
                State = Data.State
            End If

            If (HasProperty(Data, "Country")) Then
                Country = Data.Country
            End If
            If (HasProperty(Data, "PostalCode")) Then
                PostalCode = Data.PostalCode
            End If

            If (HasProperty(Data, "Tel1")) Then
                Tel1 = Data.Tel1
            End If
            If (HasProperty(Data, "Tel2")) Then
                Tel2 = Data.Tel2
            End If
            If (HasProperty(Data, "Fax")) Then
                Fax = Data.Fax
            End If
            If (HasProperty(Data, "Mobile")) Then
                Mobile = Data.Mobile
            End If
            If (HasProperty(Data, "Email1")) Then
                Email1 = Data.Email1
            End If
            If (HasProperty(Data, "Email2")) Then
                Email2 = Data.Email2
            End If
            If (HasProperty(Data, "Website1")) Then
                Website1 = Data.Website1
            End If
            If (HasProperty(Data, "Website2")) Then
                Website2 = Data.Website2
            End If
            If (HasProperty(Data, "InfoID")) Then
                InfoID = Data.InfoID
            End If
            draraVel2.UpdateRoleEntity(roleid, OrgType, Organisation, Designation, Department, Address, Address1, Address2, Address3, Address4, _
                           Address5, City, State, Country, PostalCode, Tel1, Tel2, Fax, Mobile, Email1, Email2, Website1, Website2, InfoID, _
                           SecurityCheck, ErrMsg)
        End If

        If (Len(ErrMsg) = 0) Then
            SendJSON(ResultCodes.Success, "Updated")
        Else
            SendJSON(ResultCodes.ValidationBaseError + 1, ErrMsg)
        End If

    End Sub
    ''' <summary>
    ''' Returns every tblCtcRoleData row of the role chosen by PickRoleType, using the same rule as
    ''' UpdateEntityDetails. The reply is always Success; Tbl is attached only when rows exist, so
    ''' the client must handle a payload without Tbl.
    ''' </summary>
    Private Sub GetEntityOtherDetails(EntityID As Integer, PickRoleType As String)
        Dim dt As DataTable
        Dim RetMsg As String = ""
        Dim Sql As String = ""
        Dim SqlWhereAdd As String = ""
        Dim roleid As Integer = 0

        If (PickRoleType = "PickPerson") Then
            SqlWhereAdd = " LEN(ISNULL(Organisation,''))=0"
        Else
            SqlWhereAdd = " LEN(ISNULL(Organisation,''))>0"
        End If

        ' for retreiving roleid, regardless of ambiguity.

        Dim sql2 As String
        sql2 = "SELECT RoleID FROM tblCtcRoles WHERE PersonID=" & SQLQuotes(EntityID, DBType.DBStringN) & " AND " & SqlWhereAdd
        roleid = ExecSQLScalar(sql2)

        Sql = "SELECT * FROM tblCtcRoleData WHERE RoleID=" & SQLQuotes(roleid, DBStringN)
        dt = New DataTable
        RetMsg = ""
        Dim vRetData As Object = New ExpandoObject()

        Call ExecSQLDR(Sql, dt)

        If (dt.Rows.Count > 0) Then
            vRetData.Tbl = New JSONRetTbl(dt)
        End If
        SendJSON_Dynamic(ResultCodes.Success, RetMsg, vRetData)
    End Sub

    ''' <summary>
    ''' Each item is a 'FieldName:FieldData' string split on colons, with the name from the first
    ''' part and the data from the second. 'Industry:IT' stores IT under Industry, and 'Note:a:b'
    ''' stores only a. Names not listed in tblCtcFieldNames are skipped without notice. The role
    ''' comes from PickRoleType, as in UpdateEntityDetails.
    ''' </summary>
    Private Function InsertUpdateOtherDetails(Otherdetails As Object, EntityID As Integer, PickRoleType As String) As Integer

        Dim work() As String
        Dim FieldName As String
        Dim Fielddata As String
        Dim sql As String = ""
        Dim SqlWhereAdd As String = ""
        Dim roleid As Integer = 0
        Dim i As Int16

        work = Nothing
        FieldName = ""
        Fielddata = ""
        Dim Update As String = ""
        Dim Update2 As String = ""

        If (PickRoleType = "PickPerson") Then
            SqlWhereAdd = " LEN(ISNULL(Organisation,''))=0"
        Else
            SqlWhereAdd = " LEN(ISNULL(Organisation,''))>0"
        End If
        Dim Sql2 As String = "SELECT RoleID FROM tblCtcRoles WHERE PersonID=" & SQLQuotes(EntityID, DBType.DBStringN) & " AND " & SqlWhereAdd
        roleid = ExecSQLScalar(Sql2)

        'update other details
        If Not (Otherdetails Is Nothing) Then
            If (Otherdetails.Length > 0) Then
                For i = 0 To Otherdetails.Length - 1 Step 1

                    ' Split always returns at least one element, but the data part needs a second.
                    ' An item without a colon raises an index error that ends in the caller's
                    ' error handler.
                    work = Split(Otherdetails(i), ":")
                    If (work.Length > 0) Then
                        FieldName = work(0)
                        Fielddata = work(1)

                        If CBool(ExecSQLScalar("SELECT TOP 1 1 FROM tblCtcFieldNames WHERE FieldName=" & SQLQuotes(FieldName, DBStringN))) Then
                            sql = "INSERT INTO tblCtcRoleData (RoleId,FieldName,FieldData,CreatedBy,CreatedDate,ModifiedBy,ModifiedDate) VALUES (" & _
                                 SQLQuotes(roleid, DBStringN) & "," & SQLQuotes(FieldName, DBStringN) & "," & SQLQuotes(Fielddata, DBStringN) & _
                                 "," & GetCurrentLoginID() & ",GETDATE()," & GetCurrentLoginID() & ",GETDATE())"
                            Update = "UPDATE tblCtcRoleData SET FieldData=" & SQLQuotes(Fielddata, DBStringN) & _
                                       " WHERE RoleID=" & SQLQuotes(roleid, DBStringN) & " AND FieldName=" & SQLQuotes(FieldName, DBStringN)

                            ModuleLog("Insertupdateotherdetails - otherdetails : " & Otherdetails(i) & " Fieldname : " & FieldName & " FieldData : " & Fielddata, SeverityLvl.DebugInfo, False)
                            ' The batch tries the INSERT first and runs the UPDATE only when
                            ' @@ROWCOUNT shows the INSERT affected no rows.
                            Update2 = sql & " IF @@ROWCOUNT=0 " & Update & ";"
                            ExecSQLScalar(Update2)
                        End If


                    End If
                Next
                ' The function returns -1 once a non-empty list has been walked, 1 for an empty
                ' list, and the default 0 when Otherdetails is Nothing. The
                ' insertupdateotherdetails action treats only a positive value as failure.
                Return (-1)

            End If
            Return (1)
        End If


    End Function
    ''' <summary>
    ''' Finds people whose DisplayName or Email1 contains SearchText. It returns up to NoOfRows
    ''' rows, 10 when not posted, with the first non-null of Email1 and Email2 as Email. The text is
    ''' wrapped in % signs, so a % or _ typed by the user also acts as a LIKE wildcard. No match
    ''' gives +2 with a generic message.
    ''' </summary>
    Private Sub GetContactList(ByVal Data As Object)

        Dim dt As DataTable
        Dim sql As String = ""

        Dim noofrows As String = "10"
        If (HasProperty(Data, "NoOfRows") = True) Then
            Dim rowCount As Integer
            ' Integer.TryParse lets only digits reach the TOP clause. For example, '25' gives TOP
            ' (25), while text that does not parse leaves noofrows empty.
            If Integer.TryParse(NZStr(Data.NoOfRows, ""), rowCount) Then
                noofrows = CStr(rowCount)
            Else
                noofrows = ""
            End If
        End If
        sql = "SELECT TOP (" & noofrows & ")DisplayName, COALESCE(Email1,Email2) AS Email, PersonID FROM vwCtcPRoles WHERE " & _
        "DisplayName Like " & SQLQuotes("%" & Data.SearchText & "%", DBType.DBStringN) & _
                            " OR Email1 Like " & SQLQuotes("%" & Data.SearchText & "%", DBType.DBStringN)
        dt = New DataTable

        Dim vRetData As Object = New ExpandoObject()
        ModuleLog(sql, SeverityLvl.DebugInfo, False)
        Call ExecSQLDR(sql, dt)
        If (dt.Rows.Count > 0) Then
            vRetData.Tbl = New JSONRetTbl(dt)
            SendJSON_Dynamic(ResultCodes.Success, "", vRetData)
        Else
            SendJSON_Dynamic(ResultCodes.ValidationBaseError + 2, "An error has occurred. Please contact the administrator for support.", vRetData)
        End If
        ' The SQL is logged again at ErrorNotify level after every reply, whether or not rows were
        ' found.
        ModuleLog("getcontact list : " & sql, SeverityLvl.ErrorNotify, False)
    End Sub
    ''' <summary>
    ''' Builds the password-reset link, and a configured PwdResetURL takes precedence. Otherwise
    ''' EmailAppProtocol and EmailAppIP are prefixed to the current request's path and query, the
    ''' EmailRetrieval page is swapped for PwdRetrieval.aspx case-insensitively, and http becomes
    ''' https when HTTPSOnly is positive. The key is URL-encoded, and Cancel adds &amp;Cancel=1. Key
    ''' 'a b' with Cancel gives the tail '?RKey=a+b&amp;Cancel=1'.
    ''' </summary>
    Private Function GetResetURL(ResetKey As String, Optional Cancel As Boolean = False) As String
        Dim RetURL As String = NZStr(ExecSQLScalar("SELECT LookupValue FROM tblSecLookup " & _
              "WHERE LookupCat=N'Config' AND LookupKey=N'PwdResetURL'"), "")
        If (Len(RetURL) = 0) Then
            Dim Url As String = EmailAppProtocol & EmailAppIP & HttpContext.Current.Request.Url.PathAndQuery
            RetURL = Replace(Url, "/draraVel/Contacts/EmailRetrieval.aspx", "/Security/PwdRetrieval.aspx", 1, -1, CompareMethod.Text)
            If NZInt(ExecSQLScalar("SELECT LookupValue FROM tblSecLookup " & _
               "WHERE LookupCat=N'Config' AND LookupKey=N'HTTPSOnly'"), 0) > 0 Then
                RetURL = Replace(RetURL, "http://", "https://", 1, -1, CompareMethod.Text)
            End If
        End If
        If (Len(RetURL) > 0) Then
            RetURL = RetURL & "?RKey=" & HttpUtility.UrlEncode(ResetKey) & IIf(Cancel = True, "&Cancel=1", "")
        End If
        Return (RetURL)
    End Function

    ''' <summary>
    ''' Creates a reset key for LoginID, builds the retrieve and cancel links from it, and mails the
    ''' password.txt template to each non-empty address. The template's [Name], [URL] and [URLC] are
    ''' replaced. The subject and sender come from tblSecLookup. Returns True if at least one of the
    ''' two sends succeeded.
    ''' </summary>
    Private Function SendPassword(ByVal PersonID As Integer, PersonalRoleID As Integer, ByVal LoginID As Integer, ByVal DispName As String, ByVal Email1 As String, ByVal Email2 As String) As Boolean
        Dim ErrMsg As String = ""
        Dim EmailFromAddress As String
        Dim SubjectValue As String

        Dim EmailSuccess1, EmailSuccess2 As Boolean
        Dim ResetKey As String
        Dim Name As String
        Dim cDES As cTripleDES
        Dim UrlRetrieve, UrlCancel As String

        SubjectValue = NZStr(ExecSQLScalar("SELECT LookupValue FROM tblSecLookup " & _
              "WHERE LookupCat='PwdRetrieval' AND LookupKey='EmailSubject'"), "")
        EmailFromAddress = NZStr(ExecSQLScalar("SELECT LookupValue FROM tblSecLookup " & _
                  "WHERE LookupCat='PwdRetrieval' AND LookupKey='FromAddress'"), "")

        cDES = New cTripleDES("<TRIPLEDES_KEY>", "<TRIPLEDES_SALT>")
        Name = cDES.EncryptToAlphaNum("" & Format(PersonalRoleID, "#00000000"))
        ' Both links built next carry this single key; the cancel link differs only by &Cancel=1.
        ResetKey = GenPasswordResetKey(LoginID, "Reason", 24 * 60, ErrMsg)

        UrlRetrieve = GetResetURL(ResetKey)
        UrlCancel = GetResetURL(ResetKey, True)

        EmailSuccess1 = False
        EmailSuccess2 = False

        ' Email1 and Email2 are mailed independently with identical content. An empty address is
        ' skipped and its flag stays False. Both sends write the same ErrMsg, so the second
        ' message replaces the first.
        If (Len(Email1) > 0) Then
            EmailSuccess1 = SendEmailFromTemplateFile(SubjectValue, _
                                                "draravel\password.txt", _
                                                New String() {"[Name]", "[URL]", "[URLC]"}, _
                                                New String() {DispName, UrlRetrieve, UrlCancel}, _
                                                "", _
                                                "", _
                                                EmailFromAddress, _
                                                Email1, _
                                                "", _
                                                "", _
                                                -1, _
                                                ErrMsg)
        End If
        If (Len(Email2) > 0) Then
            EmailSuccess2 = SendEmailFromTemplateFile(SubjectValue, _
                                                "draravel\password.txt", _
                                                New String() {"[Name]", "[URL]", "[URLC]"}, _
                                                New String() {DispName, UrlRetrieve, UrlCancel}, _
                                                "", _
                                                "", _
                                                EmailFromAddress, _
                                                Email2, _
                                                "", _
                                                "", _
                                                -1, _
                                                ErrMsg)
        End If
        Return (EmailSuccess1 Or EmailSuccess2)
    End Function

    ''' <summary>
    ''' Looks up address lines for the posted Country and PostalCode;
    ''' GetAddressFromCountryPostalCode fills Address1 to Address4 by reference. They are returned
    ''' as AddrP1 to AddrP4, the names updatepersondetails and InsertRoleEntity read. The object is
    ''' serialised with GetJSONStr_Raw and passed as SendJSON's third argument.
    ''' </summary>
    Private Sub GetAddressFromPostalCode(ByVal Data As Object)
        Dim Address1 As String = String.Empty
        Dim Address2 As String = String.Empty
        Dim Address3 As String = String.Empty
        Dim Address4 As String = String.Empty
        Dim vCT As Object
        Dim Country As String = NZStr(Data.Country, "")
        Dim PostalCode As String = NZStr(Data.PostalCode, "")

        GetAddressFromCountryPostalCode(Country, PostalCode, Address1, Address2, Address3, Address4, "")
        ModuleLog("Address information are: " & Address1 & ", " & Address2 & ", " & Address3 & ", " & Address4, SeverityLvl.ErrorNotify, False)
        vCT = New ExpandoObject()
        vCT.AddrP1 = NZStr(Address1, "")
        vCT.AddrP2 = NZStr(Address2, "")
        vCT.AddrP3 = NZStr(Address3, "")
        vCT.AddrP4 = NZStr(Address4, "")
        SendJSON(ResultCodes.Success, "", GetJSONStr_Raw(vCT))
    End Sub
    Private Sub LoadFields(Data As Object)
        Dim Sql As String = "SELECT RoleID FROM vwCtcPRoles WHERE PersonID = " & _
                SQLQuotes(Data.PID, DBType.DBNumeric) & " AND LEN(ISNULL(Organisation,'')) = 0;"
        Dim roleid As Integer = ExecSQLScalar(Sql)

        Dim dt As DataTable = Nothing
        ' Lists field definitions at permission level 2, with the session's recipientstring
        ' spliced in as a SQL condition. SlashPos is the 1-based position of a backslash, 0 when
        ' absent, so 'Group\Item' gives 6. Sorting on it descending puts names with a backslash
        ' before names without one, later backslashes first, then orders by name.
        Sql = "SELECT CHARINDEX('\',FN.FieldName) AS SlashPos, FN.FieldName, FieldType, " & _
            "FN.FieldName AS FullFieldName FROM tblCtcFieldNames FN " & _
            "INNER JOIN tblCtcFieldNamesSecurity FNS ON FN.FieldName = FNS.FieldName " & _
            "AND Permission = " & 2 & " " & _
            "AND " & System.Web.HttpContext.Current.Session("recipientstring") & " ORDER BY CHARINDEX('\',FN.FieldName) DESC, FN.FieldName;"
        Call ExecSQLDR(Sql, dt)

        Dim vRetData As Object = New ExpandoObject()
        vRetData.Tbl = New JSONRetTbl(dt)

        SendJSON_Dynamic(ResultCodes.Success, String.Empty, vRetData)
    End Sub

    ''' <summary>
    ''' After checking Edit access, upserts role data fields on the personal role of the posted PID.
    ''' Each RoleDataDetails entry becomes one IF EXISTS ... UPDATE ELSE INSERT batch stamped with
    ''' the current login and GETDATE(). The loop stops at the first batch reporting no affected
    ''' rows and replies +1. Entries written before that point stay written. Success is sent only
    ''' after every entry.
    ''' </summary>
    Private Sub InsUpdRoleData(Data As Object)
        If Not CanAccessPerson(GetCurrentLoginID, Data.PID, Permission.Edit) Then
            SendJSON(ResultCodes.ValidationBaseError + 1, "No permission to update data.")
            Exit Sub
        End If
        Dim divSql As String
        Dim RoleID As Integer

        Dim Sql As String = "SELECT RoleID FROM vwCtcPRoles WHERE PersonID = " & _
            SQLQuotes(Data.PID, DBType.DBNumeric) & " AND LEN(ISNULL(Organisation,'')) = 0;"
        ' The RoleID found here is used for every entry in the loop below.
        RoleID = ExecSQLScalar(Sql)

        For Each SingRoleData In Data.RoleDataDetails
            divSql = "IF EXISTS(SELECT * FROM tblCtcRoleData WHERE RoleID = " & _
               SQLQuotes(RoleID, DBType.DBNumeric) & " AND FieldName = " & _
                 SQLQuotes(SingRoleData.FieldName, DBType.DBStringN) & _
                ") BEGIN UPDATE tblCtcRoleData SET FieldData = " & _
                SQLQuotes(SingRoleData.FieldData, DBType.DBStringN) & _
                ", ModifiedBy=" & SQLQuotes(IGWebAppSecure.Main.GetCurrentLoginID(), DBType.DBStringN) & _
                ", ModifiedDate=GETDATE() WHERE RoleID = " & SQLQuotes(RoleID, DBType.DBNumeric) & _
                " AND FieldName = " & _
                SQLQuotes(SingRoleData.FieldName, DBType.DBStringN) & "; " & _
                "END ELSE BEGIN INSERT INTO tblCtcRoleData (RoleID, FieldName, " & _
                "CreatedBy, CreatedDate, ModifiedBy, ModifiedDate, FieldData) VALUES (" & _
                SQLQuotes(RoleID, DBType.DBNumeric) & ", " & _
                SQLQuotes(SingRoleData.FieldName, DBType.DBStringN) & ", " & _
                SQLQuotes(IGWebAppSecure.Main.GetCurrentLoginID(), DBType.DBStringN) & ", GETDATE(), " & _
                SQLQuotes(IGWebAppSecure.Main.GetCurrentLoginID(), DBType.DBStringN) & ", GETDATE(), " & _
                SQLQuotes(SingRoleData.FieldData, DBType.DBStringN) & "); END"

            ModuleLog("InsUpdRoleData SQL:" & divSql, SeverityLvl.DebugInfo, False)
            If (ExecSQLNonQuery(divSql) <= 0) Then
                SendJSON(ResultCodes.ValidationBaseError + 1, "Role data update failed.")
                Exit Sub
            End If
        Next
        'at this point all fields have been updated.
        SendJSON(ResultCodes.Success, "Role data updated successfully.")
    End Sub
    ''' <summary>
    ''' After checking Edit access, updates columns of tblCtcPersons from RoleDataDetails. Only the
    ''' listed names are accepted, compared after LCase, and 'exclusion' is an alias written to
    ''' ExclusionList. Any other name is skipped. Accepted pairs form one SET list, so department
    ''' then exclusion give department=..., ExclusionList=..., and a single UPDATE also stamps
    ''' ModifiedBy and ModifiedDate.
    ''' </summary>
    Private Sub InsUpdEntityOtherData(Data As Object)
        If Not CanAccessPerson(GetCurrentLoginID, Data.PID, Permission.Edit) Then
            SendJSON(ResultCodes.ValidationBaseError + 1, "No permission to update data.")
            Exit Sub
        End If

        Dim Sql As String

        Dim divSql As String = ""

        For Each SingRoleData In Data.RoleDataDetails
            Select Case LCase(SingRoleData.FieldName)
                Case "department", _
                "exclusionlist", _
                "industry", _
                "job_type", _
                "language", _
                "list_code", _
                "marital_status", _
                "race", _
                "religion", _
                "staff_strength", _
                "staff_initials"

                    ' The column name is written as the client sent it, since only the match
                    ' ignored case; IIf puts a comma before every pair after the first.
                    divSql = divSql & IIf(Len(divSql) > 0, ", ", "") & SingRoleData.FieldName & "=" & _
                        SQLQuotes(SingRoleData.FieldData, DBType.DBStringN)
                Case "exclusion"
                    divSql = divSql & IIf(Len(divSql) > 0, ", ", "") & "ExclusionList=" & _
                        SQLQuotes(SingRoleData.FieldData, DBType.DBStringN)
            End Select
        Next
        If Len(divSql) > 0 Then
            Sql = "UPDATE tblCtcPersons SET " & divSql & ", ModifiedBy=" & _
                SQLQuotes(GetCurrentLoginID(), DBType.DBStringN) & ", ModifiedDate=GETDATE() WHERE PersonID=" & _
                NZInt(Data.PID, 0)
            ModuleLog("InsUpdEntityOtherData SQL:" & Sql, SeverityLvl.DebugInfo, False)
            ' An UPDATE that touches no row, such as one for a PID with no person, answers +1
            ' instead of Success.
            If (ExecSQLNonQuery(Sql) <= 0) Then
                SendJSON(ResultCodes.ValidationBaseError + 1, "Entity other data update failed.")
                Exit Sub
            End If
        Else
            SendJSON(ResultCodes.ValidationBaseError + 1, "No recognized fields for update.")
            Exit Sub
        End If
        SendJSON(ResultCodes.Success, "Entity other data updated successfully.")
    End Sub
    ''' <summary>
    ''' After the View check, returns the personal-role rows of EntityID, or of PersonID when
    ''' EntityID is not posted. A row count of 0 is still Success with an empty table; only a
    ''' negative ExecSQLDR result is reported as +3.
    ''' </summary>
    Private Sub GetEntityDetails(Data As Object)
        Dim EntityID As Integer = 0
        Dim ErrMsg As String = ""

        If (HasProperty(Data, "EntityID")) Then
            EntityID = NZInt(Data.EntityID, 0)
        ElseIf (HasProperty(Data, "PersonID")) Then
            EntityID = NZInt(Data.PersonID, 0)
        End If

        If draraVel.HavePersonPermission(EntityID, draraVel.Permission.View) Then
            Dim RetCount As Integer
            Dim dt As DataTable = Nothing
            Dim Sql As String = "SELECT * FROM vwCtcPRoles WHERE PersonID=" & EntityID & " AND Len(ISNULL(Organisation,''))=0"
            RetCount = ExecSQLDR(Sql, dt)
            If (RetCount >= 0) Then
                Dim vRetData As Object = New ExpandoObject()
                vRetData.Tbl = New JSONRetTbl(dt)
                SendJSON_Dynamic(ResultCodes.Success, ErrMsg, vRetData)

            Else
                SendJSON(ResultCodes.ValidationBaseError + 3, "Invalid query format.")
            End If
        Else
            SendJSON(ResultCodes.ValidationBaseError + 2, "No permission to view person information.")
        End If
    End Sub
    ''' <summary>
    ''' Finds a person's photo file. The id is EntityID, else PersonID, else the current person,
    ''' whose id is held in the local named LoginID. GetPersonInfoID gives the info record, and
    ''' KBAPI.SearchForFileInNugget looks there for a 'Photo' file with one of the listed
    ''' extensions. intFileID stays -1 when no info record exists. The reply carries the info id in
    ''' the message position and the file id as data, and a non-empty ErrMsg yields +2.
    ''' </summary>
    Private Sub GetEntityPhotoInfo(Data As Object)
        Dim PID As Integer = 0
        Dim intInfoID As Integer
        Dim strFileMimes As String = String.Empty
        Dim intFileID As Integer = -1
        Dim ErrMsg As String = String.Empty
        Dim LoginID As Integer = GetCurrentPersonID()

        If (HasProperty(Data, "EntityID")) Then
            PID = NZInt(Data.EntityID, 0)
        ElseIf (HasProperty(Data, "PersonID")) Then
            PID = NZInt(Data.PersonID, 0)
        Else
            PID = NZInt(LoginID, 0)
        End If

        intInfoID = GetPersonInfoID(PID, ErrMsg)
        intFileID = -1

        If (intInfoID > 0) Then
            intFileID = iKnowledgeBase.KBAPI.SearchForFileInNugget(intInfoID, "Photo", "gif,jpg,jpeg,png,bmp", ",", strFileMimes)
        End If

        If (Len(ErrMsg) <= 0) Then
            SendJSON(ResultCodes.Success, intInfoID, intFileID)
        Else
            SendJSON(ResultCodes.ValidationBaseError + 2, "No permission to view person information.")
        End If
    End Sub

End Class
