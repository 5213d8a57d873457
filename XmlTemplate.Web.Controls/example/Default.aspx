<%@ Page Language="C#" Inherits="XmlTemplate.Web.Controls.BasePage" PageTitle="XmlTemplate example" PageStyleSheet="example.css" PageJavaScript="example.js" PageMetaData='<meta name="description" content="An XmlTemplate example" />' PageBodyAttributes="id=example" %>
<form id="Default" runat="server">
  <h1>The page's own content</h1>
  <asp:Label id="lblWelcome" runat="server" Text="Welcome" />
</form>
