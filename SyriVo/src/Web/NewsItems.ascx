<%@ Control Language="c#" AutoEventWireup="false" Inherits="SyriVo.Web.NewsItems" %>
<asp:PlaceHolder id="phArrayContents" runat="server" />
<asp:PlaceHolder id="phHeadlineDelay" runat="server" />
