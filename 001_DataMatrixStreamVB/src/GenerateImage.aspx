<%@ Page Inherits="DataMatrixStreamVB.GenerateImage" AutoEventWireup="false"
%><%@ Register TagPrefix="dm" Namespace="IDAutomation.DataMatrixServerControl" Assembly="IDAutomation.DataMatrixServerControl"
%><dm:DataMatrixBarcode id="DataMatrixBarcode1" runat="server" />