<%@ Control Language="c#" AutoEventWireup="false" Inherits="SyriVo.UserControls.RecentCodeAdditions" %>
<asp:Repeater id="lstArticles" runat="server">
  <ItemTemplate><h3><%# DataBinder.Eval(Container.DataItem, "Title") %></h3><%# StripCharacters((string)DataBinder.Eval(Container.DataItem, "Description")) %></ItemTemplate>
</asp:Repeater>
