<%@ WebService Language="VB" Class="garsaLor.WsProductImport" %>
