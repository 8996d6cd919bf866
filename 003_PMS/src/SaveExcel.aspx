<%@ Page Language="vb" AutoEventWireup="false" Codebehind="SaveExcel.aspx.vb" Inherits="PMS.SaveExcel" %>
<script runat="server">
    ' One table row of cells from the values given (column names for the head, a row's values for the body).
    Function Cells(ByVal Values As IEnumerable, ByVal Tag As String) As String
        Dim sb As New System.Text.StringBuilder
        For Each v As Object In Values
            sb.Append("<" & Tag & ">" & Server.HtmlEncode(Convert.ToString(v)) & "</" & Tag & ">")
        Next
        Return sb.ToString()
    End Function
</script>
<html>
<head><meta http-equiv="Content-Type" content="text/html; charset=utf-8" /></head>
<body>
<asp:Repeater id="rptOutput" runat="server">
    <HeaderTemplate><table border="1"><tr><%# Cells(CType(rptOutput.DataSource, System.Data.DataTable).Columns, "th") %></tr></HeaderTemplate>
    <ItemTemplate><tr><%# Cells(CType(Container.DataItem, System.Data.DataRowView).Row.ItemArray, "td") %></tr></ItemTemplate>
    <FooterTemplate></table></FooterTemplate>
</asp:Repeater>
</body>
</html>
