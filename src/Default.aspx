<%@ Page AutoEventWireup="false" Inherits="FileMetadataWebSample._Default" %>
<html>
<body>
<form runat="server">
<asp:TextBox id="txtPath" runat="server" /> <asp:Button id="btnRead" runat="server" Text="Read" />
<p><asp:Label id="lblLoaded" runat="server" /> <asp:Label id="lblMessage" runat="server" /></p>
<asp:ListBox id="lstMetadata" runat="server" AutoPostBack="true" Rows="8" />
<fieldset id="groupEdit" runat="server">
<asp:Label id="lblId" runat="server" Text="Metadata" /><br />
<asp:Label id="Label1" runat="server" Text="Name" /> <asp:TextBox id="txtName" runat="server" /><br />
<asp:Label id="Label2" runat="server" Text="Type" /> <asp:DropDownList id="cmbType" runat="server" /><br />
<asp:Label id="Label3" runat="server" Text="Size" /> <asp:TextBox id="txtSize" runat="server" ReadOnly="true" /><br />
<asp:Label id="Label6" runat="server" Text="Value" /> <asp:TextBox id="txtValue" runat="server" TextMode="MultiLine" /><br />
<asp:Button id="btnModify" runat="server" Text="Add or modify" /> <asp:Button id="btnDelete" runat="server" Text="Delete" />
</fieldset>
</form>
</body>
</html>
