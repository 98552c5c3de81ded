' Stand-in for the commercial Telerik.Web.UI controls that the page uses, so that it builds and runs.
Namespace Telerik.Web.UI

    Public Class RadScriptManager
        Inherits System.Web.UI.ScriptManager
    End Class

    Public Class RadAjaxPanel
        Inherits System.Web.UI.WebControls.Panel
    End Class

End Namespace
