<%@ Control Language="c#" AutoEventWireup="false" Inherits="SyriVo.UserControls.kbalertz" %>
<asp:DataList id="lstKBAlerts" runat="server">
  <ItemTemplate><%# DataBinder.Eval(Container.DataItem, "Title") %></ItemTemplate>
</asp:DataList>
