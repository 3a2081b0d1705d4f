' Stand-ins for the Telerik.Web.UI library's script manager, ajax manager and containers (see
' README.md). The containers only render their content.
Namespace Telerik.Web.UI

    Public Class RadScriptManager
        Inherits ScriptManager
    End Class

    Public Class RadAjaxManager
        Inherits Control

        ' Shows the message in the browser once the page has loaded.
        Public Sub Alert(message As String)
            ScriptManager.RegisterStartupScript(Page, GetType(RadAjaxManager), "Alert", "alert(" + HttpUtility.JavaScriptStringEncode(message, True) + ");", True)
        End Sub
    End Class

    Public Class RadCodeBlock
        Inherits Control
    End Class

    Public Class RadAjaxPanel
        Inherits Panel
    End Class

    Public Class RadTabStrip
        Inherits Panel
    End Class

    Public Class RadMultiPage
        Inherits Panel
    End Class

    Public Class RadPageView
        Inherits Panel
    End Class

End Namespace
