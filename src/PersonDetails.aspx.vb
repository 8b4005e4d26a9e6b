Option Explicit On

Imports IGWebAppSecure
Imports iKnowledgeBase
Imports System.Data.SqlClient
Imports SqlGeneral

''' <summary>
''' Code-behind for a page that shows and edits the particulars of one person, identified throughout
''' by the PID query string value. It checks view and edit rights, loads the fields, tracks
''' client-side changes in hidden fields, saves the record and keeps a photo attachment linked to
''' the person.
''' </summary>
Public Class PersonDetails
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Runs InitializeComponent during Init, before Page_Load runs.
    ''' </summary>
    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitializeComponent()
    End Sub

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'The following placeholder declaration is required by the Web Form Designer.
    Private designerPlaceholderDeclaration As System.Object

#End Region


    ''' <summary>
    ''' All setup runs only on the first request; later postbacks rely on view state, including the
    ''' cached CanEdit flag, to keep control values and enabled states.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        lblError.Text = ""

        If Not IsPostBack Then
            ' The title list must be filled before LoadParticulars tries to select the stored
            ' title in it.
            PG_TryPopulateList(rblTitle)

            ' When viewing is denied, the script alerts and closes the top window, and Exit Sub
            ' skips loading, so no person data reaches the fields.
            If CanAccessPerson(NZInt(GetCurrentLoginID()), NZInt(Request.QueryString("PID")), Permission.View) = False Then
                ClientScript.RegisterClientScriptBlock(Me.GetType(), "nopermission", "<script>alert('You do not have permission to view this record.');top.close();</script>")
                Exit Sub
            Else
                ' The edit right is cached only to enable controls; btnSave_Click and
                ' qafImgPhoto_OnInfoIDChange ask CanAccessPerson again rather than trusting this
                ' value.
                ViewState("CanEdit") = CanAccessPerson(NZInt(GetCurrentLoginID()), NZInt(Request.QueryString("PID")), Permission.Edit)
                ' Each editable control sets the hidden hHaveChanged flag to 1 on the client, and
                ' btnSave_Click resets it to 0 after a save.
                rblTitle.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
                txtFirstName.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
                txtLastName.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
                txtMiddleName.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
                txtSuffix.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
                ' The display name also sets hNameChange, which DoUpdatePart reads to decide
                ' whether the login record's name must be updated too.
                txtDisplayName.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;document.getElementById('hNameChange').value=1;")
                txtOtherName.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
                txtID.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
                rblSex.Attributes.Add("onClick", "document.getElementById('hHaveChanged').value=1;")
                ddlBirthdayDD.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
                ddlBirthdayMM.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
                txtBirthdayYY.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
                txtRemarks.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")

                ' With an empty display name, the client builds a default from the checked title,
                ' last, middle, first and suffix, joined by spaces. A string replace removes only
                ' the first double space before the ends are trimmed. For example, "Mr", "Tan",
                ' "", "Ali", "" gives "Mr Tan  Ali ", then "Mr Tan Ali". Confirming fills the box
                ' and lets the postback go ahead; cancelling focuses the box and stops it.
                btnSave.Attributes.Add("onClick", "closing=0;" & "if (document.getElementById('txtDisplayName').value == '') {var strDisplayName = (document.querySelector('#rblTitle :checked') || {value:''}).value + ' ' + document.getElementById('txtLastName').value + ' ' + document.getElementById('txtMiddleName').value + ' ' + document.getElementById('txtFirstName').value + ' ' + document.getElementById('txtSuffix').value;strDisplayName = strDisplayName.replace('  ',' ').replace(/^\s+/gi,'').replace(/\s+$/gi,'');if (confirm('Display Name is not entered.\nDo you want to use the default: \'' + strDisplayName + '\'?')) {document.getElementById('txtDisplayName').value = strDisplayName;return true;} else {document.getElementById('txtDisplayName').focus();return false;}}")

                LoadParticulars(NZInt(Request.QueryString("PID")))
                EnablePartControls()
            End If

        End If

        ' The returned string is unused; the call makes the page emit its postback script.
        ClientScript.GetPostBackEventReference(btnSave, btnSave.ID.ToString)
    End Sub

    ''' <summary>
    ''' Fills every field from GetPersonDetails2, sets the change-log text, the age and the photo.
    ''' It is also called after a successful save so the page shows what was stored.
    ''' </summary>
    Private Sub LoadParticulars(ByVal iPersonID As Integer)
        'To load the common particulars of the person ID
        Dim strIDCode As String = ""
        Dim strTitle As String
        Dim strFirstName As String
        Dim strMiddleName As String
        Dim strLastName As String
        Dim strSuffix As String
        Dim strSex As String
        Dim strBirthdayDD As String
        Dim strBirthdayMM As String
        Dim strBirthdayYY As String
        Dim strRemarks As String
        Dim strOtherName As String = ""
        Dim strID As String
        Dim strDisplayName As String
        Dim strModifyDate As String = ""
        Dim intLID As String = ""
        Dim strCreatedBy As String = ""
        Dim strModiBy As String = ""
        Dim dtModifyDate As Date

        ' Starting from empty strings means a field the fetch leaves unset shows blank, not stale
        ' text.
        strID = ""
        strTitle = ""
        strFirstName = ""
        strMiddleName = ""
        strLastName = ""
        strSuffix = ""
        strSex = ""
        strBirthdayDD = ""
        strBirthdayMM = ""
        strBirthdayYY = ""
        strRemarks = ""
        strDisplayName = ""
        strOtherName = ""

        ' The info ID is needed before the photo lookup below.
        qafImgPhoto.InfoID = GetPersonInfoID(iPersonID)

        GetPersonDetails2(iPersonID, strTitle, strFirstName, strMiddleName, strLastName, strSuffix, strDisplayName, strSex, strBirthdayDD, strBirthdayMM, strBirthdayYY, strRemarks, intLID, strCreatedBy, strModifyDate, strModiBy, dtModifyDate, strOtherName, strID, strIDCode, lblError.Text)

        'Reload textboxes in case fail assignment dropdown
        txtID.Text = strID
        txtOtherName.Text = strOtherName
        txtRemarks.Text = strRemarks
        txtBirthdayYY.Text = strBirthdayYY
        txtDisplayName.Text = strDisplayName
        txtSuffix.Text = strSuffix
        txtLastName.Text = strLastName
        txtMiddleName.Text = strMiddleName
        txtFirstName.Text = strFirstName

        ' Gives "Modified by ... dtd <date>" when a modify date exists, otherwise "Created by
        ' ...". The name comes from strModiBy when it is numeric, else from strCreatedBy; for
        ' example, strModiBy "12" looks up login 12.
        hChangeLog.Value = IIf(dtModifyDate <> Date.MinValue, "Modifi", "Creat") & "ed by " & GetDisplayName(IIf(IsNumeric(strModiBy), NZInt(strModiBy), NZInt(strCreatedBy))) & " dtd " & IIf(dtModifyDate <> Date.MinValue, dtModifyDate, strModifyDate)
        ' A person's login ID is kept so DoUpdatePart can tell whether a login record exists to
        ' rename.
        ViewState("LID") = NZInt(intLID)

        AssignDDLValue(strTitle, rblTitle, True)
        AssignDDLValue(strSex, rblSex)
        AssignDDLValue(strBirthdayDD, ddlBirthdayDD)
        AssignDDLValue(strBirthdayMM, ddlBirthdayMM)

        ' The no-photo image is the default, replaced only when a photo file is found for the info
        ' ID.
        qafImgPhoto.ImageURL = Session("SkinPath") & "/images/draraVel/NoPhoto.gif"
        If qafImgPhoto.InfoID > 0 Then
            ' Searches the info record for a file matching "Photo" among the comma-separated image
            ' extensions; a positive file ID means one was found and becomes the thumbnail.
            qafImgPhoto.AttachmentReplacesFileID = KBAPI.SearchForFileInNugget(qafImgPhoto.InfoID, "Photo", "gif,jpg,jpeg,png,bmp", ",", "")
            If qafImgPhoto.AttachmentReplacesFileID > 0 Then
                qafImgPhoto.Text = "Click to replace the photo"
                qafImgPhoto.ImageURL = Request.ApplicationPath & "/iKB/InfoNugget/ExtFunc/ThumbnailAccess.aspx?fileid=" & qafImgPhoto.AttachmentReplacesFileID
            End If
        End If

        Dim intAge As Integer
        ' Age returns -1 on a bad date or year text, so the label is shown only for a positive
        ' year and a non-negative age.
        intAge = Age(ddlBirthdayDD.SelectedValue, ddlBirthdayMM.SelectedValue, txtBirthdayYY.Text)
        lblAge.Text = IIf(NZInt(txtBirthdayYY.Text, 0) > 0 AndAlso intAge >= 0, "Current Age: " & intAge, "")

        ' The code "X" is shown as an unrecognised ID; any other code is shown as it stands.
        LblEntityKeyType.Text = IIf(Trim(strIDCode) = "X", "Unrecognised ID no", strIDCode)
    End Sub

    ''' <summary>
    ''' Sets every editable control, the Save and Revert buttons and the photo access from the
    ''' cached CanEdit flag. It is called only on the first request; Enabled and Visible then
    ''' persist through view state.
    ''' </summary>
    Private Sub EnablePartControls()
        rblTitle.Enabled = ViewState("CanEdit")
        txtFirstName.Enabled = ViewState("CanEdit")
        txtMiddleName.Enabled = ViewState("CanEdit")
        txtLastName.Enabled = ViewState("CanEdit")
        txtSuffix.Enabled = ViewState("CanEdit")
        txtDisplayName.Enabled = ViewState("CanEdit")
        txtOtherName.Enabled = ViewState("CanEdit")
        txtID.Enabled = ViewState("CanEdit")
        rblSex.Enabled = ViewState("CanEdit")
        ddlBirthdayDD.Enabled = ViewState("CanEdit")
        ddlBirthdayMM.Enabled = ViewState("CanEdit")
        txtBirthdayYY.Enabled = ViewState("CanEdit")
        txtRemarks.Enabled = ViewState("CanEdit")

        btnSave.Visible = ViewState("CanEdit")
        btnRevert.Visible = ViewState("CanEdit")

        If ViewState("CanEdit") Then
            qafImgPhoto.AttachmentAccess = QuickAttachFile.AttAccess.Edit
        Else
            qafImgPhoto.AttachmentAccess = QuickAttachFile.AttAccess.Deny
        End If
    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        ' Checks the edit right again on the server for the current login and PID before anything
        ' is written.
        If CanAccessPerson(NZInt(GetCurrentLoginID()), NZInt(Request.QueryString("PID")), Permission.Edit) = False Then
            lblError.Text &= "You do not have permission to edit this record.<br>"
            Exit Sub
        End If

        ' Clearing hHaveChanged after the update marks the form as clean on the client. A pending
        ' script in hScript is registered once and then cleared so it does not run again.
        If PartOk() = True Then
            DoUpdatePart()
            hHaveChanged.Value = 0
            If hScript.Value <> "" Then
                ClientScript.RegisterClientScriptBlock(Me.GetType(), "doscript", "<script>" & HttpUtility.JavaScriptStringEncode(hScript.Value, True) & "</script>")
                hScript.Value = ""
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only the birthday year is validated. Non-numeric text is accepted when it is empty or the
    ''' placeholder "Year". A numeric year later than the current one is rejected with a message
    ''' naming the display name, or "last first" when the display name is blank.
    ''' </summary>
    Private Function PartOk() As Boolean
        PartOk = True

        If IsNumeric(txtBirthdayYY.Text) = False And txtBirthdayYY.Text <> "" And txtBirthdayYY.Text <> "Year" Then
            lblError.Text &= "Invalid birthday year.<br>"
            PartOk = False
        ElseIf IsNumeric(txtBirthdayYY.Text) = True AndAlso NZInt(txtBirthdayYY.Text, 0) > Year(Now) Then
            lblError.Text &= "WOW! You actually can predict that " & IIf(txtDisplayName.Text = "", Trim(txtLastName.Text & " " & txtFirstName.Text), txtDisplayName.Text) & " is born in Year " & txtBirthdayYY.Text & ".<br>"
            PartOk = False
        End If
    End Function

    ''' <summary>
    ''' Reads trimmed values from the controls, saves them with UpdatePersonContact, and on success
    ''' may rename the login and reload the page data.
    ''' </summary>
    Private Sub DoUpdatePart()
        Dim strTitle As String
        Dim strFirstName As String
        Dim strMiddleName As String
        Dim strLastName As String
        Dim strSuffix As String
        Dim strSex As String
        Dim strBirthdayDD As String
        Dim strBirthdayMM As String
        Dim strBirthdayYY As String
        Dim strRemarks As String
        Dim strOtherName As String
        Dim strID As String
        Dim strIDCode As String
        Dim strDisplayName As String
        Dim iPID As Integer
        Dim iRecUpdate As Integer

        strTitle = NZStr(rblTitle.SelectedValue)
        iPID = NZInt(Request.QueryString("PID"))
        strFirstName = Trim(txtFirstName.Text)
        strMiddleName = Trim(txtMiddleName.Text)
        strLastName = Trim(txtLastName.Text)
        strSuffix = Trim(txtSuffix.Text)
        strDisplayName = Trim(txtDisplayName.Text)
        strSex = rblSex.SelectedValue
        strBirthdayDD = ddlBirthdayDD.SelectedValue
        strBirthdayMM = ddlBirthdayMM.SelectedValue
        strBirthdayYY = Trim(txtBirthdayYY.Text)
        strRemarks = Trim(txtRemarks.Text)
        strOtherName = Trim(txtOtherName.Text)
        ' An empty ID is sent as a single space. The ID-code test uses the untrimmed length, so an
        ' ID of only spaces still calls GetEntityKeyType with an empty string.
        strID = IIf(Len(Trim(txtID.Text)) > 0, Trim(txtID.Text), " ")
        strIDCode = IIf(Len(txtID.Text) > 0, GetEntityKeyType(Trim(txtID.Text)), " ")

        ' The two skipped arguments are left to their defaults. A positive return is needed for
        ' the follow-up steps below.
        iRecUpdate = UpdatePersonContact(iPID, strTitle, strFirstName, strMiddleName, strLastName, strSuffix, strDisplayName, strSex, strBirthdayDD, strBirthdayMM, strBirthdayYY, strRemarks, , , strOtherName, strID, strIDCode, lblError.Text)

        If iRecUpdate > 0 Then
            ' The login is renamed only when one exists and the display name changed on the
            ' client. hNameChange is reset only on success, so a failed rename is tried again on
            ' the next save.
            If NZInt(ViewState("LID")) > 0 And NZInt(hNameChange.Value) = 1 Then
                If UpdateUser(ViewState("LID"), txtDisplayName.Text) = False Then
                    lblError.Text &= "Error updating tblSecLogins records.<br>"
                Else
                    hNameChange.Value = "0"
                End If
            End If

            ClientScript.RegisterClientScriptBlock(Me.GetType(), "Succ", "<script>alert('Record updated successfully.');</script>")

            LoadParticulars(NZInt(Request.QueryString("PID")))
        End If
    End Sub

    ''' <summary>
    ''' After an upload, a saved file that differs from the current one becomes the photo, with its
    ''' thumbnail URL built from the new file ID.
    ''' </summary>
    Private Sub qafImgPhoto_OnFileUploaded(ByVal sender As Object, ByVal e As System.EventArgs) Handles qafImgPhoto.OnFileUploaded
        If qafImgPhoto.AttachmentReplacesFileID <> qafImgPhoto.SavedFileID Then
            qafImgPhoto.AttachmentReplacesFileID = qafImgPhoto.SavedFileID
            qafImgPhoto.Text = "Click to replace the photo"
            qafImgPhoto.ImageURL = Request.ApplicationPath & "/iKB/InfoNugget/ExtFunc/ThumbnailAccess.aspx?fileid=" & qafImgPhoto.AttachmentReplacesFileID
        End If
    End Sub

    ''' <summary>
    ''' Links the photo's new info ID to the person's role record, after checking the edit right
    ''' again.
    ''' </summary>
    Private Sub qafImgPhoto_OnInfoIDChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles qafImgPhoto.OnInfoIDChange
        Dim strSQL As String
        Dim strError As String

        If CanAccessPerson(NZInt(GetCurrentLoginID()), NZInt(Request.QueryString("PID")), Permission.Edit) = False Then
            lblError.Text &= "You do not have permission to edit this record.<br>"
            Exit Sub
        End If

        ' The role lookup runs only while no role ID is cached. It takes the smallest RoleID for
        ' this person whose Organisation is empty, and later postbacks reuse the cached value.
        If NZInt(ViewState("PRoleID")) = 0 Then
            strSQL = "SELECT TOP 1 MIN(RoleID) FROM tblCtcRoles WHERE PersonID = " & NZInt(Request.QueryString("PID")) & " AND LEN(ISNULL(Organisation,''))=0"
            ViewState("PRoleID") = NZInt(ExecSQLScalar(strSQL))
        End If

        If NZInt(ViewState("PRoleID")) > 0 Then
            ' Only the info ID and the error text are supplied; every other optional argument is
            ' left out.
            UpdatePersonRoleContact2(ViewState("PRoleID"), , , , , , , , , , , , , , , , , , , , , , , , , , , , , , qafImgPhoto.InfoID, lblError.Text)
            If qafImgPhoto.AttachmentReplacesFileID <> qafImgPhoto.SavedFileID Then
                qafImgPhoto.AttachmentReplacesFileID = qafImgPhoto.SavedFileID
                qafImgPhoto.Text = "Click to replace the photo"
                qafImgPhoto.ImageURL = Request.ApplicationPath & "/iKB/InfoNugget/ExtFunc/ThumbnailAccess.aspx?fileid=" & qafImgPhoto.AttachmentReplacesFileID
            End If
        Else
            lblError.Text &= "Error updating tblCtcRoles records.<br>"
        End If
    End Sub

    ''' <summary>
    ''' Returns 0 unless the year is strictly between 1900 and 9999, and -1 when the text cannot
    ''' convert. Empty day or month become "1", so "1985", "", "" gives "1985-1-1". CDate throws on
    ''' an impossible date such as 31 February, which gives -1. The age itself comes from the
    ''' database function fnCtc_GetAge against GETDATE.
    ''' </summary>
    Private Function Age(Optional ByVal dd As String = "1", Optional ByVal mm As String = "1", Optional ByVal yy As String = "0000") As Integer
        Dim sDate As String
        Dim dDate As Date

        Age = 0
        Try
            If CInt(yy) > 1900 And CInt(yy) < 9999 Then
                sDate = (IIf(Len(yy) > 0, yy, "0000")) & "-" & (IIf(Len(mm) > 0, mm, "1")) & "-" & (IIf(Len(dd) > 0, dd, "1"))
                dDate = CDate(sDate)
                Age = NZInt(ExecSQLScalar("SELECT [dbo].[fnCtc_GetAge] (" & SQLQuotes(sDate, DBType.DBDate) & ",GETDATE())"), 0)
            End If
        Catch ex As Exception
            Age = -1
        End Try
    End Function
End Class
