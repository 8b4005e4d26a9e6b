' DGPaging2: the form of DGPaging that GroupRoles/GroupRoles2 use (no connection passed, a page
' number on GenGrid, RegenPagingAndGrid). It is DGPaging itself, opening its own connection to ConnStr.
Imports System.Data.SqlClient

Friend Class DGPaging2
    Inherits DGPaging

    Friend Shadows Enum Paging
        RegenPagingAndGrid = DGPaging.Paging.RegenPaging
        RegenGridOnly = DGPaging.Paging.RegenGridOnly
        GotoFirstPage = DGPaging.Paging.GotoFirstPage
        GotoPrevPage = DGPaging.Paging.GotoPrevPage
        GotoNextPage = DGPaging.Paging.GotoNextPage
        GotoLastPage = DGPaging.Paging.GotoLastPage
    End Enum

    Private ReadOnly PagingPanel As Panel

    Friend Sub New(ByVal DataGrid1 As DataGrid, ByVal PanelControls As Panel, ByVal lblNoRecords As Label)
        MyBase.New(DataGrid1, PanelControls, lblNoRecords, New SqlConnection(ConnStr))
        PagingPanel = PanelControls
    End Sub

    ''' <summary>
    ''' DGPaging.GenGrid; a PageNo above 0 is selected in the panel's page list first (the callers
    ''' pass -1 to let the paging option choose the page).
    ''' </summary>
    Friend Overloads Sub GenGrid(ByVal PagingFunc As Paging, ByVal bShowHeader As Boolean, ByVal PageNo As Integer)
        If PageNo > 0 Then
            Dim cmbPage As DropDownList = TryCast(PagingPanel.FindControl("cmbPage"), DropDownList)
            If cmbPage IsNot Nothing AndAlso cmbPage.Items.FindByValue(CStr(PageNo)) IsNot Nothing Then cmbPage.SelectedValue = CStr(PageNo)
        End If
        MyBase.GenGrid(CType(PagingFunc, DGPaging.Paging), bShowHeader)
    End Sub

End Class
