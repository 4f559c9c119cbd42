' Builds the CrossTab report page's controls in code and renders them inside a fixed HTML page
' shell. FrameworkInitialize calls __BuildControlTree, which creates a form holding a year
' drop-down, a hidden print link and a DataList of quarters, and stores each control in the
' inherited fields so other members of the class can reach them. Each DataList item comes from a
' template with a quarter heading and a DataGrid, and both bind from that item's DataItem: the
' heading shows it as text, and the grid passes it as an integer to GetQuarterDetails. Grid rows
' show the month of OrderDate, four regional figures and a total, and SumItems is called for every
' grid item bound.
Option Strict On
Option Explicit On

Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Globalization
Imports ASPNET.StarterKit.Reports

Namespace ASP
    <System.Runtime.CompilerServices.CompilerGlobalScope()> _
    Partial Public Class CrossTab_aspx
        Inherits Global.ASPNET.StarterKit.Reports.CrossTab
        Implements System.Web.SessionState.IRequiresSessionState

        ''' <summary>
        ''' Each builder method stores the object it creates in one of these fields so that the
        ''' calling builder can add it to its parent right after the call returns.
        ''' </summary>
        Private __control3 As ListItem
        Private __control4 As ListItem
        Private __control5 As ListItem
        Private __control2 As ListItemCollection
        Private __control7 As DataBoundLiteralControl
        Private __control12 As DataBoundLiteralControl
        Private __control10 As TemplateColumn
        Private __control13 As BoundColumn
        Private __control14 As BoundColumn
        Private __control15 As BoundColumn
        Private __control16 As BoundColumn
        Private __control17 As BoundColumn
        Private __control9 As DataGridColumnCollection
        Private __control8 As DataGrid
        Private __control18 As TableItemStyle
        ''' <summary>
        ''' Shared by every instance of the page: the dependency list is created on the first
        ''' construction and reused by later instances.
        ''' </summary>
        Private Shared __fileDependencies As ArrayList
        Private Shared __initialized As Boolean = False

        ''' <summary>
        ''' Fills the shared dependency list only while __initialized is False, so later instances
        ''' skip the list and just reuse it.
        ''' </summary>
        Public Sub New()
            If Not __initialized Then
                Dim dependencies As New ArrayList()
                dependencies.Add("c:\windows\microsoft.net\framework\v1.1.4322\Temporary ASP.NET Files\reports\__ghasp\4a526145\CrossTab.aspx")
                __fileDependencies = dependencies
                __initialized = True
            End If
            ' Runs on every construction, unlike the dependency setup above, so each request's
            ' page raises the server script timeout (in seconds) to this value.
            Me.Server.ScriptTimeout = 30000000
        End Sub

        ''' <summary>
        ''' Returning False stops the page from wiring handlers such as Page_Load by method name, so
        ''' any page event handler must be attached explicitly.
        ''' </summary>
        Protected Overrides ReadOnly Property SupportAutoEvents() As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' DirectCast throws InvalidCastException if the running application instance is not a
        ''' Global_asax.
        ''' </summary>
        Protected ReadOnly Property ApplicationInstance() As Global_asax
            Get
                Return DirectCast(Me.Context.ApplicationInstance, Global_asax)
            End Get
        End Property

        ''' <summary>
        ''' Fixed virtual directory that the page's control paths are resolved against.
        ''' </summary>
        Public Overrides ReadOnly Property TemplateSourceDirectory() As String
            Get
                Return "/Reports"
            End Get
        End Property

        ''' <summary>
        ''' Setting Value and adding a literal through IParserAccessor gives the item the same text
        ''' and value, here the year 1996.
        ''' </summary>
        Private Sub __BuildControl__control3()
            Dim item As New ListItem()
            __control3 = item
            item.Value = "1996"
            Dim parser As IParserAccessor = item
            parser.AddParsedSubObject(New LiteralControl("1996"))
        End Sub

        Private Sub __BuildControl__control4()
            Dim item As New ListItem()
            __control4 = item
            item.Value = "1997"
            Dim parser As IParserAccessor = item
            parser.AddParsedSubObject(New LiteralControl("1997"))
        End Sub

        Private Sub __BuildControl__control5()
            Dim item As New ListItem()
            __control5 = item
            item.Value = "1998"
            Dim parser As IParserAccessor = item
            parser.AddParsedSubObject(New LiteralControl("1998"))
        End Sub

        ''' <summary>
        ''' Adds the three years in ascending order, so 1996 is the first item and the one a
        ''' DropDownList shows when nothing else is selected.
        ''' </summary>
        Private Sub __BuildControl__control2(ByVal __ctrl As ListItemCollection)
            __BuildControl__control3()
            __ctrl.Add(__control3)
            __BuildControl__control4()
            __ctrl.Add(__control4)
            __BuildControl__control5()
            __ctrl.Add(__control5)
        End Sub

        Private Function __BuildControlYearDropDownList() As Control
            Dim list As New DropDownList()
            YearDropDownList = list
            list.ID = "YearDropDownList"
            ' With AutoPostBack on, picking another year submits the form at once instead of
            ' waiting for a button.
            list.AutoPostBack = True
            __BuildControl__control2(list.Items)
            Return list
        End Function

        ''' <summary>
        ''' The link starts hidden and renders no markup until code sets Visible to True. Its URL
        ''' runs a client-side Print function, which has to come from a script the page loads, such
        ''' as scripts.js in the head.
        ''' </summary>
        Private Function __BuildControlPrintButton() As Control
            Dim link As New HyperLink()
            PrintButton = link
            link.ID = "PrintButton"
            link.NavigateUrl = "javascript:Print()"
            link.CssClass = "printbutton"
            link.Visible = False
            Dim parser As IParserAccessor = link
            parser.AddParsedSubObject(New LiteralControl("Print"))
            Return link
        End Function

        Private Function __BuildControl__control7() As Control
            ' Two static strings and one bound slot render as static 0, bound 0, static 1. The
            ' bound quarter value therefore appears right after the "Quarter" heading text and
            ' before the markup that opens the inner table, which __BuildControl__control6 closes.
            Dim literal As New DataBoundLiteralControl(2, 1)
            __control7 = literal
            literal.SetStaticString(0, vbCrLf & New String(ControlChars.Tab, 5) & "<table border=""0"" cellpadding=""3"" cellspacing=""0"">" & _
                vbCrLf & New String(ControlChars.Tab, 6) & "<tr>" & _
                vbCrLf & New String(ControlChars.Tab, 7) & "<td colspan=""2"" class=""textbold"">" & _
                vbCrLf & New String(ControlChars.Tab, 8) & "Quarter" & _
                vbCrLf & New String(ControlChars.Tab, 8))
            literal.SetStaticString(1, vbCrLf & New String(ControlChars.Tab, 7) & "</td>" & _
                vbCrLf & New String(ControlChars.Tab, 6) & "</tr>" & _
                vbCrLf & New String(ControlChars.Tab, 6) & "<tr>" & _
                vbCrLf & New String(ControlChars.Tab, 7) & "<td colspan=""2""><img src=""images/spacer.gif"" height=""5""></td>" & _
                vbCrLf & New String(ControlChars.Tab, 6) & "</tr>" & _
                vbCrLf & New String(ControlChars.Tab, 6) & "<tr>" & _
                vbCrLf & New String(ControlChars.Tab, 7) & "<td><img src=""images/spacer.gif"" width=""30""></td>" & _
                vbCrLf & New String(ControlChars.Tab, 7) & "<td>" & _
                vbCrLf & New String(ControlChars.Tab, 8) & "<table border=""0"" cellpadding=""0"" cellspacing=""0"">" & _
                vbCrLf & New String(ControlChars.Tab, 9))
            AddHandler literal.DataBinding, AddressOf __DataBind__control7
            Return literal
        End Function

        ''' <summary>
        ''' Only valid inside the QuartersList item template: the cast throws if the binding
        ''' container is not a DataListItem. For a DataItem of 2, the heading reads "Quarter"
        ''' followed by 2.
        ''' </summary>
        Public Sub __DataBind__control7(ByVal sender As Object, ByVal e As EventArgs)
            Dim container As DataListItem
            Dim literal As DataBoundLiteralControl = DirectCast(sender, DataBoundLiteralControl)
            container = DirectCast(literal.BindingContainer, DataListItem)
            literal.SetDataBoundString(0, Convert.ToString(container.DataItem))
        End Sub

        Private Function __BuildControl__control12() As Control
            ' The static strings are only line breaks and tabs around the bound month name.
            Dim literal As New DataBoundLiteralControl(2, 1)
            __control12 = literal
            literal.SetStaticString(0, vbCrLf & New String(ControlChars.Tab, 13))
            literal.SetStaticString(1, vbCrLf & New String(ControlChars.Tab, 12))
            AddHandler literal.DataBinding, AddressOf __DataBind__control12
            Return literal
        End Function

        ''' <summary>
        ''' Formats OrderDate with the full-month pattern using the current culture, so a row whose
        ''' OrderDate falls in March shows "March". The container must be a DataGridItem, which
        ''' holds only inside the Month column's template.
        ''' </summary>
        Public Sub __DataBind__control12(ByVal sender As Object, ByVal e As EventArgs)
            Dim container As DataGridItem
            Dim literal As DataBoundLiteralControl = DirectCast(sender, DataBoundLiteralControl)
            container = DirectCast(literal.BindingContainer, DataGridItem)
            literal.SetDataBoundString(0, String.Format("{0:MMMM}", DataBinder.Eval(container.DataItem, "OrderDate")))
        End Sub

        ''' <summary>
        ''' The template builder calls this once for each grid row, and each call creates a new
        ''' literal and overwrites __control12, so the field refers only to the most recent row's
        ''' literal.
        ''' </summary>
        Private Sub __BuildControl__control11(ByVal __ctrl As Control)
            __BuildControl__control12()
            Dim parser As IParserAccessor = __ctrl
            parser.AddParsedSubObject(__control12)
        End Sub

        ''' <summary>
        ''' The only template column, used so the month can be formatted from OrderDate. The other
        ''' five columns are BoundColumns that show their DataField values directly.
        ''' </summary>
        Private Sub __BuildControl__control10()
            Dim column As New TemplateColumn()
            __control10 = column
            column.HeaderText = "Month"
            column.ItemStyle.CssClass = "ItemStyle"
            column.HeaderStyle.CssClass = "HeaderStyle"
            column.FooterStyle.CssClass = "FooterStyle"
            column.ItemTemplate = New CompiledTemplateBuilder(New BuildTemplateMethod(AddressOf __BuildControl__control11))
        End Sub

        Private Sub __BuildControl__control13()
            Dim column As New BoundColumn()
            __control13 = column
            column.DataField = "Eastern"
            column.HeaderText = "Eastern"
            column.ItemStyle.CssClass = "ItemStyleRight"
            column.HeaderStyle.CssClass = "HeaderStyleRight"
            column.FooterStyle.CssClass = "FooterStyleRight"
        End Sub

        Private Sub __BuildControl__control14()
            Dim column As New BoundColumn()
            __control14 = column
            column.DataField = "Western"
            column.HeaderText = "Western"
            column.ItemStyle.CssClass = "ItemStyleRight"
            column.HeaderStyle.CssClass = "HeaderStyleRight"
            column.FooterStyle.CssClass = "FooterStyleRight"
        End Sub

        Private Sub __BuildControl__control15()
            Dim column As New BoundColumn()
            __control15 = column
            column.DataField = "Southern"
            column.HeaderText = "Southern"
            column.ItemStyle.CssClass = "ItemStyleRight"
            column.HeaderStyle.CssClass = "HeaderStyleRight"
            column.FooterStyle.CssClass = "FooterStyleRight"
        End Sub

        Private Sub __BuildControl__control16()
            Dim column As New BoundColumn()
            __control16 = column
            column.DataField = "Northern"
            column.HeaderText = "Northern"
            column.ItemStyle.CssClass = "ItemStyleRight"
            column.HeaderStyle.CssClass = "HeaderStyleRight"
            column.FooterStyle.CssClass = "FooterStyleRight"
        End Sub

        Private Sub __BuildControl__control17()
            Dim column As New BoundColumn()
            __control17 = column
            ' The data field is "Sales", but the header reads "Totals", and bold right-aligned
            ' classes mark this column apart from the regional ones.
            column.DataField = "Sales"
            column.HeaderText = "Totals"
            column.ItemStyle.CssClass = "ItemStyleRightBold"
            column.HeaderStyle.CssClass = "HeaderStyleRight"
            column.FooterStyle.CssClass = "FooterStyleRightBold"
        End Sub

        ''' <summary>
        ''' The order of the Add calls is the on-screen column order: Month, Eastern, Western,
        ''' Southern, Northern, Totals.
        ''' </summary>
        Private Sub __BuildControl__control9(ByVal __ctrl As DataGridColumnCollection)
            __BuildControl__control10()
            __ctrl.Add(__control10)
            __BuildControl__control13()
            __ctrl.Add(__control13)
            __BuildControl__control14()
            __ctrl.Add(__control14)
            __BuildControl__control15()
            __ctrl.Add(__control15)
            __BuildControl__control16()
            __ctrl.Add(__control16)
            __BuildControl__control17()
            __ctrl.Add(__control17)
        End Sub

        ''' <summary>
        ''' Builds one grid for each DataList item. Columns are declared explicitly because
        ''' AutoGenerateColumns is off, and ShowFooter adds a footer row that the ItemDataBound
        ''' handler also receives.
        ''' </summary>
        Private Function __BuildControl__control8() As Control
            Dim grid As New DataGrid()
            __control8 = grid
            grid.ID = "DataGrid1"
            ' Parsing with the invariant culture keeps "600px" from being read by the server's
            ' regional settings.
            grid.Width = Unit.Parse("600px", CultureInfo.InvariantCulture)
            grid.AutoGenerateColumns = False
            grid.GridLines = GridLines.None
            grid.ShowFooter = True
            grid.CellPadding = 3
            grid.CssClass = "Content"
            __BuildControl__control9(grid.Columns)
            AddHandler grid.DataBinding, AddressOf __DataBind__control8
            ' Removing before adding leaves exactly one SumItems subscription on this grid's
            ' ItemDataBound event.
            RemoveHandler grid.ItemDataBound, AddressOf Me.SumItems
            AddHandler grid.ItemDataBound, AddressOf Me.SumItems
            Return grid
        End Function

        ''' <summary>
        ''' Runs when the enclosing DataList item binds its children, so DataSource is set before
        ''' the grid creates its rows. For a DataItem of 2, the grid gets GetQuarterDetails(2). CInt
        ''' throws if the DataItem cannot be converted to an integer.
        ''' </summary>
        Public Sub __DataBind__control8(ByVal sender As Object, ByVal e As EventArgs)
            Dim container As DataListItem
            Dim grid As DataGrid = DirectCast(sender, DataGrid)
            container = DirectCast(grid.BindingContainer, DataListItem)
            grid.DataSource = GetQuarterDetails(CInt(container.DataItem))
        End Sub

        ''' <summary>
        ''' Builds one DataList item: heading literal, then grid, then a literal that closes the
        ''' inner table and the outer table opened in __control7's static text. Moving or dropping a
        ''' part would leave unbalanced HTML.
        ''' </summary>
        Private Sub __BuildControl__control6(ByVal __ctrl As Control)
            __BuildControl__control7()
            Dim parser As IParserAccessor = __ctrl
            parser.AddParsedSubObject(__control7)
            __BuildControl__control8()
            parser.AddParsedSubObject(__control8)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & New String(ControlChars.Tab, 8) & "</table>" & _
                vbCrLf & New String(ControlChars.Tab, 7) & "</td>" & _
                vbCrLf & New String(ControlChars.Tab, 6) & "</tr>" & _
                vbCrLf & New String(ControlChars.Tab, 6) & "<tr>" & _
                vbCrLf & New String(ControlChars.Tab, 7) & "<td colspan=""2""><img src=""images/spacer.gif"" height=""10""></td>" & _
                vbCrLf & New String(ControlChars.Tab, 6) & "</tr>" & _
                vbCrLf & New String(ControlChars.Tab, 5) & "</table>" & _
                vbCrLf & New String(ControlChars.Tab, 4)))
        End Sub

        ''' <summary>
        ''' Gives the DataList header the same ReportTitle class used by the title cell on the page.
        ''' </summary>
        Private Sub __BuildControl__control18(ByVal __ctrl As TableItemStyle)
            __ctrl.CssClass = "ReportTitle"
        End Sub

        ''' <summary>
        ''' The list renders items only after a data source is assigned and DataBind is called. Each
        ''' item is built from __BuildControl__control6, so __control7 and __control8 end up
        ''' referring only to the last item's controls.
        ''' </summary>
        Private Function __BuildControlQuartersList() As Control
            Dim list As New DataList()
            QuartersList = list
            list.ID = "QuartersList"
            list.CellSpacing = 0
            list.CellPadding = 0
            list.ItemTemplate = New CompiledTemplateBuilder(New BuildTemplateMethod(AddressOf __BuildControl__control6))
            __BuildControl__control18(list.HeaderStyle)
            Return list
        End Function

        ''' <summary>
        ''' Child order here is render order: label, year list, title table with the print link in
        ''' its right cell, then the quarters list.
        ''' </summary>
        Private Function __BuildControlCrossTab() As Control
            Dim form As New HtmlForm()
            CrossTab = form
            form.ID = "CrossTab"
            form.Method = "post"
            Dim parser As IParserAccessor = form
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & New String(ControlChars.Tab, 3) & "Select Year:" & _
                vbCrLf & New String(ControlChars.Tab, 3)))
            __BuildControlYearDropDownList()
            parser.AddParsedSubObject(YearDropDownList)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & New String(ControlChars.Tab, 3) & "<br>" & _
                vbCrLf & New String(ControlChars.Tab, 3) & "<br>" & _
                vbCrLf & _
                vbCrLf & New String(ControlChars.Tab, 3) & "<table cellpadding=""0"" cellspacing=""0"" width=""635px"" border=""0"">" & _
                vbCrLf & New String(ControlChars.Tab, 4) & "<tr>" & _
                vbCrLf & New String(ControlChars.Tab, 5) & "<td class=""ReportTitle"">CrossTab Report</td>" & _
                vbCrLf & New String(ControlChars.Tab, 5) & "<td align=""right"" width=""50"">" & _
                vbCrLf & New String(ControlChars.Tab, 6)))
            __BuildControlPrintButton()
            parser.AddParsedSubObject(PrintButton)
            parser.AddParsedSubObject(New LiteralControl("</td>" & _
                vbCrLf & New String(ControlChars.Tab, 4) & "</tr>" & _
                vbCrLf & New String(ControlChars.Tab, 3) & "</table>" & _
                vbCrLf & _
                vbCrLf & New String(ControlChars.Tab, 4)))
            __BuildControlQuartersList()
            parser.AddParsedSubObject(QuartersList)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & New String(ControlChars.Tab, 2)))
            Return form
        End Function

        ''' <summary>
        ''' The form is added as the page's first and only child, which is why __Render__control1
        ''' renders it through Controls(0). The render delegate replaces the page's default child
        ''' rendering.
        ''' </summary>
        Private Sub __BuildControlTree(ByVal __ctrl As Control)
            __BuildControlCrossTab()
            Dim parser As IParserAccessor = __ctrl
            parser.AddParsedSubObject(CrossTab)
            __ctrl.SetRenderMethodDelegate(New RenderMethod(AddressOf __Render__control1))
        End Sub

        ''' <summary>
        ''' Writes the document shell around the form. The inherited _styleSheet value is written as
        ''' is into the link's href attribute.
        ''' </summary>
        Private Sub __Render__control1(ByVal __output As HtmlTextWriter, ByVal parameterContainer As Control)
            __output.Write(vbCrLf & "<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.0 Transitional//EN"" >" & _
                vbCrLf & "<html>" & _
                vbCrLf & vbTab & "<head>" & _
                vbCrLf & vbTab & vbTab & "<title>CrossTab</title>" & _
                vbCrLf & vbTab & vbTab & "<meta content=""http://schemas.microsoft.com/intellisense/ie5"" name=""vs_targetSchema"">" & _
                vbCrLf & vbTab & vbTab & "<link href=""")
            __output.Write(_styleSheet)
            __output.Write(""" type=text/css rel=stylesheet>" & _
                vbCrLf & vbTab & vbTab & "<script src=""scripts.js""></script>" & _
                vbCrLf & vbTab & "</head>" & _
                vbCrLf & vbTab & "<body class=""Report"" leftmargin=""20"" topmargin=""20"" marginheight=""0"" marginwidth=""0"">" & _
                vbCrLf & vbTab & vbTab)
            parameterContainer.Controls(0).RenderControl(__output)
            __output.Write(vbCrLf & vbTab & "</body>" & _
                vbCrLf & "</html>" & _
                vbCrLf)
        End Sub

        ''' <summary>
        ''' Builds the control tree before anything else, so the inherited control fields are set
        ''' before later page stages run.
        ''' </summary>
        Protected Overrides Sub FrameworkInitialize()
            __BuildControlTree(Me)
            Me.FileDependencies = __fileDependencies
            ' Turns on the view state integrity check for posted-back view state.
            Me.EnableViewStateMac = True
            ' Switches on request validation, so suspect form, query string or cookie values throw
            ' when they are read.
            Me.Request.ValidateInput()
        End Sub

        ''' <summary>
        ''' Returns a fixed integer instead of computing one from the page.
        ''' </summary>
        Public Overrides Function GetTypeHashCode() As Integer
            Return 1010029313
        End Function
    End Class
End Namespace
