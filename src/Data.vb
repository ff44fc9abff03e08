Namespace Passwordstate

    ' Runs one statement on the database of the connection string "Database", its values as the parameters @p0, @p1, ...
    Friend Module Database
        Function Query(Sql As String, ParamArray Values() As Object) As DataTable
            Dim Setting = ConfigurationManager.ConnectionStrings("Database")
            Using Connection = DbProviderFactories.GetFactory(Setting.ProviderName).CreateConnection()
                Connection.ConnectionString = Setting.ConnectionString
                Connection.Open()
                Dim Command = Connection.CreateCommand()
                Command.CommandText = Sql
                For i = 0 To Values.Length - 1
                    Dim Parameter = Command.CreateParameter()
                    Parameter.ParameterName = "@p" & i
                    ' A Nothing value is bound as "" rather than a database null.
                    Parameter.Value = If(Values(i), "")
                    Command.Parameters.Add(Parameter)
                Next
                Dim Table As New DataTable
                Table.Load(Command.ExecuteReader())
                Return Table
            End Using
        End Function
    End Module

    Public Class Password

        ' The passwords of the site's lists that the user may use, whose text holds SearchText ("" for all).
        Public Shared Function QueryPasswordsforRemoteSessionCredentials(UserID As String, SearchText As String, SiteID As String) As DataTable
            ' Only lists with a PasswordListUsers row for this user and with the given SiteID are
            ' returned. The text search happens afterwards, in memory.
            Dim Table = Query("SELECT p.PasswordID, p.PasswordListID, l.TreePath, p.Title, p.UserName, p.Description FROM Passwords p JOIN PasswordLists l ON l.PasswordListID = p.PasswordListID JOIN PasswordListUsers u ON u.PasswordListID = l.PasswordListID WHERE u.UserID = @p0 AND l.SiteID = @p1 ORDER BY l.TreePath, p.Title", UserID, SiteID)
            ' DataTable computes this column for each row. For example, TreePath "\Tests\Allowed",
            ' Title "SQL login", UserName "sa" and an empty Description give "\Tests\Allowed\SQL
            ' login (sa) ".
            Table.Columns.Add("TreePathTitleUserNameDescription", GetType(String), "TreePath + '\' + Title + ' (' + UserName + ') ' + Description")
            ' Select() returns an array of the rows, so Delete can be called during the loop.
            ' Delete only marks a row, and AcceptChanges then removes the marked rows. An empty
            ' SearchText is found at index 0 in every row, so that case keeps all rows.
            For Each Row In Table.Select()
                If Row("TreePathTitleUserNameDescription").IndexOf(SearchText, StringComparison.OrdinalIgnoreCase) < 0 Then Row.Delete()
            Next
            Table.AcceptChanges()
            Return Table
        End Function

        ' arrParams: the PasswordListID and the PasswordID.
        Public Shared Function QueryPassword(arrParams As String()) As DataTable
            ' arrParams needs at least two entries. A PasswordID from another list matches no row.
            Return Query("SELECT Password, UserName, ADDomainNetBIOS FROM Passwords WHERE PasswordListID = @p0 AND PasswordID = @p1", arrParams(0), arrParams(1))
        End Function

    End Class

    Public Class Authenticate

        Public Shared Function QueryUsersRemoteSessionAPIKey(UserID As String) As String
            ' Returns the key from the first row. With no row the loop never runs and "" comes
            ' back, the same result as a stored empty key.
            For Each Row As DataRow In Query("SELECT RemoteSessionAPIKey FROM Users WHERE UserID = @p0", UserID).Rows
                Return Row(0).ToString()
            Next
            Return ""
        End Function

    End Class

    Public Class Audit

        Public Shared Sub AddHostAuditing(ActivityType As String, Description As String, PasswordListID As Integer, PasswordID As Integer, HostID As String)
            ' AuditDate is the local time of the calling process. The empty table that Query
            ' returns is discarded.
            Query("INSERT INTO AuditingHosts (ActivityType, Description, PasswordListID, PasswordID, HostID, AuditDate) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)", ActivityType, Description, PasswordListID, PasswordID, HostID, DateTime.Now)
        End Sub

    End Class

End Namespace
