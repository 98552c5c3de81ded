Namespace Passwordstate

    Public Class Common

        ' The head markup that links the site's stylesheet.
        Public Shared Function ReturnCSSStyling() As String
            Return "<link href=""/css/site.css"" rel=""stylesheet"" type=""text/css"" />"
        End Function

    End Class

End Namespace
