<%@ Page Inherits="DataMatrixStreamCS.IDAutomationStreamingDataMatrix" AutoEventWireup="false"
%><%@ Register TagPrefix="dm" Namespace="IDAutomation.DataMatrixServerControl" Assembly="IDAutomation.DataMatrixServerControl"
%><dm:DataMatrixBarcode id="DataMatrixBarcode1" runat="server" />