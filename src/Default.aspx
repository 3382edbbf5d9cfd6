<%@ Page Title="Home" MasterPageFile="~/Site.Mobile.Master" %>
<asp:Content ContentPlaceHolderID="FeaturedContent" runat="server">
    <h1>OLAP client</h1>
</asp:Content>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <p>The mobile layout.</p>
</asp:Content>
