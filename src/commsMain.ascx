<%@ Control Language="C#" AutoEventWireup="false" Inherits="draraVel.AddMain" %>
<%@ Register TagPrefix="dv" Namespace="draraVel" Assembly="draraVel" %>
    <dv:CtcAddSearch ID="Mytest" runat="server"></dv:CtcAddSearch>
