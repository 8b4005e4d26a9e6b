Partial Public Class CalendarW

    '''<summary>
    '''Form1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''ScrollMem1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ScrollMem1 As Global.iControls.ScrollMem

    '''<summary>
    '''litScope control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litScope As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblDate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblDate As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblErrMsgs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblErrMsgs As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''litAddEvent control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litAddEvent As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''rlbPrint control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rlbPrint As Global.IGWebAppSecure.RedirectLinkButton

    '''<summary>
    '''ictcPersonPicker control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ictcPersonPicker As Global.draraVel.draraVelPickerACTB

    '''<summary>
    '''hRID control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hRID As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''lbnRevertToMyself control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbnRevertToMyself As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''TD1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TD1 As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''litMonAdd control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litMonAdd As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''litMonDate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litMonDate As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''litThursAdd control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litThursAdd As Global.System.Web.UI.WebControls.Literal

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
    '''litTuesAdd control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litTuesAdd As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''litTuesDate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litTuesDate As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''litFriAdd control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litFriAdd As Global.System.Web.UI.WebControls.Literal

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
    '''litWedAdd control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litWedAdd As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''litWedDate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litWedDate As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''litSatAdd control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litSatAdd As Global.System.Web.UI.WebControls.Literal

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
    '''litSunAdd control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litSunAdd As Global.System.Web.UI.WebControls.Literal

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

    '''<summary>
    '''ddlTaskFilter control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddlTaskFilter As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''ddlFilterBy control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddlFilterBy As Global.iControls.iDropDownList

    '''<summary>
    '''ddlSortby control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddlSortby As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''ddlSortDir control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddlSortDir As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''lbnTaskFilter control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbnTaskFilter As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''litAddTask control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litAddTask As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''dgTasks control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents dgTasks As Global.System.Web.UI.WebControls.DataGrid
End Class
