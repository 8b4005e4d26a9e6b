Imports System.Web.UI.WebControls
Imports System.Diagnostics

Public Class CheckClash
    Inherits System.Web.UI.Page

    Dim StartDate As Date
    Dim EndDate As Date
    Dim RoleIDs As String

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        litClashes.Text = ""

        If Not IsPostBack Then
            'get variables from query string
            ViewState("LRID") = CtcComms.EnsureCurUserHasRole("")
            StartDate = NZDate(Request.QueryString("sdt"), Nothing)
            EndDate = NZDate(Request.QueryString("edt"), Nothing)
            RoleIDs = Request.QueryString("rids")

            'if the following parameters are still blank then ensure that they are set
            If StartDate = Nothing Or EndDate = Nothing Or RoleIDs = "" Then Exit Sub

            'swap start and end dates if they are not correct... this has been seen to happen... 
            'which insicates that there may be a logical error upstream 
            'but I'm concerned that there is something else that may cause this
            If StartDate > EndDate Then
                Dim tmpStart As Object = StartDate
                Dim tmpEnd As Object = EndDate
                swap(tmpStart, tmpEnd)
                StartDate = CDate(tmpStart)
                EndDate = CDate(tmpEnd)
            End If

            'open recordset to store clashes
            LoadData()
        End If

    End Sub

    Private Sub LoadData()

        Dim RoleID As Integer
        Dim RoleIDs() As String
        Dim j As Integer
        Dim ListCode As String
        Dim ThisListCode As String
        Dim ThisLeadName As String

        Dim dt As DataTable
        Dim dr As DataRow
        Dim ThisRoleDisplay As String
        Dim CreeDate As Date
        Dim dtFlag As Integer
        Dim ErrMsg As String

        Dim LoggedRoleID As Integer = NZInt(ViewState("LRID"), 0)

        'get all roles and list of clashes for each role selected
        RoleIDs = Split(Me.RoleIDs, "|")
        For j = 0 To RoleIDs.Length - 1
            'get role id of current role
            ListCode = RoleIDs(j)
            RoleID = NZInt(ListCode, 0)

            If RoleID > 0 Then

                'extract the role's name
                ThisRoleDisplay = ""
                ThisLeadName = ""
                dt = New DataTable

                'check wether we need to get all the information about the event
                If RoleID <> LoggedRoleID Then
                    ErrMsg = ""
                    Call CtcComms.GetCompleteEventCRList2(StartDate, EndDate, RoleID, Nothing, "P", Nothing, Nothing, dt, CtcComms.SecurityModel.ExclusiveToMan_OrOwnerOrRecip, CtcComms.DateFilterType.Default, "tblCtcContact.TargetDate, tblCtcContact.CreatedDate", 500, ErrMsg)
                Else
                    ErrMsg = ""
                    Call CtcComms.GetEventList2(StartDate, EndDate, LoggedRoleID, "P", Nothing, Nothing, dt, "tblCtcContact.ContactID, tblCtcContact.TargetDate, tblCtcContact.EndDate, tblCtcContact.Subject, tblCtcContact.OStatus", "ISNULL(tblCtcContact.TargetDate, tblCtcContact.CreatedDate)", 500, ErrMsg)
                End If

                'code to check whether any clashes occur with the current event
                If dt.Rows.Count > 0 Then
                    Dim toDislpay As String = ""
                    For Each dr In dt.Rows
                        If NZInt(dr.Item("ContactID"), 0) <> NZInt(Request.QueryString("CID"), 0) Then
                            CreeDate = NZDate(dr.Item("TargetDate"), Nothing)
                            Dim RDt As Date = NZDate(dr.Item("EndDate"), Nothing)

                            If LoggedRoleID <> RoleID Then
                                dtFlag = NZInt(dr.Item("ZFlag"), 0)
                                If dtFlag = 1 Then
                                    ThisListCode = Server.HtmlEncode(NZStr(dr.Item("Subject"), ""))
                                Else
                                    ThisListCode = " <SPAN class='privateEvent'>Private</SPAN>"
                                End If
                            Else
                                ThisListCode = Server.HtmlEncode(NZStr(dr.Item("Subject"), ""))
                            End If


                            toDislpay &= "<li>" & Format(CreeDate, "d MMM yy HH:mm") & " - " & Format(RDt, IIf(DateDiff(DateInterval.Day, CreeDate, RDt) = 0, "HH:mm", "d MMM yy HH:mm")) & "<br>" & ThisListCode & "</li>"
                        End If
                    Next
                    If Len(toDislpay) > 0 Then
                        Call GetRoleDetails(RoleID, Nothing, Nothing, Nothing, Nothing, Nothing, ThisRoleDisplay, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, ThisLeadName, _
                            Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, _
                            Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, _
                            Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        litClashes.Text &= "<li>" & Server.HtmlEncode(ThisRoleDisplay) & IIf(Len(ThisLeadName) = 0, "", ", " & Server.HtmlEncode(ThisLeadName)) & "<ul>" & toDislpay & "</ul></li>" & vbCrLf
                    End If
                End If

                'finally, clear the datasets
                dt = Nothing

            End If

        Next

        If Len(litClashes.Text) > 0 Then litClashes.Text = "Adjacent / Overlapping Events:<br><ul>" & litClashes.Text & "</ul>"

    End Sub

    Private Sub swap(ByRef a As Object, ByRef b As Object)
        Dim temp As Object
        temp = a
        a = b
        b = temp
        temp = Nothing
    End Sub

End Class
