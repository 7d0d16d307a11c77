<%@ Page Language="C#" AutoEventWireup="false" CodeBehind="EditaProducto.aspx.vb" Inherits="Movil.EditaProducto" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>Movil - Producto</title><meta name="viewport" content="width=device-width" /></head>
<body>
  <div id="mainsubmenu" runat="server"></div>
  <h2><span id="Nuevo" runat="server"></span> <a id="alaMesa" runat="server">Mesa <span id="EstaMesa" runat="server"></span></a></h2>
  <form id="EsteProducto" runat="server">
    <div id="Mensaje" runat="server"></div>
    <ol id="olEdita" runat="server"></ol>
    <ul id="Motivos" runat="server"></ul>
    <input type="hidden" id="IdMesa" runat="server" />
    <input type="hidden" id="IdComanda" runat="server" />
    <input type="hidden" id="IdProducto" runat="server" />
    <input type="hidden" id="NumComanda" runat="server" />
    <input type="hidden" id="OndeVoy" runat="server" />
    <input type="hidden" id="Cantidades" runat="server" />
    <span id="PuedeBorrar" runat="server" style="display:none"></span>
    <span id="PideMotivo" runat="server" style="display:none"></span>
    <span id="PuedeNegativo" runat="server" style="display:none"></span>
  </form>
  <p>Movil <asp:Label ID="Version" runat="server" /></p>
</body>
</html>
