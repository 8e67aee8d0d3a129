<%@ Page Inherits="braraTor.Example.DefaultPage" %>
<%@ Register TagPrefix="seat" Namespace="braraTor" Assembly="braraTor" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Seat plan</title></head>
<body>
<form id="form1" runat="server">
<seat:SeatingControl ID="Seating" runat="server" Width="500px" IncludeSeatName="true" />
<asp:Button ID="Submit" runat="server" Text="Submit" />
<asp:Label ID="Selected" runat="server" />
</form>
</body>
</html>
