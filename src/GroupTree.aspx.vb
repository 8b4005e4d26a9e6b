Imports System.Web
Imports GlobalSearch.GSSearch

''' <summary>
''' Code-behind for a page that shows contact groups as a tree. Master group admins can drag groups
''' onto new parents, delete them or delink them. The page also runs a keyword search over groups.
''' The expanded nodes and the last selected node are kept per login in a cookie and mirrored in two
''' hidden fields.
''' </summary>
Public Class GroupTree
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Set when a search produced results, so PreRender does not register the node-selection script
    ''' over the search navigation.
    ''' </summary>
    Private DoingSearch As Boolean
    ''' <summary>
    ''' Set for requests that only carry tree state in the query string; PreRender then skips
    ''' selecting a node because no tree was built.
    ''' </summary>
    Private SavingCookieOnly As Boolean
    ''' <summary>
    ''' Child-group rows (GroupName, GroupID, ParentGroupID, CanMove, CanDelete) loaded once by
    ''' GenTree and filtered by GenLayer for each parent.
    ''' </summary>
    Private dtAllNodes As DataTable
    ''' <summary>
    ''' Expanded-node list from before the rebuild, in the form "|id|id|", which GenTree and
    ''' GenLayer check each new node against.
    ''' </summary>
    Private strExpandedNodes As String

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        lblError.Text = ""

        If Not IsPostBack Then
            ' The admin toolbar is shown, and drag-and-drop enabled, only when the current login
            ' is a master group admin.
            divControl.Attributes("style") = IIf(iCtcGroupRoles.IsMasterGroupAdmin(IGWebAppSecure.GetCurrentLoginID), "padding-left:6px;", "DISPLAY: none;")
            rtvGroups.DragAndDrop = IIf(iCtcGroupRoles.IsMasterGroupAdmin(IGWebAppSecure.GetCurrentLoginID), True, False)

            ' EPN and LSN in the query string mean the request only saves tree state: the values
            ' go straight into the cookie and no tree is generated.
            If Len(Request.QueryString("EPN") & Request.QueryString("LSN")) > 0 Then
                SavingCookieOnly = True
                GroupTreeState(Request.QueryString("EPN"), Request.QueryString("LSN"), True)
            Else
                ' Client-side guard so a link styled 'Disabled' does not post back; the server
                ' handlers still check admin rights themselves.
                lbnDelete.Attributes.Add("onclick", "if (this.className == 'Disabled') return false;")
                lbnDelink.Attributes.Add("onclick", "if (this.className == 'Disabled') return false;")

                LoadCSS()
                LoadFields()
                ' Loads the cookie into the hidden fields before GenTree reads hExpandedNodes, so
                ' the tree opens as the user left it.
                GroupTreeState(hExpandedNodes.Value, hLastSelectedNode.Value)
                GenTree()
            End If
        Else
            ' On postback the hidden fields hold the client's current state, which is saved to the
            ' cookie; the tree itself is rebuilt only by event handlers that call GenTree.
            GroupTreeState(hExpandedNodes.Value, hLastSelectedNode.Value, True)
        End If
    End Sub

    ''' <summary>
    ''' Reads or writes the per-login "GroupTree" cookie. Because the parameters are ByRef, passing
    ''' the hidden-field properties lets the read branch copy the cookie values back into them. When
    ''' no cookie exists, the read branch leaves the arguments unchanged.
    ''' </summary>
    Private Sub GroupTreeState(ByRef ExpandedNodes As String, ByRef LastSelectedNode As String, Optional ByVal Save As Boolean = False)
        On Error Resume Next

        Dim Cookie As HttpCookie = Request.Cookies("GroupTree" & IGWebAppSecure.GetCurrentLoginID)
        Dim New_Cookie As Boolean

        ' Saving reuses the request cookie when present and sets it on the response, or creates
        ' and adds a new one; the 50-year expiry keeps the state across sessions.
        If Save Then
            If Cookie Is Nothing Then
                Cookie = New HttpCookie("GroupTree" & IGWebAppSecure.GetCurrentLoginID)
                New_Cookie = True
            End If

            Cookie.Values("ExpandedNodes") = ExpandedNodes
            Cookie.Values("LastSelectedNode") = LastSelectedNode
            Cookie.Expires = Date.Now.AddYears(50)

            If New_Cookie Then
                Response.Cookies.Add(Cookie)
            Else
                Response.Cookies.Set(Cookie)
            End If
        Else
            If Not Cookie Is Nothing Then
                ExpandedNodes = Cookie.Values("ExpandedNodes")
                LastSelectedNode = Cookie.Values("LastSelectedNode")
            End If
        End If

        Cookie = Nothing
    End Sub
    Private Sub LoadCSS()
        ' Builds stylesheet links from the session's skin path, so the page follows the user's
        ' selected skin.
        litCSS.Text = "<LINK href=""" & Session("SkinPath") & "/CSS/BizCube.css"" type=""text/css"" rel=""stylesheet"">" & vbCrLf & vbTab & vbTab & _
                      "<LINK href=""" & Session("SkinPath") & "/CSS/iGlobalSearch/GlobalSearch.css"" type=""text/css"" rel=""stylesheet"">" & vbCrLf & vbTab & vbTab & _
                      "<LINK href=""" & Session("SkinPath") & "/CSS/iGlobalSearch/QuickSearch.css"" type=""text/css"" rel=""stylesheet"">" & vbCrLf & vbTab & vbTab & _
                      "<LINK href=""" & Session("SkinPath") & "/CSS/tables.css"" type=""text/css"" rel=""stylesheet"">"
    End Sub

    Private Sub GenTree()
        Dim strSQL As String
        Dim objDR As DataRow
        Dim objNode As Telerik.WebControls.RadTreeNode
        Dim dtAllGroups As DataTable

        ' Keeps the previous expanded list, then restarts the hidden field at "|" so only nodes
        ' that still exist are written back. Example: with "|3|7|" stored and only group 7
        ' present, the field ends as "|7|".
        strExpandedNodes = hExpandedNodes.Value
        hExpandedNodes.Value = "|"

        ' Root groups are those never listed as a child in the hierarchy. CanMove is 1 when the
        ' group is no one's parent. CanDelete is 1 when it is also not tied to a role tag.
        strSQL = "SELECT G.GroupName, G.GroupID, CASE WHEN CM.GroupID IS NULL THEN 1 ELSE 0 END AS CanMove, CASE WHEN CM.GroupID IS NULL AND CE.GroupID IS NULL THEN 1 ELSE 0 END AS CanDelete FROM tblCtcGroups G LEFT OUTER JOIN (SELECT Distinct ParentGroupID AS GroupID FROM tblCtcGroupHierarchy) CM ON G.GroupID = CM.GroupID LEFT OUTER JOIN (SELECT DISTINCT GroupID FROM tblCtcGroupRoles GR INNER JOIN tblCtcRoleTags RT ON GR.TagName = RT.TagName) CE ON CE.GroupID = G.GroupID WHERE G.GroupID NOT IN (SELECT DISTINCT ChildGroupID FROM tblCtcGroupHierarchy) ORDER BY G.GroupName"
        dtAllGroups = New DataTable
        If ExecSQLDR(strSQL, dtAllGroups) > 0 Then
            rtvGroups.Nodes.Clear()

            ' The role list is wrapped in parentheses for the SQL IN clause, so a length of 2 or
            ' less, i.e. "()", means the user has no roles.
            Dim strAllRoleIDs As String = "(" & _GetAllRoleIDs(IGWebAppSecure.GetCurrentLoginID) & ")"
            If Len(strAllRoleIDs) > 2 Then
                ' Child rows are limited to groups the user's roles (or role -1) reach through the
                ' layout or role-access tables. Groups whose type is listed under the
                ' HideGroupType lookup are left out.
                strSQL = "SELECT G.GroupName, G.GroupID, GH.ParentGroupID, CASE WHEN CM.GroupID IS NULL THEN 1 ELSE 0 END AS CanMove, CASE WHEN CM.GroupID IS NULL AND CE.GroupID IS NULL THEN 1 ELSE 0 END AS CanDelete FROM tblCtcGroups G INNER JOIN tblCtcGroupHierarchy GH ON G.GroupID = GH.ChildGroupID LEFT OUTER JOIN tblCtcLookup HideGrp ON G.GroupType=HideGrp.LookupKey AND HideGrp.LookupCat=N'HideGroupType' LEFT OUTER JOIN (SELECT Distinct ParentGroupID AS GroupID FROM tblCtcGroupHierarchy) CM ON G.GroupID = CM.GroupID LEFT OUTER JOIN (SELECT DISTINCT GroupID FROM tblCtcGroupRoles GR INNER JOIN tblCtcRoleTags RT ON GR.TagName = RT.TagName) CE ON CE.GroupID = G.GroupID WHERE G.GroupID IN (SELECT DISTINCT tblCtcGroupsLayout.ParentGroupID FROM tblCtcRoleGDA INNER JOIN tblCtcGroupsLayout ON tblCtcRoleGDA.GroupID = tblCtcGroupsLayout.ChildGroupID WHERE (tblCtcRoleGDA.RoleID IN " & strAllRoleIDs & " OR tblCtcRoleGDA.RoleID=-1) UNION SELECT GroupID FROM tblCtcRoleGDA WHERE (tblCtcRoleGDA.RoleID IN " & strAllRoleIDs & " OR tblCtcRoleGDA.RoleID=-1)) AND HideGrp.LookupKey IS NULL ORDER BY G.GroupName"
            Else
                ' With no roles the response is replaced by a message and the tree stays cleared.
                Response.Clear()
                Response.Write("Current user identity does not have any Roles - please check with your administrator!")
                Exit Sub
            End If
            ExecSQLDR(strSQL, dtAllNodes)

            For Each objDR In dtAllGroups.Rows
                objNode = New Telerik.WebControls.RadTreeNode(NZStr(objDR("GroupName")), CStr(NZInt(objDR("GroupID"))))
                If InStr(strExpandedNodes, "|" & objNode.Value & "|") > 0 Then
                    objNode.Expanded = True
                    hExpandedNodes.Value &= objNode.Value & "|"
                End If
                ' Category carries the CanDelete flag (1 or 0), which the client can use to enable
                ' or disable the delete link.
                objNode.Category = NZInt(objDR("CanDelete"))
                objNode.DragEnabled = True
                objNode.DropEnabled = True
                rtvGroups.Nodes.Add(objNode)
                ' Recursively attaches the root's descendants from dtAllNodes.
                GenLayer(objNode)
                objNode = Nothing
            Next

            ' Defaults the selection to the first root so PreRender always has a node value to
            ' select.
            If hLastSelectedNode.Value = "" Then hLastSelectedNode.Value = rtvGroups.Nodes(0).Value
        End If
    End Sub
    ''' <summary>
    ''' Recursive: each call adds the parent's children, sorted by GroupName, then recurses into
    ''' each child. Recursion stops at groups that have no rows with their ID as ParentGroupID.
    ''' </summary>
    Private Sub GenLayer(ByRef ParentNode As Telerik.WebControls.RadTreeNode)
        Dim objNode As Telerik.WebControls.RadTreeNode
        Dim ChildNode() As DataRow

        ChildNode = dtAllNodes.Select("ParentGroupID = " & ParentNode.Value, "GroupName")
        Dim lCtr As Integer
        For lCtr = 0 To ChildNode.Length - 1
            Dim rCD As DataRow = ChildNode(lCtr)

            ' Columns are read by position from the child query: 0 is GroupName, 1 is GroupID, and
            ' index 4 below is CanDelete.
            objNode = New Telerik.WebControls.RadTreeNode(NZStr(rCD(0)), CStr(NZInt(rCD(1))))
            If InStr(strExpandedNodes, "|" & objNode.Value & "|") > 0 Then
                objNode.Expanded = True
                hExpandedNodes.Value &= objNode.Value & "|"
            End If
            objNode.Category = NZInt(rCD(4))
            objNode.DragEnabled = True
            objNode.DropEnabled = True
            ParentNode.Nodes.Add(objNode)
            GenLayer(objNode)
            objNode = Nothing
        Next
    End Sub

    Private Sub rtvGroups_NodeDrop(ByVal o As Object, ByVal e As Telerik.WebControls.RadTreeNodeEventArgs) Handles rtvGroups.NodeDrop
        Dim objSelNode As Telerik.WebControls.RadTreeNode

        ' With zero or one selected node only the dragged node moves; with several, each selected
        ' node is moved onto the destination.
        If e.SourceDragNode.TreeView.SelectedNodes.Count <= 1 Then
            DoDragDrop(e.SourceDragNode, e.DestDragNode)
        ElseIf e.SourceDragNode.TreeView.SelectedNodes.Count > 1 Then
            For Each objSelNode In e.SourceDragNode.TreeView.SelectedNodes
                DoDragDrop(objSelNode, e.DestDragNode)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Moves a group by removing its link to the current parent and linking it under the
    ''' destination. Root nodes have no parent link to remove.
    ''' </summary>
    Private Sub DoDragDrop(ByRef SourceNode As Telerik.WebControls.RadTreeNode, ByRef DestNode As Telerik.WebControls.RadTreeNode)
        If Not SourceNode.Parent Is Nothing Then
            ' Dropping onto the node's current parent would change nothing, so it returns before
            ' touching the hierarchy.
            If DestNode.Value = SourceNode.Parent.Value Then Exit Sub

            DeleteGroupHierarchy(SourceNode.Parent.Value, SourceNode.Value, lblError.Text)
        End If

        ' The tree is regenerated only when the new hierarchy row was created, which also
        ' refreshes CanMove and CanDelete flags.
        If CreateGroupHierarchy(DestNode.Value, SourceNode.Value, Nothing) > 0 Then
            GenTree()
        End If
    End Sub

    ''' <summary>
    ''' Walks from the last node toward the first, comparing each node's text case-insensitively
    ''' with its predecessor. It stops at the first pair already in order, because setting lCtr to 0
    ''' ends the loop after Next.
    ''' </summary>
    Private Sub BubbleSortReverseNodes(ByRef Nodes As Telerik.WebControls.RadTreeNodeCollection)
        Dim lCtr As Integer
        For lCtr = Nodes.Count - 1 To 1 Step -1
            If lCtr > 0 Then
                If StrComp(Nodes(lCtr).Text, Nodes(lCtr - 1).Text, CompareMethod.Text) < 0 Then
                    Swap(NZStr(Nodes(lCtr).Text), NZStr(Nodes(lCtr - 1).Text))
                    Swap(NZStr(Nodes(lCtr).Value), NZStr(Nodes(lCtr - 1).Value))
                    Swap(NZStr(Nodes(lCtr).Category), NZStr(Nodes(lCtr - 1).Category))
                    Swap(NZBool(Nodes(lCtr).DragEnabled), NZBool(Nodes(lCtr - 1).DragEnabled))
                    Swap(NZBool(Nodes(lCtr).DropEnabled), NZBool(Nodes(lCtr - 1).DropEnabled))
                Else
                    lCtr = 0
                End If
            End If
        Next
    End Sub
    Private Sub lbnRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbnRefresh.Click
        GenTree()
    End Sub
    Protected Sub lbnRebuild_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbnRebuild.Click
        ' Runs the stored procedure that rebuilds role group access, then regenerates the tree so
        ' visibility reflects the new permissions.
        ExecSQLNonQuery("EXEC dbo.spCtc_RebuildAllRGDA;")
        lblError.Text = "Permissions have been rebuilt."
        GenTree()
    End Sub
    Private Sub lbnDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbnDelete.Click
        Dim objNode As Telerik.WebControls.RadTreeNode

        ' Server-side admin check, needed because the hidden toolbar alone does not stop a posted
        ' event.
        If Not iCtcGroupRoles.IsMasterGroupAdmin(IGWebAppSecure.GetCurrentLoginID) Then Exit Sub

        If rtvGroups.SelectedNodes.Count > 0 Then
            For Each objNode In rtvGroups.SelectedNodes
                ' A node leaves the displayed tree only when DeleteGroup reports success; failures
                ' leave it and write to lblError.
                If DeleteGroup(objNode.Value, lblError.Text) > 0 Then
                    objNode.Owner.Nodes.Remove(objNode)
                End If
            Next
        End If
    End Sub
    Private Sub lbnDelink_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbnDelink.Click
        Dim intParentGroupID As Integer
        Dim intGroupID As Integer
        Dim objTempNode As Telerik.WebControls.RadTreeNode
        Dim objNode As Telerik.WebControls.RadTreeNode

        If Not iCtcGroupRoles.IsMasterGroupAdmin(IGWebAppSecure.GetCurrentLoginID) Then Exit Sub

        If rtvGroups.SelectedNodes.Count > 0 Then
            For Each objNode In rtvGroups.SelectedNodes
                ' A root node has no parent, so 0 is passed as its parent group ID.
                If objNode.Parent Is Nothing Then
                    intParentGroupID = 0
                Else
                    intParentGroupID = objNode.Parent.Value
                End If
                intGroupID = objNode.Value

                If DeleteGroupHierarchy(intParentGroupID, intGroupID, lblError.Text) > 0 Then
                    ' On success a copy with the same text, ID and delete flag is added at root
                    ' level and the original is removed. The copy has no child nodes until the
                    ' next GenTree.
                    objTempNode = New Telerik.WebControls.RadTreeNode(objNode.Text, objNode.Value)
                    objTempNode.Category = objNode.Category
                    objTempNode.DragEnabled = True
                    objTempNode.DropEnabled = True
                    rtvGroups.Nodes.Add(objTempNode)
                    objTempNode = Nothing
                    objNode.Owner.Nodes.Remove(objNode)
                End If
            Next
        End If
    End Sub
