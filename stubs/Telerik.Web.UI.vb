' Stands in for Telerik's UI controls for ASP.NET AJAX, which no registry serves: only the types and
' members that the page uses, rendered as plain HTML, with full postbacks in place of AJAX updates.
' Skins, animations and client-side resizing or reordering are accepted and ignored.
Namespace Telerik.Web

    Public Class SkinRegistrar
        Public Shared Function GetWebResourceUrl(page As Page, type As Type, name As String) As String
            Return page.ClientScript.GetWebResourceUrl(type, name)
        End Function
    End Class

End Namespace

Namespace Telerik.Web.UI

    Friend Module ClientEvents
        ' Calls the page's client handler with (sender, eventArgs) shaped as the page's scripts use
        ' them, then runs the postback unless the handler cancelled. Returns False when cancelled.
        Private Const Script As String = "function radRaise(h,t,v,p){var c=false,a={get_item:function(){return{get_text:function(){return t},get_value:function(){return v}}},set_cancel:function(x){c=x}},s={findItemByValue:function(){return{close:function(){}}}};if(h)window[h](s,a);if(!c)p();return !c}"

        Function Js(text As String) As String
            Return HttpUtility.JavaScriptStringEncode(text, True)
        End Function

        ''' <summary>
        ''' The page's client handler gets a sender whose findItemByValue ignores its argument and
        ''' returns an item whose close does nothing, and an args object with only get_item and
        ''' set_cancel; Telerik's client objects look up and close the real item and offer far more
        ''' methods.
        ''' </summary>
        Function Raise(control As Control, handler As String, textJs As String, valueJs As String, postBack As String) As String
            control.Page.ClientScript.RegisterStartupScript(GetType(ClientEvents), "radRaise", Script, True)
            Return "radRaise(" & Js(handler) & "," & textJs & "," & valueJs & ",function(){" & postBack & "})"
        End Function
    End Module

    Public Class RadCodeBlock
        Inherits Control
    End Class

    Public Class RadScriptManager
        Inherits ScriptManager
    End Class

    Public Class RadAjaxPanel
        Inherits Panel
    End Class

    <ParseChildren(True)>
    Public Class RadAjaxManager
        Inherits Control
        Public AsyncPostBackTimeout As Integer
        Public ReadOnly Property AjaxSettings As New List(Of AjaxSetting)

        Public Sub Alert(text As String)
            ScriptManager.RegisterStartupScript(Page, GetType(RadAjaxManager), "alert", "alert(" & Js(text) & ");", True)
        End Sub
    End Class

    <ParseChildren(True)>
    Public Class AjaxSetting
        Public AjaxControlID As String
        Public ReadOnly Property UpdatedControls As New List(Of AjaxUpdatedControl)
    End Class

    Public Class AjaxUpdatedControl
        Public ControlID As String
    End Class

    Public Class Animation
        Public Property Duration As Integer
        Public Property Type As String
    End Class

    Public Class RadComboBoxItem
        Inherits Control
        Private _value As String
        Public Text, ImageUrl As String
        Public Selected As Boolean
        Public ReadOnly Property Font As FontInfo = New Style().Font

        ' As ASP.NET's ListItem does, an item whose Value was never set takes its Text.
        Public Property Value As String
            Get
                Return If(_value, Text)
            End Get
            Set(value As String)
                _value = value
            End Set
        End Property
    End Class

    Public Class RadComboBoxSelectedIndexChangedEventArgs
        Inherits EventArgs
    End Class

    ' A select list; with AutoPostBack a change posts back and raises SelectedIndexChanged.
    <ParseChildren(True)>
    Public Class RadComboBox
        Inherits WebControl
        Implements IPostBackDataHandler

        Public Skin, MaxHeight, DropDownWidth, Filter, OnClientSelectedIndexChanging As String
        Public NoWrap, AutoPostBack, CausesValidation, AllowCustomText, MarkFirstMatch As Boolean
        Public ReadOnly Property Items As New List(Of RadComboBoxItem)
        Public Event SelectedIndexChanged As EventHandler(Of RadComboBoxSelectedIndexChangedEventArgs)

        Public ReadOnly Property SelectedItem As RadComboBoxItem
            Get
                Return If(Items.Find(Function(item) item.Selected), Items.FirstOrDefault())
            End Get
        End Property

        Public Property SelectedValue As String
            Get
                Return If(SelectedItem Is Nothing, "", SelectedItem.Value)
            End Get
            Set(value As String)
                For Each item In Items
                    item.Selected = item.Value = value
                Next
            End Set
        End Property

        Protected Overrides ReadOnly Property TagKey As HtmlTextWriterTag
            Get
                Return HtmlTextWriterTag.Select
            End Get
        End Property

        ' The items are kept across postbacks, the ones the page adds as much as those of the markup.
        Protected Overrides Function SaveViewState() As Object
            ViewState("Items") = Items.Select(Function(item) New String() {item.Text, item.Value, If(item.Selected, "1", "")}).ToArray()
            Return MyBase.SaveViewState()
        End Function

        Protected Overrides Sub LoadViewState(state As Object)
            MyBase.LoadViewState(state)
            Items.Clear()
            ' Only Text, Value and Selected survive a postback, so ImageUrl or Font set on added
            ' items is lost, while Telerik's combo box items keep their properties in view state.
            For Each saved As String() In ViewState("Items")
                Items.Add(New RadComboBoxItem With {.Text = saved(0), .Value = saved(1), .Selected = saved(2) <> ""})
            Next
        End Sub

        Private Function LoadPostData(key As String, values As NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
            Dim before = SelectedValue
            SelectedValue = values(key)
            Return SelectedValue <> before
        End Function

        Private Sub RaisePostDataChangedEvent() Implements IPostBackDataHandler.RaisePostDataChangedEvent
            RaiseEvent SelectedIndexChanged(Me, New RadComboBoxSelectedIndexChangedEventArgs)
        End Sub

        Protected Overrides Sub AddAttributesToRender(writer As HtmlTextWriter)
            MyBase.AddAttributesToRender(writer)
            writer.AddAttribute("name", UniqueID)
            Dim postBack = If(AutoPostBack, Page.ClientScript.GetPostBackEventReference(Me, ""), "")
            writer.AddAttribute("onchange", "if(!" & Raise(Me, OnClientSelectedIndexChanging, "this.options[this.selectedIndex].text", "this.value", postBack) & ")this.value=" & Js(SelectedValue))
        End Sub

        Protected Overrides Sub RenderContents(writer As HtmlTextWriter)
            Dim selected = SelectedItem
            For Each item In Items
                writer.AddAttribute("value", item.Value)
                If item Is selected Then writer.AddAttribute("selected", "selected")
                writer.RenderBeginTag("option")
                writer.WriteEncodedText(item.Text)
                writer.RenderEndTag()
            Next
        End Sub
    End Class

    Public Class MenuGroupSettings
        Public OffsetX, OffsetY As Integer
    End Class

    <ParseChildren(True)>
    Public Class RadMenuItem
        Public Text, Value, ImageUrl, HoveredImageUrl, ExpandedImageUrl, Style, FocusedCssClass As String
        Public PostBack As Boolean = True
        Public ReadOnly Property GroupSettings As New MenuGroupSettings
        Public ReadOnly Property Items As New List(Of RadMenuItem)
    End Class

    Public Class RadMenuEventArgs
        Inherits EventArgs
        Public ReadOnly Item As RadMenuItem

        Public Sub New(item As RadMenuItem)
            Me.Item = item
        End Sub
    End Class

    ' Each item shows as a link with its image and text, its child items after it; clicking one
    ' that posts back raises ItemClick with that item.
    <ParseChildren(True)>
    Public Class RadMenu
        Inherits WebControl
        Implements IPostBackEventHandler

        Public Skin, OnClientItemClicking As String
        Public ClickToOpen As Boolean
        Public ReadOnly Property CollapseAnimation As New Animation
        Public ReadOnly Property ExpandAnimation As New Animation
        Public ReadOnly Property Items As New List(Of RadMenuItem)
        Public Event ItemClick As EventHandler(Of RadMenuEventArgs)

        Protected Overrides Sub RenderContents(writer As HtmlTextWriter)
            RenderItems(writer, Items, "")
        End Sub

        ' An item's postback argument is its path of indexes, such as "0:1".
        Private Sub RenderItems(writer As HtmlTextWriter, items As List(Of RadMenuItem), path As String)
            For i = 0 To items.Count - 1
                Dim item = items(i)
                If item.PostBack Then
                    writer.AddAttribute("href", "#")
                    writer.AddAttribute("onclick", Raise(Me, OnClientItemClicking, Js(item.Text), Js(item.Value), Page.ClientScript.GetPostBackEventReference(Me, path & i)) & ";return false")
                End If
                writer.RenderBeginTag("a")
                If item.ImageUrl <> "" Then
                    writer.AddAttribute("src", ResolveUrl(item.ImageUrl))
                    writer.RenderBeginTag("img")
                    writer.RenderEndTag()
                End If
                writer.WriteEncodedText(item.Text & " ")
                writer.RenderEndTag()
                RenderItems(writer, item.Items, path & i & ":")
            Next
        End Sub

        Private Sub RaisePostBackEvent(argument As String) Implements IPostBackEventHandler.RaisePostBackEvent
            Dim item As RadMenuItem = Nothing, level = Items
            For Each index In argument.Split(":"c)
                item = level(index)
                level = item.Items
            Next
            RaiseEvent ItemClick(Me, New RadMenuEventArgs(item))
        End Sub
    End Class

    Public Class GridNeedDataSourceEventArgs
        Inherits EventArgs
    End Class

    Public Class GridItemEventArgs
        Inherits EventArgs
        Public ReadOnly Item As GridItem

        Public Sub New(item As GridItem)
            Me.Item = item
        End Sub
    End Class

    Public Class GridCommandEventArgs
        Inherits CommandEventArgs
        Public ReadOnly Item As GridItem

        Public Sub New(item As GridItem, e As CommandEventArgs)
            MyBase.New(e)
            Me.Item = item
        End Sub
    End Class

    ' A row of the grid: its cells hold the columns' ItemTemplates, bound to DataItem.
    Public Class GridItem
        Inherits TableRow
        Implements INamingContainer
        Public Property DataItem As Object
    End Class

    Public Class GridDataItem
        Inherits GridItem

        ''' <summary>
        ''' Any field of the bound row can be read here, whether or not it is named in DataKeyNames;
        ''' Telerik keeps key values only for the fields that DataKeyNames lists.
        ''' </summary>
        Public Function GetDataKeyValue(name As String) As Object
            Return DataBinder.Eval(DataItem, name)
        End Function
    End Class

    <ParseChildren(True)>
    Public Class GridTemplateColumn
        Public UniqueName, DataField, SortExpression, HeaderText, DataType As String
        Public Visible As Boolean = True, AllowFiltering As Boolean = True
        Public ReadOnly Property HeaderStyle As New TableItemStyle
        Public ReadOnly Property ItemStyle As New TableItemStyle
        <TemplateContainer(GetType(GridItem))>
        Public Property ItemTemplate As ITemplate
    End Class

    Public Class GridPagerStyle
        Public Mode As String
    End Class

    <ParseChildren(True)>
    Public Class GridTableView
        Public DataKeyNames, ClientDataKeyNames As String
        Public AllowFilteringByColumn As Boolean
        Public ReadOnly Property PagerStyle As New GridPagerStyle
        Public ReadOnly Property Columns As New List(Of GridTemplateColumn)

        Public Function GetColumn(uniqueName As String) As GridTemplateColumn
            Return Columns.Find(Function(column) column.UniqueName = uniqueName)
        End Function
    End Class

    Public Class GridFilterMenu
        Public Skin As String, EnableTheming As Boolean
        Public ReadOnly Property CollapseAnimation As New Animation
    End Class

    Public Class GridSelecting
        Public AllowRowSelect As Boolean
    End Class

    Public Class GridResizing
        Public AllowResizeToFit, AllowColumnResize, AllowRowResize, EnableRealTimeResize, ClipCellContentOnResize, ResizeGridOnColumnResize As Boolean
    End Class

    <ParseChildren(True)>
    Public Class GridClientSettings
        Public AllowColumnsReorder, ReorderColumnsOnClient, EnableRowHoverStyle As Boolean, ColumnsReorderMethod As String
        Public ReadOnly Property Selecting As New GridSelecting
        Public ReadOnly Property Resizing As New GridResizing
    End Class

    Public Class GridGroupingSettings
        Public CaseSensitive As Boolean = True
    End Class

    ' A table of the current page's rows under a header row that sorts, a row of filter boxes and a
    ' pager. It raises NeedDataSource on every load, so that the rows' controls exist for their
    ' events, and again on Rebind.
    <ParseChildren(True)>
    Public Class RadGrid
        Inherits WebControl
        Implements IPostBackEventHandler, INamingContainer

        Public Skin As String
        Public AutoGenerateColumns, AllowColumnResize, ShowStatusBar, EnableLinqExpressions As Boolean
        Public AllowPaging, AllowSorting, SortDescending As Boolean, SortExpression As String = ""
        Public PageSize As Integer = 10, CurrentPageIndex As Integer
        Public DataSource As Object
        Public ReadOnly Property MasterTableView As New GridTableView
        Public ReadOnly Property FilterMenu As New GridFilterMenu
        Public ReadOnly Property ClientSettings As New GridClientSettings
        Public ReadOnly Property GroupingSettings As New GridGroupingSettings
        Public Event NeedDataSource As EventHandler(Of GridNeedDataSourceEventArgs)
        Public Event ItemDataBound As EventHandler(Of GridItemEventArgs)
        Public Event ItemCommand As EventHandler(Of GridCommandEventArgs)
        Private RowCount As Integer

        Private ReadOnly Property Columns As List(Of GridTemplateColumn)
            Get
                Return MasterTableView.Columns
            End Get
        End Property

        Private Function FilterText(index As Integer) As String
            Return If(Page.Request.Form(UniqueID & "$f" & index), "")
        End Function

        Protected Overrides ReadOnly Property TagKey As HtmlTextWriterTag
            Get
                Return HtmlTextWriterTag.Table
            End Get
        End Property

        Protected Overrides Function SaveViewState() As Object
            Return New Object() {MyBase.SaveViewState(), AllowPaging, PageSize, CurrentPageIndex, SortExpression, SortDescending}
        End Function

        Protected Overrides Sub LoadViewState(state As Object)
            MyBase.LoadViewState(state(0))
            AllowPaging = state(1) : PageSize = state(2) : CurrentPageIndex = state(3) : SortExpression = state(4) : SortDescending = state(5)
        End Sub

        Protected Overrides Sub OnLoad(e As EventArgs)
            MyBase.OnLoad(e)
            Rebind()
        End Sub

        Public Sub Rebind()
            RaiseEvent NeedDataSource(Me, New GridNeedDataSourceEventArgs)
            Dim table As DataTable = DataSource
            Dim sort = If(table.Columns.Contains(SortExpression), SortExpression & If(SortDescending, " DESC", ""), "")
            Dim comparison = If(GroupingSettings.CaseSensitive, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
            Dim filters = Enumerable.Range(0, Columns.Count).Select(AddressOf FilterText).ToArray()
            Dim rows = New DataView(table, "", sort, DataViewRowState.CurrentRows).Cast(Of DataRowView)().Where(
                Function(row) Enumerable.Range(0, Columns.Count).All(
                    Function(i) filters(i) = "" OrElse row(Columns(i).DataField).ToString().IndexOf(filters(i), comparison) >= 0)).ToList()
            RowCount = rows.Count
            Controls.Clear()
            For Each row In If(AllowPaging, rows.Skip(CurrentPageIndex * PageSize).Take(PageSize), rows)
                Dim item As New GridDataItem With {.ID = "i" & Controls.Count, .DataItem = row, .EnableViewState = False}
                For Each column In Columns
                    Dim cell As New TableCell
                    cell.ApplyStyle(column.ItemStyle)
                    column.ItemTemplate.InstantiateIn(cell)
                    item.Cells.Add(cell)
                Next
                Controls.Add(item)
                item.DataBind()
                RaiseEvent ItemDataBound(Me, New GridItemEventArgs(item))
            Next
        End Sub

        Protected Overrides Function OnBubbleEvent(source As Object, args As EventArgs) As Boolean
            Dim command = TryCast(args, CommandEventArgs)
            If command IsNot Nothing Then RaiseEvent ItemCommand(Me, New GridCommandEventArgs(source.NamingContainer, command))
            Return command IsNot Nothing
        End Function

        ' "Sort$expression" sorts, a second time in reverse; "Page$index" pages; "Filter" filters.
        Private Sub RaisePostBackEvent(argument As String) Implements IPostBackEventHandler.RaisePostBackEvent
            Dim parts = argument.Split("$"c)
            If parts(0) = "Sort" Then
                ' Clicking the same column alternates ascending and descending, so a third click
                ' on "Description" sorts ascending again; Telerik's default natural sort returns
                ' to unsorted on the third click instead.
                SortDescending = parts(1) = SortExpression AndAlso Not SortDescending
                SortExpression = parts(1)
            End If
            ' Any argument other than "Page$n", sorting and filtering included, sends the grid
            ' back to the first page.
            CurrentPageIndex = If(parts(0) = "Page", CInt(parts(1)), 0)
            Rebind()
        End Sub

        Protected Overrides Sub RenderContents(writer As HtmlTextWriter)
            writer.RenderBeginTag("tr")
            For Each column In Columns.Where(Function(c) c.Visible)
                column.HeaderStyle.AddAttributesToRender(writer)
                writer.RenderBeginTag("th")
                If AllowSorting AndAlso column.SortExpression <> "" Then
                    writer.AddAttribute("href", Page.ClientScript.GetPostBackClientHyperlink(Me, "Sort$" & column.SortExpression))
                End If
                writer.RenderBeginTag("a")
                writer.WriteEncodedText(column.HeaderText)
                writer.RenderEndTag()
                writer.RenderEndTag()
            Next
            writer.RenderEndTag()
            If MasterTableView.AllowFilteringByColumn Then
                writer.RenderBeginTag("tr")
                For i = 0 To Columns.Count - 1
                    If Not Columns(i).Visible Then Continue For
                    writer.RenderBeginTag("td")
                    If Columns(i).AllowFiltering Then
                        writer.AddAttribute("name", UniqueID & "$f" & i)
                        writer.AddAttribute("value", FilterText(i))
                        writer.AddAttribute("onkeydown", "if(event.keyCode==13){" & Page.ClientScript.GetPostBackEventReference(Me, "Filter") & ";return false}")
                        writer.RenderBeginTag("input")
                        writer.RenderEndTag()
                    End If
                    writer.RenderEndTag()
                Next
                writer.RenderEndTag()
            End If
            For Each item As GridItem In Controls
                For i = 0 To Columns.Count - 1
                    item.Cells(i).Visible = Columns(i).Visible
                Next
            Next
            MyBase.RenderContents(writer)
            If AllowPaging AndAlso RowCount > PageSize Then
                writer.RenderBeginTag("tr")
                writer.AddAttribute("colspan", Columns.Where(Function(c) c.Visible).Count().ToString())
                writer.RenderBeginTag("td")
                For index = 0 To (RowCount - 1) \ PageSize
                    If index <> CurrentPageIndex Then writer.AddAttribute("href", Page.ClientScript.GetPostBackClientHyperlink(Me, "Page$" & index))
                    writer.RenderBeginTag("a")
                    writer.Write(index + 1 & " ")
                    writer.RenderEndTag()
                Next
                writer.RenderEndTag()
                writer.RenderEndTag()
            End If
        End Sub
    End Class

End Namespace
