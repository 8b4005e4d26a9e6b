' Stand-in for Telerik.Web.UI (RadScriptManager, RadStyleSheetManager, RadFormDecorator, RadScriptBlock) written for draraVel to run here.
Namespace Telerik.Web.UI

    ''' <summary>The page's script manager: the framework's ScriptManager.</summary>
    Public Class RadScriptManager
        Inherits System.Web.UI.ScriptManager
    End Class

    ''' <summary>Combines the vendor's skin style sheets; the stand-in has none to add, so it writes nothing.</summary>
    Public Class RadStyleSheetManager
        Inherits Control
        Protected Overrides Sub Render(writer As HtmlTextWriter)
        End Sub
    End Class

    ''' <summary>Gives the page's plain form elements the vendor's skin; without skins it leaves them as they are.</summary>
    Public Class RadFormDecorator
        Inherits Control
        Protected Overrides Sub Render(writer As HtmlTextWriter)
        End Sub
    End Class

    ''' <summary>A container for script markup that holds code blocks: it renders its content as written.</summary>
    Public Class RadScriptBlock
        Inherits Control
    End Class

End Namespace
