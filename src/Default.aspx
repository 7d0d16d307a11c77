<%@ Page Language="C#" AutoEventWireup="false" CodeBehind="Default.aspx.vb" Inherits="Movil._Default" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>Movil</title><meta name="viewport" content="width=device-width" /></head>
<body>
  <div id="mainsubmenu" runat="server"></div>
</body>
</html>
