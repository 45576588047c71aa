' Writes the application version into a single-row AppVersion table in the project database,
' creating the table on first use. Save reuses one command for the schema, count and write steps,
' and binds the version parameter only after the insert-or-update text has been chosen.
Imports System.Data.SQLite

''' <summary>
''' Сохраняет версию приложения в базе проекта.
''' </summary>
Friend NotInheritable Class ProjectApplicationVersionStore
    Private Sub New()
    End Sub

    Public Shared Sub Save(connection As SQLiteConnection, applicationVersion As String)
        If connection Is Nothing Then Throw New ArgumentNullException(NameOf(connection))
        If String.IsNullOrWhiteSpace(applicationVersion) Then Throw New ArgumentException("Версия приложения не может быть пустой.", NameOf(applicationVersion))

        Using cmd = connection.CreateCommand()
            cmd.CommandText = "CREATE TABLE IF NOT EXISTS AppVersion (Version TEXT NOT NULL)"
            cmd.ExecuteNonQuery()

            cmd.CommandText = "SELECT COUNT(*) FROM AppVersion"
            ' An empty table gets its first row; otherwise every existing row is overwritten, so
            ' one version value remains.
            If Convert.ToInt32(cmd.ExecuteScalar()) = 0 Then
                cmd.CommandText = "INSERT INTO AppVersion (Version) VALUES (@version)"
            Else
                cmd.CommandText = "UPDATE AppVersion SET Version = @version"
            End If

            cmd.Parameters.AddWithValue("@version", applicationVersion)
            cmd.ExecuteNonQuery()
        End Using
    End Sub
End Class
