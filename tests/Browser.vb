' Drives /default.aspx of the site that ./run.sh test serves as a browser does: it keeps the session
' cookie and posts the form back with __EVENTTARGET and __EVENTARGUMENT set.
Public Class Browser
    ' The ports that ./run.sh test serves, each signed in as its user.
    Public Const Admin As String = "http://127.0.0.1:8090", NonAdmin As String = "http://127.0.0.1:8091", NoUser As String = "http://127.0.0.1:8092"
    Private ReadOnly Client As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False})
    Private ReadOnly Site As String
    Public Response As HttpResponseMessage
    Public Html As String

    Public Sub New(Optional site As String = Admin)
        Me.Site = site
        [Get]()
    End Sub

    Public Function [Get](Optional path As String = "/default.aspx") As Browser
        Return Send(Client.GetAsync(Site & path).Result)
    End Function

    ' changes: field name, value, field name, value...
    Public Function PostBack(target As String, argument As String, ParamArray changes() As String) As Browser
        Dim form = Fields()
        form("__EVENTTARGET") = target
        form("__EVENTARGUMENT") = argument
        For i = 0 To changes.Length - 1 Step 2
            form(changes(i)) = changes(i + 1)
        Next
        Return Send(Client.PostAsync(Site & "/default.aspx", New FormUrlEncodedContent(form)).Result)
    End Function

    Private Function Send(response As HttpResponseMessage) As Browser
        Me.Response = response
        Html = response.Content.ReadAsStringAsync().Result
        Return Me
    End Function

    Public ReadOnly Property Location As String
        Get
            Return Response.Headers.Location?.OriginalString
        End Get
    End Property

    ' The form's fields as the browser posts them: enabled inputs, checked radios, selected options.
    Public Function Fields() As Dictionary(Of String, String)
        Dim form As New Dictionary(Of String, String)
        For Each input As Match In Regex.Matches(Html, "<input\b[^>]*>")
            If Not input.Value.Contains("disabled") AndAlso (Not input.Value.Contains("type=""radio""") OrElse input.Value.Contains("checked")) Then
                form(Attribute(input.Value, "name")) = Attribute(input.Value, "value")
            End If
        Next
        For Each list As Match In Regex.Matches(Html, "<select\b([^>]*)>.*?<option value=""([^""]*)"" selected", RegexOptions.Singleline)
            If Not list.Groups(1).Value.Contains("disabled") Then form(Attribute(list.Value, "name")) = WebUtility.HtmlDecode(list.Groups(2).Value)
        Next
        Return form
    End Function

    Private Shared Function Attribute(tag As String, name As String) As String
        Return WebUtility.HtmlDecode(Regex.Match(tag, "\b" & name & "=""([^""]*)""").Groups(1).Value)
    End Function

    ' The grid's rows by their description links; disabled: only those that are disabled.
    Public Function Rows(Optional disabled As Boolean = False) As List(Of String)
        Return Regex.Matches(Html, "id=""RadGrid1_i\d+_LinkButton1""[^>]*>([^<]*)<").Cast(Of Match)().
            Where(Function(row) Not disabled OrElse row.Value.Contains("stLink_Disabled")).Select(Function(row) WebUtility.HtmlDecode(row.Groups(1).Value)).ToList()
    End Function

    ' Clicks a grid row's description link, or its menu item "0:0" View Permissions or "0:1" Delete.
    Public Function ClickRow(description As String, Optional menuItem As String = Nothing) As Browser
        Dim row = "RadGrid1$i" & Rows().IndexOf(description)
        Return If(menuItem Is Nothing, PostBack(row & "$LinkButton1", ""), PostBack(row & "$RadMenu1", menuItem))
    End Function
End Class

' The test site's database (TEST_DB), for setting up cases and reading what shows nowhere else.
Public Module Database
    ' parameters: name, value, name, value...
    Public Function Sql(text As String, ParamArray parameters() As Object) As Object
        Using connection As New SqliteConnection("Data Source=" & Environment.GetEnvironmentVariable("TEST_DB")), command As New SqliteCommand(text, connection)
            For i = 0 To parameters.Length - 1 Step 2
                command.Parameters.AddWithValue(parameters(i), parameters(i + 1))
            Next
            connection.Open()
            Return command.ExecuteScalar()
        End Using
    End Function

    ' Adds a credential at site 3 with account type 4, given to the user or group named; returns its ID.
    Public Function AddCredential(description As String, userName As String, Optional userID As String = "secadmin", Optional groupID As Object = Nothing) As Long
        Return Sql("INSERT INTO PrivilegedAccounts (Description, UserName, AccountTypeID, SiteID) VALUES (@Description, @UserName, 4, 3); " &
                   "INSERT INTO PrivilegedAccountPermissions VALUES (last_insert_rowid(), @UserID, @GroupID); SELECT max(PrivilegedAccountID) FROM PrivilegedAccounts",
                   "@Description", description, "@UserName", userName, "@UserID", If(groupID Is Nothing, userID, Nothing), "@GroupID", groupID)
    End Function
End Module
