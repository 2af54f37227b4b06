' Renders a horizontal tab strip from the Tabs string and lets one tab at a time show its page
' panel. On the first request Page_Load calls Update, which parses Tabs into rows, binds them to
' the repeater and styles the first tab as active and the rest as gray. When a tab is clicked, the
' ItemCommand handler grays every tab and hides its panel, then activates the clicked tab and
' raises three events. Tabs must therefore be set before this control's Load on the first request.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class Navigate
    Inherits System.Web.UI.UserControl

    Public Delegate Sub NavigateClickEventHandler(ByVal panel_id As String)
    Public Event NavigateClick As NavigateClickEventHandler

    Public Delegate Sub NavigateClick_ByNameEventHandler(ByVal panel_name As String)
    Public Event NavigateClick_ByName As NavigateClick_ByNameEventHandler

    Public Delegate Sub NavigateClickByKeyEventHandler(ByVal key As String)
    Public Event NavigateClickByKey As NavigateClickByKeyEventHandler

    ''' <summary>
    ''' Raw tab definition: entries separated by '|', each in the form 'desc,div_name[,key]'.
    ''' </summary>
    Private _tabs As String
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            ' Only the first request builds the strip; on postbacks the repeater items are
            ' restored from view state, so changing Tabs later has no effect unless Update is
            ' called again.
            If Not IsPostBack Then
                Update()
            End If
        Catch ex As Exception
            ' Any exception is written into the response instead of being rethrown.
            Response.Write(ex.ToString())

        End Try

    End Sub

    Public Sub Update()
        Dim dt As New DataTable("temp")
        dt.Columns.Add("div_name", Type.GetType("System.String"))
        dt.Columns.Add("desc", Type.GetType("System.String"))
        dt.Columns.Add("key", Type.GetType("System.String"))

        Dim tab_list() As String
        ' Example: 'Base,div_a|More,div_b,K2' gives two rows, (desc Base, div_name div_a, key
        ' empty) and (desc More, div_name div_b, key K2); an entry with fewer than two comma parts
        ' makes tab(1) throw.
        tab_list = Split(_tabs, "|")
        For Each div_tab As String In tab_list
            Dim tab() As String
            tab = Split(div_tab, ",")

            Dim dr As DataRow
            dr = dt.NewRow
            dr("desc") = tab(0)
            dr("div_name") = tab(1)
            If tab.Length > 2 Then
                dr("key") = tab(2)
            Else
                dr("key") = ""
            End If

            dt.Rows.Add(dr)
        Next

        rpt_link.DataSource = dt
        rpt_link.DataBind()

        '设定第一个连结的背景，即使第一个
        Dim img_left As Image
        Dim img_right As Image
        Dim lnk As LinkButton
        Dim ltl_bg As Literal

        ' The first tab is styled as active with colored images and white text; later items get a
        ' gray middle background and black text.
        If dt.Rows.Count > 0 Then
            img_left = CType(rpt_link.Items.Item(0).FindControl("img_left"), Image)
            img_left.ImageUrl = ResolveUrl("~/images/pagetag/link_left.png")
            ltl_bg = CType(rpt_link.Items.Item(0).FindControl("ltl_bg"), Literal)
            ' The literal closes the current table cell and opens a new one whose background is
            ' the tab's middle image.
            ltl_bg.Text = "</td><td style='background: url(" + ResolveUrl("~/images/pagetag/link_middle.png") + ") repeat-x;'>"
            img_right = CType(rpt_link.Items.Item(0).FindControl("img_right"), Image)
            img_right.ImageUrl = ResolveUrl("~/images/pagetag/link_right.png")

            lnk = CType(rpt_link.Items.Item(0).FindControl("lnk"), LinkButton)
            lnk.ForeColor = Drawing.Color.White

            For i As Integer = 0 To rpt_link.Items.Count - 1
                Dim itm As RepeaterItem
                itm = rpt_link.Items(i)

                Dim l As LinkButton
                l = CType(itm.FindControl("lnk"), LinkButton)
                l.Style("TEXT-DECORATION") = "none"

                If i > 0 Then
                    Dim ltl As Literal
                    ltl = CType(itm.FindControl("ltl_bg"), Literal)
                    ltl.Text = "</td><td style='background: url(" + ResolveUrl("~/images/pagetag/link_middle_gray.png") + ") repeat-x;'>"

                    Dim lnk_segment As LinkButton
                    lnk_segment = CType(itm.FindControl("lnk"), LinkButton)
                    lnk_segment.ForeColor = Drawing.Color.Black
                End If
            Next
        End If

    End Sub

    Public Property Tabs As String
        Get
            Return _tabs
        End Get
        Set(ByVal value As String)
            _tabs = value
        End Set
    End Property

    Private Sub rpt_link_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.RepeaterCommandEventArgs) Handles rpt_link.ItemCommand
        Try
            '取得所有连结
            Dim itm As RepeaterItem
            ' Every tab is reset to gray and its panel hidden first, so only the clicked tab's
            ' panel stays visible after it is switched back on below.
            For Each itm In rpt_link.Items
                Dim img_left As Image
                img_left = CType(itm.FindControl("img_left"), Image)
                img_left.ImageUrl = ResolveUrl("~/images/pagetag/link_left_gray.png")
                Dim ltl As Literal
                ltl = CType(itm.FindControl("ltl_bg"), Literal)
                ltl.Text = "</td><td style='background: url(" + ResolveUrl("~/images/pagetag/link_middle_gray.png") + ") repeat-x;'>"
                Dim img_right As Image
                img_right = CType(itm.FindControl("img_right"), Image)
                img_right.ImageUrl = ResolveUrl("~/images/pagetag/link_right_gray.png")
                Dim lnk As LinkButton
                lnk = CType(itm.FindControl("lnk"), LinkButton)
                lnk.ForeColor = Drawing.Color.Black
                Dim DivName As String

                DivName = lnk.CommandArgument
                ' If no control on the page has the ID in CommandArgument, FindControl returns
                ' Nothing and the resulting exception goes to the handler below.
                Page.FindControl(DivName).Visible = False
            Next

            Dim img1 As Image
            img1 = CType(e.Item.FindControl("img_left"), Image)
            img1.ImageUrl = ResolveUrl("~/images/pagetag/link_left.png")
            Dim ltl1 As Literal
            ltl1 = CType(e.Item.FindControl("ltl_bg"), Literal)
            ltl1.Text = "</td><td style='background: url(" + ResolveUrl("~/images/pagetag/link_middle.png") + ") repeat-x;'>"
            Dim img_right_column As Image
            img_right_column = CType(e.Item.FindControl("img_right"), Image)
            img_right_column.ImageUrl = ResolveUrl("~/images/pagetag/link_right.png")
            '取得所点击的那个链接
            Dim lnk1 As LinkButton
            lnk1 = CType(e.Item.FindControl("lnk"), LinkButton)
            lnk1.ForeColor = Drawing.Color.White
            Dim Div As String

            Div = lnk1.CommandArgument
            Page.FindControl(Div).Visible = True
            ' The three events fire in this order on each click: panel ID, link text, then the
            ' text of the item's ltl_key literal.
            RaiseEvent NavigateClick(Div) '所点击的div名称
            RaiseEvent NavigateClick_ByName(lnk1.Text)
            RaiseEvent NavigateClickByKey(CType(e.Item.FindControl("ltl_key"), Literal).Text)

        Catch ex As Exception
            Response.Write(ex.ToString())
        End Try

    End Sub
End Class
