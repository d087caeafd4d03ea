<%@ Page Language="VB" AutoEventWireup="false" CodeFile="default.aspx.vb" Inherits="tv_l_Default" %>
<!DOCTYPE html>
<html>
<head>
    <meta charset="utf-8" />
    <title><%= mediaTitle %></title>
</head>
<body <% writeBgStyle() %>>
    <h1><%= mediaTitle %></h1>
    <p><%= tagInfo %></p>
    <ul>
<% creatTabs() %>
    </ul>
<% writePanel() %>
    <p>共 <%= seasonTags %> 季，<%= scanCount %> 个文件</p>
</body>
</html>
