<%@ Page Language="C#" AutoEventWireup="false" Inherits="DordeTra.Host.ModuleSettingsPage" %>
<!DOCTYPE html>
<html>
<head><title>Module settings</title></head>
<body>
  <form runat="server">
    <asp:PlaceHolder ID="phSettings" runat="server" />
    <p><asp:Button ID="cmdUpdate" runat="server" Text="Update" OnClick="cmdUpdate_Click" /></p>
  </form>
</body>
</html>
