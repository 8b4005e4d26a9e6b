Imports iControls
Imports System.Web.UI

Public Class OrganisationDetails
    Inherits System.Web.UI.Page

#Region "Web Form Designer Generated Code"

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Runs on every request: the error label is cleared each time, while the permission checks,
    ''' client handlers and data loading below happen only on the first request for a given PID
    ''' query value.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here

        lblError.Text = ""

        If Not IsPostBack Then
            ' Without view permission, the page emits a script that alerts the user and closes the
            ' top window, then stops before any data is loaded. A missing or non-numeric PID
            ' becomes 0.
            If Not HavePersonPermission(NZInt(Request.QueryString("PID"), 0), Permission.View) Then
                ClientScript.RegisterClientScriptBlock(Me.GetType(), "nopermission", "<script>alert('You do not have permission to view this record.');top.close();</script>")
                Exit Sub
            End If

            ' The edit permission is kept in ViewState so that EnablePartControls can read it
            ' after postbacks; btnSave_Click still asks HavePersonPermission again before saving.
            ViewState("CanEdit") = HavePersonPermission(NZInt(Request.QueryString("PID"), 0), Permission.Edit)

            ' Each editable field sets the hidden hHaveChanged flag to 1 in the browser.
            ' btnSave_Click resets it to 0 after a save.
            txtTitle.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            ' Only the display name also sets hNameChange. DoUpdatePart uses that flag to decide
            ' whether the login record's name must be updated too.
            txtDisplayName.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;document.getElementById('hNameChange').value=1;")
            rblSex.Attributes.Add("onClick", "document.getElementById('hHaveChanged').value=1;")
            ddlBirthdayDD.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            ddlBirthdayMM.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            txtBirthdayYY.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            txtRemarks.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")

            ' If the display name is empty, the user is offered the title as a default: one double
            ' space is collapsed and the ends are trimmed. Returning false cancels the postback.
            ' When a display name is present, nothing is returned and the submit goes ahead.
            btnSave.Attributes.Add("onClick", "closing=0;" & _
                    "if (document.getElementById('txtDisplayName').value == '') {" & _
                        "var strDisplayName = document.getElementById('txtTitle').value;" & _
                        "strDisplayName = strDisplayName.replace('  ',' ').replace(/^\s+/gi,'').replace(/\s+$/gi,'');" & _
                        "if (confirm('Display Name is not entered.\nDo you want to use the default: \'' + strDisplayName + '\'?')) {" & _
                            "document.getElementById('txtDisplayName').value = strDisplayName;" & _
                            "return true;" & _
                        "} else {" & _
                            "document.getElementById('txtDisplayName').focus();" & _
                            "return false;" & _
                        "}" & _
                    "}")

            LoadParticulars(NZInt(Request.QueryString("PID"), 0))

            EnablePartControls()
        End If
        ' Called on every request so the page renders the client postback function for btnSave.
        ClientScript.GetPostBackEventReference(btnSave, btnSave.ID.ToString)
    End Sub

    ''' <summary>
    ''' Fills the form from the stored person record, sets the change-log text, keeps the login ID
    ''' and shows the photo and age. DoUpdatePart calls it again after a successful save.
    ''' </summary>
    Private Sub LoadParticulars(ByVal iPersonID As Integer)
        Dim iAge As Integer
        Dim strDateOfBirthDD, strDateOfBirthMM, sByCreated, sWhenCreated, sLoginID, sByModified, sWhenModified As String
        ' The string locals start as empty strings, so the FindByValue, IsDate and IsNumeric tests
        ' below see "" rather than Nothing for any value the lookup leaves unset.
        Dim strSex As String = ""
        strDateOfBirthDD = ""
        strDateOfBirthMM = ""
        sLoginID = ""
        sByCreated = ""
        sWhenCreated = ""
        sByModified = ""
        sWhenModified = ""

        qafImgPhoto.InfoID = GetPersonInfoID(iPersonID, Nothing)
        GetPersonDetails(iPersonID, txtTitle.Text, _
                                Nothing, Nothing, Nothing, Nothing, txtDisplayName.Text, _
                                strSex, strDateOfBirthDD, strDateOfBirthMM, txtBirthdayYY.Text, _
                                txtRemarks.Text, _
                                sLoginID, sByCreated, sWhenCreated, sByModified, sWhenModified, lblError.Text)
        ' A value is only selected if it exists in the list, because setting SelectedValue to an
        ' absent item throws in ASP.NET.
        If rblSex.Items.FindByValue(strSex) IsNot Nothing Then rblSex.SelectedValue = strSex
        If ddlBirthdayDD.Items.FindByValue(strDateOfBirthDD) IsNot Nothing Then ddlBirthdayDD.SelectedValue = strDateOfBirthDD
        If ddlBirthdayMM.Items.FindByValue(strDateOfBirthMM) IsNot Nothing Then ddlBirthdayMM.SelectedValue = strDateOfBirthMM

        ' If the modified time is a date, the text reads "Modified by …" with that time, otherwise
        ' "Created by …". The user ID comes from sByModified when it is numeric, otherwise from
        ' sByCreated, so sByModified "12" shows user 12's display name.
        hChangeLog.Value = IIf(IsDate(sWhenModified), "Modifi", "Creat") & "ed by " & IGWebAppSecure.Main.GetDisplayName(CInt(IIf(IsNumeric(sByModified), NZInt(sByModified, 0), NZInt(sByCreated, 0)))) & " dtd " & IIf(IsDate(sWhenModified), sWhenModified, sWhenCreated)

        ' A value of 0 means the person has no login, and DoUpdatePart then skips the login
        ' update.
        ViewState("LID") = NZInt(sLoginID, 0)

        ' Starts with the placeholder image; it is replaced below only when a photo file is found.
        qafImgPhoto.ImageUrl = Session("SkinPath") & "/images/draraVel/NoPhoto.gif"
        If qafImgPhoto.InfoID > 0 Then
            ' Searches the person's info record for a file named "Photo" with one of the listed
            ' image extensions. A result above 0 is the file ID used for the thumbnail.
            qafImgPhoto.AttachmentReplacesFileID = iKnowledgeBase.KBAPI.SearchForFileInNugget(qafImgPhoto.InfoID, "Photo", "gif,jpg,jpeg,png,bmp", ",", "")
            If qafImgPhoto.AttachmentReplacesFileID > 0 Then
                qafImgPhoto.Text = "Click to replace the photo"
                qafImgPhoto.ImageUrl = Request.ApplicationPath & "/iKB/InfoNugget/ExtFunc/ThumbnailAccess.aspx?fileid=" & qafImgPhoto.AttachmentReplacesFileID
            End If
        End If

        iAge = Age(ddlBirthdayDD.SelectedValue, ddlBirthdayMM.SelectedValue, txtBirthdayYY.Text)
        ' The age line stays blank when no year is entered or when Age returned its
        ' Integer.MinValue failure value.
        lblAge.Text = CStr(IIf(Len(txtBirthdayYY.Text) > 0 And iAge <> Integer.MinValue, "Current Age: " & CStr(iAge), ""))
    End Sub

    ''' <summary>
    ''' Every editable control and both buttons follow the single CanEdit flag stored at first load.
    ''' </summary>
    Private Sub EnablePartControls()
        txtTitle.Enabled = CBool(ViewState("CanEdit"))
        txtDisplayName.Enabled = CBool(ViewState("CanEdit"))
        rblSex.Enabled = CBool(ViewState("CanEdit"))
        ddlBirthdayDD.Enabled = CBool(ViewState("CanEdit"))
        ddlBirthdayMM.Enabled = CBool(ViewState("CanEdit"))
        txtBirthdayYY.Enabled = CBool(ViewState("CanEdit"))
        txtRemarks.Enabled = CBool(ViewState("CanEdit"))
        btnSave.Visible = CBool(ViewState("CanEdit"))
        btnRevert.Visible = CBool(ViewState("CanEdit"))
    End Sub

    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSave.Click
        ' PartOk is evaluated only when the permission check passes, because AndAlso
        ' short-circuits.
        If HavePersonPermission(NZInt(Request.QueryString("PID"), 0), Permission.Edit) AndAlso PartOk() Then
            DoUpdatePart()

            hHaveChanged.Value = CStr(0)
            If hScript.Value <> "" Then
                ClientScript.RegisterClientScriptBlock(Me.GetType(), "doscript", "<script>" & HttpUtility.JavaScriptStringEncode(hScript.Value, True) & "</script>")
                hScript.Value = ""
            End If
        End If
    End Sub

    ''' <summary>
    ''' Starts as True and turns False on any failed rule, adding a message to lblError for each
    ''' one.
    ''' </summary>
    Private Function PartOk() As Boolean
        PartOk = True
        ' The year may be numeric, empty or the literal "Year", which the first branch accepts.
        If Not IsNumeric(txtBirthdayYY.Text) And Not txtBirthdayYY.Text = "" And Not txtBirthdayYY.Text = "Year" Then
            lblError.Text &= "Invalid birthday year.<br>"
            PartOk = False
        ElseIf IsNumeric(txtBirthdayYY.Text) AndAlso NZInt(txtBirthdayYY.Text, 0) > Year(Now) Then
            lblError.Text &= "WOW! You actually can predict that " & IIf(txtDisplayName.Text = "", "", txtDisplayName.Text) & " is born in Year " & txtBirthdayYY.Text & ".<br>"
            PartOk = False
        End If
    End Function

    Private Sub DoUpdatePart()
        ' Text fields are trimmed before saving, and Nothing is passed for the fields this page
        ' does not edit. Only a result above 0 counts as success.
        If UpdatePersonContact2(NZInt(Request.QueryString("PID"), 0), Trim(txtTitle.Text), Nothing, Nothing, Nothing, Nothing, Trim(txtDisplayName.Text), rblSex.SelectedValue, ddlBirthdayDD.SelectedValue, ddlBirthdayMM.SelectedValue, Trim(txtBirthdayYY.Text), Trim(txtRemarks.Text), Nothing, Nothing, lblError.Text) > 0 Then
            ' The login's display name is updated only when the person has a login and the name
            ' was edited in the browser. hNameChange is cleared only on success, so a later save
            ' tries again.
            If NZInt(ViewState("LID"), 0) > 0 And NZInt(hNameChange.Value, 0) = 1 Then
                If Not IGWebAppSecure.Main.UpdateUser(CStr(ViewState("LID")), txtDisplayName.Text, Nothing, Nothing) Then
                    lblError.Text &= "Error updating tblSecLogins records.<br>"
                Else
                    hNameChange.Value = "0"
                End If
            End If
            ClientScript.RegisterClientScriptBlock(Me.GetType(), "Succ", "<script>alert('Record updated successfully.');</script>")
            ' Reloading shows the stored values and refreshes the change log.
            LoadParticulars(NZInt(Request.QueryString("PID"), 0))
        End If
    End Sub

    Private Sub qafImgPhoto_OnFileUploaded(ByVal sender As Object, ByVal e As EventArgs) Handles qafImgPhoto.OnFileUploaded
        ' After an upload, the control is pointed at the newly saved file so the next upload
        ' replaces it and the thumbnail shows it.
        If qafImgPhoto.AttachmentReplacesFileID <> qafImgPhoto.SavedFileID Then
            qafImgPhoto.AttachmentReplacesFileID = qafImgPhoto.SavedFileID
            qafImgPhoto.Text = "Click to replace the photo"
            qafImgPhoto.ImageUrl = Request.ApplicationPath & "/iKB/InfoNugget/ExtFunc/ThumbnailAccess.aspx?fileid=" & qafImgPhoto.AttachmentReplacesFileID
        End If
    End Sub

    Private Sub qafImgPhoto_OnInfoIDChange(ByVal sender As Object, ByVal e As EventArgs) Handles qafImgPhoto.OnInfoIDChange
        If NZInt(ViewState("PRoleID"), 0) = 0 Then
            ' The role ID is worked out once and cached in ViewState: it is the value GetNextNo2
            ' returns for MIN(RoleID) over this person's roles with no Organisation, less one.
            ' Later InfoID changes on the same page reuse it.
            ViewState("PRoleID") = GetNextNo2("MIN(RoleID)", "tblCtcRoles", "WHERE PersonID = " & NZInt(Request.QueryString("PID"), 0) & " AND Organisation IS NULL") - 1
        End If
        ' Only the final field, the photo control's InfoID as a string, is passed with a value;
        ' every other field is Nothing, and errors are appended to lblError.
        UpdatePersonRoleContact2(CInt(ViewState("PRoleID")), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, CStr(qafImgPhoto.InfoID), lblError.Text)
        If qafImgPhoto.AttachmentReplacesFileID <> qafImgPhoto.SavedFileID Then
            qafImgPhoto.AttachmentReplacesFileID = qafImgPhoto.SavedFileID
            qafImgPhoto.Text = "Click to replace the photo"
            qafImgPhoto.ImageUrl = Request.ApplicationPath & "/iKB/InfoNugget/ExtFunc/ThumbnailAccess.aspx?fileid=" & qafImgPhoto.AttachmentReplacesFileID
        End If
    End Sub

    ''' <summary>
    ''' Returns age in whole years, or Integer.MinValue when the parts cannot form a date.
    ''' </summary>
    Private Function Age(Optional ByVal dd As String = "1", Optional ByVal mm As String = "1", Optional ByVal yy As String = "0000") As Integer
        Dim dtmBegin As Date
        Dim dtmEnd As Date
        Dim strBirthDate As String
        Try
            ' Builds a month/day/year string and substitutes "1" for a missing day or month. A
            ' missing year becomes "0000", which is not a valid Date year, so Parse throws and the
            ' result is MinValue. The text is parsed with the current culture's date rules.
            strBirthDate = IIf(Len(mm) > 0, mm, "1") & "/" & IIf(Len(dd) > 0, dd, "1") & "/" & IIf(Len(yy) > 0, yy, "0000")
            dtmBegin = CDate(Date.Parse(strBirthDate).ToShortDateString)
            dtmEnd = Date.Today
            'Compare month
            Select Case Month(dtmBegin)
                Case Is < Month(Date.Today) ' Month of birth is before the current month.
                    ' DateDiff with "YYYY" counts calendar-year boundaries crossed. A birth month
                    ' earlier in the year means this year's birthday has already passed, so that
                    ' count is the age.
                    Age = CInt(DateDiff("YYYY", dtmBegin, Now))
                Case Month(dtmEnd)  ' Month of birth is the same as the current month.
                    Select Case Day(dtmBegin)
                        Case Is < Day(dtmEnd)   ' Birth day has already happend this month.
                            Age = CInt(DateDiff("YYYY", dtmBegin, Now))
                        Case Day(dtmEnd)    ' Today is the person's birthday.
                            Age = CInt(DateDiff("YYYY", dtmBegin, Now))
                        Case Is > Day(dtmEnd)   ' Birth day has yet to happen this month.
                            ' For a birthday on day 15 of the current month when today is day 10,
                            ' a year difference of 34 becomes an age of 33.
                            Age = CInt(DateDiff("YYYY", dtmBegin, Now) - 1)
                    End Select
                Case Is > Month(dtmEnd) '  Month of birth is after the current month.
                    ' When the birthday falls in a later month, it has not come yet this year, so
                    ' one is subtracted.
                    Age = CInt(DateDiff("YYYY", dtmBegin, Now) - 1)
            End Select
        Catch ex As Exception
            ' Any parse or conversion failure, including non-numeric text such as "Year", ends up
            ' here.
            Age = Integer.MinValue
        End Try
    End Function

End Class
