<%@ Page Language="VB" AutoEventWireup="false" CodeFile="m3u_playlist_responser.aspx.vb" Inherits="tv_l_m3u_playlist_responser" %>
