<%@ Page Language="C#" AutoEventWireup="false" CodeBehind="EditaPaquete.aspx.vb" Inherits="Movil.EditaPaquete" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>Movil - Paquete</title><meta name="viewport" content="width=device-width" /></head>
<body>
  <div id="mainsubmenu" runat="server"></div>
  <h2><span id="Nuevo" runat="server"></span> <a id="alaMesa" runat="server">Mesa <span id="EstaMesa" runat="server"></span></a></h2>
  <h3 id="cualPaquete" runat="server"></h3>
  <form id="EsteProducto" runat="server" onsubmit="return enviaPaquete(this);">
    <div id="Mensaje" runat="server"></div>
    <ol id="olEdita" runat="server"></ol>
    <input type="hidden" id="IdMesa" runat="server" />
    <input type="hidden" id="IdComanda" runat="server" />
    <input type="hidden" id="IdProductoDelPaquete" runat="server" />
    <input type="hidden" id="NumComanda" runat="server" />
    <input type="hidden" id="OndeVoy" runat="server" />
    <input type="hidden" id="Cantidades" runat="server" />
    <input type="hidden" id="PrecioPaquete" runat="server" />
    <input type="hidden" name="cantidad" value="1" />
    <input type="submit" class="botonBlanco" value="Adelante" />
  </form>
  <p>Movil <asp:Label ID="Version" runat="server" /></p>
  <script>
    // Quantities are kept as "IdProducto:Cantidad,..." in Cantidades: shown on load, gathered on submit.
    var f = document.getElementById('EsteProducto');
    f.Cantidades.value.split(',').forEach(function (c) {
      var p = c.split(':'), caja = document.querySelector('#olEdita input[producto="' + p[0] + '"]');
      if (caja) caja.value = p[1];
    });
    // EditaProducto's postback saves the line: the form goes there without this page's view state,
    // with an __EVENTTARGET so that ASP.NET takes it as a postback of that page.
    function enviaPaquete(f) {
      var cantidades = [];
      document.querySelectorAll('#olEdita input[producto]').forEach(function (c) { cantidades.push(c.getAttribute('producto') + ':' + c.value); });
      f.Cantidades.value = cantidades.join(',');
      f.__VIEWSTATE.parentNode.removeChild(f.__VIEWSTATE);
      f.insertAdjacentHTML('beforeend', '<input type="hidden" name="__EVENTTARGET" value="" />');
      f.action = 'EditaProducto.aspx?IdMesa=' + encodeURIComponent(f.IdMesa.value) + '&IdProducto=' + encodeURIComponent(f.IdProductoDelPaquete.value);
      return true;
    }
  </script>
</body>
</html>
