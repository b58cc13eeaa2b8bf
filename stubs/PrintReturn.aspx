<%@ Page Language="VB" %>
<%@ Import Namespace="System.Data" %>
<%@ Import Namespace="Cylaza.Mediware.CAS.Domain" %>
<%-- Stand-in for the hospital system's report of a store return (no report renderer here): lists the return whose key is ?code=. --%>
<script runat="server">
    Protected Lines As DataTable

    Sub Page_Load()
        Dim gf As New GenFunction
        gf.CheckSession()
        Lines = New IndentBLL().GetReturnItemList(New StoreNewReturnDto With {.StoreRetSlno = Request("code")})
        If Lines.Rows.Count > 0 Then
            Dim master As DataRow = Lines.Rows(0)
            Head.Text = String.Format("Store Return {0} of {1}, {2}", master("SM_NO"), gf.GetDateString(CDate(master("ReqDate")), "dd/MM/yyyy"), master("PSC_DESC"))
        Else
            Head.Text = "No such return"
        End If
        LineList.DataSource = Lines
        LineList.DataBind()
    End Sub
</script>
<html>
<head><title>Store Return (print stand-in)</title></head>
<body>
    <h3><asp:Literal ID="Head" runat="server" /></h3>
    <asp:Repeater ID="LineList" runat="server">
        <HeaderTemplate><table border="1"><tr><th>#</th><th>Item</th><th>Batch</th><th>Issue#</th><th>Qty</th><th>Rate</th><th>Amount</th></tr></HeaderTemplate>
        <ItemTemplate><tr><td><%# Eval("IndexSlno") %></td><td><%# HttpUtility.HtmlEncode(Eval("MedDesc")) %></td><td><%# HttpUtility.HtmlEncode(Eval("BATCH")) %></td><td><%# Eval("IssNo") %></td>
            <td><%# Eval("SupQty", "{0:0.###}") %></td><td><%# Eval("SDN_AMOUNT", "{0:0.00}") %></td><td><%# CDec(Eval("SupQty") * Eval("SDN_AMOUNT")).ToString("0.00") %></td></tr></ItemTemplate>
        <FooterTemplate></table></FooterTemplate>
    </asp:Repeater>
</body>
</html>
