<%@ Page Language="C#" AutoEventWireup="false" Inherits="WeiXin.VerifyCode" %>
