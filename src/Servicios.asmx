<%@ WebService Language="VB" CodeBehind="Servicios.asmx.vb" Class="Movil.Servicios" %>
