<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="ShowA4DotMatrix.aspx.vb" Inherits="Fennoren.Bill.Transaction.ShowA4DotMatrix" %>
<html>
<body>
    <form id="form1" runat="server">
    </form>
</body>
</html>
