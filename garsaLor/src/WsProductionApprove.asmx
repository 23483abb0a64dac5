<%@ WebService Language="VB" Class="garsaLor.WsProductionApprove" %>
