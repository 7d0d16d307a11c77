<%@ Page Language="C#" AutoEventWireup="false" CodeBehind="AuditoriaImpresion.aspx.vb" Inherits="Movil.AuditoriaImpresion" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>Movil - Reimprimir comandas</title><meta name="viewport" content="width=device-width" /></head>
<body>
  <div id="mainsubmenu" runat="server"></div>
  <form id="Forma" runat="server">
    <label for="lasMesas">Mesa:</label>
    <asp:DropDownList ID="lasMesas" runat="server" />
    <asp:Button ID="Adelante" runat="server" Text="Adelante" />
    <div id="resultado" runat="server"></div>
  </form>
</body>
</html>
