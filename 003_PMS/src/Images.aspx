<%@ Page Language="vb" AutoEventWireup="false" Codebehind="Images.aspx.vb" Inherits="PMS.Images" %>
