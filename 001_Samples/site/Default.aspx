<%@ Page Language="C#" CodeFile="Default.aspx.cs" Inherits="DefaultPage" %>
<html>
<body>
  <form runat="server">
    <h1>Default page</h1>
    <asp:Label ID="Message" runat="server" />
  </form>
</body>
</html>
