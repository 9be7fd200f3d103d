<%@ Page Inherits="DefaultPage" %>
<%@ Register Assembly="App" Namespace="MyDataPager" TagPrefix="cc" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>MyDataPager example</title></head>
<body>
<form id="form1" runat="server">
  <cc:MyDataPager ID="Pager1" runat="server" DataQty="95" PageSize="10" Display="5" />
  <p><asp:Label ID="Result" runat="server" /></p>
</form>
</body>
</html>
