Partial Public Class TimesheetReportExport

    '''<summary>
    '''dgEntries control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents dgEntries As Global.System.Web.UI.WebControls.DataGrid
End Class
