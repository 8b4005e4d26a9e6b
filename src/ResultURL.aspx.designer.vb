Option Strict On
Option Explicit On

Partial Public Class ResultURL
    
    '''<summary>
    '''dgResult control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents dgResult As Global.System.Web.UI.WebControls.DataGrid
End Class
