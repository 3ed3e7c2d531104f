<%@ Page Language="VB" AutoEventWireup="false" CodeBehind="default.aspx.vb" Inherits="admin_privilegedaccounts_default" ViewStateEncryptionMode="Always" %>

<!DOCTYPE html>

<html xmlns="http://www.w3.org/1999/xhtml">
<head id="Head1" runat="server">
    <link href="~/App_Themes/stylesheet-8000.css" type="text/css" rel="stylesheet" />
    <link href="~/App_Themes/Menu.Metro.css" type="text/css" rel="stylesheet" />
<script type="text/javascript" src="/App_JScript/jquery-1.12.4.min.js"></script>
<script type="text/javascript" src="/App_JScript/cs_library-8537.min.js"></script>
<title></title>
    <asp:Literal ID="litHead" runat="server"></asp:Literal>
    <telerik:RadCodeBlock runat="server">

        <style type="text/css"  >

    .RadGrid_Metro .rgCommandRow a,.RadGrid_Metro .rgCommandRow input[type="submit"],.RadGrid_Metro .rgEditForm a,.RadGrid_Metro .rgEditForm input[type="submit"]{min-height:20px;padding:.20em 1.0em .20em 25px;color:#333;background-color: #fff;font-family:'Segoe UI','Open Sans',Arial,sans-serif;font-weight:400}.RadGrid_Metro .rgCommandRow a{background-repeat:no-repeat;background-position-y:2px;background-position-x:3px}.RadGrid_Metro .rgCommandRow a.rgAdd{background-image:url('<%=Telerik.Web.SkinRegistrar.GetWebResourceUrl(Page, GetType(Telerik.Web.UI.RadGrid), "Telerik.Web.UI.Skins.Metro.Common.radActionsSprite.png") %>')}

    .NewNavigation li a img{vertical-align:text-top;padding-right:8px}

    .InlineButton {
	    -webkit-appearance:none;
	    padding:1px 3px;
	    margin: 1px 0 0 0;
	    background: #FFFFFF;
	    border: 1px solid #C0C0C0;
	    -webkit-border-radius: 2px;
	    -moz-border-radius: 2px;
	    border-radius: 2px;
	    font-size: 11px;
	    color: #8C8C8C;
    }

    .InlineButton:hover
    {
        color: #3392BC;
        border: 1px solid #3392BC;
    }

</style>

    
        

    </telerik:RadCodeBlock>
<telerik:RadCodeBlock runat="server" ID="RadCodeBlock1">
<script type="text/javascript">

    function onGridMenuClicked(sender, eventArgs) {
        var item = eventArgs.get_item();

        // ¿ is used so we can extract multiple values
        // Arg(0) = PrivilegedAccountID 
        // Arg(1) = Description
        // Arg(2) = NoScripts 

        if (item.get_text() == 'Delete') {
            var alertMessage = "Are you sure you want to delete the selected Privileged Account Credential? Prior to deleting, a check will be done to ensure the account is not currently in use.";
            var proceed = confirm(alertMessage);
            if (!proceed) {
                eventArgs.set_cancel(true);
                sender.findItemByValue("RootMenu").close();
            }
            else
                displayPopupMessage('Privileged Account Credential Successfully Deleted');
        }
    }

</script>
</telerik:RadCodeBlock>
</head>
<body>
    <form id="form1" runat="server">
     <telerik:RadScriptManager runat="server" ID="RadScriptManager1" AsyncPostBackTimeout="3600" />
    <telerik:RadAjaxManager runat="server" ID="RadAjaxManager1" AsyncPostBackTimeout="3600">
        <AjaxSettings>           
            <telerik:AjaxSetting AjaxControlID="RadGrid1">
                <UpdatedControls>
                    <telerik:AjaxUpdatedControl ControlID="RadGrid1" />
                </UpdatedControls>
            </telerik:AjaxSetting>

            <telerik:AjaxSetting AjaxControlID="ShowCredentials">
                <UpdatedControls>
                    <telerik:AjaxUpdatedControl ControlID="MainPanel" />
                </UpdatedControls>
            </telerik:AjaxSetting>

            <telerik:AjaxSetting AjaxControlID="Sites">
                <UpdatedControls>
                    <telerik:AjaxUpdatedControl ControlID="MainPanel" />
                </UpdatedControls>
            </telerik:AjaxSetting>

            <telerik:AjaxSetting AjaxControlID="AccountTypes">
                <UpdatedControls>
                    <telerik:AjaxUpdatedControl ControlID="MainPanel" />            
                </UpdatedControls>
            </telerik:AjaxSetting>

         
        </AjaxSettings>
    </telerik:RadAjaxManager>
    <div id="outerPageContainer" class="outerPageContainer">
        <telerik:RadAjaxPanel runat="server" ID="MainPanel" Width="100%" Height="100%" CssClass="mainPanel">
        <div id="innerPageContainer" class="innerPageContainer" style="overflow: visible;">
            <div id="paddingContainer" class="paddingContainer">
         <div class="title"><asp:Image ID="Image2" runat="server" ImageUrl="~/images/black-privileged-accounts-16.png" ImageAlign="Baseline" />&nbsp;Privileged Account Credentials</div> 
    <div class="line" style="width: 280px;"></div>  
    <div>Below are all the Privileged Account Credentials which can be used for Active Directory Account lookups, Host and Account Discovery, and Password Resets.
        In order for these credentials to be outside of the Administration area, you must first apply permissions to them via the 'Actions' drop-down menu. Permissions can be applied to user's accounts or security groups.<br /><br />
    </div>
    
    <fieldset style="height: 110px; width: 650px;">
        <legend>Privileged Account Filter</legend>
        <div style="padding-top: 15px; padding-left: 5px;">

        <table style="border: 0px; padding-bottom: 5px;">
            <tr>                
                 <td valign="top">
                     <div style="padding-bottom: 3px; font-weight: bold;">Site Location</div>
                     <telerik:RadComboBox runat="server" ID="Sites" Skin="Metro" Width="250px" MaxHeight="300px" DropDownWidth="334px" NoWrap="true" AutoPostBack="true" CausesValidation="false" Filter="Contains" AllowCustomText="False" MarkFirstMatch="False"  />
                 </td>
                   <td style="vertical-align: top; width: 20px;">&nbsp;</td>
                <td valign="top">
                     <div style="padding-bottom: 3px; font-weight: bold;">Account Type</div>
                     <telerik:RadComboBox runat="server" ID="AccountTypes" Skin="Metro" Width="250px" MaxHeight="300px" DropDownWidth="334px" NoWrap="true" AutoPostBack="true" CausesValidation="false" Filter="Contains" AllowCustomText="False" MarkFirstMatch="False"  />
                 </td>
            </tr>
        </table>

            <asp:RadioButtonList runat="server" ID="ShowCredentials" RepeatDirection="Horizontal" AutoPostBack="true" style="float: left;">
                <asp:ListItem Value="False" Text="Show Credentials I have access to" Selected="True" />
                <asp:ListItem Value="True" Text="Show all Credentials" />
            </asp:RadioButtonList>

        </div>
    </fieldset>
    <br />

     <telerik:RadGrid runat="server" ID="RadGrid1" AllowPaging="True" AllowSorting="True" Skin="Metro" AutoGenerateColumns="False" AllowColumnResize="True" PageSize="10" ShowStatusBar="true"  EnableLinqExpressions="false">
                 <MasterTableView DataKeyNames="PrivilegedAccountID,Description,UserName,HasPermissions" ClientDataKeyNames="PrivilegedAccountID,Description,UserName,HasPermissions" AllowFilteringByColumn="True">                    
                     <PagerStyle Mode="Advanced" />
                     <Columns>
                         <telerik:GridTemplateColumn UniqueName="ActionsColumn" HeaderText="Actions" AllowFiltering="false" HeaderStyle-HorizontalAlign="Center" ItemStyle-HorizontalAlign="left" HeaderStyle-Width="60px" ItemStyle-Width="60px" >                
                            <ItemTemplate>
        <telerik:RadMenu runat="server" ID="RadMenu1" Skin="Metro" Style="padding-left: 15px; z-index: 10" OnClientItemClicking="onGridMenuClicked" BorderColor="Transparent" BackColor="Transparent" ForeColor="Transparent" ClickToOpen="True" OnItemClick="RadMenu1_ItemClick">
                                    <CollapseAnimation Duration="1"></CollapseAnimation>
                                    <ExpandAnimation Duration="1"></ExpandAnimation>                    
                                    <Items>
                                        <telerik:RadMenuItem PostBack="false" Style="height:18px; margin-top: -2px; cursor: pointer;" ImageUrl="~/images/action3.png" HoveredImageUrl="~/images/action3_hover.png" ExpandedImageUrl="~/images/action3_expanded.png" Value="RootMenu" >
                                             <GroupSettings OffsetY="2" OffsetX="1" />                                  
                                            <Items>                           
                                                 <telerik:RadMenuItem Text="View Permissions" ImageUrl="~/images/black-user-accounts-16.png" style="cursor: pointer;" FocusedCssClass="BaseColor" />
                                                 <telerik:RadMenuItem Text="Delete" ImageUrl="~/images/black-delete-16.png" style="cursor: pointer;" FocusedCssClass="BaseColor" />
                                                 </Items>
                                             </telerik:RadMenuItem>
                                    </Items>
                                </telerik:RadMenu>
                    </ItemTemplate>
                         </telerik:GridTemplateColumn>

                         <telerik:GridTemplateColumn UniqueName="PrivilegedAccountID" DataField="PrivilegedAccountID" SortExpression="PrivilegedAccountID" HeaderText="PrivilegedAccountID" Visible="false" DataType="System.Int32" HeaderStyle-HorizontalAlign="Center" ItemStyle-HorizontalAlign="Center" HeaderStyle-ForeColor="#ff3333" HeaderStyle-Width="100px" ItemStyle-Width="100px" ItemStyle-ForeColor="#ff3333">
                             <ItemTemplate>
                <%#Eval("PrivilegedAccountID")%></ItemTemplate>
                             <ItemStyle />
                         </telerik:GridTemplateColumn>

                         <telerik:GridTemplateColumn UniqueName="Description" DataField="Description" SortExpression="Description" HeaderText="Description" HeaderStyle-HorizontalAlign="Left" ItemStyle-HorizontalAlign="Left">
                             <ItemTemplate>
            <asp:LinkButton runat="server" ID="LinkButton1" CssClass="GridHyperlink" CommandName="EditAccount"  CommandArgument='<%#Eval("PrivilegedAccountID")%>' ><%#HttpUtility.HtmlEncode(Eval("Description"))%></asp:LinkButton>
            </ItemTemplate>
                         </telerik:GridTemplateColumn>

                         <telerik:GridTemplateColumn UniqueName="UserName" DataField="UserName" SortExpression="UserName" HeaderText="UserName" DataType="System.String">
                             <ItemTemplate><%#HttpUtility.HtmlEncode(Eval("UserName"))%></ItemTemplate>
                             <ItemStyle />
                         </telerik:GridTemplateColumn>

                         <telerik:GridTemplateColumn UniqueName="AccountType" DataField="AccountType" SortExpression="AccountType" HeaderText="Account Type" DataType="System.String">
                             <ItemTemplate>
            <asp:Image runat="server" ID="AccountTypeImage" ImageUrl='<%#IIf(HttpUtility.HtmlEncode(DataBinder.Eval(DirectCast(Container, GridItem).DataItem, "ImageFileName").ToString()) = "", "~/images/spacer.gif", "~/images/LookupImages/" + HttpUtility.HtmlEncode(DataBinder.Eval(DirectCast(Container, GridItem).DataItem, "ImageFileName").ToString()) )%>' BorderWidth="0" Style="vertical-align: text-top" />
            <%#HttpUtility.HtmlEncode(Eval("AccountType"))%>
        </ItemTemplate>
                             <ItemStyle />
                         </telerik:GridTemplateColumn>

                         <telerik:GridTemplateColumn UniqueName="SiteLocation" DataField="SiteLocation" SortExpression="SiteLocation" HeaderText="Site Location" DataType="System.String">
                             <ItemTemplate><%#HttpUtility.HtmlEncode(Eval("SiteLocation"))%></ItemTemplate>
                             <ItemStyle />
                         </telerik:GridTemplateColumn>

                         <telerik:GridTemplateColumn UniqueName="LinkedForUpdate" HeaderText="Linked For Update" DataField="Description" SortExpression="LinkedForUpdate" DataType="System.String" HeaderStyle-Width="110px" ItemStyle-Width="110px" HeaderStyle-HorizontalAlign="Center" ItemStyle-HorizontalAlign="Center">                                                    
                            <ItemTemplate>
            <asp:Image ID="LinkedImage" runat="server" BorderWidth="0" Style="vertical-align: middle;" ImageUrl='<%#IIf(DataBinder.Eval(Container.DataItem, "PasswordID") <> "0", "/images/yes.png", "/images/no.png") %>' />
            </ItemTemplate>
                        </telerik:GridTemplateColumn>
                    
                     </Columns>               
                 </MasterTableView>
                 <FilterMenu CollapseAnimation-Duration="200" CollapseAnimation-Type="OutQuint" Skin="Metro" EnableTheming="True"></FilterMenu>
             <ClientSettings AllowColumnsReorder="true" ReorderColumnsOnClient="false" ColumnsReorderMethod="Reorder" EnableRowHoverStyle="true">
                 <Selecting AllowRowSelect="false" />
                 <Resizing AllowResizeToFit="true" AllowColumnResize="true" AllowRowResize="false" EnableRealTimeResize="false" ClipCellContentOnResize="false" ResizeGridOnColumnResize="false" />
             </ClientSettings> 
                     <GroupingSettings CaseSensitive="false" />     
             </telerik:RadGrid>
    <div style="margin-top: 8px;">
    <asp:LinkButton runat="server" ID="AddButton" CssClass="stLink" CausesValidation="false">Add</asp:LinkButton>&nbsp;|&nbsp;
    <asp:LinkButton runat="server" ID="ToggleAPIIDsButton" CssClass="stLink" CausesValidation="false">Toggle Visibility of Web API IDs</asp:LinkButton>&nbsp;|&nbsp;
    <div style="display:inline;" id="GridActions" runat="server">
        <telerik:RadComboBox runat="server" ID="GridActionsComboBox" Skin="Metro" Width="160px" AutoPostBack="true" OnClientSelectedIndexChanging="GridActionsIndexChanging">
             <Items>
                <telerik:RadComboBoxItem Text="Grid Layout Actions..." Font-Italic="True" runat="server" />
                <telerik:RadComboBoxItem Text="Save Grid Layout" Value="Save" ImageUrl="/images/black-save-16.png" runat="server" />
                <telerik:RadComboBoxItem Text="Reset to 10 Records" Value="10" ImageUrl="/images/black-bars-10-16.png" runat="server"  />
                <telerik:RadComboBoxItem Text="Reset to 20 Records" Value="20" ImageUrl="/images/black-bars-20-16.png" runat="server"  />          
                <telerik:RadComboBoxItem Text="Reset to 30 Records" Value="30" ImageUrl="/images/black-bars-30-16.png" runat="server"  />          
                <telerik:RadComboBoxItem Text="Reset to 40 Records" Value="40" ImageUrl="/images/black-bars-40-16.png" runat="server"  />          
                <telerik:RadComboBoxItem Text="Reset to 50 Records" Value="50" ImageUrl="/images/black-bars-50-16.png" runat="server"  />          
                <telerik:RadComboBoxItem Text="Reset to All Records" Value="0" ImageUrl="/images/black-bars-all-16.png" runat="server"  />          
            </Items>                                                    
        </telerik:RadComboBox>
    </div>
    </div>
    </div>
            </div>
    </telerik:RadAjaxPanel>
    </div>
    

    </form>
</body>
</html>
