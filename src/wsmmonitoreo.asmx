<%@ WebService Language="VB" CodeBehind="wsmmonitoreo.asmx.vb" Class="wsmmmonitoreo.wsmmonitoreo" %>
