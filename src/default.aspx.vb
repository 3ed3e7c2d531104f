' Lists privileged accounts in a grid, filtered by site, account type and a credentials selector,
' and lets the user add, edit, delete, open permissions or change grid layout. Page_Load fills
' both filter lists once, restores the filters saved in session and blocks users outside the
' required security admin role. Each filter change re-queries and rebinds the grid through
' QueryPrivilegedAccounts, which NeedDataSource also calls. Before leaving for add, edit or
' permissions pages, the current filters go into session so the return visit shows the same view.
' Row menus carry a delimited value built in RadGrid1_ItemDataBound and split in
' RadMenu1_ItemClick.
Imports System.Web.Security.AntiXss.AntiXssEncoder
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Passwordstate


Partial Public Class admin_privilegedaccounts_default
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState


    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        ' The handler has no Handles clause, so it is attached here, before the grid binds any
        ' rows.
        AddHandler RadGrid1.ItemDataBound, AddressOf RadGrid1_ItemDataBound
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Setup runs only on the first request, so the list items and restored selections persist
        ' through view state on postbacks.
        If Not Page.IsPostBack Then

            Common.QuerySessionStatus(Page.Request.Url.AbsolutePath)

            litHead.Text = Environment.NewLine & Common.ReturnCSSStyling()

            GridSetting.LoadGridSettings("PriviligedAccounts", Session("ScreenResolution"), RadGrid1)

            ' The role check comes after the session check and grid settings load; a failing user
            ' is redirected and the response ends, so the filter lists are never built.
            If SecurityAdmin.QueryIfSecurityAdminRole("PS Privileged Account Credentials") = False Then
                Response.Redirect("/error/nonsecurityadmin.aspx", True)
            End If

            QuerySites()
            QueryAccountTypes()

            ' An empty saved filter leaves the default first item selected.
            If Session("SearchSiteID") <> "" Then
                Sites.SelectedValue = Session("SearchSiteID")
            End If

            If Session("SearchAccountType") <> "" Then
                AccountTypes.SelectedValue = Session("SearchAccountType")
            End If

            ' On a passive node the page becomes read-only: layout actions and adding are switched
            ' off, and the add link loses its client script.
            If Session("PassiveNode") = True Then
                Me.GridActionsComboBox.Enabled = False
                Me.AddButton.Enabled = False
                Me.AddButton.OnClientClick = Nothing
                Me.AddButton.CssClass = "stLink_Disabled"
            End If

        End If

    End Sub

    ''' <summary>
    ''' Fills the site filter. Each site is inserted at the next position, then the All entry goes
    ''' at 0 and Internal at 1. With sites A and B the list ends up as All, Internal, A, B, and All
    ''' is preselected.
    ''' </summary>
    Sub QuerySites()

        Dim AllSitesItem As New Telerik.Web.UI.RadComboBoxItem

        Dim SiteIDs(0) As String
        SiteIDs(0) = ""

        Dim SiteLocations As DataTable = SiteLocation.QuerySiteLocations(SiteIDs)

        Dim i As Integer = 0

        For Each item As DataRow In SiteLocations.Rows

            Dim rcbItem As New Telerik.Web.UI.RadComboBoxItem
            rcbItem.Text = item("SiteLocation").ToString()
            rcbItem.Value = item("SiteID")
            Sites.Items.Insert(i, rcbItem)

            i += 1
        Next

        AllSitesItem.Text = "-- All Site Locations --"
        AllSitesItem.Value = ""
        AllSitesItem.Selected = True
        Sites.Items.Insert(0, AllSitesItem)

        Dim InternalSiteItem As New Telerik.Web.UI.RadComboBoxItem
        InternalSiteItem.Text = "Internal"
        InternalSiteItem.Value = "0"
        Sites.Items.Insert(1, InternalSiteItem)

        Sites.DataBind()

        SiteLocations.Dispose()

    End Sub


    Protected Sub AddButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles AddButton.Click

        ' Saved so that Page_Load restores these filters when the user returns from add.aspx.
        Session("SearchSiteID") = Sites.SelectedValue
        Session("SearchAccountType") = AccountTypes.SelectedValue

        Response.Redirect("add.aspx")

    End Sub


    Protected Sub RadGrid1_ItemCommand(ByVal source As Object, ByVal e As Telerik.Web.UI.GridCommandEventArgs) Handles RadGrid1.ItemCommand

        If e.CommandName = "EditAccount" Then

            Session("SearchSiteID") = Sites.SelectedValue
            Session("SearchAccountType") = AccountTypes.SelectedValue

            ' The command argument is the row's account ID, which edit.aspx reads from session.
            Session("PrivilegedAccountID") = e.CommandArgument

            Response.Redirect("edit.aspx")

        End If

    End Sub


    Protected Sub GridActionsComboBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As Telerik.Web.UI.RadComboBoxSelectedIndexChangedEventArgs) Handles GridActionsComboBox.SelectedIndexChanged

        ' "0" turns paging off, "Save" keeps the current page size, and any other value is used as
        ' the new page size. For "50", paging is on with 50 rows and "50" is saved.
        Dim PageSize As String = Me.GridActionsComboBox.SelectedValue

        If PageSize = "0" Then
            Me.RadGrid1.AllowPaging = False
        ElseIf PageSize = "Save" Then
            ' The grid's numeric page size becomes a string here. AllowPaging is left as it is.
            PageSize = Me.RadGrid1.PageSize
        Else
            Me.RadGrid1.AllowPaging = True
            Me.RadGrid1.PageSize = PageSize
        End If

        GridSetting.SaveGridSettings("PriviligedAccounts", Session("ScreenResolution"), Me.RadGrid1, PageSize)

        ' Goes back to the first page so the index stays valid after the page size changes.
        Me.RadGrid1.CurrentPageIndex = 0
        Me.RadGrid1.Rebind()

        ' Resets the combo box to its prompt entry so the same action can be chosen again.
        Me.GridActionsComboBox.SelectedValue = "Grid Layout Actions..."

        ' Build Javascript String
        Dim confirmValue As String = "displayPopupMessage('Grid Settings Successfully Saved.');"

        ' Add Javascript To Page
        ScriptManager.RegisterStartupScript(Me, Me.GetType(), "runJavaScript", confirmValue, True)

    End Sub

    Protected Sub RadMenu1_ItemClick(ByVal sender As Object, ByVal e As Telerik.Web.UI.RadMenuEventArgs)

        Dim itemValue As String = e.Item.Value

        ' The item value holds ID, description and user name separated by "¿". A value with fewer
        ' than three parts makes the valueParts(2) read below throw.
        Dim delimiter As Char() = {"¿"c}
        Dim valueParts() As String = itemValue.Split(delimiter)

        ' The action is chosen by the menu item's visible text, not by its value.
        Dim Action As String = e.Item.Text

        If Action = "View Permissions" Then

            Session("SearchSiteID") = Sites.SelectedValue
            Session("SearchAccountType") = AccountTypes.SelectedValue

            ' With no user name stored for the account, an alert window opens instead of the
            ' permissions page.
            If valueParts(2) = "" Then
                Session("AlertText") = "Before applying permissions to this Privileged Account, please first click on the record itself and specify the appropriate UserName and Password."
                Dim scriptString As String = "top.openMyRadWindow('/help/alert.aspx', 625, 240);"
                ScriptManager.RegisterStartupScript(Me, Me.GetType(), "JavaScript", scriptString, True)

            Else
                Session("PrivilegedAccountID") = valueParts(0)
                Session("PrivUserName") = valueParts(2)
                Session("CredentialDescription") = valueParts(1)
                Response.Redirect("permissions.aspx")
            End If

        ElseIf Action = "Delete" Then

            ' An account that is still in use is kept, and an alert is shown. The grid is rebound
            ' in both cases.
            If PrivilegedAccount.PrivilegedAccountInUse(valueParts(0)) Then
                Me.RadAjaxManager1.Alert("It appears the selected Privileged Account is in use and cannot be deleted. Please check Password Reset and Validation Scripts, Active Directory Domains and Discovery Jobs.")
            Else
                PrivilegedAccount.DeletePrivilegedAccount(valueParts(0), valueParts(2), valueParts(1))
            End If

            Me.RadGrid1.Rebind()
        End If

    End Sub

    ''' <summary>
    ''' Makes a link look and act inert. Removing the href and the client click stops navigation,
    ''' and the gray color and cursor make it look inactive.
    ''' </summary>
    Public Shared Sub DisableLinkButton(ByVal linkButton As LinkButton)
        linkButton.Attributes.Remove("href")
        linkButton.Attributes.CssStyle(HtmlTextWriterStyle.Cursor) = "default"
        linkButton.Attributes.CssStyle(HtmlTextWriterStyle.Color) = "gray"
        linkButton.Attributes.CssStyle("margin-left") = "-8px"
        linkButton.CssClass = "stLink_Disabled"

        If linkButton.Enabled Then
            linkButton.Enabled = False
        End If

        If linkButton.OnClientClick IsNot Nothing Then
            linkButton.OnClientClick = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the account type filter with the All entry first and each type after it in query
    ''' order. If the query fails, the error is kept in session and logged, and the list holds the
    ''' All entry plus any types added before the failure.
    ''' </summary>
    Protected Sub QueryAccountTypes()

        Dim counter As Integer = 1
        ' Created up front so Dispose in Finally works even when the query throws.
        Dim dt As New DataTable

        AccountTypes.Items.Clear()

        Dim itemAll As New Telerik.Web.UI.RadComboBoxItem
        itemAll.Text = "- All Account Types -"
        itemAll.Value = ""
        itemAll.Font.Italic = True
        AccountTypes.Items.Insert(0, itemAll)

        Try
            dt = AccountType.QueryAccountTypes("", True)

            For Each dr As DataRow In dt.Rows

                Dim li As New Telerik.Web.UI.RadComboBoxItem

                With li
                    .Text = dr("AccountType")
                    .Value = dr("AccountTypeID")
                    .ImageUrl = "/images/LookupImages/" + dr("ImageFileName").ToString
                End With

                AccountTypes.Items.Insert(counter, li)
                counter = counter + 1
            Next

        Catch ex As Exception
            System.Web.HttpContext.Current.Session("ErrorCode") = ex.Message
            System.Web.HttpContext.Current.Session("stacktrace") = ex.StackTrace
            Common.AddDebugInfoData("General Error", "Error Code = " & ex.Message & ", StackTrace = " & ex.StackTrace, "Error")
        Finally
            dt.Dispose()
        End Try

    End Sub

    Protected Sub RadGrid1_NeedDataSource(ByVal source As Object, ByVal e As Telerik.Web.UI.GridNeedDataSourceEventArgs) Handles RadGrid1.NeedDataSource
        QueryPrivilegedAccounts()
    End Sub

    Sub QueryPrivilegedAccounts()

        ' When permissions are restricted and the credentials selector is "True", the API ID
        ' toggle is disabled and the ID flag is forced off, so PreRender hides the ID column.
        If Session("RestrictPrivAccountPerms") = "True" And ShowCredentials.SelectedValue = "True" Then
            Me.ToggleAPIIDsButton.Enabled = False
            Me.ToggleAPIIDsButton.OnClientClick = Nothing
            Me.ToggleAPIIDsButton.CssClass = "stLink_Disabled"
            Session("PG-ShowWebAPIIDs") = False
        Else
            Me.ToggleAPIIDsButton.Enabled = True
            Me.ToggleAPIIDsButton.CssClass = "stLink"
        End If

        ' The account type is passed by its display text, not its ID, so the All entry sends its
        ' own label.
        Me.RadGrid1.DataSource = PrivilegedAccount.QueryPrivilegedAccountAdminPage(Sites.SelectedValue, AccountTypes.SelectedItem.Text, ShowCredentials.SelectedValue)

    End Sub


    ' Gives each row's menu items "PrivilegedAccountID¿Description¿UserName", which RadMenu1_ItemClick
    ' splits, and disables the description link of a row that the user has no permissions to.
    Protected Sub RadGrid1_ItemDataBound(ByVal sender As Object, ByVal e As Telerik.Web.UI.GridItemEventArgs)
        If TypeOf e.Item Is Telerik.Web.UI.GridDataItem Then
            Dim item As Telerik.Web.UI.GridDataItem = e.Item
            ' Each data row has its own menu control in its template, so it is found per row.
            Dim RadMenu1 As Telerik.Web.UI.RadMenu = item.FindControl("RadMenu1")
            For Each menuItem As Telerik.Web.UI.RadMenuItem In RadMenu1.Items(0).Items
                menuItem.Value = item.GetDataKeyValue("PrivilegedAccountID") & "¿" & item.GetDataKeyValue("Description") & "¿" & item.GetDataKeyValue("UserName")
            Next
            ' Rows without permissions keep their menu, but their description link is disabled.
            If item.GetDataKeyValue("HasPermissions") = False Then
                DisableLinkButton(item.FindControl("LinkButton1"))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs on every render, so the ID column follows the session flag after any rebind or
    ''' postback.
    ''' </summary>
    Protected Sub RadGrid1_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles RadGrid1.PreRender
        If Session("PG-ShowWebAPIIDs") = True Then
            Me.RadGrid1.MasterTableView.GetColumn("PrivilegedAccountID").Visible = True
        Else
            Me.RadGrid1.MasterTableView.GetColumn("PrivilegedAccountID").Visible = False
        End If
    End Sub

    Protected Sub ToggleAPIIDsButton_Click(sender As Object, e As System.EventArgs) Handles ToggleAPIIDsButton.Click
        ' A missing flag compares as False, so the first click shows the IDs.
        If Session("PG-ShowWebAPIIDs") = True Then
            Session("PG-ShowWebAPIIDs") = False
            Me.RadGrid1.Rebind()
        Else
            Session("PG-ShowWebAPIIDs") = True
            Me.RadGrid1.Rebind()
        End If
    End Sub

    Private Sub ShowCredentials_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ShowCredentials.SelectedIndexChanged
        ' Runs before Rebind so the toggle button's state matches the new selection. Rebind then
        ' raises NeedDataSource, which sets the data source again.
        Me.QueryPrivilegedAccounts()
        Me.RadGrid1.Rebind()
    End Sub

    Private Sub Sites_SelectedIndexChanged(sender As Object, e As Telerik.Web.UI.RadComboBoxSelectedIndexChangedEventArgs) Handles Sites.SelectedIndexChanged
        Me.QueryPrivilegedAccounts()
        Me.RadGrid1.Rebind()
    End Sub

    Private Sub AccountTypes_SelectedIndexChanged(sender As Object, e As Telerik.Web.UI.RadComboBoxSelectedIndexChangedEventArgs) Handles AccountTypes.SelectedIndexChanged
        Me.QueryPrivilegedAccounts()
        Me.RadGrid1.Rebind()
    End Sub

End Class
