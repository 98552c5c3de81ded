Namespace Passwordstate

    Public Class SystemSetting

        ' The custom dialog options, one row of DialogTitle and DialogLogoFileName.
        Public Shared Function QueryCustomDialogOptions() As DataTable
            Dim dtDialogOptions As New DataTable
            ' No WHERE clause, so every SystemSettings row comes back in one table. The adapter
            ' opens and closes its own connection, and an empty table yields an empty result.
            Using adapter As New NpgsqlDataAdapter("SELECT DialogTitle, DialogLogoFileName FROM SystemSettings",
                WebConfigurationManager.ConnectionStrings("Database").ConnectionString)
                adapter.Fill(dtDialogOptions)
            End Using
            Return dtDialogOptions
        End Function

    End Class

End Namespace
