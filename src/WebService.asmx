<%@ WebService Language="VB" Class="WebService" %>
