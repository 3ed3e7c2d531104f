' One test for each thing that /default.aspx does, then the rules beneath them. The sample data's
' security administrator, secadmin, has permissions to credentials 1 to 4 (2 through a group).
Public Class PageTests
    ''' <summary>
    ''' The four descriptions secadmin sees by default, in grid order. Assert.Equal on sequences
    ''' compares element by element, so a change in sort order fails every test that uses this.
    ''' </summary>
    Private Shared ReadOnly Mine As String() = {"Brisbane SQL SA", "Corp Domain Admin", "London Linux Root", "New York Windows Admin"}

    <Fact>
    Public Sub OpensWithFiltersFilledAndTheUsersCredentials()
        Dim page As New Browser()
        ' Checks option order, not just presence: the placeholder comes first, then value 0
        ' "Internal", then value 1 "Brisbane". The \s* allows whitespace around option text.
        Assert.Matches("-- All Site Locations --\s*</option><option value=""0"">\s*Internal\s*</option><option value=""1"">\s*Brisbane", page.Html)
        Assert.Matches("- All Account Types -\s*</option><option value=""1"">\s*Active Directory", page.Html)
        Assert.Equal(Mine, page.Rows())
    End Sub

    <Fact>
    Public Sub UserWithoutTheRoleIsSentToTheErrorPage()
        Dim page As New Browser(Browser.NonAdmin)
        ' A user who lacks the role gets a redirect. The next line follows it to check the error
        ' page text.
        Assert.Equal("/error/nonsecurityadmin.aspx", page.Location)
        Assert.Contains("security administrator role", page.Get(page.Location).Html)
    End Sub

    <Fact>
    Public Sub NoKnownSignedInUserIsRefused()
        ' Unlike the non-admin case, no known user gets a 403 response rather than a redirect.
        Assert.Equal(HttpStatusCode.Forbidden, New Browser(Browser.NoUser).Response.StatusCode)
    End Sub

    <Fact>
    Public Sub SiteFilterNarrowsTheGrid()
        Dim page = New Browser().PostBack("Sites", "", "Sites", "1")
        Assert.Equal({"Brisbane SQL SA"}, page.Rows())
        ' Reuses the Brisbane-filtered page, so this posts from that state. Site 0 is Internal,
        ' which only Corp Domain Admin matches.
        Assert.Equal({"Corp Domain Admin"}, page.PostBack("Sites", "", "Sites", "0").Rows())
    End Sub

    <Fact>
    Public Sub AccountTypeFilterNarrowsTheGrid()
        Assert.Equal({"London Linux Root"}, New Browser().PostBack("AccountTypes", "", "AccountTypes", "2").Rows())
    End Sub

    <Fact>
    Public Sub ShowAllListsEveryCredentialWithTheOthersDisabled()
        Dim page = New Browser().PostBack("ShowCredentials_1", "", "ShowCredentials", "True")
        ' Intersect ignores order and extra rows, so a count of 6 means each of the four permitted
        ' credentials and the two others are all present.
        Assert.Equal(6, page.Rows().Intersect(Mine.Concat({"New York Local Admin", "Brisbane Linux Service"})).Count())
        ' Only the two credentials outside secadmin's permissions come back disabled.
        Assert.Equal({"Brisbane Linux Service", "New York Local Admin"}, page.Rows(disabled:=True))
        Assert.Equal(Mine, page.PostBack("ShowCredentials_0", "", "ShowCredentials", "False").Rows())
    End Sub

    <Fact>
    Public Sub PermissionsThroughASecurityGroupCountOnlyForItsMembers()
        Sql("INSERT INTO SecurityGroups VALUES (90, 'Not Mine')")
        ' The test expects group 1's credential to appear for secadmin. Group 90 was just
        ' inserted, so it has no members.
        AddCredential("Group Mine", "g1", groupID:=1)
        AddCredential("Group Not Mine", "g2", groupID:=90)
        Try
            Dim rows = New Browser().Rows()
            Assert.Contains("Group Mine", rows)
            Assert.DoesNotContain("Group Not Mine", rows)
        Finally
            ' The cleanup runs in Finally because leftover rows would break the exact Mine
            ' comparisons in other tests.
            Sql("DELETE FROM PrivilegedAccounts WHERE Description LIKE 'Group %'; DELETE FROM SecurityGroups WHERE SecurityGroupID = 90")
        End Try
    End Sub

    <Fact>
    Public Sub ToggleShowsAndHidesTheIDColumnUnlessRestricted()
        Const IDHeader As String = ">PrivilegedAccountID</a></th>"
        Dim page = New Browser().PostBack("ToggleAPIIDsButton", "")
        Assert.Contains(IDHeader, page.Html)
        ' A second press on the same page hides the column again, so the button flips state.
        Assert.DoesNotContain(IDHeader, page.PostBack("ToggleAPIIDsButton", "").Html)
        Sql("UPDATE SystemSettings SET RestrictPrivAccountPerms = 1")
        Try
            ' With RestrictPrivAccountPerms set, pressing the toggle and showing every credential
            ' still adds no ID column.
            page = New Browser().PostBack("ToggleAPIIDsButton", "").PostBack("ShowCredentials_1", "", "ShowCredentials", "True")
            Assert.DoesNotContain(IDHeader, page.Html)
            Assert.Matches("id=""ToggleAPIIDsButton"" class=""[^""]*stLink_Disabled""", page.Html)
        Finally
            Sql("UPDATE SystemSettings SET RestrictPrivAccountPerms = 0")
        End Try
    End Sub

    <Fact>
    Public Sub GridLayoutActionsSaveThePageSize()
        ' The recursive CTE makes 25 rows, "Paging 1" to "Paging 25", and grants each to secadmin.
        ' That gives 4 + 25 = 29 visible credentials.
        Sql("WITH RECURSIVE n(i) AS (SELECT 1 UNION ALL SELECT i + 1 FROM n WHERE i < 25) " &
            "INSERT INTO PrivilegedAccounts (Description, UserName, AccountTypeID, SiteID) SELECT 'Paging ' || i, 'u', 1, 1 FROM n; " &
            "INSERT INTO PrivilegedAccountPermissions SELECT PrivilegedAccountID, 'secadmin', NULL FROM PrivilegedAccounts WHERE Description LIKE 'Paging %'")
        Try
            Dim page As New Browser()
            ' The default page size shows 10 of the 29 rows.
            Assert.Equal(10, page.Rows().Count)
            page.PostBack("GridActionsComboBox", "", "GridActionsComboBox", "20")
            Assert.Contains("displayPopupMessage('Grid Settings Successfully Saved.')", page.Html)
            Assert.Equal(20, page.Rows().Count)
            ' A fresh session still gets 20 rows after choosing "Save", so the size chosen above
            ' outlives its session.
            Assert.Equal(20, New Browser().PostBack("GridActionsComboBox", "", "GridActionsComboBox", "Save").Rows().Count)
            Assert.Equal(20, New Browser().Rows().Count)
            page.PostBack("GridActionsComboBox", "", "GridActionsComboBox", "0")
            ' Page size 0 turns paging off, so all 29 rows show in a new session.
            Assert.Equal(29, New Browser().Rows().Count)
        Finally
            ' GridSettings is cleared so the saved size can't carry into later tests.
            Sql("DELETE FROM PrivilegedAccountPermissions WHERE UserID = 'secadmin' AND PrivilegedAccountID IN (SELECT PrivilegedAccountID FROM PrivilegedAccounts WHERE Description LIKE 'Paging %'); " &
                "DELETE FROM PrivilegedAccounts WHERE Description LIKE 'Paging %'; DELETE FROM GridSettings")
        End Try
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheCredentialAndAuditsIt()
        Dim id = AddCredential("Delete Me", "deluser")
        ' The second argument picks a command within the row. "0:1" deletes here, "0:0" views
        ' permissions below, and leaving it out clicks the description link.
        Dim page = New Browser().ClickRow("Delete Me", "0:1")
        Assert.DoesNotContain("Delete Me", page.Rows())
        Assert.Null(Sql("SELECT 1 FROM PrivilegedAccounts WHERE PrivilegedAccountID = @ID", "@ID", id))
        ' The count comes back as a Long. The doubled quotes make the pattern require the
        ' description and user name, each in single quotes, in the audit text.
        Assert.Equal(1L, Sql("SELECT count(*) FROM Auditing WHERE UserID = 'secadmin' AND Description LIKE '%''Delete Me''%''deluser''%'"))
    End Sub

    ''' <summary>
    ''' Runs once per InlineData, each time referencing the credential from a different table.
    ''' </summary>
    <Theory>
    <InlineData("INSERT INTO Passwords (Title, PrivilegedAccountID) VALUES ('Scripts', @ID)")>
    <InlineData("INSERT INTO ADDomains (DomainName, PrivilegedAccountID) VALUES ('in.use', @ID)")>
    <InlineData("INSERT INTO DiscoveryJobs (JobName, PrivilegedAccountID) VALUES ('Discovery', @ID)")>
    Public Sub CredentialInUseIsNotDeleted(use As String)
        Dim id = AddCredential("In Use", "inuse")
        Sql(use, "@ID", id)
        Try
            Dim page = New Browser().ClickRow("In Use", "0:1")
            Assert.Contains("alert(""It appears the selected Privileged Account is in use", page.Html)
            Assert.Contains("In Use", page.Rows())
        Finally
            ' All three tables are cleared whichever one this case used, so one cleanup serves
            ' every case.
            Sql("DELETE FROM PrivilegedAccounts WHERE PrivilegedAccountID = @ID; DELETE FROM PrivilegedAccountPermissions WHERE PrivilegedAccountID = @ID; " &
                "DELETE FROM Passwords WHERE PrivilegedAccountID = @ID; DELETE FROM ADDomains WHERE PrivilegedAccountID = @ID; DELETE FROM DiscoveryJobs WHERE PrivilegedAccountID = @ID", "@ID", id)
        End Try
    End Sub

    <Fact>
    Public Sub ViewPermissionsOpensPermissionsOrTheAlertWithoutAUserName()
        Assert.Equal("/permissions.aspx", New Browser().ClickRow("Brisbane SQL SA", "0:0").Location)
        ' New York Windows Admin is expected to take the alert path, which the test name ties to a
        ' credential without a user name.
        Dim page = New Browser().ClickRow("New York Windows Admin", "0:0")
        Assert.Contains("top.openMyRadWindow('/help/alert.aspx', 625, 240);", page.Html)
        Assert.Contains("please first click on the record itself", page.Get("/help/alert.aspx").Html)
    End Sub

    <Fact>
    Public Sub DescriptionLinkOpensEdit()
        Assert.Equal("/edit.aspx", New Browser().ClickRow("Corp Domain Admin").Location)
    End Sub

    <Fact>
    Public Sub AddKeepsTheFiltersForTheSession()
        Dim page = New Browser().PostBack("Sites", "", "Sites", "3").PostBack("AccountTypes", "", "AccountTypes", "4")
        Assert.Equal("/add.aspx", page.PostBack("AddButton", "").Location)
        ' Get with no path reloads the page in the same session, and Fields reads back the
        ' selected filter values.
        Dim form = page.Get().Fields()
        Assert.Equal("3", form("Sites"))
        Assert.Equal("4", form("AccountTypes"))
    End Sub

    <Fact>
    Public Sub PassiveNodeDisablesAddAndGridActions()
        Sql("UPDATE SystemSettings SET PassiveNode = 1")
        Try
            Dim page As New Browser()
            Assert.Matches("id=""AddButton"" class=""[^""]*stLink_Disabled""", page.Html)
            ' The alternation accepts the disabled attribute either before or after the name
            ' attribute.
            Assert.Matches("<select [^>]*disabled[^>]*name=""GridActionsComboBox""|<select [^>]*name=""GridActionsComboBox""[^>]*disabled", page.Html)
        Finally
            ' The reset runs in Finally so a failed assert doesn't leave the node passive for
            ' other tests.
            Sql("UPDATE SystemSettings SET PassiveNode = 0")
        End Try
    End Sub
End Class
