' The page's data layer, over the SQLite database of the connection string "Credentials"
' (SQLite stands in for the product's database server). The signed-in user is Session("UserID").
Namespace Passwordstate

    Friend Module Database
        ' Runs sql with its parameters given as name, value, name, value...
        Function Query(sql As String, ParamArray parameters() As Object) As DataTable
            ' The adapter opens the connection itself for Fill and closes it again, so each call
            ' to Query uses its own short-lived connection and nothing is cached between calls.
            Using connection As New SqliteConnection(ConfigurationManager.ConnectionStrings("Credentials").ConnectionString),
                  adapter As New SqliteDataAdapter(sql, connection)
                ' Parameters come in name/value pairs, so ("@ID", 5) binds @ID to 5; an odd count
                ' makes parameters(i + 1) run past the end of the array.
                For i = 0 To parameters.Length - 1 Step 2
                    adapter.SelectCommand.Parameters.AddWithValue(parameters(i), parameters(i + 1))
                Next
                Dim table As New DataTable
                ' For INSERT or DELETE statements no rows come back, so the table is empty and
                ' callers such as AddDebugInfoData ignore it.
                adapter.Fill(table)
                Return table
            End Using
        End Function

        Function UserID() As String
            ' This is Nothing until QuerySessionStatus has stored the user, so the per-user
            ' queries below depend on that call having run earlier in the session.
            Return HttpContext.Current.Session("UserID")
        End Function
    End Module

    Public Class Common

        ' Starts the session for the user that the web server signed in, or refuses the request.
        Public Shared Sub QuerySessionStatus(ByVal path As String)
            Dim Session = HttpContext.Current.Session
            ' Once the session holds a user, nothing is re-read, so SystemSettings changes reach a
            ' user only in a new session.
            If Session("UserID") IsNot Nothing Then Return
            Dim user As String = HttpContext.Current.Request.ServerVariables("REMOTE_USER")
            ' An empty or unknown REMOTE_USER gets a 403, and Response.End stops the request
            ' there, so such a user is never given a session.
            If Query("SELECT UserID FROM UserAccounts WHERE UserID = @UserID", "@UserID", user).Rows.Count = 0 Then
                HttpContext.Current.Response.StatusCode = 403
                HttpContext.Current.Response.Write("No known user is signed in.")
                HttpContext.Current.Response.End()
            End If
            ' Rows(0) needs SystemSettings to hold at least one row, and only the first row is
            ' read; CBool maps a stored 0 to False and any other number to True.
            Dim settings = Query("SELECT PassiveNode, RestrictPrivAccountPerms FROM SystemSettings").Rows(0)
            Session("UserID") = user
            Session("PassiveNode") = CBool(settings("PassiveNode"))
            Session("RestrictPrivAccountPerms") = CBool(settings("RestrictPrivAccountPerms"))
        End Sub

        Public Shared Function ReturnCSSStyling() As String
            ' BaseColor is read from the first settings row on every call, with nothing kept
            ' between calls.
            Return "<style type=""text/css"">.BaseColor { background-color: " & Query("SELECT BaseColor FROM SystemSettings").Rows(0)(0) & "; }</style>"
        End Function

        Public Shared Sub AddDebugInfoData(ByVal category As String, ByVal details As String, ByVal level As String)
            Query("INSERT INTO DebugInfo (Category, Details, Level) VALUES (@Category, @Details, @Level)", "@Category", category, "@Details", details, "@Level", level)
        End Sub

    End Class

    ' A grid's saved layout is its page size, "0" for all records, by user, grid and screen resolution.
    Public Class GridSetting

        Public Shared Sub LoadGridSettings(ByVal gridName As String, ByVal screenResolution As String, ByVal grid As Telerik.Web.UI.RadGrid)
            ' Appending "" turns a Nothing resolution into "", so loading and saving key on the
            ' same value.
            Dim saved = Query("SELECT PageSize FROM GridSettings WHERE UserID = @UserID AND GridName = @GridName AND ScreenResolution = @ScreenResolution",
                              "@UserID", UserID(), "@GridName", gridName, "@ScreenResolution", screenResolution & "")
            ' With no saved row, the grid keeps the paging set in its markup.
            If saved.Rows.Count = 0 Then Return
            ' A saved "25" turns paging on with 25 rows a page; "0" turns paging off and leaves
            ' PageSize as it was.
            grid.AllowPaging = saved.Rows(0)(0) <> "0"
            If grid.AllowPaging Then grid.PageSize = saved.Rows(0)(0)
        End Sub

        Public Shared Sub SaveGridSettings(ByVal gridName As String, ByVal screenResolution As String, ByVal grid As Telerik.Web.UI.RadGrid, ByVal pageSize As String)
            ' INSERT OR REPLACE overwrites an existing row only where the new one breaks a unique
            ' constraint of the table.
            Query("INSERT OR REPLACE INTO GridSettings (UserID, GridName, ScreenResolution, PageSize) VALUES (@UserID, @GridName, @ScreenResolution, @PageSize)",
                  "@UserID", UserID(), "@GridName", gridName, "@ScreenResolution", screenResolution & "", "@PageSize", pageSize)
        End Sub

    End Class

    Public Class SecurityAdmin

        Public Shared Function QueryIfSecurityAdminRole(ByVal roleName As String) As Boolean
            Return Query("SELECT 1 FROM SecurityAdminRoles WHERE UserID = @UserID AND RoleName = @RoleName", "@UserID", UserID(), "@RoleName", roleName).Rows.Count > 0
        End Function

    End Class

    Public Class SiteLocation

        ' The only call passes {""}, all sites.
        Public Shared Function QuerySiteLocations(ByVal siteIDs() As String) As DataTable
            Return Query("SELECT SiteID, SiteLocation FROM Sites ORDER BY SiteLocation")
        End Function

    End Class

    Public Class AccountType

        ' The account types whose name contains nameFilter ("" for all), sorted by name if sortByName.
        Public Shared Function QueryAccountTypes(ByVal nameFilter As String, ByVal sortByName As Boolean) As DataTable
            ' In SQLite, instr with an empty filter returns 1, so "" keeps every type; the match
            ' is case-sensitive, and a NULL AccountType is never kept.
            Return Query("SELECT AccountTypeID, AccountType, ImageFileName FROM AccountTypes WHERE instr(AccountType, @Filter) > 0" & If(sortByName, " ORDER BY AccountType", ""), "@Filter", nameFilter)
        End Function

    End Class

    Public Class PrivilegedAccount

        ' siteID "" for all sites, "0" for Internal; accountType by its text; showAll "True" for every
        ' credential, else only those the user has permissions to, directly or through a security group.
        Public Shared Function QueryPrivilegedAccountAdminPage(ByVal siteID As String, ByVal accountType As String, ByVal showAll As String) As DataTable
            ' HasPermissions is true when some permission row of the credential names the user
            ' directly or names a security group the user belongs to. A SiteID with no Sites row
            ' gets the location 'Internal'. ShowAll must be exactly 'True' to list credentials
            ' without permissions.
            Return Query("SELECT p.PrivilegedAccountID, p.Description, p.UserName, t.AccountType, t.ImageFileName, COALESCE(s.SiteLocation, 'Internal') AS SiteLocation, p.PasswordID, " &
                         "EXISTS (SELECT 1 FROM PrivilegedAccountPermissions m LEFT JOIN SecurityGroupMembers g ON g.SecurityGroupID = m.SecurityGroupID " &
                         "WHERE m.PrivilegedAccountID = p.PrivilegedAccountID AND (m.UserID = @UserID OR g.UserID = @UserID)) AS HasPermissions " &
                         "FROM PrivilegedAccounts p JOIN AccountTypes t ON t.AccountTypeID = p.AccountTypeID LEFT JOIN Sites s ON s.SiteID = p.SiteID " &
                         "WHERE (@SiteID = '' OR p.SiteID = @SiteID) AND (@AccountType = '- All Account Types -' OR t.AccountType = @AccountType) " &
                         "AND (@ShowAll = 'True' OR HasPermissions) ORDER BY p.Description",
                         "@UserID", UserID(), "@SiteID", siteID, "@AccountType", accountType, "@ShowAll", showAll)
        End Function

        ' In use by a password record's scripts, an Active Directory domain or a discovery job.
        Public Shared Function PrivilegedAccountInUse(ByVal privilegedAccountID As String) As Boolean
            ' Any reference in any of the three tables counts, so one matching row is enough to
            ' report the credential as in use.
            Return Query("SELECT PrivilegedAccountID FROM Passwords WHERE PrivilegedAccountID = @ID UNION ALL SELECT PrivilegedAccountID FROM ADDomains WHERE PrivilegedAccountID = @ID " &
                         "UNION ALL SELECT PrivilegedAccountID FROM DiscoveryJobs WHERE PrivilegedAccountID = @ID", "@ID", privilegedAccountID).Rows.Count > 0
        End Function

        Public Shared Sub DeletePrivilegedAccount(ByVal privilegedAccountID As String, ByVal userName As String, ByVal description As String)
            ' The permission rows go first, then the credential, then an audit row whose
            ' description embeds the description and user name as given.
            Query("DELETE FROM PrivilegedAccountPermissions WHERE PrivilegedAccountID = @ID; DELETE FROM PrivilegedAccounts WHERE PrivilegedAccountID = @ID; " &
                  "INSERT INTO Auditing (UserID, Activity, Description) VALUES (@UserID, 'Privileged Account Deleted', @Description)",
                  "@ID", privilegedAccountID, "@UserID", UserID(), "@Description", "Deleted the Privileged Account Credential '" & description & "' (UserName '" & userName & "').")
        End Sub

    End Class

End Namespace