#Region "Search"
    Private Sub btnSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSearch.Click
        Dim intSearchID As Integer
        ' GenerateSearchString reports problems through lblError, so any text there stops the
        ' search before a search ID is created.
        Dim strCriteria As String = GenerateSearchString(txtSearch.Text, lblError.Text)

        If Len(lblError.Text) > 0 Then Exit Sub

        intSearchID = GenerateSearchID(strCriteria, "tblGlobalSearch", lblError.Text)
        If intSearchID > 0 Then
            ' Searches the "CtcGr" module for full matches, limited to the fields ticked in
            ' cblFields and passed as one "|"-joined string.
            DoSearch(intSearchID, strCriteria, "CtcGr", MatchType.Matches, cblFields.SelectedValues("|"))
            If Len(lblError.Text) > 0 Then Exit Sub
        End If
    End Sub
    ''' <summary>
    ''' Search settings come from tblMainLookup rows whose LookupCat is the module name; each
    ''' LookupKey names one setting and its Description holds the value.
    ''' </summary>
    Private Sub DoSearch(ByVal SearchID As Integer, ByVal SearchString As String, ByVal ModName As String, Optional ByVal Matching As MatchType = 0, Optional ByVal SearchScope As String = Nothing)
        Dim dtKeys As DataTable
        Dim objR As DataRow

        dtKeys = New DataTable
        ExecSQLDR("SELECT LookupKey, Description FROM tblMainLookup WHERE LookupCat = " & SQLQuotes(ModName, DBType.DBStringN), dtKeys)

        ' With no settings rows the search cannot be configured, so an error is appended instead.
        If dtKeys.Rows.Count > 0 Then
            Dim strKey1, strKey2, strKey3, strKey4, strKey5, strKey6, strKey7, strKey8 As String
            Dim strView As String
            Dim strTable As String
            Dim strSearchCat As String
            Dim strTblSec As String
            Dim strTblSecOn As String
            Dim strFKey1, strFKey2, strFKey3 As String
            Dim strTarName As String = "Target"

            strKey1 = ""
            strKey2 = ""
            strKey3 = ""
            strView = ""
            strTable = ""
            strSearchCat = ""
            strTblSec = ""
            strTblSecOn = ""
            strFKey1 = ""
            strFKey2 = ""
            strFKey3 = ""

            For Each objR In dtKeys.Rows
                ' Keys are matched case-insensitively. Unknown keys are ignored, and a setting
                ' with no row stays an empty string.
                Select Case UCase(NZStr(objR("LookupKey"), ""))
                    Case "KEY1"
                        strKey1 = NZStr(objR("Description"), "")
                    Case "KEY2"
                        strKey2 = NZStr(objR("Description"), "")
                    Case "KEY3"
                        strKey3 = NZStr(objR("Description"), "")
                    Case "VIEW"
                        strView = NZStr(objR("Description"), "")
                    Case "TBLLOOKUP"
                        strTable = NZStr(objR("Description"), "")
                    Case "SEARCHCAT"
                        strSearchCat = NZStr(objR("Description"), "")
                    Case "TBLSEC"
                        strTblSec = NZStr(objR("Description"), "")
                    Case "TBLSECON"
                        strTblSecOn = NZStr(objR("Description"), "")
                    Case "FKEY1"
                        strFKey1 = NZStr(objR("Description"), "")
                    Case "FKEY2"
                        strFKey2 = NZStr(objR("Description"), "")
                    Case "FKEY3"
                        strFKey3 = NZStr(objR("Description"), "")
                End Select
            Next

            If GenerateResult(SearchID, SearchString, "tblGlobalSearchResult", strTable, strSearchCat, ModName, strKey1, strKey2, strKey3, strTblSec, strTblSecOn, strFKey1, strFKey2, strFKey3, strTarName, ConnStr, lblError.Text, Matching, SearchScope) > 0 Then
                ' When results exist, client script loads GroupResult.aspx for this search ID into
                ' the page's frame. DoingSearch then keeps PreRender from re-selecting a tree
                ' node.
                Page.ClientScript.RegisterClientScriptBlock(Me.GetType(), "iFrNavScript", "window.iFrNav(""GroupResult.aspx?SID=" & SearchID & """);", True)
                DoingSearch = True
            Else
                lblError.Text = "No result found."
            End If
        Else
            lblError.Text &= "Error loading " & ModName & " search settings."
        End If
    End Sub
    Private Sub LoadFields()
        ' Field choices come from the lookup category named by the CtcGr/SearchCat row. Each
        ' LookupKey is "number|label", split at the first "|"; for example "3|Name" gives value 3
        ' and text "Name", ordered by the number.
        cblFields.SQLString = "SELECT CAST(SUBSTRING(t1.LookupKey,1,CHARINDEX('|',t1.LookupKey)-1) AS INTEGER) AS dvf, SUBSTRING(t1.LookupKey,CHARINDEX('|',t1.LookupKey)+1,LEN(t1.LookupKey)-CHARINDEX('|',t1.LookupKey)) AS dtf FROM tblMainLookup t1 INNER JOIN tblMainLookup t2 ON t1.LookupCat = t2.Description WHERE t2.LookupCat = 'CtcGr' AND t2.LookupKey = 'SearchCat' ORDER BY dvf"
        cblFields.ConnectionString = NZStr(System.Configuration.ConfigurationManager.ConnectionStrings("BizSense").ConnectionString, "")
        cblFields.Populate()
        ' All fields start ticked, so an untouched search covers every field.
        cblFields.SelectAll()
    End Sub
#End Region

    Private Sub GroupTree_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        On Error GoTo Err_Handler
        ' No node is selected client-side after a search or a cookie-only request.
        If DoingSearch = True Or SavingCookieOnly Then Exit Sub

        Dim objSelectedNode As Telerik.WebControls.RadTreeNode = rtvGroups.FindNodeByValue(hLastSelectedNode.Value)
        Dim objLastNode As Telerik.WebControls.RadTreeNode = objSelectedNode

        ' Expands every ancestor of the last selected node so it is visible when the page renders.
        While Not objSelectedNode.Parent Is Nothing
            objSelectedNode = objSelectedNode.Parent
            objSelectedNode.Expanded = True
        End While
        objSelectedNode = objLastNode

        ' Selects the node in the browser. The value is JavaScript-encoded with quotes so it is
        ' passed as a string literal.
        Me.ClientScript.RegisterStartupScript(Me.GetType(), "ClickNode", rtvGroups.ClientID & ".FindNodeByValue(" & HttpUtility.JavaScriptStringEncode(objSelectedNode.Value, True) & ").Select();", True)
        Exit Sub
Err_Handler:
        ' Any runtime error in this handler lands here and is only logged, so the page still
        ' renders without the selection script.
        ModuleLog("Group Tree:" & Err.Number & "" & Err.Description, SeverityLvl.ErrorLogOnly)
    End Sub

End Class
