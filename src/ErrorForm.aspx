<%@ Page Language="C#" AutoEventWireup="false" Inherits="ErrorFormPage" %>
<!DOCTYPE html>
<html>
<head><title>Error</title></head>
<body>
    <h3>Error</h3>
    <p id="lblMessage" runat="server"></p>
</body>
</html>
