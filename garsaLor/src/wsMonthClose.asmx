<%@ WebService Language="VB" Class="garsaLor.wsMonthClose" %>
