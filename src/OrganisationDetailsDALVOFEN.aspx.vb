Option Strict Off
Imports System.Web.UI

Public Class OrganisationDetailsDALVOFEN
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

    ' People tab: Organisation particulars

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        lblError.Text = ""
        ' Permission checks and control setup run only on the first request; on postbacks the
        ' controls keep their state through ViewState, and DoUpdatePart repeats the edit check
        ' itself.
        If Not IsPostBack Then
            ' The login ID and the PID query value are each turned into integers with 0 as the
            ' fallback, so a missing or non-numeric PID reaches the check as 0. On refusal the
            ' page shows an alert, closes the top window and loads nothing.
            If Not CanAccessPerson(NZInt(IGWebAppSecure.Main.GetCurrentLoginID(), 0), NZInt(Request.QueryString("PID"), 0), Permission.View) Then
                Me.ClientScript.RegisterClientScriptBlock(Me.GetType(), "nopermission", "<script>alert('You do not have permission to view this record.');top.close();</script>")
                Exit Sub
            End If

            ' The edit right is kept in ViewState so EnablePartControls can read it on this
            ' request and the next ones without asking again; it must be set before
            ' EnablePartControls runs below.
            Me.ViewState("CanEdit") = CanAccessPerson(NZInt(IGWebAppSecure.Main.GetCurrentLoginID(), 0), NZInt(Request.QueryString("PID"), 0), Permission.Edit)

            ' Any edit sets the hidden hHaveChanged flag, which btnSave_Click puts back to 0 after
            ' saving.
            txtLastName.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            ' Only a display-name edit also raises hNameChange, which DoUpdatePart reads to decide
            ' whether the linked login's name must change too.
            txtDisplayName.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;document.getElementById('hNameChange').value=1;")
            txtID.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")

            ' Before posting, a blank Display Name is offered the last name as a default: the
            ' first double space becomes one and the ends are trimmed, so "Smith  Co " becomes
            ' "Smith Co". Declining returns false, which cancels the postback and puts focus on
            ' the field.
            btnSave.Attributes.Add("onClick", "closing=0;if (document.getElementById('txtDisplayName').value == '') {var strDisplayName = document.getElementById('txtLastName').value;strDisplayName = strDisplayName.replace('  ',' ').replace(/^\s+/gi,'').replace(/\s+$/gi,'');if (confirm('Display Name is not entered.\nDo you want to use the default: \'' + strDisplayName + '\'?')) {document.getElementById('txtDisplayName').value = strDisplayName;return true;} else {document.getElementById('txtDisplayName').focus();return false;}}")

            LoadParticulars(NZInt(Request.QueryString("PID"), 0))
            EnablePartControls()
        End If
        ' Registers btnSave as a postback target on every request, postbacks included.
        Me.ClientScript.GetPostBackEventReference(btnSave, btnSave.ID.ToString)
    End Sub

    ''' <summary>
    ''' The text boxes and lblError.Text go straight into GetPersonDetails2 as arguments, together
    ''' with local strings that are read afterwards to build the change log and the stored login ID.
    ''' </summary>
    Private Sub LoadParticulars(ByVal iPersonID As Integer)
        Dim strKeyType As String = ""
        Dim strLastName, strDisplayName, strID As String
        Dim strLastUpdateUserID, strCreateUserID As String
        Dim strLastUpdateDate, strCreateDate As String
        Dim strCreateBy, strLastUpdateBy As String
        strID = ""

        strLastName = ""
        strDisplayName = ""
        strLastUpdateUserID = ""
        strCreateUserID = ""
        strLastUpdateDate = ""
        strCreateDate = ""
        strCreateBy = ""
        strLastUpdateBy = ""

        ' InfoID is set first because the photo lookup below runs only when it is positive.
        qafImgPhoto.InfoID = GetPersonInfoID(iPersonID)

        GetPersonDetails2(iPersonID, strID, , , txtLastName.Text, , txtDisplayName.Text, strLastName, strDisplayName, strCreateBy, ,
                        , strLastUpdateBy, strCreateUserID, strCreateDate, strLastUpdateUserID, strLastUpdateDate, , txtID.Text,
                        strKeyType, lblError.Text)

        ' The wording and date follow whether strLastUpdateDate is a date, but the user follows
        ' whether strLastUpdateUserID is numeric. For example, update user "12" with an empty
        ' update date gives "Created by <name of user 12> dtd <create date>".
        hChangeLog.Value = CStr(IIf(IsDate(strLastUpdateDate), "Modifi", "Creat") & "ed by " & IGWebAppSecure.Main.GetDisplayName(CInt(IIf(IsNumeric(strLastUpdateUserID), NZInt(strLastUpdateUserID, 0), NZInt(strCreateUserID, 0)))) & " dtd " & IIf(IsDate(strLastUpdateDate), strLastUpdateDate, strCreateDate))

        'Store LoginID to viewstate
        Me.ViewState("LID") = NZInt(strLastUpdateBy, 0)

        ' A placeholder image is shown unless a photo file is found below.
        qafImgPhoto.ImageUrl = Session("SkinPath") & "/images/draraVel/NoPhoto.gif"
        If qafImgPhoto.InfoID > 0 Then
            ' Looks in item InfoID for a "Photo" file with one of the comma-separated extensions.
            ' A positive result is both the thumbnail shown and the file that the next upload
            ' replaces.
            qafImgPhoto.AttachmentReplacesFileID = iKnowledgeBase.KBAPI.SearchForFileInNugget(qafImgPhoto.InfoID, "Photo", "gif,jpg,jpeg,png,bmp", ",")
            If qafImgPhoto.AttachmentReplacesFileID > 0 Then
                ' An existing photo is found
                qafImgPhoto.Text = "Click to replace the photo"
                qafImgPhoto.ImageUrl = Request.ApplicationPath & "/iKB/InfoNugget/ExtFunc/ThumbnailAccess.aspx?fileid=" & CStr(qafImgPhoto.AttachmentReplacesFileID)
            End If
        End If

        ' A key type of "X" is shown as "Unrecognised ID no"; any other value is shown as it is.
        LblEntityKeyType.Text = CStr(IIf(Trim(strKeyType) = "X", "Unrecognised ID no", strKeyType))
    End Sub

    ''' <summary>
    ''' All edit controls follow the one CanEdit flag. If the flag was never stored, CBool(Nothing)
    ''' is False, so the fields are disabled and the buttons hidden.
    ''' </summary>
    Private Sub EnablePartControls()
        txtLastName.Enabled = CBool(Me.ViewState("CanEdit"))
        txtDisplayName.Enabled = CBool(Me.ViewState("CanEdit"))
        txtID.Enabled = CBool(Me.ViewState("CanEdit"))
        btnSave.Visible = CBool(Me.ViewState("CanEdit"))
        btnRevert.Visible = CBool(Me.ViewState("CanEdit"))
    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        DoUpdatePart()
        hHaveChanged.Value = CStr(0)
        If hScript.Value <> "" Then
            ' After saving, the posted text goes into the page as an encoded string, not as script to run
            Me.ClientScript.RegisterClientScriptBlock(Me.GetType(), "doscript", "<script>" & HttpUtility.JavaScriptStringEncode(hScript.Value, True) & "</script>")
            hScript.Value = ""
        End If
    End Sub

    ''' <summary>
    ''' The PID is read from the query string again, and the edit right is checked again on the
    ''' server, on every save.
    ''' </summary>
    Private Sub DoUpdatePart()
        Dim iPersonID As Integer
        Dim strLastName, strDisplayName, strID, strKeyType As String

        iPersonID = NZInt(Request.QueryString("PID"), 0)
        If Not CanAccessPerson(NZInt(IGWebAppSecure.Main.GetCurrentLoginID(), 0), iPersonID, Permission.Edit) Then
            lblError.Text &= "You do not have permission to edit this record.<br>"
            Exit Sub
        End If
        strLastName = Trim(txtLastName.Text)
        strDisplayName = Trim(txtDisplayName.Text)
        ' A blank ID is sent as a single space rather than an empty string, and the key type is
        ' handled the same way.
        strID = CStr(IIf(Len(Trim(txtID.Text)) > 0, Trim(txtID.Text), " "))
        strKeyType = CStr(IIf(Len(txtID.Text) > 0, GetEntityKeyType(Trim(txtID.Text)), " "))

        Dim i As Integer
        i = UpdatePersonContact(iPersonID,  ,  ,  , strLastName,  , strDisplayName,  ,  ,
                            ,  ,  ,  ,  , , strID, strKeyType, lblError.Text)
        ' Only a positive return counts as success. Otherwise the messages UpdatePersonContact
        ' added to lblError stay on the page and nothing is reloaded.
        If i > 0 Then
            ' The login name is synced only when the person has a linked login (LID > 0, stored by
            ' LoadParticulars) and the display name was edited. hNameChange is cleared only when
            ' UpdateUser succeeds, so the next save tries again.
            If NZInt(Me.ViewState("LID"), 0) > 0 And NZInt(hNameChange.Value, 0) = 1 Then
                If Not IGWebAppSecure.Main.UpdateUser(Me.ViewState("LID"), txtDisplayName.Text, Nothing, Nothing) Then
                    lblError.Text &= "Error updating tblSecLogins records.<br>"
                Else
                    hNameChange.Value = "0"
                End If
            End If

            Me.ClientScript.RegisterClientScriptBlock(Me.GetType(), "Succ", "<script>alert('Record updated successfully.');</script>")
            ' Reloading refreshes the change log and LID so they reflect the saved record.
            LoadParticulars(NZInt(Request.QueryString("PID"), 0))
        End If
    End Sub

    Private Sub qafImgPhoto_OnFileUploaded(sender As Object, e As EventArgs) Handles qafImgPhoto.OnFileUploaded
        ' A newly saved file that differs from the current one becomes both the thumbnail and the
        ' file the next upload replaces.
        If qafImgPhoto.AttachmentReplacesFileID <> qafImgPhoto.SavedFileID Then
            ' Replace the existing photo with the new photo
            qafImgPhoto.AttachmentReplacesFileID = qafImgPhoto.SavedFileID
            qafImgPhoto.Text = "Click to replace the photo"
            qafImgPhoto.ImageUrl = Request.ApplicationPath & "/iKB/InfoNugget/ExtFunc/ThumbnailAccess.aspx?fileid=" & CStr(qafImgPhoto.AttachmentReplacesFileID)
        End If
    End Sub

    Private Sub qafImgPhoto_OnInfoIDChange(sender As Object, e As EventArgs) Handles qafImgPhoto.OnInfoIDChange
        ' Update tblCtcRoles with the new infoID value
        If NZInt(Me.ViewState("PRoleID"), 0) = 0 Then
            ' The role is looked up once and cached in ViewState: the lowest RoleID among the
            ' person's roles with an empty Organisation. A result of 0 means no such role, which
            ' leads to the error message below.
            Me.ViewState("PRoleID") = NZInt(ExecSQLScalar("SELECT TOP 1 MIN(RoleID) FROM tblCtcRoles WHERE PersonID = " & NZInt(Request.QueryString("PID"), 0) & " AND LEN(ISNULL(Organisation,''))=0", 240, False), 0)
        End If

        If NZInt(Me.ViewState("PRoleID"), 0) > 0 Then
            ' Only the new InfoID and the error text are supplied; every other argument is left
            ' out.
            UpdatePersonRoleContact2(Me.ViewState("PRoleID"), , , , , , , , , ,
                                     , , , , , , , , , ,
                                     , , , , , , , , , , CStr(qafImgPhoto.InfoID), lblError.Text)
            If qafImgPhoto.AttachmentReplacesFileID <> qafImgPhoto.SavedFileID Then
                ' Replace the existing photo with the new photo
                qafImgPhoto.AttachmentReplacesFileID = qafImgPhoto.SavedFileID
                qafImgPhoto.Text = "Click to replace the photo"
                qafImgPhoto.ImageUrl = Request.ApplicationPath & "/iKB/InfoNugget/ExtFunc/ThumbnailAccess.aspx?fileid=" & CStr(qafImgPhoto.AttachmentReplacesFileID)
            End If
        Else
            lblError.Text &= "Error updating tblCtcRoles records.<br>"
        End If
    End Sub

End Class
