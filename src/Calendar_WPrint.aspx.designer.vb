Option Strict On
Option Explicit On

Partial Public Class CalendarWPrint

    '''<summary>
    '''Form1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''lblDate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblDate As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''litMonDate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litMonDate As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''litThursDate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litThursDate As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''litMonSchd control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litMonSchd As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''litThursSchd control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litThursSchd As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''litTuesDate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litTuesDate As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''litFriDate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litFriDate As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''litTuesSchd control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litTuesSchd As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''litFriSchd control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litFriSchd As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''litWedDate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litWedDate As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''litSatDate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litSatDate As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''litWedSchd control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litWedSchd As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''litSatSchd control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litSatSchd As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''litSunDate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litSunDate As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''litSunSchd control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litSunSchd As Global.System.Web.UI.WebControls.Literal
End Class
