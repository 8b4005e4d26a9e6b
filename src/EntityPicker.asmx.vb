Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web.Script.Services
Imports IGWebAppSecure
<System.Web.Services.WebService(Namespace:="http://zenmeria.com.sg/")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<ToolboxItem(False)> _
<ScriptService()> _
Public Class EntityPicker
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Page size for GetComboData: each call returns at most this many rows, starting at the offset
    ''' the client reports in NumberOfItems.
    ''' </summary>
    Public Shared ItemsPerRequest As Integer = 20
    ''' <summary>
    ''' Used as the TOP limit in GetData, so paging never goes past 100 rows; at 20 per request that
    ''' is at most five pages.
    ''' </summary>
    Public Shared MaxItemsFound As Integer = 100

    <WebMethod(EnableSession:=True)> _
    Public Function GetDescription(RoleID As Integer) As String
        Return sub_GetDescription(RoleID)

    End Function

    ''' <summary>
    ''' Passes only IndRole, so GetData adds IsOrganisationRole=0. Like the other three lookups it
    ''' asks for Status "A" and leaves CheckSecurity False.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
    Public Function GetPersonalRoleActive(ByVal context As _RadComboBoxContext)
        Return GetComboData(context, False, True, False, "A")

    End Function

    ''' <summary>
    ''' Passes only OrgRole, so GetData adds IsOrganisationRole=1.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
    Public Function GetOrgRoleActive(ByVal context As _RadComboBoxContext)
        Return GetComboData(context, True, False, False, "A")

    End Function

    ''' <summary>
    ''' Both role flags are True, so GetData adds no IsOrganisationRole filter and both kinds of
    ''' role come back.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
    Public Function GetAllRolesActive(ByVal context As _RadComboBoxContext)
        Return GetComboData(context, True, True, False, "A")

    End Function

    ''' <summary>
    ''' OrgEntityOnly takes the EntityType='O' branch in GetData, where the two role flags are not
    ''' looked at.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
    Public Function GetOrgEntityActive(ByVal context As _RadComboBoxContext)
        Return GetComboData(context, False, False, True, "A")

    End Function

    Public Shared Function sub_GetDescription(RoleID As Integer) As String
        ' RoleID is an Integer, so the concatenation always produces a numeric literal.
        Dim SQL As String = "SELECT SearchText FROM tblCtcEntityRoleSearch1 WHERE RoleID=" & RoleID
        Return NZStr(ExecSQLScalar(SQL))

    End Function

    ''' <summary>
    ''' Example: NumberOfItems 40 with 57 matching rows gives numItems = Min(60, 57) = 57, so rows
    ''' 40 to 56 (17 items) are returned. An offset equal to the row count yields an empty list.
    ''' </summary>
    Private Shared Function GetComboData(ByRef context As _RadComboBoxContext, ByVal OrgRole As Boolean, ByVal IndRole As Boolean, OrgEntityOnly As Boolean, Status As String, Optional ByVal CheckSecurity As Boolean = False) As IEnumerable
        ' get the filtered items using the http context, in this case using the
        ' filter string from the Text property of the combobox
        Dim dataTable As DataTable = GetData(context.Text, OrgRole, IndRole, OrgEntityOnly, Status, CheckSecurity)

        ' determine range of data to be sent to client
        Dim itemOffset As Integer = context.NumberOfItems
        ' numItems is an exclusive end index, used as the loop's upper bound minus one.
        Dim numItems As Integer = Math.Min(itemOffset + ItemsPerRequest, dataTable.Rows.Count)

        ' iterate over the datatable and fill the data to be sent to the client
        Dim result As New List(Of _ListItemData)(numItems - itemOffset)
        For i = itemOffset To numItems - 1
            Dim itemData As New _ListItemData

            ' SearchText and RoleID must both be selected by every query GetData builds, including
            ' the RoleID=-1 fallback.
            itemData.Text = dataTable.Rows(i).Item("SearchText").ToString()
            itemData.Value = dataTable.Rows(i).Item("RoleID").ToString()

            result.Add(itemData)
        Next

        Return result

    End Function

    Private Shared Function GetData(ByVal text As String, ByVal OrgRole As Boolean, ByVal IndRole As Boolean, OrgEntityOnly As Boolean, Status As String, Optional ByVal CheckSecurity As Boolean = False) As DataTable
        ' This method is responsible for filtering the data based on the text in the combobox
        Dim MySQL As String
        Dim WhereSQL, StatusSQL As String
        ' Splitting on single spaces leaves empty entries where spaces repeat; the length check
        ' below skips them.
        Dim TempArray() As String = Split(text, " ")
        Dim i As Integer

        WhereSQL = ""
        StatusSQL = ""

        For i = LBound(TempArray) To UBound(TempArray)
            If Len(Trim(TempArray(i))) > 0 Then
                ' Each word becomes its own LIKE clause joined with AND, so all words must appear
                ' in any order. For example "tan lee" gives SearchText LIKE '%tan%' AND SearchText
                ' LIKE '%lee%'.
                WhereSQL = IIf(Len(WhereSQL) > 0, WhereSQL & " AND ", "") & "SearchText LIKE " & SQLQuotes2("%" & Trim(TempArray(i)) & "%")
            End If
        Next

        If CheckSecurity = True Then
            ' Keeps only roles whose tags grant the current login bit 4 or bit 8 in RoleBitMask,
            ' or tags granted to LoginID -1.
            WhereSQL = WhereSQL & " AND RoleID IN (SELECT DISTINCT RoleID FROM tblCtcRoleTags CRT LEFT JOIN tblCtcGroupRolesPermissions GRP ON CRT.TagName=GRP.TagName WHERE ((GRP.LoginID=" & GetCurrentLoginID() & " AND (RoleBitMask &4=4 OR RoleBitMask &8=8)) OR GRP.LoginID=-1))"
        End If
        ' When no search words were given, the query asks for RoleID=-1. This keeps the same two
        ' columns for GetComboData.
        If Len(WhereSQL) > 0 Then
            'Default to return only Active Role
            If Len(Status) > 0 Then
                StatusSQL = " AND Status=" & draraVel.SQLQuotes2(Status)
            End If
            If OrgEntityOnly = True Then
                'Only consider Organisation Entity
                MySQL = "SELECT TOP " & MaxItemsFound & " RoleID, SearchText FROM tblCtcEntityRoleSearch1 WHERE " & WhereSQL & StatusSQL & " AND EntityType='O' ORDER BY SearchText"
            Else
                ' A role filter is added only when exactly one of the two flags is set. Both set
                ' or neither set adds nothing.
                If OrgRole = True And IndRole = False Then
                    StatusSQL = StatusSQL & " AND IsOrganisationRole=1"
                ElseIf IndRole = True And OrgRole = False Then
                    StatusSQL = StatusSQL & " AND IsOrganisationRole=0"
                End If
                MySQL = "SELECT TOP " & MaxItemsFound & " RoleID, SearchText FROM tblCtcEntityRoleSearch1 WHERE " & WhereSQL & StatusSQL & " ORDER BY SearchText"
            End If

        Else
            MySQL = "SELECT TOP 1 RoleID, SearchText FROM tblCtcEntityRoleSearch1 WHERE RoleID=-1"

        End If

        ModuleLog(MySQL, SeverityLvl.DebugInfo)

        ' The return value is handed to ExecSQLDR together with the query. It starts as Nothing,
        ' so Nothing is returned if that call leaves it unset.
        GetData = Nothing
        ExecSQLDR(MySQL, GetData)

    End Function

End Class
''' <summary>
''' One combo entry sent to the client; Value carries the RoleID as text.
''' </summary>
Public Class _ListItemData
    Public Text As String
    Public Value As String
End Class
''' <summary>
''' Filled from the client request: Text is the typed filter and NumberOfItems is how many items the
''' client already holds.
''' </summary>
Public Class _RadComboBoxContext
    Public Text As String
    Public NumberOfItems As Integer
End Class
