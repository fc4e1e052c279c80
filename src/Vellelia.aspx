<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="Vellelia.aspx.vb" Inherits="Fennoren.InternalPurchase.Transaction.Vellelia" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Vellelia</title>
</head>
<body>
    <form id="form1" runat="server">
    </form>
</body>
</html>
