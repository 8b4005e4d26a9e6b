Option Strict On
Option Explicit On

Partial Public Class CalendarCommonWSun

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
    '''TD1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TD1 As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''rblAddEvent control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rblAddEvent As Global.IGWebAppSecure.RedirectLinkButton

    '''<summary>
    '''rlbPrint control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rlbPrint As Global.IGWebAppSecure.RedirectLinkButton

    '''<summary>
    '''rlbSunAdd control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rlbSunAdd As Global.IGWebAppSecure.RedirectLinkButton

    '''<summary>
    '''litSunDate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litSunDate As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''rlbMonAdd control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rlbMonAdd As Global.IGWebAppSecure.RedirectLinkButton

    '''<summary>
    '''litMonDate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litMonDate As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''litSunSchd control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litSunSchd As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''litMonSchd control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litMonSchd As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''rlbTuesAdd control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rlbTuesAdd As Global.IGWebAppSecure.RedirectLinkButton

    '''<summary>
    '''litTuesDate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litTuesDate As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''litTuesSchd control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litTuesSchd As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''rlbWedAdd control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rlbWedAdd As Global.IGWebAppSecure.RedirectLinkButton

    '''<summary>
    '''litWedDate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litWedDate As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''litWedSchd control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litWedSchd As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''rlbThursAdd control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rlbThursAdd As Global.IGWebAppSecure.RedirectLinkButton

    '''<summary>
    '''litThursDate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litThursDate As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''litThursSchd control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litThursSchd As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''rlbFriAdd control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rlbFriAdd As Global.IGWebAppSecure.RedirectLinkButton

    '''<summary>
    '''litFriDate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litFriDate As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''litFriSchd control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litFriSchd As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''rlbSatAdd control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rlbSatAdd As Global.IGWebAppSecure.RedirectLinkButton

    '''<summary>
    '''litSatDate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litSatDate As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''litSatSchd control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litSatSchd As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''RedirectLinkButton1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents RedirectLinkButton1 As Global.IGWebAppSecure.RedirectLinkButton
End Class
