<%@ Page Language="C#" AutoEventWireup="false" CodeBehind="Ingreso.aspx.vb" Inherits="Movil.Ingreso" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>Movil - Ingreso</title><meta name="viewport" content="width=device-width" /></head>
<body>
  <form id="Forma" runat="server">
    <h1>Movil <asp:Label ID="Version" runat="server" /></h1>
    <p><asp:Label ID="avisoNuevaVersion" runat="server" /></p>
    <label for="ClaveTextBox">Clave:</label>
    <asp:TextBox ID="ClaveTextBox" runat="server" TextMode="Password" />
    <asp:Button ID="Adelante" runat="server" Text="Adelante" />
    <asp:Panel ID="ErrorPanel" runat="server" Visible="false" CssClass="notification error">Error al ingresar</asp:Panel>
    <asp:Label ID="MensajesLabel" runat="server" />
  </form>
</body>
</html>
