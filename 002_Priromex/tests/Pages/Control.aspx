<%@ Page Inherits="Priromex.Tests.ControlPage" AutoEventWireup="false" %>
