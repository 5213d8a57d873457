<%@ Page Language="C#" Inherits="XmlTemplate.WebControls.BasePage" PageTitle="SyriVo - XML news and code" PageStyleSheet="css/site.css,css/print.css" PageJavaScript="js/site.js" PageMetaData='<meta name="keywords" content="XML, XSL, schema" />' PageBodyAttributes="id=home onload=start()" %>
<%@ Register TagPrefix="syrivo" TagName="NewsItems" Src="Web/NewsItems.ascx" %>
<form id="Default" runat="server">
  <h1>Welcome to SyriVo</h1>
  <asp:TextBox id="txtEmail" runat="server" />
  <asp:RequiredFieldValidator id="valEmail" runat="server" ControlToValidate="txtEmail" ErrorMessage="Enter your e-mail address." Display="Dynamic" />
  <asp:Button id="btnSubscribe" runat="server" Text="Subscribe" />
  <syrivo:NewsItems id="news" runat="server" HeadlineDelay="5000" NewsFilter="XML" CacheDuration="30" />
</form>
