Namespace ASPNET.StarterKit.Reports

    ''' <summary>
    ''' The cross-tab report: a year's sales by quarter, month and region. The compiled page
    ''' CrossTab_aspx inherits this class and builds the controls that it declares.
    ''' </summary>
    Public Class CrossTab
        Inherits System.Web.UI.Page

        Protected WithEvents YearDropDownList As DropDownList
        Protected PrintButton As HyperLink
        Protected QuartersList As DataList
        Protected _styleSheet As String = "styles.css"

        ' The figures of each item row, in the order of the grid's cells 1 to 5.
        Private Shared ReadOnly _figureFields() As String = {"Eastern", "Western", "Southern", "Northern", "Sales"}
        Private _totals(4) As Decimal

        Private Const QuarterDetailsSql As String =
            "SELECT min(order_date) AS ""OrderDate""," &
            " sum(CASE WHEN region = 'Eastern' THEN sales ELSE 0 END)::numeric(12,2) AS ""Eastern""," &
            " sum(CASE WHEN region = 'Western' THEN sales ELSE 0 END)::numeric(12,2) AS ""Western""," &
            " sum(CASE WHEN region = 'Southern' THEN sales ELSE 0 END)::numeric(12,2) AS ""Southern""," &
            " sum(CASE WHEN region = 'Northern' THEN sales ELSE 0 END)::numeric(12,2) AS ""Northern""," &
            " sum(sales)::numeric(12,2) AS ""Sales""" &
            " FROM orders" &
            " WHERE extract(year FROM order_date) = @year AND extract(quarter FROM order_date) = @quarter" &
            " GROUP BY extract(month FROM order_date)" &
            " ORDER BY extract(month FROM order_date)"

        Private Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
            If Not IsPostBack Then BindQuarters()
        End Sub

        Private Sub YearDropDownList_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles YearDropDownList.SelectedIndexChanged
            BindQuarters()
        End Sub

        ''' <summary>
        ''' Each quarter's grid binds itself to GetQuarterDetails when the list binds.
        ''' </summary>
        Private Sub BindQuarters()
            QuartersList.DataSource = New Integer() {1, 2, 3, 4}
            QuartersList.DataBind()
            PrintButton.Visible = True
        End Sub

        ''' <summary>
        ''' One row for each month of the selected year's quarter that has orders, in month order.
        ''' </summary>
        Public Function GetQuarterDetails(ByVal quarter As Integer) As DataTable
            Dim details As New DataTable()
            Dim connection As New NpgsqlConnection(ConfigurationManager.ConnectionStrings("Reports").ConnectionString)
            Dim command As New NpgsqlCommand(QuarterDetailsSql, connection)
            command.Parameters.AddWithValue("year", CInt(YearDropDownList.SelectedValue))
            command.Parameters.AddWithValue("quarter", quarter)
            Using adapter As New NpgsqlDataAdapter(command)
                adapter.Fill(details)
            End Using
            Return details
        End Function

        ''' <summary>
        ''' Shared by every quarter's grid: the header starts the sums, each item adds to them and
        ''' the footer shows them.
        ''' </summary>
        Public Sub SumItems(ByVal sender As Object, ByVal e As DataGridItemEventArgs)
            Select Case e.Item.ItemType
                Case ListItemType.Header
                    _totals = New Decimal(4) {}
                Case ListItemType.Item, ListItemType.AlternatingItem
                    For i As Integer = 0 To 4
                        _totals(i) += CDec(DataBinder.Eval(e.Item.DataItem, _figureFields(i)))
                    Next
                Case ListItemType.Footer
                    e.Item.Cells(0).Text = "Total"
                    For i As Integer = 0 To 4
                        e.Item.Cells(i + 1).Text = _totals(i).ToString()
                    Next
            End Select
        End Sub
    End Class
End Namespace
