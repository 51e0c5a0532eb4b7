<%@ Page Language="C#" AutoEventWireup="false" Inherits="Inventory_DocumentTemplate_EditMultiMaterials" %>
<%-- C# because Mono compiles this markup at run time and has no Visual Basic compiler; the markup holds no server code. --%>
<!DOCTYPE html>
<html>
<head>
    <meta charset="utf-8" />
    <title>Document materials</title>
    <script type="text/javascript">
        function AlertForRecvAmountUpTo(id) {
            alert(document.getElementById('lblMsgRecvUpTo').innerHTML);
            document.getElementById(id).focus();
        }
    </script>
</head>
<body>
    <form id="form1" runat="server">
        <div id="condition" runat="server">
            <asp:Label ID="lblMaterialCode" runat="server" Visible="false" />
            <asp:Label ID="lblMaterialName" runat="server" Visible="false" />
            <asp:Label ID="lblAmount" runat="server" Visible="false" />
            <asp:Label ID="lblPricePerUnit" runat="server" Visible="false" />
            <asp:Label ID="lblDiscount" runat="server" Visible="false" />
            <asp:Label ID="lblDiscountAmount" runat="server" Visible="false" />
            <asp:Label ID="lblDiscountPercent" runat="server" Visible="false" />
            <asp:Label ID="lblUnitName" runat="server" Visible="false" />
            <asp:Label ID="lblVAT" runat="server" Visible="false" Text="VAT" />
            <asp:Label ID="lblMaterialSupplier" runat="server" Visible="false" />
            <asp:Label ID="lblStock" runat="server" Visible="false" />
            <asp:Label ID="lblMsgRecvUpTo" runat="server" style="display:none;" />
            <asp:Label ID="lblSuccess" runat="server" />
            <asp:Label ID="lblError" runat="server" />
            <div id="responseText" runat="server"></div>
            <asp:CheckBox ID="chkRemoveZeroAmount" runat="server" />
            <button id="btnDoload" runat="server" type="button">Save</button>
            <button id="btnCancel" runat="server" type="button">Cancel</button>
            <button id="btnClose" runat="server" type="button" onclick="window.close();">Close</button>
            <asp:HiddenField ID="hdfDocumentID" runat="server" />
            <asp:HiddenField ID="hdfDocumentShopID" runat="server" />
            <asp:HiddenField ID="hdfTemplateDocumentID" runat="server" />
            <asp:HiddenField ID="hdfTemplateDocumentShopID" runat="server" />
            <asp:HiddenField ID="hdfIndexList" runat="server" />
            <asp:HiddenField ID="hdfTotalrecord" runat="server" />
        </div>
        <asp:Label ID="msgResponse" runat="server" />
    </form>
</body>
</html>
