<%@ Application Inherits="DataMatrixStreamVB.Global" %>
